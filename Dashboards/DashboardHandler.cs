/*
 * Finds spreadsheet cells whose formulas call DRATAREXValues and rewrites them to refer to the
 * model's named ranges. It also saves a dashboard copy of selected sheets and writes a table that
 * lists the named ranges. An instance works in three passes that must run in order.
 * FindCellsWithDRATAREXValues scans a SpreadsheetGear workbook and fills linkedCells.
 * ProcessDBCells matches each link to a model variable, rewrites the formula and records
 * SpreadsheetGear cells in cellsToRemoveATFrom. RemoveAtFromFormulas then strips a leading "@"
 * from those same addresses in the Excel workbook. The static methods do a one-pass replacement
 * directly on an open Excel workbook.
 */
using Irony.Parsing;
using ModelMakerEngine;
using System.Linq;
using System.Collections.Generic;
using SpreadsheetGear;
using Microsoft.VisualBasic;
using System.Collections;
using Names = NetOffice.ExcelApi.Names;
using XLParser;
using NetOffice.ExcelApi.Enums;
using Range = NetOffice.ExcelApi.Range;
using NetOffice.ExcelApi;
using ExcelManager;
using Sheet = NetOffice.ExcelApi.Worksheet;
using System;
using Microsoft.Win32;

namespace Dashboards
{
    public class DashboardHandler
    {
        /// <summary>
        /// Holds a sheet name and an address as plain text, so a cell rewritten through
        /// SpreadsheetGear can be found again by name in the Excel workbook during
        /// RemoveAtFromFormulas.
        /// </summary>
        class SheetAndRange
        {
            internal SheetAndRange(string sheetName, string range)
            {
                SheetName = sheetName;
                Range = range;
            }

            public string SheetName { get; }
            public string Range { get; }
        }

        /// <summary>
        /// Called with the line item name when ProcessDBCells finds no model variable for a link.
        /// The MsgBoxResult it returns is not used.
        /// </summary>
        readonly Func<string, MsgBoxResult> cantFindInModelMessage;
        /// <summary>
        /// Filled by FindCellsWithDRATAREXValues and read by ProcessDBCells and NodesThatNeedNames.
        /// Entries build up across calls, because nothing in this class clears the list.
        /// </summary>
        List<DRATAREXValueLink> linkedCells = new List<DRATAREXValueLink>();
        /// <summary>
        /// Gets one entry for each SpreadsheetGear cell that ProcessDBCells rewrites.
        /// RemoveAtFromFormulas reads these entries.
        /// </summary>
        List<SheetAndRange> cellsToRemoveATFrom = new List<SheetAndRange>();
        /// <summary>
        /// Holds the result of the latest scan. Only FindCellsWithDRATAREXValues reads it.
        /// </summary>
        IEnumerable<SpreadsheetGear.IRange> ssGearCellsWithDRATAREXValuesFn;

        public DashboardHandler(Func<string, MsgBoxResult> cantFindInModel)
        {
            cantFindInModelMessage = cantFindInModel;
        }

        /// <summary>
        /// The search text includes the opening parenthesis. findUDF compares it with EndsWith
        /// against the function-name token, so any name token that ends in this text counts as a
        /// match.
        /// </summary>
        internal static ParseTreeNode findDRATAREXValuesUDF(string formula)
        {
            return findUDF(formula, "DRATAREXValues(");
        }

        internal static ParseTreeNode findDRATAREXValuesUDF(ParseTreeNode node)
        {
            return findUDF(node, "DRATAREXValues(");
        }

        internal static ParseTreeNode findUDF(string formula, string fnName)
        {
            return findUDF(XLParser.ExcelFormulaParser.Parse(formula), fnName);
        }

        /// <summary>
        /// Searches depth first. The node itself is checked, then each child subtree. Counting
        /// happens separately at each level: a child subtree adds to the count only when it holds
        /// exactly one match, because a recursive call with two matches returns null. A matching
        /// call whose own arguments contain another match collects two entries, and so the result
        /// is null.
        /// </summary>
        internal static ParseTreeNode findUDF(ParseTreeNode node, string fnName)
        {
            if (node == null) return null;

            var res = new List<ParseTreeNode>();

            // For a UDF call node, the function-name token sits two levels down, under the first
            // child.
            if ((XLParser.ExcelFormulaParser.Type(node) == "UDFunctionCall") && (node.ChildNodes[0].ChildNodes[0].Token.Text.EndsWith(fnName)))
            {
                res.Add(node);
            }

            if (node.ChildNodes != null)
            {
                foreach (ParseTreeNode child in node.ChildNodes)
                {
                    ParseTreeNode r = findUDF(child, fnName);

                    if (r != null) res.Add(r);
                }
            }

            // Null is returned both when nothing matches and when two or more calls match. A
            // formula that holds DRATAREXValues more than once is therefore never relinked.
            return res.Count == 1 ? res[0] : null;
        }


