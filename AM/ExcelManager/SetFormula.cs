namespace ExcelManager
{
    public static partial class FormulaSetters
    {
        /// <summary>Writes a formula (or constant) into a SpreadsheetGear cell.</summary>
        public static void SetFormula(this SpreadsheetGear.IRange range, string formula)
        {
            range.Formula = formula;
        }

        /// <summary>
        /// Writes a formula through Excel's Formula2, which takes it as a dynamic-array formula, so
        /// Excel adds no implicit-intersection "@".
        /// </summary>
        public static void SetFormula2(this NetOffice.ExcelApi.Range range, string formula)
        {
            range.Formula2 = formula;
        }
    }
}
