Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports Documentation
Imports ModelMakerEngine
Imports NetOffice.ExcelApi
Imports NetOffice.ExcelApi.Enums

Public Class DocumenterTests

    ''' <summary>
    ''' Items are added out of group order so that the sorting can be seen. The Launch serial number
    ''' is flagged as a date and expected to show as a formatted date. The Note formula is over 300
    ''' characters long to push the formula column to its width cap. The opening balance is expected
    ''' to be left out of the sheet.
    ''' </summary>
    Private Shared Function MakeModel() As Project
        Dim model As New Project With {.FilePath = "Test model"}
        Dim revenue = model.AddGroup("Revenue"), assets = model.AddGroup("Assets")
        Add(model, revenue, "Sales", "[Price] * [Volume]", "$")
        Add(model, assets, "Launch", "43831", Nothing).IsDate = True
        Add(model, revenue, "Price", "12.5", "$/unit")
        Add(model, assets, "Note", "[Price] + " & New String("x"c, 300), Nothing)
        Add(model, assets, "Opening cash", "500", "$").IsOpeningBalance = True
        Return model
    End Function

    ''' <summary>
    ''' AddNewVariable makes the item before its name, group and local formula are set. Units are
    ''' set only when given, and such rows are expected to show an empty units cell.
    ''' </summary>
    Private Shared Function Add(model As Project, group As IGroupNode, name As String, formula As String, units As String) As IEquationNode
        Dim item = model.AddNewVariable()
        item.Name = name : item.Group = group : item.EquationLocal = formula
        If units IsNot Nothing Then item.Units = New Unit(units)
        Return item
    End Function

    ''' <summary>
    ''' Reads each used row's displayed Text rather than its Value, so dates appear as formatted.
    ''' Cells are joined with "|", and an empty cell leaves an empty segment, as in
    ''' "Assets|Launch|&lt;date&gt;|".
    ''' </summary>
    Private Shared Function Rows(sheet As Worksheet) As List(Of String)
        Return sheet.UsedRange.Rows.Cast(Of Range).Select(Function(r) String.Join("|", r.Cells.Cast(Of Range).Select(Function(c) CStr(c.Text)))).ToList()
    End Function

    ''' <summary>
    ''' CallerFilePath fills in this source file's path at compile time. Templates are therefore
    ''' found three folders up from the source, not from the build output.
    ''' </summary>
    Private Shared Function Template(name As String, <CallerFilePath> Optional here As String = "") As String
        Return IO.Path.GetFullPath(IO.Path.Combine(IO.Path.GetDirectoryName(here), "..", "..", "..", "examples", "Documentation", name))
    End Function

    <Fact>
    Public Sub DocumentInXL_WritesHeadersThenSortedRowsWithCappedWidths()
        Dim xl As New Application
        xl.Workbooks.Add()
        ' The calculation mode is set to something other than automatic, so the final checks show
        ' that the export gives back the caller's own setting.
        xl.Calculation = XlCalculation.xlCalculationSemiautomatic
        Dim sheet = Documenter.DocumentInXL(xl, MakeModel(), False)
        Dim r = Rows(sheet)
        Assert.Equal("Documentation", sheet.Name)
        ' The header stays on top although "Assets" sorts before "Group"; the opening balance is left out.
        Assert.Equal("Group|Variable name|Formula/ Value|Units", r(0))
        Assert.True(CBool(sheet.Cells(1, 1).Font.Bold))
        ' Four rows follow the header: five items minus the opening balance. Assets is expected
        ' before Revenue.
        Assert.Equal({"Assets", "Assets", "Revenue", "Revenue"}, r.Skip(1).Select(Function(x) x.Split("|"c)(0)))
        Assert.Equal("Assets|Launch|" & New Date(2020, 1, 1).ToShortDateString & "|", r(1))
        Assert.Equal("Revenue|Price|12.5|$/unit", r(4))
        ' The long Note formula would make column 3 wider, so a width of exactly 100 is the cap.
        ' The name column stays below it.
        Assert.Equal(100.0, CDbl(sheet.Cells(1, 3).ColumnWidth))
        Assert.True(CDbl(sheet.Cells(1, 2).ColumnWidth) < 100)
        ' Row 5 is the last data row. Its units cell is expected to be left-aligned.
        Assert.Equal(XlHAlign.xlHAlignLeft, sheet.Cells(5, 4).HorizontalAlignment)
        Assert.Equal(XlCalculation.xlCalculationSemiautomatic, xl.Calculation)
        Assert.True(xl.ScreenUpdating)
    End Sub

    <Fact>
    Public Sub DocumentInXL_PicksAnUnusedNameAndANewBookWhenTheStructureIsProtected()
        Dim xl As New Application
        ' With no workbook open the export fails and gives Excel its settings back.
        Assert.ThrowsAny(Of Exception)(Function() Documenter.DocumentInXL(xl, MakeModel(), False))
        Assert.True(xl.ScreenUpdating AndAlso xl.Calculation = XlCalculation.xlCalculationAutomatic)
        Dim book = xl.Workbooks.Add()
        Assert.Equal("Documentation", Documenter.DocumentInXL(xl, MakeModel(), False).Name)
        ' The second export finds "Documentation" taken and adds the "_1" suffix. Both exports go
        ' into the active book.
        Assert.Equal("Documentation_1", Documenter.DocumentInXL(xl, MakeModel(), False).Name)
        Assert.Same(book, xl.ActiveWorkbook)

        ' The workbook's structure is protected, so no sheet can be added to it. The export is
        ' expected to open a new book instead. That leaves three books: the first one, the locked
        ' one and the new one.
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "calmeto-protected.xlsx")
        Using x As New ClosedXML.Excel.XLWorkbook
            x.AddWorksheet("Data")
            x.Protect()
            x.SaveAs(file)
        End Using
        Dim locked = xl.Workbooks.Open(file)
        Dim sheet = Documenter.DocumentInXL(xl, MakeModel(), False)
        Assert.NotSame(locked, sheet.Parent)
        Assert.Equal(1, locked.Worksheets.Count)
        Assert.Equal(3, xl.Workbooks.Count)
        xl.Quit()
    End Sub

    <Fact>
    Public Sub DocumentInWD_PastesTheSheetIntoALandscapeWordTableAndDeletesTheSheet()
        Dim xl As New Application
        Dim book = xl.Workbooks.Add()
        Try
            ' The temporary sheet used for the copy is deleted, leaving only the default "Sheet1".
            ' Excel's alert, event and screen settings are expected to be back on afterwards.
            Assert.True(Documenter.DocumentInWD(xl, MakeModel(), False))
            Assert.Equal({"Sheet1"}, book.Worksheets.Cast(Of Worksheet).Select(Function(s) s.Name))
            Assert.True(xl.DisplayAlerts AndAlso xl.EnableEvents AndAlso xl.ScreenUpdating)

            Dim word As New NetOffice.WordApi.Application
            Assert.True(word.Visible)
            ' The export's document is expected to be the last one in Word's Documents collection.
            Dim doc = word.Documents(word.Documents.Count)
            Assert.Equal(NetOffice.WordApi.Enums.WdOrientation.wdOrientLandscape, doc.PageSetup.Orientation)
            Assert.Equal(0, doc.Range.ParagraphFormat.SpaceAfter)
            Dim tab = doc.Tables(1)
            ' Five rows: the header plus the four documented items, the same as the sheet.
            Assert.Equal(5, tab.Rows.Count)
            Assert.Equal("Formula/ Value", tab.Cell(1, 3).Range.Text)
            Assert.Equal("[Price] * [Volume]", tab.Cell(4, 3).Range.Text)
            Assert.Equal(100, tab.PreferredWidth)
            ' Every border type of the table is checked against Word's default line style.
            For Each side In [Enum].GetValues(GetType(NetOffice.WordApi.Enums.WdBorderType)).Cast(Of NetOffice.WordApi.Enums.WdBorderType)
                Assert.Equal(word.Options.DefaultBorderLineStyle, tab.Borders(side).LineStyle)
            Next
        Finally
            ' Word is quit even when an assertion fails, so no instance is left open for later
            ' tests.
            Call New NetOffice.WordApi.Application().Quit()
        End Try
    End Sub

    <Theory>
    <InlineData("OneSlideTemplate.pptx", "PowerPoint is not responding. It might be waiting for you to click a button.")>
    <InlineData("TwoSlideTemplate.pptx", "Could not connect to PowerPoint. Please check your MS Office installation.")>
    <InlineData("Missing.pptx", "Could not connect to PowerPoint. Please check your MS Office installation.")>
    Public Sub DocumentInPowerPoint_NeedsAOneSlideTemplateAndAWindow(file As String, expected As String)
        ' A one-slide template gets as far as the not-responding message. A two-slide template or
        ' a missing file gives the could-not-connect message. The method reports these as returned
        ' strings rather than exceptions.
        Assert.Equal(expected, Documenter.DocumentInPowerPoint(MakeModel(), Template(file), New ModelMaker.DiagramValidator, False))
    End Sub

    ''' <summary>
    ''' Counts each call in calls(0). The array is shared with the caller, so the test reads the
    ''' count afterwards. The first `failures` calls throw a COMException and later calls return
    ''' `result`. For example, with failures = 2, calls 1 and 2 throw and call 3 returns.
    ''' </summary>
    Private Shared Function Failing(Of T)(failures As Integer, result As T, calls As Integer()) As Func(Of T)
        Return Function()
                   calls(0) += 1
                   If calls(0) <= failures Then Throw New COMException("busy")
                   Return result
               End Function
    End Function

    ''' <summary>
    ''' tries counts retries after the first call. (1,1): the first call throws and the retry gives
    ''' 7, so 2 calls. (2,1): both calls throw, giving Nothing after 2 calls. (0,0): the first call
    ''' succeeds, so 1 call. Nothing in the nullable expected value matches an empty result.
    ''' </summary>
    <Theory>
    <InlineData(1, 1, 7, 2)>
    <InlineData(2, 1, Nothing, 2)>
    <InlineData(0, 0, 7, 1)>
    Public Sub PPTTrier_RetriesCOMErrorsPTriesTimesThenGivesNothing(failures As Integer, tries As Integer, expected As Integer?, calls As Integer)
        Dim count(0) As Integer
        Assert.Equal(expected, PPTTrier.tryPPTFunction(Failing(failures, 7, count), tries, False))
        Assert.Equal(calls, count(0))
    End Sub

    <Fact>
    Public Sub PPTTrier_TellsDisposedFromExhaustedAndThrowsWhenAsked()
        Dim count(0) As Integer
        ' A string function that keeps failing comes back as "", while ObjectDisposedException
        ' gives Nothing. The two outcomes can therefore be told apart.
        Assert.Equal("", PPTTrier.tryPPTFunction(Failing(9, "x", count), 0, False))
        Assert.Null(PPTTrier.tryPPTFunction(Function() As String
                                                Throw New ObjectDisposedException("pres")
                                            End Function, 3, False))
        ' An action that fails with a property-get COM error reports False instead of throwing.
        Assert.False(PPTTrier.tryPPTAction(Sub() Throw New NetOffice.Exceptions.PropertyGetCOMException("busy"), 0, False))
        ' The flag is shared across tests, so it is reset in Finally. That keeps other tests from
        ' getting exceptions in place of return values.
        PPTTrier.ThrowIfCantAccessPPT = True
        Try
            Assert.Throws(Of OfficeException)(Function() PPTTrier.tryPPTFunction(Failing(9, True, count), 0, False))
        Finally
            PPTTrier.ThrowIfCantAccessPPT = False
        End Try
    End Sub

End Class