        /// <summary>
        /// Must run before ProcessDBCells and NodesThatNeedNames, because both read the links
        /// stored here. The return value reports whether any cell passed the text test, not whether
        /// any link was made.
        /// </summary>
        public bool FindCellsWithDRATAREXValues(IProject project, SpreadsheetGear.IWorkbook bk)
        {

            // A plain substring test selects the candidates. Parsing happens only later, in
            // linkedThisItem, for the cells that pass.
            ssGearCellsWithDRATAREXValuesFn = excelCellsWithFunction(bk, (r) => hasDRATAREXValuesFormula(r));

            if (ssGearCellsWithDRATAREXValuesFn.Any())
            {
                foreach (var item in ssGearCellsWithDRATAREXValuesFn.ToList())
                {
                    // A null result leaves out cells whose formula has no single, parsable
                    // DRATAREXValues call. The method still returns true, because at least one
                    // candidate cell was found.
                    var dbcell = linkedThisItem(item, project);
                    if (dbcell != null) linkedCells.Add(dbcell);
                }

                return true;
            }

            return false;
        }

        /// <summary>
        /// Builds a link for one cell. It returns null when the formula is empty, when it holds no
        /// single DRATAREXValues call, or when a multi-cell array cannot be collapsed. The array is
        /// collapsed before the link is made, so the link always refers to a cell that holds an
        /// ordinary formula.
        /// </summary>
        static DRATAREXValueLink linkedThisItem(SpreadsheetGear.IRange cell, IProject project)
        {
            if (string.IsNullOrEmpty(cell.Formula)) return null;

            ParseTreeNode node = findDRATAREXValuesUDF(cell.Formula);

            if (node == null) return null;

            if (cell.HasArray) if (tryRemoveArray(cell) == false) return null;

            return new DRATAREXValueLink(project, node, cell);
        }

        /// <summary>
        /// Does the same replacement in one pass on an Excel workbook opened through NetOffice.
        /// project may be null. Hidden names are always skipped, because false is passed for
        /// linkToHidden. The method returns true whether or not any cell changed.
        /// </summary>
        public static bool ProcessCellsWithDRATAREXValues(NetOffice.ExcelApi.Workbook bk, IProject project)
        {
            // The matching cells are copied into a list before any formula is rewritten, so the
            // rewrites cannot change which cells are visited.
            List<NetOffice.ExcelApi.Range> excelCellsWithDRATAREXValuesFn = excelCellsWithDRATAREXValues(bk).ToList();

            if (excelCellsWithDRATAREXValuesFn.Any())
            {
                foreach (NetOffice.ExcelApi.Range item in excelCellsWithDRATAREXValuesFn)
                {
                    replaceDRATAREXValuesWithNamedRange(item, false, project);
                }
            }

            return true;
        }

        /// <summary>
        /// The cell is left as it is when there is no single DRATAREXValues call, when the workbook
        /// has no name equal to NamedRangeEquiv, or when that name is hidden and linkToHidden is
        /// false. Otherwise the whole formula becomes a reference to the name. For example,
        /// NamedRangeEquiv "Revenue" gives "=Revenue".
        /// </summary>
        static void replaceDRATAREXValuesWithNamedRange(NetOffice.ExcelApi.Range cell, bool linkToHidden, IProject project)
        {

            string formula = cell.Formula as string;

            if (string.IsNullOrEmpty(formula)) return;

            ParseTreeNode node = findDRATAREXValuesUDF(formula);

            if (node == null) return;



            DRATAREXValueLink dbCell;

            // Without a project, the link is built from the parse node and the cell only.
            if (project == null)
            {
                dbCell = new DRATAREXValueLink(node, cell);
            }
            else
            {
                dbCell = new DRATAREXValueLink(project, node, cell);
            }

            NetOffice.ExcelApi.Name foundName = cell.Worksheet.Parent.tryGetName(dbCell.NamedRangeEquiv);

            if (foundName == null) return;

            // Can't delete Defined Names so they're just hidden instead
            // so need to check whether DRATAREX should link to hidden names too
            if (!linkToHidden && !foundName.Visible) return;

            // If the names don't exist then excel replaces this 
            // with a #NAME? error
            cell.SetFormula2("=" + dbCell.NamedRangeEquiv);
        }

