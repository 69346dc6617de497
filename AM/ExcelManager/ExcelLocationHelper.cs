namespace ExcelManager
{
    using System.Linq;

    public static partial class ExcelLocationHelper
    {
        /// <summary>
        /// The absolute address of range as a formula in relativeTo's cell reads it: the sheet is
        /// named when it differs, and the workbook too when that differs, e.g. 'Sheet 1'!$A$1.
        /// </summary>
        public static string WorkbookLevelAddress(SpreadsheetGear.IRange range, SpreadsheetGear.IRange relativeTo)
        {
            var sheet = range.Worksheet;
            if (relativeTo != null && relativeTo.Worksheet == sheet) return range.Address;
            var qualifier = sheet.Name;
            if (relativeTo != null && relativeTo.Worksheet.Workbook != sheet.Workbook) qualifier = "[" + sheet.Workbook.Name + "]" + qualifier;
            bool plain = qualifier.All(c => char.IsLetterOrDigit(c) || c == '_' || c == '.') && !char.IsDigit(qualifier[0]);
            return (plain ? qualifier : "'" + qualifier.Replace("'", "''") + "'") + "!" + range.Address;
        }
    }
}
