namespace ClipboardLinker
{
    using System;
    using AM.Interop.Excel;
    using Microsoft.Office.Interop.Excel;

    public static partial class ClipboardLinker
    {
        /// <summary>
        /// Registers the clipboard formats asked for below in this process: under Mono's X11
        /// clipboard a format is only asked of the clipboard's owner once it is registered.
        /// </summary>
        static ClipboardLinker()
        {
            System.Windows.Forms.DataFormats.GetFormat("Biff12");
            System.Windows.Forms.DataFormats.GetFormat("OLEPackager");
        }

        /// <summary>
        /// The parts of an item moniker's display name such as "!Sheet1!R1C1:R3C2": the sheet and
        /// the first and last reference (the same when one cell or one row/column is named).
        /// </summary>
        private sealed class ReferenceParts
        {
            public string SheetName { get; }
            public string First { get; }
            public string Last { get; }

            public ReferenceParts(string displayName)
            {
                var text = (displayName ?? "").TrimStart('!');
                var bang = text.LastIndexOf('!');
                if (bang <= 0 || bang == text.Length - 1)
                {
                    throw new ApplicationException("could not read the clipboard reference " + displayName);
                }

                var sheet = text.Substring(0, bang);
                if (sheet.Length > 1 && sheet.StartsWith("'") && sheet.EndsWith("'"))
                {
                    sheet = sheet.Substring(1, sheet.Length - 2).Replace("''", "'");
                }

                SheetName = sheet;
                var reference = text.Substring(bang + 1).Split(':');
                First = reference[0];
                Last = reference[reference.Length - 1];
            }

            /// <summary>True when both parts are written in R1C1 with the given row and column letters.</summary>
            public bool IsR1C1(char rowLetter, char columnLetter) =>
                isR1C1(First, rowLetter, columnLetter) && isR1C1(Last, rowLetter, columnLetter);

            private static bool isR1C1(string part, char rowLetter, char columnLetter) =>
                System.Text.RegularExpressions.Regex.IsMatch(part,
                    "^(" + rowLetter + "[0-9]+(" + columnLetter + "[0-9]+)?|" + columnLetter + "[0-9]+)$");
        }

        private sealed partial class MonikerRangeResolver
        {
            /// <summary>
            /// The range of the workbook that the item moniker names, its R1C1 parts turned into A1
            /// through RangeName.
            /// </summary>
            public Microsoft.Office.Interop.Excel.Range Resolve(Workbook workbook)
            {
                if (workbook == null)
                {
                    return null;
                }

                referenceParts = new ReferenceParts(displayName);
                sheetName = referenceParts.SheetName;
                referenceStyle = referenceParts.IsR1C1(rowLetter, columnLetter) ? XlReferenceStyle.xlR1C1 : XlReferenceStyle.xlA1;
                firstAddress = toA1(referenceParts.First);
                lastAddress = toA1(referenceParts.Last);

                var sheet = (Worksheet)workbook.Worksheets[sheetName];
                return sheet.get_Range(firstAddress, lastAddress);
            }

            private string toA1(string part) => referenceStyle == XlReferenceStyle.xlR1C1
                ? RangeName.R1C1ToA1(part, rowLetter, columnLetter)
                : part.Replace("$", "");
        }
    }
}