        /// <summary>
        /// Turns a multi-cell array formula back into an ordinary formula on this cell alone. The
        /// formula text is read in R1C1 form, the whole array is cleared, and the text is written
        /// back to this cell. R1C1 form keeps relative references pointing at the same cells. On
        /// any exception the problem goes to telemetry and false is returned, and linkedThisItem
        /// then drops the cell.
        /// </summary>
        static bool tryRemoveArray(SpreadsheetGear.IRange cell)
        {
            if (cell.HasArray == false) return true;

            // This is the 2 cell array.
            try
            {
                SpreadsheetGear.IRange rng = cell.CurrentArray;

                // If single cell leave alone.
                if (rng.CellCount <= 1) return true;

                // Get the formula array string.
                string f = cell.FormulaR1C1;

                // Remove the 2 cell array.
                rng.Clear();

                // Now reinstate the formula on the single cell.
                cell.FormulaR1C1 = f;
                return true;
            }
            catch (Exception ex)
            {
                Telemetry.SubmitIssue("Problem removing the array for cell " + cell.GetAddress(false, false, ReferenceStyle.R1C1, true, null), null);
                Telemetry.SubmitException(ex, null);
                return false;
            }

        }

        /// <summary>
        /// Returns one entry per linked cell, in the order of linkedCells. When several cells name
        /// the same line item, that item appears more than once.
        /// </summary>
        public IEnumerable<IEquationNode> NodesThatNeedNames(IProject proj)
        {
            List<IEquationNode> nodes = new List<IEquationNode>();

            foreach (DRATAREXValueLink item in linkedCells)
            {
                nodes.Add(proj.FindEqnNodeByName(item.LineItemName, false));
            }

            return nodes;
        }

        public static IEnumerable<NetOffice.ExcelApi.Range> excelCellsWithDRATAREXValues(NetOffice.ExcelApi.Workbook bk)
        {
            return excelCellsWithFunction(bk, r => hasDRATAREXValuesFormula(r));
        }

        /// <summary>
        /// A case-sensitive substring test. Text such as "DRATAREXValues(" inside a string literal
        /// also passes, but findUDF later finds no call in such a formula, so the cell is skipped.
        /// </summary>
        static bool hasDRATAREXValuesFormula(NetOffice.ExcelApi.Range pRange)
        {
            if (pRange.Formula == null) return false;
            return pRange.Formula.ToString().Contains("DRATAREXValues(");
        }

        static bool hasDRATAREXValuesFormula(SpreadsheetGear.IRange pRange)
        {
            if (pRange.Formula == null) return false;
            return pRange.Formula.Contains("DRATAREXValues(");
        }

        /// <summary>
        /// Entries that do not cast to a worksheet become null and add no cells.
        /// </summary>
        static IEnumerable<NetOffice.ExcelApi.Range> excelCellsWithFunction(NetOffice.ExcelApi.Workbook bk, Func<NetOffice.ExcelApi.Range, bool> condition)
        {
            List<NetOffice.ExcelApi.Range> cells = new List<NetOffice.ExcelApi.Range>();

            foreach (object sheet in bk.Worksheets)
            {
                cells.AddRange(excelCellsWithFunction(sheet as Sheet, condition));
            }

            return cells;
        }

        static IEnumerable<NetOffice.ExcelApi.Range> excelCellsWithFunction(NetOffice.ExcelApi.Worksheet worksheet, Func<NetOffice.ExcelApi.Range, bool> condition)
        {
            if (worksheet == null)
            {
                return new List<NetOffice.ExcelApi.Range>();
            }

            // Only cells that hold formulas are tested against the condition.
            return ExcelManager.ExcelTrier.GetCellsMatchingCondition(ExcelManager.ExcelTrier.GetFormulaCellsOnSheet(worksheet), condition);
        }

