Imports System.IO
Imports System.Threading
Imports ClosedXML.Excel
Imports ModelMaker
Imports NetOffice.ExcelApi

''' <summary>Import selected sheets, Check sheets and Table link, clicked as a user clicks them.</summary>
<Collection("Addin")>
Public Class SheetCommandsTests
    Private ReadOnly started As StartedAddin

    ''' <summary>
    ''' Closing every open workbook without saving gives each test an empty Excel; ToList takes a
    ''' copy so closing does not change the collection being walked.
    ''' </summary>
    Public Sub New(started As StartedAddin)
        Me.started = started
        For Each open In started.Excel.Workbooks.ToList()
            open.Close(False)
        Next
    End Sub

    ''' <summary>
    ''' The ribbon button is found by caption and clicked on Excel's UI thread; First throws if no
    ''' button has that caption.
    ''' </summary>
    Private Sub Click(caption As String)
        started.OnUI(Sub() started.Addin.RibbonButtons.First(Function(b) b.Caption = caption).Click())
    End Sub

    ''' <summary>Answers the next input boxes as a user would: types the answer and presses OK, or Cancel for "".</summary>
    Private Sub Answer(ParamArray answers As String())
        ' The forms are looked at on Excel's thread alone; a box is answered once its text box has the focus.
        Dim t As New Thread(Sub()
                                ' Answers are given strictly in order, one box at a time.
                                For Each reply In answers
                                    Dim box As Form = Nothing
                                    ' The check polls for up to 30 seconds for the last visible
                                    ' modal form whose text box has the focus.
                                    SpinWait.SpinUntil(Function()
                                                           started.OnUI(Sub() box = System.Windows.Forms.Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Visible AndAlso f.Modal AndAlso f.Controls.OfType(Of TextBox).Any(Function(b) b.Focused)))
                                                           Return box IsNot Nothing
                                                       End Function, 30000)
                                    ' If no box appears in time, this and every later answer are
                                    ' dropped without an error.
                                    If box Is Nothing Then Return
                                    started.OnUI(Sub()
                                                     box.Controls.OfType(Of TextBox).First().Text = reply
                                                     ' An empty reply presses Cancel instead of OK,
                                                     ' whatever text was typed.
                                                     box.Controls.OfType(Of Button).First(Function(b) b.Text = If(reply = "", "Cancel", "OK")).PerformClick()
                                                 End Sub)
                                    Dim gone = False
                                    ' Waiting up to 10 seconds for the box to close keeps the next
                                    ' answer from going to the same box.
                                    SpinWait.SpinUntil(Function()
                                                           started.OnUI(Sub() gone = box.IsDisposed OrElse Not box.Visible)
                                                           Return gone
                                                       End Function, 10000)
                                Next
                            End Sub) With {.IsBackground = True}
        ' Answer returns at once, so callers start it before Click, which blocks until the command
        ' finishes and its boxes are closed.
        t.Start()
    End Sub

    ''' <summary>A workbook with one sheet per argument: comma-separated labels down column A, numbers in B (none beside an empty label).</summary>
    Private Function OpenBook(ParamArray sheets As String()) As Workbook
        ' A new Guid in the name keeps each book from colliding with an earlier one in the temp
        ' folder.
        Dim file = Path.Combine(Path.GetTempPath(), "calmeto-" & Guid.NewGuid().ToString("N") & ".xlsx")
        Using wb As New XLWorkbook()
            For i = 0 To sheets.Length - 1
                Dim labels = sheets(i).Split(","c)
                Dim ws = wb.AddWorksheet("Sheet" & (i + 1))
                For r = 0 To labels.Length - 1
                    ' An empty label leaves its whole row blank, so ",,,Revenue" puts Revenue in
                    ' row 4 with 30 in B.
                    If labels(r) = "" Then Continue For
                    ws.Cell(r + 1, 1).Value = labels(r)
                    ' Row r+1 gets r*10: in "Sheet one,Revenue,Costs", Costs lands in A3 beside
                    ' 20.
                    ws.Cell(r + 1, 2).Value = r * 10
                Next
            Next
            wb.SaveAs(file)
        End Using
        Dim book = started.Excel.Workbooks.Open(file)
        For i = 1 To sheets.Length
            ' Select(True) on the first sheet replaces the selection and Select(False) on the
            ' others adds to it, so every sheet ends up selected together.
            CType(book.Worksheets(i), Worksheet).Select(i = 1)
        Next
        Return book
    End Function

    Private Shared Function ColumnA(sheet As Worksheet, rows As Integer) As String
        ' The displayed text of A1 to A<rows> is joined with "|", so a blank cell gives an empty
        ' part, as in "Sheet one|Costs|Revenue POS|Revenue|".
        Return String.Join("|", Enumerable.Range(1, rows).Select(Function(r) sheet.Range("A" & r).Text.ToString()))
    End Function

    <Theory>
    <InlineData("Sheet one,Revenue,Costs,Revenue POS,Profit", "Sheet two,Revenue,Tax", "a", "Label|Revenue||Label with POS mismatch|Revenue POS")>
    <InlineData("Sheet one,Costs,Revenue POS,Revenue", "Sheet two,Tax", "A", "Sheet one|Costs|Revenue POS|Revenue|")>
    <InlineData("Sheet one,Revenue,Costs,Revenue POS,Profit", "Sheet two,Revenue,Tax", "", "Sheet one|Revenue|Costs|Revenue POS|Profit")>
    <InlineData(",,,Revenue,Costs,Revenue", "Sheet two", "A", "Label|Revenue||Label with POS mismatch|")>
    Public Sub CheckSheets_ReopensTheBookWithItsIssuesInFront(sheet1 As String, sheet2 As String, column As String, firstSheet As String)
        ' The column letter is queued before the click; "" cancels the box and the book is
        ' expected to stay as it was written.
        Dim file = OpenBook(sheet1, sheet2).FullName
        Answer(column)
        Click("Check sheets")
        Dim book = started.Excel.ActiveWorkbook
        Assert.Equal(file, book.FullName)
        Dim front = CType(book.Worksheets(1), Worksheet)
        Assert.Equal(firstSheet, ColumnA(front, 5))
        ' A front sheet that starts with "Label" is one that was added, making three sheets;
        ' otherwise the book keeps its two.
        Assert.Equal(If(firstSheet.StartsWith("Label"), 3, 2), book.Worksheets.Count)
        If firstSheet.EndsWith("POS") Then
            ' In the first row, Revenue sits at A2 on both sheets and Revenue POS at A4 on Sheet1,
            ' which these link formulas and the mismatch text must point to.
            Assert.Contains("#'Sheet1'!A2", front.Range("B2").Formula.ToString())
            Assert.Contains("#'Sheet2'!A2", front.Range("C2").Formula.ToString())
            Assert.Contains("'Sheet1'!A4", front.Range("B5").Text.ToString())
        End If
    End Sub

    <Fact>
    Public Sub ImportSelectedSheets_PutsTheLabelsIntoTheModelAndMarksRepeats()
        ' A model window that an earlier test closed is replaced, as a user would open a new one.
        If AppContainer.ActiveContainer IsNot Nothing AndAlso Not AppContainer.ActiveContainer.IsRunning Then
            ' A new model window is created and run, and the test waits up to 60 seconds for it to
            ' be running.
            Dim window = AppContainerManager.CreateAppContainer(started.Excel)
            AppContainerManager.TryRunAppContainer(window)
            SpinWait.SpinUntil(Function() window.IsRunning, 60000)
        End If
        Dim alerts As New StringWriter()
        Dim keep = Console.Error
        ' Alerts written to Console.Error are captured here; Finally restores the stream even if
        ' an import throws, so later tests still write to it.
        Console.SetError(alerts)
        Try
            Dim file = OpenBook("Sheet one,Revenue,Costs", "Sheet two,Revenue,Tax").FullName
            ' The user's own note on a repeated label, and a macro-enabled book of the same name beside it.
            CType(started.Excel.ActiveWorkbook.Worksheets(1), Worksheet).Range("A2").AddComment("my note")
            ' The .xlsm beside the book must come through both imports with the same text, which
            ' the later check reads back.
            IO.File.WriteAllText(Path.ChangeExtension(file, ".xlsm"), "my macros")
            Click("Import selected sheets")
            ' Again, now that each repeated label carries a comment, both sheets selected anew.
            For i = 1 To 2
                CType(started.Excel.ActiveWorkbook.Worksheets(i), Worksheet).Select(i = 1)
            Next
            Click("Import selected sheets")
        Finally
            Console.SetError(keep)
        End Try
        Assert.Contains("Finished importing the selected sheet(s)", alerts.ToString())
        Dim book = started.Excel.ActiveWorkbook
        Assert.Equal("my macros", IO.File.ReadAllText(Path.ChangeExtension(book.FullName, ".xlsm")))
        Dim model = AppContainer.ActiveContainer
        Dim names As String() = Nothing
        ' The model's project is searched on its own thread through Invoke; names keeps only the
        ' labels that were found, in the given order.
        model.Invoke(Sub() names = {"Revenue", "Costs", "Tax"}.Where(Function(n) model.MainScreen.Project.FindEqnNodeByName(n, False) IsNot Nothing).ToArray())
        Assert.Equal({"Revenue", "Costs", "Tax"}, names)
        For Each sheet In {"Sheet1", "Sheet2"}
            ' Single requires exactly one comment per sheet: Sheet1 keeps the user's note, and
            ' Sheet2 gets the repeat note listing both places.
            Dim note = CType(book.Worksheets(sheet), Worksheet).Comments.Single()
            Assert.Equal("$A$2", note.Parent.Address())
            Assert.Equal(If(sheet = "Sheet1", "my note", "Revenue is repeated at: Sheet1!A2" & Environment.NewLine & "Sheet2!A2" & Environment.NewLine), note.Text())
        Next
    End Sub

    <Theory>
    <InlineData("B1", "Amount", "=Sales[[#Headers],[Product]]")>
    <InlineData("A2", "Amount", "=SUMIFS(Sales[[#All],[Amount]], Sales[[#All],[Region]],""North"")")>
    <InlineData("A3", "Product", "=Sheet1!B3")>
    <InlineData("C4", "Amount", "=Sales[[#Totals],[Amount]]")>
    <InlineData("E1", Nothing, "")>
    Public Sub TableLink_WritesTheFormulaForTheSelectedCell(cell As String, lookupOn As String, formula As String)
        Dim file = Path.Combine(Path.GetTempPath(), "calmeto-table.xlsx")
        Using wb As New XLWorkbook()
            Dim ws = wb.AddWorksheet("Sheet1")
            wb.AddWorksheet("Sheet2")
            ' The Sales table fills A1:C4: headers Region, Product and Amount in row 1, data in
            ' rows 2 and 3, totals in row 4.
            ws.Cell("A1").InsertTable({New With {.Region = "North", .Product = "Tea", .Amount = 10},
                                       New With {.Region = "South", .Product = "Coffee", .Amount = 20}}, "Sales").ShowTotalsRow = True
            wb.SaveAs(file)
        End Using
        Dim book = started.Excel.Workbooks.Open(file)
        started.Excel.Selection = CType(book.Worksheets("Sheet1"), Worksheet).Range(cell)
        ' The first answer names the column to look up on and the second the cell to write to; E1
        ' lies outside the table, so no box is expected and Sheet2!B2 stays empty.
        If lookupOn IsNot Nothing Then Answer(lookupOn, "Sheet2!B2")
        Click("Table link")
        Assert.Equal(formula, CType(book.Worksheets("Sheet2"), Worksheet).Range("B2").Formula.ToString())
    End Sub
End Class
