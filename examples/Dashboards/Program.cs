// Example of Dashboards: a model (a plain item, an item with elements, a corkscrew balance),
// its named ranges in a workbook, and a dashboard made for it whose DRATAREXValues cells are
// linked to those names in SpreadsheetGear and in Excel.
using System;
using System.IO;
using System.Linq;
using Dashboards;
using Microsoft.VisualBasic;
using ModelMakerEngine;
using SpreadsheetGear;

static class Program
{
    /// <summary>
    /// B6 and C6 hold one array formula, so both cells are printed.
    /// </summary>
    static readonly string[] dashboardCells = { "B2", "B3", "B4", "B5", "B6", "C6" };

    static void Main(string[] args)
    {
        // Without an argument, a subfolder of the temp folder is used, and CreateDirectory makes
        // it if it is missing.
        var folder = args.Length > 0 ? args[0] : Path.Combine(Path.GetTempPath(), "calmeto-dashboards");
        Directory.CreateDirectory(folder);
        var project = MakeModel();
        var dashboard = MakeDashboard(Path.Combine(folder, "dashboard.xlsx"));

        // Each pass reopens the unchanged dashboard file and saves its result to its own file, so
        // the second pass does not see the first pass's edits.
        foreach (var toNamedRange in new[] { true, false })
        {
            // The option is set before the book is opened and processed, so this pass's output
            // follows its value.
            ModelMakerOptions.DRATAREXValuesToNamedRange = toNamedRange;
            var book = Factory.GetWorkbookSet().Workbooks.Open(dashboard);
            var vars = new SourceModelVariables(project, book);
            Print("SpreadsheetGear, before", book);
            // B5 asks for "Costs", which the model lacks, so this callback is where that cell's
            // missing item is reported; returning Ok lets processing go on.
            var handler = new DashboardHandler(item => { Console.WriteLine($"  callback: the model has no item \"{item}\""); return MsgBoxResult.Ok; });
            Console.WriteLine($"FindCellsWithDRATAREXValues = {handler.FindCellsWithDRATAREXValues(project, book)}");
            // Null entries are printed as "(none)" so they still show in the list.
            Console.WriteLine($"NodesThatNeedNames = {string.Join(", ", handler.NodesThatNeedNames(project).Select(n => n?.Name ?? "(none)"))}");
            handler.ProcessDBCells(vars);
            Print($"SpreadsheetGear, after ProcessDBCells (DRATAREXValuesToNamedRange = {toNamedRange})", book);

            // The flag is part of the file name, so the two passes write separate files.
            var linked = Path.Combine(folder, $"dashboard-linked-{toNamedRange}.xlsx");
            book.SaveAs(linked, FileFormat.OpenXMLWorkbook);
            var excel = new NetOffice.ExcelApi.Application();
            var excelBook = excel.Workbooks.Open(linked);
            handler.RemoveAtFromFormulas(excelBook);
            Print("Excel, after RemoveAtFromFormulas", excelBook);
            // Closing with false leaves the linked file as SpreadsheetGear saved it.
            excelBook.Close(false);
        }

        // The Excel path: Cash's name is hidden, as the model hides names it no longer shows.
        var app = new NetOffice.ExcelApi.Application();
        var xlBook = app.Workbooks.Open(dashboard);
        // MakeDashboard always adds a "Cash" name, so First finds it here.
        xlBook.Names.First(n => n.Name == "Cash").Visible = false;
        DashboardHandler.ProcessCellsWithDRATAREXValues(xlBook, project);
        Print("Excel, after ProcessCellsWithDRATAREXValues (Cash's name hidden)", xlBook);

        var model = new WorkbookExtended(Factory.GetWorkbookSet().Workbooks.Open(dashboard));
        var table = DashboardHandler.InsertNamedRangeTable(new SourceModelVariables(project, model), model);
        Console.WriteLine("InsertNamedRangeTable:");
        // UsedRange is read with zero-based row and column indexes, and each row's formulas are
        // joined with " | ".
        var used = table.UsedRange;
        for (int r = 0; r < used.RowCount; r++)
            Console.WriteLine("  " + string.Join(" | ", Enumerable.Range(0, used.ColumnCount).Select(c => used[r, c].Formula)));
    }

    static IProject MakeModel()
    {
        // Item names match the named ranges MakeDashboard writes: Sales has the elements North and
        // South, and the Cash balance also has a Cash_Closing name.
        var p = new Project();
        var revenue = p.AddNewVariable();
        revenue.Name = "Revenue";
        revenue.EquationLocal = "100";
        revenue.Units = new Unit("USD");
        var sales = p.AddNewVariable();
        sales.Name = "Sales";
        sales.EquationLocal = "10";
        sales.Dimensions.Add("Region", "North", "South");
        var cash = p.AddNewBalance();
        cash.Name = "Cash";
        cash.EquationLocal = "Revenue";
        cash.Units = new Unit("USD");
        return p;
    }

    /// <summary>The model's rows and named ranges on sheet Model, and the dashboard sheet that calls DRATAREXValues.</summary>
    static string MakeDashboard(string path)
    {
        var book = Factory.GetWorkbook();
        var model = book.Worksheets[0];
        model.Name = "Model";
        // Each pair is a named range name and the row label written beside its values.
        var rows = new[] { ("Revenue", "Revenue"), ("Sales.North", "Sales North"), ("Sales.South", "Sales South"), ("Cash", "Cash opening"), ("Cash_Closing", "Cash closing") };
        for (int i = 0; i < rows.Length; i++)
        {
            model.Cells[i + 1, 0].Formula = rows[i].Item2;
            // Row i holds (i + 1) * 10 + c in B:D, so Revenue gets 11, 12, 13 and Sales.South gets
            // 31, 32, 33.
            for (int c = 1; c <= 3; c++) model.Cells[i + 1, c].Value = (i + 1) * 10 + c;
            // Zero-based row i + 1 is row i + 2 in A1 terms, so Revenue's name covers
            // Model!$B$2:$D$2, the same cells as its values.
            book.Names.Add(rows[i].Item1, "=Model!$B$" + (i + 2) + ":$D$" + (i + 2));
        }

        var dash = book.Worksheets.Add();
        dash.Name = "Dashboard";
        // The calls cover a plain item, an item with an element, two calls in one formula, an item
        // the model lacks, and an array formula over two cells.
        dash.Cells["B2"].Formula = "=DRATAREXValues(\"Revenue\")";
        dash.Cells["B3"].Formula = "=DRATAREXValues(\"Sales\",\"North\")";
        dash.Cells["B4"].Formula = "=DRATAREXValues(\"Revenue\")+DRATAREXValues(\"Sales\",\"South\")";
        dash.Cells["B5"].Formula = "=DRATAREXValues(\"Costs\")";
        dash.Cells["B6:C6"].FormulaArray = "=DRATAREXValues(\"Cash\")";
        book.SaveAs(path, FileFormat.OpenXMLWorkbook);
        // The book is closed after saving, and later steps reopen it from the returned path.
        book.Close();
        return path;
    }

    static void Print(string title, IWorkbook book)
    {
        Console.WriteLine(title + ":");
        foreach (var a in dashboardCells) Console.WriteLine($"  {a}: {book.Worksheets["Dashboard"].Cells[a].Formula}");
    }

    static void Print(string title, NetOffice.ExcelApi.Workbook book)
    {
        Console.WriteLine(title + ":");
        var sheet = (NetOffice.ExcelApi.Worksheet)book.Worksheets["Dashboard"];
        foreach (var a in dashboardCells) Console.WriteLine($"  {a}: {sheet.Range(a).Formula}");
    }
}