        static IEnumerable<SpreadsheetGear.IRange> excelCellsWithFunction(SpreadsheetGear.IWorkbook bk, Func<SpreadsheetGear.IRange, bool> condition)
        {
            List<SpreadsheetGear.IRange> cells = new List<SpreadsheetGear.IRange>();

            foreach (object sheet in (IEnumerable)bk.Worksheets)
            {
                cells.AddRange(excelCellsWithFunction(sheet as SpreadsheetGear.IWorksheet, condition));
            }

            return cells;
        }

        /// <summary>
        /// Tests every cell of the used range, row by row, with indices relative to that range. For
        /// example, if the used range is B2:C3, rg[0, 0] is B2 and rg[1, 1] is C3. Empty cells are
        /// tested too, and they fail the DRATAREXValues check.
        /// </summary>
        static IEnumerable<SpreadsheetGear.IRange> excelCellsWithFunction(SpreadsheetGear.IWorksheet worksheet, Func<SpreadsheetGear.IRange, bool> condition)
        {
            if (worksheet == null)
            {
                return new List<SpreadsheetGear.IRange>();
            }

            List<SpreadsheetGear.IRange> usedCells = new List<SpreadsheetGear.IRange>();

            SpreadsheetGear.IRange rg = worksheet.UsedRange;

            for (int iRow = 0; iRow < rg.RowCount; iRow++)
            {
                for (int jCol = 0; jCol < rg.ColumnCount; ++jCol)
                {
                    if (condition(rg[iRow, jCol]))
                    {
                        usedCells.Add(rg[iRow, jCol]);
                    }
                }
            }

            return usedCells;
        }

        /// <summary>
        /// The second pass. The named-range option is read once for the whole loop. A link with no
        /// matching variable is reported through the callback only when it has a line item name.
        /// Links with an empty name are skipped without a message.
        /// </summary>
        public void ProcessDBCells(SourceModelVariables vars)
        {
            bool useNamedRange = ModelMakerOptions.DRATAREXValuesToNamedRange;

            if (linkedCells == null) return;

            foreach (DRATAREXValueLink dbCell in linkedCells)
            {
                ISourceModelVariable var = varForItem(dbCell, vars);
                if (var == null)
                {
                    if (!string.IsNullOrEmpty(dbCell.LineItemName)) cantFindInModelMessage(dbCell.LineItemName);
                    continue;
                }

                SheetAndRange r = processDBCell(dbCell, var, useNamedRange);

                if (r != null) cellsToRemoveATFrom.Add(r);
            }
        }

        /// <summary>
        /// Matches names without regard to case, using the current culture's comparer, and takes
        /// the first match in vars.Values order. For example, "revenue" matches a variable named
        /// "Revenue".
        /// </summary>
        ISourceModelVariable varForItem(DRATAREXValueLink item, SourceModelVariables vars)
        {
            CaseInsensitiveComparer c = new CaseInsensitiveComparer();
            return vars.Values.Where(x => c.Compare(x.Name, item.LineItemName) == 0).FirstOrDefault();
        }

        /// <summary>
        /// The third pass. It must run after ProcessDBCells, on the Excel copy of the workbook that
        /// was processed. A sheet that cannot be read is reported to telemetry, and its cell is
        /// skipped.
        /// </summary>
        public void RemoveAtFromFormulas(NetOffice.ExcelApi.Workbook book)
        {
            if (cellsToRemoveATFrom == null) return;

            Sheets sheets = book.tryGetworksheets();
            if (sheets == null)
            {
                Telemetry.SubmitIssue("Problem getting worksheets", null);
                return;
            }

            foreach (SheetAndRange s in cellsToRemoveATFrom)
            {
                string sheetName = s.SheetName;
                try
                {
                    NetOffice.ExcelApi.Worksheet sheet = sheets[s.SheetName] as NetOffice.ExcelApi.Worksheet;

                    if (sheet != null) RemoveAtFromFormulas(sheet.Range(s.Range));
                }
                catch (NetOffice.Exceptions.PropertyGetCOMException)
                {
                    Telemetry.SubmitIssue("Could not access sheet " + sheetName, null);
                }
            }
        }

