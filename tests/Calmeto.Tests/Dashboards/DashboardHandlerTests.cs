/*
 * Tests DashboardHandler, which finds dashboard cells whose formula calls DRATAREXValues and
 * rewrites them to point at the model's named ranges. Model builds a project with a plain
 * variable, a variable with a Region dimension (North, South) and a balance. Book makes a workbook
 * with one named range per name on a Model sheet and puts the formula in Dashboard!B2. Most tests
 * run FindCellsWithDRATAREXValues before ProcessDBCells. Others open the saved book in Excel
 * through NetOffice, or build the named-range table.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Dashboards;
using Microsoft.VisualBasic;
using ModelMakerEngine;
using SpreadsheetGear;
using Xunit;

namespace Calmeto.Tests.Dashboards
{
    public class DashboardHandlerTests
    {
        static IProject Model()
        {
            var p = new Project();
            p.AddNewVariable().Name = "Revenue";
            var sales = p.AddNewVariable();
            sales.Name = "Sales";
            sales.Dimensions.Add("Region", "North", "South");
            p.AddNewBalance().Name = "Cash";
            return p;
        }

        /// <summary>A model sheet with the items' named ranges and a dashboard sheet whose B2 holds the formula.</summary>
        static IWorkbook Book(string formula, params string[] names)
        {
            var book = Factory.GetWorkbook();
            book.Worksheets[0].Name = "Model";
            // Name i covers row i+1 across B:D; for example, the second name is =Model!$B$2:$D$2.
            for (int i = 0; i < names.Length; i++) book.Names.Add(names[i], "=Model!$B$" + (i + 1) + ":$D$" + (i + 1));
            var dash = book.Worksheets.Add();
            dash.Name = "Dashboard";
            dash.Cells["B2"].Formula = formula;
            return book;
        }

        /// <summary>
        /// With DRATAREXValuesToNamedRange set, the cell gets the range's name; otherwise it gets
        /// the range's address. Item and element names match regardless of letter case. A formula
        /// with two calls is left as it is.
        /// </summary>
        [Theory]
        [InlineData(true, "=DRATAREXValues(\"Revenue\")", "=Revenue")]
        [InlineData(false, "=DRATAREXValues(\"Revenue\")", "=Model!$B$1:$D$1")]
        [InlineData(true, "=DRATAREXValues(\"sales\",\"north\")", "=Sales.North")]
        [InlineData(true, "=DRATAREXValues(\"Revenue\")+DRATAREXValues(\"Cash\")", "=DRATAREXValues(\"Revenue\")+DRATAREXValues(\"Cash\")")]
        public void DashboardCellsAreLinkedToTheModelsNames(bool toNamedRange, string formula, string linked)
        {
            ModelMakerOptions.DRATAREXValuesToNamedRange = toNamedRange;
            var project = Model();
            var book = Book(formula, "Revenue", "Sales.North", "Sales.South");
            var handler = new DashboardHandler(_ => MsgBoxResult.Ok);
            // The tests expect true when a linkable cell is found.
            Assert.True(handler.FindCellsWithDRATAREXValues(project, book));
            handler.ProcessDBCells(new SourceModelVariables(project, book));
            Assert.Equal(linked, book.Worksheets["Dashboard"].Cells["B2"].Formula);
        }

        /// <summary>
        /// The callback is given each item the model lacks, except an empty item name. In both
        /// cases the formula is left unchanged.
        /// </summary>
        [Theory]
        [InlineData("=DRATAREXValues(\"Costs\")", "Costs")]
        [InlineData("=DRATAREXValues(\"\")", null)]
        public void AnItemTheModelLacksIsToldUnlessItHasNoName(string formula, string told)
        {
            var project = Model();
            var book = Book(formula, "Revenue");
            var toldItems = new List<string>();
            var handler = new DashboardHandler(item => { toldItems.Add(item); return MsgBoxResult.Ok; });
            handler.FindCellsWithDRATAREXValues(project, book);
            handler.ProcessDBCells(new SourceModelVariables(project, book));
            Assert.Equal(told == null ? new string[0] : new[] { told }, toldItems);
            Assert.Equal(formula, book.Worksheets["Dashboard"].Cells["B2"].Formula);
        }

        [Fact]
        public void ACellInATwoCellArrayIsTakenOutOfTheArrayAndLinked()
        {
            var project = Model();
            var book = Book("", "Cash");
            // An array formula spanning B2:C2; after linking, B2 holds a plain formula and C2 is
            // empty.
            book.Worksheets["Dashboard"].Cells["B2:C2"].FormulaArray = "=DRATAREXValues(\"Cash\")";
            var handler = new DashboardHandler(_ => MsgBoxResult.Ok);
            handler.FindCellsWithDRATAREXValues(project, book);
            handler.ProcessDBCells(new SourceModelVariables(project, book));
            var cell = book.Worksheets["Dashboard"].Cells["B2"];
            Assert.False(cell.HasArray);
            Assert.Equal("=Cash", cell.Formula);
            Assert.Equal("", book.Worksheets["Dashboard"].Cells["C2"].Formula);
        }

        /// <summary>
        /// A formula is found only when it holds exactly one call, with or without the _xludf.
        /// prefix and with any arithmetic around it. Two calls, even identical ones, give null.
        /// </summary>
        [Theory]
        [InlineData("=DRATAREXValues(\"A\")", true)]
        [InlineData("=1+_xludf.DRATAREXValues(\"A\")*2", true)]
        [InlineData("=DRATAREXValues(\"A\")+DRATAREXValues(\"B\")", false)]
        [InlineData("=SUM(DRATAREXValues(\"A\"),DRATAREXValues(\"A\"))", false)]
        [InlineData("=SUM(1,2)", false)]
        public void OnlyAFormulaWithASingleCallIsFound(string formula, bool found) =>
            Assert.Equal(found, DashboardHandler.findDRATAREXValuesUDF(formula) != null);

        /// <summary>
        /// ArrayElements is set only when the item has that element. "west" is not one of Sales's
        /// elements, and Revenue has no dimension, so both give null.
        /// </summary>
        [Theory]
        [InlineData("=DRATAREXValues(\"Sales\",\"South\")", "South")]
        [InlineData("=DRATAREXValues(\"Sales\",\"west\")", null)]
        [InlineData("=DRATAREXValues(\"Revenue\",\"North\")", null)]
        public void ElementsAreReadOnlyWhenTheItemHasThem(string formula, string elements)
        {
            var cell = Book(formula).Worksheets["Dashboard"].Cells["B2"];
            var link = new DRATAREXValueLink(Model(), DashboardHandler.findDRATAREXValuesUDF(formula), cell);
            Assert.Equal(elements, link.ArrayElements?.ToString());
        }

        /// <summary>
        /// In Excel, a cell is linked only when the names are visible; with hidden names the
        /// formula stays as it was.
        /// </summary>
        [Theory]
        [InlineData(true, "=DRATAREXValues(\"Revenue\")", "=Revenue")]
        [InlineData(true, "=DRATAREXValues(\"Sales\",\"North\")", "=Sales.North")]
        [InlineData(false, "=DRATAREXValues(\"Revenue\")", "=DRATAREXValues(\"Revenue\")")]
        public void ExcelCellsAreLinkedOnlyToVisibleNames(bool visible, string formula, string linked)
        {
            var path = Path.Combine(Path.GetTempPath(), "calmeto-dash-" + System.Guid.NewGuid().ToString("N") + ".xlsx");
            Book(formula, "Revenue", "Sales.North").SaveAs(path, FileFormat.OpenXMLWorkbook);
            var book = new NetOffice.ExcelApi.Application().Workbooks.Open(path);
            foreach (var name in book.Names) name.Visible = visible;
            DashboardHandler.ProcessCellsWithDRATAREXValues(book, Model());
            Assert.Equal(linked, ((NetOffice.ExcelApi.Worksheet)book.Worksheets["Dashboard"]).Range("B2").Formula);
        }

        [Fact]
        public void ImplicitIntersectionIsTakenOffTheLinkedCellsInExcel()
        {
            var project = Model();
            var book = Book("=DRATAREXValues(\"Revenue\")", "Revenue");
            var handler = new DashboardHandler(_ => MsgBoxResult.Ok);
            handler.FindCellsWithDRATAREXValues(project, book);
            handler.ProcessDBCells(new SourceModelVariables(project, book));
            var path = Path.Combine(Path.GetTempPath(), "calmeto-dash-at.xlsx");
            book.SaveAs(path, FileFormat.OpenXMLWorkbook);
            var excel = new NetOffice.ExcelApi.Application().Workbooks.Open(path);
            var cell = ((NetOffice.ExcelApi.Worksheet)excel.Worksheets["Dashboard"]).Range("B2");
            cell.Formula = "=@Revenue"; // as Excel shows a legacy formula that yields several cells
            // RemoveAtFromFormulas turns =@Revenue back into =Revenue. Spaces are removed before
            // comparing.
            handler.RemoveAtFromFormulas(excel);
            Assert.Equal("=Revenue", ((string)cell.Formula).Replace(" ", ""));
        }

        /// <summary>
        /// A corkscrew balance fills two rows, the closing name first. IsBalanceButNotCorkscrew
        /// leaves only the balance row. When Cash_Closing is hidden, nothing is written.
        /// </summary>
        [Theory]
        [InlineData(false, true, "Cash_Closing,Cash")]
        [InlineData(true, true, "Cash")]
        [InlineData(false, false, "")]
        public void ACorkscrewTakesTwoRowsClosingFirst(bool notCorkscrew, bool closingVisible, string rows)
        {
            var project = new Project();
            var cash = project.AddNewBalance();
            cash.Name = "Cash";
            cash.IsBalanceButNotCorkscrew = notCorkscrew;
            var book = Book("", "Cash", "Cash_Closing");
            book.Names["Cash_Closing"].Visible = closingVisible;
            var model = new WorkbookExtended(book);
            var table = DashboardHandler.InsertNamedRangeTable(new SourceModelVariables(project, model), model);
            // Reads column 2 of the table's first two rows and skips empty formulas.
            var written = Enumerable.Range(1, 2).Select(r => table.Cells[r, 2].Formula).Where(f => f != "");
            Assert.Equal(rows, string.Join(",", written));
        }
    }
}
