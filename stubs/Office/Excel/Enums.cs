// Stand-in for Excel's enumerations (NetOffice.ExcelApi.Enums) and the Excel interop interfaces
// (Microsoft.Office.Interop.Excel) that the NetOffice classes implement, so a host hands over one object.
namespace NetOffice.ExcelApi.Enums
{
    /// <summary>
    /// Each enum here carries only some of the constants Excel defines, with Excel's values for
    /// those it has.
    /// </summary>
    public enum XlCalculation { xlCalculationAutomatic = -4105, xlCalculationManual = -4135, xlCalculationSemiautomatic = 2 }
    public enum XlFileFormat { xlCSV = 6, xlExcel9795 = 43, xlExcel12 = 50, xlOpenXMLWorkbook = 51, xlWorkbookDefault = 51, xlOpenXMLWorkbookMacroEnabled = 52, xlExcel8 = 56 }
    public enum XlSortOrder { xlAscending = 1, xlDescending = 2 }
    public enum XlYesNoGuess { xlGuess = 0, xlYes = 1, xlNo = 2 }
    public enum XlHAlign { xlHAlignGeneral = 1, xlHAlignLeft = -4131, xlHAlignCenter = -4108, xlHAlignRight = -4152 }
    public enum XlReferenceStyle { xlA1 = 1, xlR1C1 = -4150 }
    public enum XlCellType { xlCellTypeFormulas = -4123, xlCellTypeConstants = 2 }
}

namespace Microsoft.Office.Interop.Excel
{
    public enum XlReferenceStyle { xlA1 = 1, xlR1C1 = -4150 }
    public partial interface _Application { }
    public partial interface Workbook { Sheets Worksheets { get; } }
    public partial interface Sheets { object this[object Index] { get; } }
    public partial interface Worksheet { Range get_Range(object Cell1, object Cell2); }
    public partial interface Range : System.Collections.IEnumerable { }
}