        void RemoveAtFromFormulas(Range range)
        {
            if (range == null) return;

            string rangeFormula = (string)range.FormulaArray;

            // If the named range formula begins with an @ then remove it.
            if (rangeFormula.StartsWith("=@"))
            {
                // Set the formula and remove the @ symbol.
                range.SetFormula2("= " + rangeFormula.Substring(2));
            }
        }

        /// <summary>
        /// ArrayElements selects which element's named range is used. A SpreadsheetGear cell gets
        /// either the name or a workbook-level address of the name's range, and its sheet and
        /// address are returned for the later "@" pass. A NetOffice cell always gets the name
        /// through SetFormula2, and null is returned because no later pass is needed.
        /// </summary>
        static SheetAndRange processDBCell(DRATAREXValueLink dbCell, ISourceModelVariable var, bool useNamedRange)
        {
            if (var == null) return null;

            IName n = var.GetAssociatedNamedRange(dbCell.ArrayElements);

            SpreadsheetGear.IRange spreadsheetgearCell = dbCell.Cell as SpreadsheetGear.IRange;

            if (spreadsheetgearCell != null)
            {
                if (useNamedRange)
                    spreadsheetgearCell.SetFormula("= " + n.Name);
                else
                    spreadsheetgearCell.SetFormula("= " + ExcelLocationHelper.WorkbookLevelAddress(n.RefersToRange, spreadsheetgearCell));

                return new SheetAndRange(spreadsheetgearCell.Worksheet.Name, spreadsheetgearCell.Address);
            }

            (dbCell.Cell as NetOffice.ExcelApi.Range).SetFormula2("= " + n.Name);

            return null;

        }

        /// <summary>
        /// Passes the time periods to each variable in turn.
        /// </summary>
        public void ExtendVisibleNamedRanges(SourceModelVariables functionTree, Dictionary<TimeAxis, TimePeriod> timePeriods)
        {
            foreach (var node in functionTree)
            {
                node.Value.ExtendVisibleNamedRanges(timePeriods);
            }
        }

