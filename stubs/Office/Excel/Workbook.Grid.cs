// Grid's addition to the Excel stand-in: the Excel interop members that 002's MonikerRangeResolver
// calls (a workbook's sheets by name and a sheet's range between two cells).
namespace Microsoft.Office.Interop.Excel
{
    public partial interface Workbook { Sheets Worksheets { get; } }
    public partial interface Sheets { object this[object Index] { get; } }
    public partial interface Worksheet { Range get_Range(object Cell1, object Cell2); }
}

namespace NetOffice.ExcelApi
{
    public partial class Workbook
    {
        Microsoft.Office.Interop.Excel.Sheets Microsoft.Office.Interop.Excel.Workbook.Worksheets => Worksheets;
    }

    public partial class Sheets : Microsoft.Office.Interop.Excel.Sheets { }

    public partial class Worksheet : Microsoft.Office.Interop.Excel.Worksheet
    {
        Microsoft.Office.Interop.Excel.Range Microsoft.Office.Interop.Excel.Worksheet.get_Range(object Cell1, object Cell2) => Range(Cell1, Cell2);
    }
}
