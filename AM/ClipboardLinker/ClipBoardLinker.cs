/*
 * Turns an Excel copy on the clipboard into a live Range object. It checks for the Biff12 format,
 * gets the COM data object and asks for that format as an IStream. The stream is rewound and
 * loaded as a composite moniker, which is split into exactly two parts. The first part is bound to
 * the Workbook, and the second is handed with the bind context to MonikerRangeResolver. The row
 * and column letters pass unchanged from the public methods down to the resolver.
 */
namespace ClipboardLinker
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Runtime.InteropServices;
    using System.Runtime.InteropServices.ComTypes;
    using System.Windows.Forms;
    using AM.Interop.WinApi;
    using Microsoft.Office.Interop.Excel;
    using IDataObject = System.Runtime.InteropServices.ComTypes.IDataObject;

    /// <summary>
    /// Gives access to Excel ranges copied to the clipboard.
    /// </summary>
    public static partial class ClipboardLinker
    {
        /// <summary>
        /// Gets the true, if the clipboard contains more than 255 columns.
        /// </summary>
        public static bool ClipBoardContainsMoreThan255ExcelColumns(char rowCapLetter, char colCapLetter)
        {
            // && short-circuits, so GetRange, which throws when Biff12 is absent, only runs when
            // the format is present; e.g. a copied A1:IV1 has 256 columns and gives true.
            return ClipBoardContainsExcel() && GetRange(rowCapLetter, colCapLetter).Columns.Count > 255;
        }

        /// <summary>
        /// Ob mit Copy from Excel eigefügt wurde.
        /// </summary>
        public static bool ClipBoardContainsExcel()
        {
            // Only the presence of the named format is checked; no clipboard data is read here.
            return Clipboard.ContainsData("Biff12");
        }

        /// <summary>
        /// Ob mit Copy from SpreadsheetGear eingefügt wurde.
        /// </summary>
        public static bool ClipBoardContainsSSGear()
        {
            return Clipboard.ContainsData("OLEPackager");
        }

        /// <summary>
        /// Gets the range in Clipboard.
        /// </summary>
        //it instantiates a Range object out of the Clipboard content. Can be used instead of Excel.Application's "Clipboard.Range".
        public static NetOffice.ExcelApi.Range GetRange(char rowCapLetter, char colCapLetter)
        {
            // Wraps the interop Range from the private overload; exceptions raised on the way,
            // such as missing Biff12 data or an unexpected moniker layout, reach the caller
            // unchanged.
            return new NetOffice.ExcelApi.Range(null, null, GetRange(GetIDataObject(), rowCapLetter, colCapLetter));
        }

        private static IDataObject GetIDataObject()
        {
            const string CLIPNAME = "Biff12";

            // Returns null instead of throwing when the format is absent, and GetIStream turns
            // that null into an ArgumentNullException; the as cast also gives null if the data
            // object does not implement the COM IDataObject.
            return Clipboard.ContainsData(CLIPNAME) ? Clipboard.GetDataObject() as IDataObject : null;
        }

        /// <summary>
        /// Gets the excel Range from the IDataObject. Suitable for different Excel versions because it takes the raw clipboard information.
        /// </summary>
        /// <param name="dataObject">the data from the Clipboard.ContainsData("Biff12")</param>
        private static Microsoft.Office.Interop.Excel.Range GetRange(IDataObject dataObject, char rowCapLetter, char colCapLetter)
        {
            // Each step feeds the next: data object, stream, composite moniker, Range; a null at
            // one stage surfaces as an exception in the following one.
            IStream iStream = GetIStream(dataObject);

            IMoniker moniker = GetIMoniker(iStream);

            return GetExcelRange(moniker, rowCapLetter, colCapLetter);
        }

        /// <summary>Gets the IStream.</summary>
        private static IStream GetIStream(IDataObject dataObject)
        {
            if (dataObject == null)
            {
                throw new ArgumentNullException(@"dataObject", @"cannot be null!");
            }

            STGMEDIUM medium;

            // Requests the whole content (lindex -1) of the Biff12 format for no particular target
            // device, delivered as an IStream.
            var formatEtc = new FORMATETC
            {
                cfFormat = (short)DataFormats.GetFormat("Biff12").Id,
                dwAspect = DVASPECT.DVASPECT_CONTENT,
                lindex = -1,
                ptd = IntPtr.Zero,
                tymed = TYMED.TYMED_ISTREAM
            };
            dataObject.GetData(ref formatEtc, out medium);
            // Because tymed is TYMED_ISTREAM, unionmember holds the stream's interface pointer,
            // which is wrapped as a managed IStream.
            return Marshal.GetObjectForIUnknown(medium.unionmember) as IStream;
        }

        private static IMoniker GetIMoniker(IStream theStream)
        {
            if (theStream == null)
            {
                throw new ArgumentNullException(@"theIStream", @"theStream cannot be null!");
            }

            // Seeks to offset 0 from the start so that loading reads the object from its
            // beginning; the new position is not wanted, hence IntPtr.Zero.
            theStream.Seek(0L, 0, IntPtr.Zero);

            Guid iidIUnknown = Marshal.GenerateGuidForType(typeof(stdole.IUnknown));  // IID_IUnknown
            object rawMonikerObject;
            // When the returned HRESULT does not convert to true, null is returned and
            // GetSubMonikers then throws.
            var hResult = ole32.OleLoadFromStream(theStream, ref iidIUnknown, out rawMonikerObject);
            if (hResult)
            {
                return rawMonikerObject as IMoniker;
            }

            return null;
        }

        private static Microsoft.Office.Interop.Excel.Range GetExcelRange(IMoniker moniker, char rowCapLetter, char colCapLetter)
        {
            var subMonikers = GetSubMonikers(moniker);

            // Index 0 is bound as the workbook and index 1 is resolved as the range inside it, so
            // any other count, e.g. three parts, stops here.
            if (subMonikers.Count != 2)
            {
                throw new ApplicationException("could not identify submonikers as expected!");
            }
            //Einzelmonikers sind Instanzen von ItemMoniker

            ////Create a bind context
            var bindCtxResult = ole32.CreateBindCtx(0, out var bindCtx);
            if ((!bindCtxResult) || (bindCtx == null))
            {
                throw new ApplicationException("could not get binding context!");
            }
            //Hole Workbook: https://stackoverflow.com/questions/1244218/c-sharp-casting-from-iunknown-interface-pointer-to-interop-type

            Workbook workbook;
            // Asking for the Workbook interface GUID makes BindToObject return the object through
            // that interface.
            var riid = Marshal.GenerateGuidForType(typeof(Microsoft.Office.Interop.Excel.Workbook));
            try
            {
                subMonikers[0].BindToObject(bindCtx, null, ref riid, out var rawObjectWorkbook);
                workbook = rawObjectWorkbook as Microsoft.Office.Interop.Excel.Workbook;
            }
            catch (Exception)
            {
                // Any binding exception is swallowed, so the caller gets a null Range instead of
                // an error.
                return null;
            }

            // The same bind context used for the workbook is passed on for reading the item
            // moniker's display name.
            var resolver = new MonikerRangeResolver(subMonikers[1], bindCtx, rowCapLetter, colCapLetter);

            return resolver.Resolve(workbook);
        }

        private static List<IMoniker> GetSubMonikers(IMoniker moniker)
        {
            if (moniker == null)
            {
                throw new ArgumentNullException(@"moniker", @"moniker cannot be null!");
            }

            var returnValue = new List<IMoniker>();

            //'create enumerator
            moniker.Enum(true, out IEnumMoniker monikerEnum);

            if (monikerEnum != null)
            {
                //'the enumerated moniker
                var theSubMoniker = new IMoniker[1] ;
                // Next fetches one moniker at a time into the single slot; the loop continues
                // while the returned code, cast to HRESULT, converts to true.
                while ((HRESULT)monikerEnum.Next(1, theSubMoniker, IntPtr.Zero))
                {
                    // The slot is reused by the next call, so its current element is stored first.
                    returnValue.Add(theSubMoniker[0]);
                }

                return returnValue;
            }

            // A null enumerator counts as an error, not as an empty list.
            throw new ApplicationException(@"moniker doesn't contain any inner informations!");
        }

        /// <summary>
        /// Resolves the range named by the item moniker of the clipboard link.
        /// </summary>
        private sealed partial class MonikerRangeResolver
        {
            private XlReferenceStyle referenceStyle;
            private ReferenceParts referenceParts;
            /// <summary>
            /// The only instance field the constructor sets; it is readonly and filled through
            /// GetDisplayName's out parameter.
            /// </summary>
            private readonly string displayName;
            private string sheetName;
            private string firstAddress;
            private string lastAddress;
            /// <summary>
            /// These letters are static, so each new resolver overwrites them for all instances.
            /// </summary>
            private static char rowLetter;
            private static char columnLetter;

            public MonikerRangeResolver(IMoniker itemMoniker, IBindCtx bindCtx, char rowCapLetter, char colCapLetter)
            {
                if (itemMoniker == null)
                {
                    throw new ArgumentNullException(nameof(itemMoniker), @"itemMoniker cannot be null!");
                }

                rowLetter = rowCapLetter;
                columnLetter = colCapLetter;
                // The display name is the item moniker's text naming the range inside the bound
                // workbook.
                itemMoniker.GetDisplayName(bindCtx, null, out displayName);
            }
        }
    }
}