        /// <summary>
        /// Asks for a save path, writes a copy of the workbook and opens it. In the copy it turns
        /// cross-sheet formulas on the kept sheets into text, deletes every sheet that was not
        /// selected, removes names that now contain #REF!, and saves. An empty path ends the method
        /// before anything changes. This also happens when GetDashboardSaveName does not handle the
        /// workbook's file format.
        /// </summary>
        public static void DoDashboardSave(NetOffice.ExcelApi.Workbook activeWorkbook, Sheets selectedSheets)
        {
            var app = activeWorkbook.Application;

            //Store the name of all sheets selected so we know what to remove after dashboard save
            List<string> sheetNames = new List<string>();
            foreach (object asSheet in selectedSheets)
            {
                if (asSheet is NetOffice.ExcelApi.Worksheet)
                {
                    var asWSheet = asSheet as NetOffice.ExcelApi.Worksheet;
                    if (asWSheet != null)
                    {
                        sheetNames.Add(asWSheet.Name);
                    }
                }
                else if (asSheet is NetOffice.ExcelApi.Chart)
                {
                    var asWChart = asSheet as NetOffice.ExcelApi.Chart;
                    if (asWChart != null)
                    {
                        sheetNames.Add(asWChart.Name);
                    }
                }
            }

            //Get the filepath
            var savePath = DashboardLoadSave.GetDashboardSaveName(activeWorkbook.FileFormat);
            if (string.IsNullOrEmpty(savePath)) return;

            //Turn off screen updating, displayalerts and calculation
            bool bDisplayAlerts = app.tryGetDisplayAlerts(false) ?? true;
            // Each setting is read before any change so that finally can restore it. When a read
            // yields null, the fallback is alerts on, screen updating on and automatic
            // calculation.
            bool bUpdate = app.tryGetUpdating(false) ?? true;
            XlCalculation calculation = app.tryGetCalculation(false) ?? XlCalculation.xlCalculationAutomatic;

            Workbook newBook = null;
            try
            {
                // With alerts off, Excel does not ask for confirmation while sheets are deleted or
                // the copy is saved. Manual calculation stops recalculation during the many
                // formula edits.
                app.trySetDisplayAlerts(false, false);
                app.TrySetUpdating(false);
                app.trySetCalculation(XlCalculation.xlCalculationManual);

                //Save a copy at filepath as is so all relevant properties carry over
                //e.g. file format
                activeWorkbook.SaveCopyAs(savePath);

                //Open the new copy
                string pwFound = (string)activeWorkbook.Password;
                // A protected workbook's copy keeps the same password, so the password is passed
                // when the copy is opened.
                if (activeWorkbook.HasPassword)
                {
                    newBook = app.Workbooks.Open(savePath, false, false, activeWorkbook.FileFormat, pwFound);
                }
                else
                {
                    newBook = app.Workbooks.Open(savePath);
                }


                //Loop through new copy and update named ranges
                foreach (object asSheet in newBook.Worksheets)
                {
                    // Chart sheets fail this cast and are skipped, because they hold no cell
                    // formulas.
                    var asWSheet = asSheet as NetOffice.ExcelApi.Worksheet;
                    if (asWSheet != null)
                    {
                        //Only update if it's in the sheetnames list
                        if (sheetNames.Contains(asWSheet.Name))
                        {
                            // Getting rid of foundRange.RefersToRange as workaround for #9874
                            // replaced with find instead
                            addDRATAREXApostrophe(asWSheet);
                        }
                    }
                }

                //Loop through fresh copy and delete sheets
                //Reverse order to hack round #9597
                for (int sheetIndex = newBook.Sheets.Count; sheetIndex >= 1; sheetIndex--)
                {
                    // Indices run from the last sheet to the first. Deleting a sheet shifts only
                    // the sheets after it, so the indices still to be visited stay valid.
                    var asSheet = newBook.Sheets[sheetIndex];
                    if (asSheet is NetOffice.ExcelApi.Worksheet)
                    {
                        var asWSheet = asSheet as NetOffice.ExcelApi.Worksheet;
                        if (!sheetNames.Contains(asWSheet.Name))
                        {
                            asWSheet.TryDeleteSheet(true);
                        }
                    }
                    else if (asSheet is NetOffice.ExcelApi.Chart)
                    {
                        var asWChart = asSheet as NetOffice.ExcelApi.Chart;
                        if (!sheetNames.Contains(asWChart.Name))
                        {
                            asWChart.TryDeleteSheet(true);
                        }
                    }
                }

                // Deleting sheets leaves names that refer to them showing #REF!. Those names are
                // removed before the save.
                scrubNamesWithErrors(newBook);

                newBook.Save();
                newBook.Close();
            }
            catch
            {
                // The copy is closed unsaved, so the file is not held open.
                newBook?.Close(false);
                // The original exception is rethrown after the copy is closed.
                throw;
            }
            finally
            {
                // Runs after both success and failure, so Excel's settings return to what they
                // were before the save.
                app.trySetDisplayAlerts(bDisplayAlerts, false);
                app.TrySetUpdating(bUpdate);
                app.trySetCalculation(calculation);
            }
        }

        /// <summary>
        /// Any formula containing "!" (a sheet-qualified reference, or a "!" inside a string
        /// literal) is turned into text by a leading apostrophe. For example, "=Inputs!B4" becomes
        /// the text "DRATAREX =Inputs!B4". This must happen before the unselected sheets are
        /// deleted, so the references are kept as text instead of turning into #REF!.
        /// </summary>
        static void addDRATAREXApostrophe(NetOffice.ExcelApi.Worksheet asWSheet)
        {
            //If we find any formulae referring to anything on 
            //the unsaved sheets then reinstate their dependence
            //by prepending them all with '

            
            Range cellsFormula = ExcelTrier.GetFormulaCellsOnSheet(asWSheet);

            if (cellsFormula == null) return;

            foreach (Range r in cellsFormula)
            {
                if (r.Formula.ToString().Contains("!"))
                {
                    r.Formula = "'DRATAREX " + r.Formula.ToString();
                }
            }
        }

        static void scrubNamesWithErrors(NetOffice.ExcelApi.Workbook newBook)
        {
            Names badNames = newBook.Names;
            // The matching names are copied into a list before any is deleted, so the Names
            // collection is not changed while it is being enumerated.
            foreach (NetOffice.ExcelApi.Name name in badNames.Where((x) => x.RefersTo.ToString().Contains("#REF!")).ToList()) name.Delete();
        }

