/*
 * Checks two parts of clipboard linking: converting an HRESULT to bool, and turning an item
 * moniker's display name into a worksheet range. The private nested MonikerRangeResolver is
 * reached by reflection. Resolve makes a new workbook, adds a "My Sheet" sheet beside Sheet1,
 * wraps the display name in a proxy moniker and calls the resolver's Resolve on that workbook. The
 * clipboard test puts Excel-format data on the X clipboard through xclip, then replaces it with
 * plain text, and checks ClipBoardContainsExcel and GetRange after each step.
 */
using System;
using System.Reflection;
using System.Runtime.InteropServices.ComTypes;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using AM.Interop.WinApi;
using Xunit;

namespace Calmeto.Tests.AM
{
    public class ClipboardLinkerTests
    {
        /// <summary>
        /// Only code 0 (S_OK) converts to true; 1 and the negative failure code both convert to
        /// false.
        /// </summary>
        [Theory]
        [InlineData(0, true)]
        [InlineData(1, false)] // S_FALSE ends a moniker enumeration
        [InlineData(unchecked((int)0x80004005), false)]
        public void OnlySOkCountsAsSuccess(int code, bool success) => Assert.Equal(success, (bool)(HRESULT)code);

        /// <summary>
        /// Each row gives a display name, the row and column letters used to read R1C1, and the
        /// expected A1 address. For example, "!Sheet1!R2C1:R3C2" covers rows 2–3 and columns 1–2,
        /// so it gives $A$2:$B$3. Quoted sheet names, rows-only references and references already
        /// in A1 form are also accepted.
        /// </summary>
        [Theory]
        [InlineData("!Sheet1!R2C1:R3C2", 'R', 'C', "$A$2:$B$3")]
        [InlineData("!'My Sheet'!Z2S1", 'Z', 'S', "$A$2")]
        [InlineData("!Sheet1!R2:R4", 'R', 'C', "$2:$4")]
        [InlineData("!Sheet1!B2:C3", 'R', 'C', "$B$2:$C$3")]
        public void ItemMonikerNamesARangeOfTheWorkbook(string displayName, char row, char column, string address)
        {
            // Resolve passes back the sheet the display name points to, so the range can be
            // checked to lie on that sheet.
            var range = Resolve(displayName, row, column, out var sheetName);
            Assert.Equal(sheetName, range.Worksheet.Name);
            Assert.Equal(address, range.Address());
        }

        [Fact]
        public void ItemMonikerWithoutReferenceIsRefused()
        {
            // The resolver is called through reflection, so its ApplicationException arrives
            // wrapped in a TargetInvocationException. A name with a sheet but no cell reference is
            // refused.
            var ex = Assert.Throws<TargetInvocationException>(() => Resolve("!Sheet1", 'R', 'C', out _));
            Assert.IsType<ApplicationException>(ex.InnerException);
        }

        [Fact]
        public void ExcelDataOnTheClipboardIsSeen_PlainTextGivesNoRange()
        {
            // Another program owns the X clipboard with Excel-format data.
            System.Diagnostics.Process.Start("sh", "-c \"echo data | xclip -selection clipboard -t Biff12 -i\"").WaitForExit();
            // Process.Start is waited on, so xclip has set the clipboard before this check runs.
            Assert.True(ClipboardLinker.ClipboardLinker.ClipBoardContainsExcel());
            System.Windows.Forms.Clipboard.SetText("plain");
            Assert.False(ClipboardLinker.ClipboardLinker.ClipBoardContainsExcel());
            // With only plain text on the clipboard, GetRange throws ArgumentNullException.
            Assert.Throws<ArgumentNullException>(() => ClipboardLinker.ClipboardLinker.GetRange('R', 'C'));
        }

        static NetOffice.ExcelApi.Range Resolve(string displayName, char row, char column, out string sheetName)
        {
            var book = new NetOffice.ExcelApi.Application().Workbooks.Add();
            sheetName = displayName.Contains("My Sheet") ? "My Sheet" : "Sheet1";
            book.Worksheets.Add().Name = "My Sheet";
            // The nested type is not public, so it is found with BindingFlags.NonPublic. Its
            // constructor takes the moniker, a null second argument, and the row and column
            // letters.
            var type = typeof(ClipboardLinker.ClipboardLinker).GetNestedType("MonikerRangeResolver", BindingFlags.NonPublic);
            var resolver = Activator.CreateInstance(type, new object[] { ItemMoniker.Named(displayName), null, row, column });
            return (NetOffice.ExcelApi.Range)type.GetMethod("Resolve").Invoke(resolver, new object[] { book });
        }

        /// <summary>An item moniker that only tells its display name (the rest needs Windows).</summary>
        sealed class ItemMoniker : RealProxy
        {
            readonly string name;
            ItemMoniker(string name) : base(typeof(IMoniker)) => this.name = name;
            /// <summary>
            /// GetTransparentProxy returns an object that can be cast to IMoniker; every call made
            /// on it is routed to Invoke.
            /// </summary>
            public static IMoniker Named(string name) => (IMoniker)new ItemMoniker(name).GetTransparentProxy();

            public override IMessage Invoke(IMessage msg)
            {
                var call = (IMethodCallMessage)msg;
                // Only GetDisplayName is answered; any other IMoniker method throws
                // NotSupportedException.
                if (call.MethodName != nameof(IMoniker.GetDisplayName)) throw new NotSupportedException(call.MethodName);
                var args = call.Args;
                // GetDisplayName's third parameter is its out display name, so setting args[2] and
                // returning all args as out values hands the name back to the caller.
                args[2] = name;
                return new ReturnMessage(null, args, args.Length, call.LogicalCallContext, call);
            }
        }
    }
}