        /// <summary>
        /// Adds a sheet called "Named ranges" with headers in row 0 and name rows from row 1.
        /// Variables are made distinct by exact name, keeping the first. Report lines are included
        /// only when they are on the primary time axis. startRow moves down by the number of rows
        /// each variable writes.
        /// </summary>
        public static IWorksheet InsertNamedRangeTable(SourceModelVariables functionTree, IWorkbookExtended workbook)
        {
            IWorksheet namesTableSheet = workbook.Worksheets.Add();
            namesTableSheet.Name = "Named ranges";

            int startRow = insertTableHeaders(namesTableSheet);

            foreach (ISourceModelVariable x in functionTree.Values.Distinct(new CompareSourceVariablesByName()))
            {
                if (x.IsReportLine == false || (x.IsReportLine == true && x.OnPrimaryTimeAxis)) startRow += insertNamedRangeDetails(namesTableSheet, x, startRow, true);
            }

            // Autofilter across available space
            namesTableSheet.Cells[0, 0].CurrentRegion.AutoFilter();
            // Fits the width of the five table columns, A to E.
            namesTableSheet.Cells["A1:E1"].EntireColumn.AutoFit();

            return namesTableSheet;
        }

        /// <summary>
        /// Compares names exactly, with case, and treats a null variable or null name as an empty
        /// name. So "Revenue" and "revenue" give two table rows here, even though varForItem would
        /// treat them as one name.
        /// </summary>
        class CompareSourceVariablesByName : IEqualityComparer<ISourceModelVariable>
        {
            public bool Equals(ISourceModelVariable x, ISourceModelVariable y)
            {
                string xName = x?.Name; if (xName == null) xName = string.Empty;
                string yName = y?.Name; if (yName == null) yName = string.Empty;

                return xName == yName;
            }

            public int GetHashCode(ISourceModelVariable obj)
            {
                string xName = obj?.Name; if (xName == null) xName = string.Empty;
                return xName.GetHashCode();
            }
        }

        /// <summary>
        /// Returns 1, the index of the first data row below the headers.
        /// </summary>
        static int insertTableHeaders(IWorksheet namesTableSheet)
        {
            namesTableSheet.Cells[0, 0].Formula = "Line item";
            namesTableSheet.Cells[0, 1].Formula = "Array elements";
            namesTableSheet.Cells[0, 2].Formula = "Named range name";
            namesTableSheet.Cells[0, 3].Formula = "Link";
            namesTableSheet.Cells[0, 4].Formula = "Units";
            return 1;
        }

        /// <summary>
        /// Returns the number of rows written. Each element combination starts at the next free
        /// row. For example, three combinations of an ordinary variable starting at row 5 fill rows
        /// 5, 6 and 7 and return 3. A corkscrew writes two rows per combination.
        /// </summary>
        static int insertNamedRangeDetails(IWorksheet namesTableSheet, ISourceModelVariable x, int row, bool visibleOnly)
        {
            if (x.HasDimensions)
            {
                int rows = 0;

                foreach (MMElements e in x.ElementCombinations())
                {
                    rows += insertNamedRangeDetails(namesTableSheet, x, row + rows, e, visibleOnly);
                }
                return rows;
            }

            else
            {
                return insertNamedRangeDetails(namesTableSheet, x, row, null, visibleOnly);
            }
        }

        //Is it a corkscrew?
        private static int insertNamedRangeDetails(IWorksheet namesTableSheet, ISourceModelVariable x, int row, MMElements elems, bool visibleOnly)
        {
            // A balance counts as a corkscrew unless it is flagged as a balance but not a
            // corkscrew.
            if (x.IsBalance && !x.IsBalanceButNotCorkscrew)
            {
                return insertNamedRangeDetailsForCorkscrew(namesTableSheet, x, row, elems, visibleOnly);
            }
            else
            {
                return insertNamedRangeDetailsForNonCorkscrew(namesTableSheet, x, row, elems, visibleOnly);
            }
        }

        /// <summary>
        /// Writes the row for the closing-balance name, then the ordinary name's row just below it,
        /// and returns 1 plus the rows that call writes. If the closing name is missing, or hidden
        /// while visibleOnly is set, it returns 0 and the ordinary row is not written either.
        /// </summary>
        static int insertNamedRangeDetailsForCorkscrew(IWorksheet namesTableSheet, ISourceModelVariable x, int row, MMElements elems, bool visibleOnly)
        {
            IName n = x.GetAssociatedNamedRangeClosing(elems);
            if (n == null || (visibleOnly && !n.Visible)) return 0;

            namesTableSheet.Cells[row, 0].Formula = x.Name;

            if (elems != null) namesTableSheet.Cells[row, 1].Formula = elems.ToString();

            namesTableSheet.Cells[row, 2].Formula = n.Name;

            SpreadsheetGear.IRange r = n.RefersToRange;
            if (r != null)
            {
                SpreadsheetGear.IRange cell = namesTableSheet.Cells[row, 3];
                cell.Formula = "= " + ExcelLocationHelper.WorkbookLevelAddress(r.Cells[0, 0], cell);
            }

            namesTableSheet.Cells[row, 4].Formula = x.UnitsSource;

            return 1 + insertNamedRangeDetailsForNonCorkscrew(namesTableSheet, x, row + 1, elems, visibleOnly);
        }

        /// <summary>
        /// Writes one row: line item, element combination (when there is one), name, link and
        /// units. It returns 0 without writing when the name is missing, or when it is hidden while
        /// visibleOnly is set.
        /// </summary>
        static int insertNamedRangeDetailsForNonCorkscrew(IWorksheet namesTableSheet, ISourceModelVariable x, int row, MMElements elems, bool visibleOnly)
        {
            IName n = x.GetAssociatedNamedRange(elems);
            if (n == null || (visibleOnly && n.Visible == false)) return 0;

            namesTableSheet.Cells[row, 0].Formula = x.Name;

            if (elems != null) namesTableSheet.Cells[row, 1].Formula = elems.ToString();

            namesTableSheet.Cells[row, 2].Formula = n.Name;

            SpreadsheetGear.IRange r = n.RefersToRange;
            if (r != null)
            {
                SpreadsheetGear.IRange cell = namesTableSheet.Cells[row, 3];
                // The link points at the top-left cell of the named range only, so a multi-cell
                // name still gives a single-cell reference.
                cell.Formula = "= " + ExcelLocationHelper.WorkbookLevelAddress(r.Cells[0, 0], cell);
            }

            namesTableSheet.Cells[row, 4].Formula = x.UnitsSource;

            return 1;
        }
    }

    /// <summary>
    /// File dialogs for dashboard files. Both methods return an empty string when the user cancels.
    /// </summary>
    public class DashboardLoadSave
    {
        /// <summary>
        /// The "?" wildcard stands for one character, so the first entry targets four-letter
        /// extensions such as xlsx and xlsm.
        /// </summary>
        const string dashboardFilter = "Excel files (*.xls?)|*.xls?|All files (*.*)|*.*";

        public static string GetDashboardComponent()
        {
            var ofd = new OpenFileDialog();
            ofd.Title = "Select the dashboard you want to bring into the model";
            ofd.Filter = dashboardFilter;
            ofd.Multiselect = false;
            ofd.CheckFileExists = true;

            bool? res = ofd.ShowDialog();

            if (res == true)
            {
                return ofd.FileName;
            }

            return "";
        }

        /// <summary>
        /// Maps the workbook's format to a filter with a single extension, so the chosen path
        /// matches what SaveCopyAs writes. xlExcel12 is the binary format, hence xlsb. Any other
        /// format returns an empty string without showing a dialog.
        /// </summary>
        public static string GetDashboardSaveName(XlFileFormat fileFormat)
        {
            string filter;
            switch (fileFormat)
            {
                case XlFileFormat.xlExcel9795:
                case XlFileFormat.xlExcel8:
                    filter = "Excel files (*.xls)|*.xls";
                    break;
                case XlFileFormat.xlOpenXMLWorkbook:
                    filter = "Excel files (*.xlsx)|*.xlsx";
                    break;
                case XlFileFormat.xlOpenXMLWorkbookMacroEnabled:
                    filter = "Excel files (*.xlsm)|*.xlsm";
                    break;
                case XlFileFormat.xlExcel12:
                    filter = "Excel files (*.xlsb)|*.xlsb";
                    break;
                default:
                    // Unhandled file format
                    return "";
            }

            var sfd = new SaveFileDialog();
            sfd.Title = "Select where to save the dashboard file";
            sfd.Filter = filter;
            // Adds the filter's extension when the user types a file name without one.
            sfd.AddExtension = true;

            bool? res = sfd.ShowDialog();

            if (res == true)
            {
                return sfd.FileName;
            }

            return "";
        }
    }
}
