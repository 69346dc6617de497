Imports System.IO
Imports System.Text
Imports Amy
Imports DataImportExport
Imports ExcelManager
Imports Ingestor
Imports ModelMaker
Imports ModelMakerEngine
Imports NetOffice.Exceptions
Imports NetOffice.ExcelApi
Imports NetOffice.ExcelApi.Enums
Imports OfficeApi
Imports SpreadsheetGear
Imports SpreadsheetGear.Advanced.Cells
Imports UINext
Imports UINext.Views.UserControls


Class SheetIngestor
    ''' <summary>
    ''' Round-trips the Excel workbook through a macro-enabled copy in the temp folder so SpreadsheetGear can
    ''' read it, then reopens the original in Excel. Returns Nothing when the copy cannot be opened.
    ''' </summary>
    Friend Shared Function GetExcelBookInSSGear(activeBook As Workbook) As IWorkbook
        Dim password = "" 'no password as default
        Dim needPassword = activeBook.HasPassword
        ' Read before the book is closed. The same password opens the copy and reopens the
        ' original.
        If needPassword = True Then password = activeBook.Password

        Dim mWKS As IWorkbookSet = SpreadsheetGear.Factory.GetWorkbookSet()
        If Not activeBook.ReadOnly Then
            activeBook.Save()
        End If
        'save as xlsm, load that, make any necessary calculations, delete the xlsm
        Dim mExcelApp = activeBook.Application
        ' Captured before SaveAs, which repoints the workbook at the .xlsm path.
        Dim mWBpath = activeBook.FullName
        Dim mFilePath = Path.ChangeExtension(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()), ".xlsm")
        activeBook.SaveAs(mFilePath, XlFileFormat.xlOpenXMLWorkbookMacroEnabled)
        ' After SaveAs the open Excel workbook is the copy, so this closes the copy before
        ' SpreadsheetGear opens it.
        activeBook.Close()
        Try
            'load the xlsm in formulavieweraddin IWorkbookSet object
            If needPassword Then
                Return mWKS.Workbooks.Open(mFilePath, password)
            Else
                Return mWKS.Workbooks.Open(mFilePath)
            End If
        Catch x As IOException
            Messaging.ShowAlert("Sorry there was a problem reading this file. If the problem persists, try saving the file as an XLSM file and try again.")
            Return Nothing
        Catch iox As NotSupportedException
            Messaging.ShowAlert("Sorry there was a problem opening the file at " & mFilePath & ". if the problem persists, you may find it better to save the Excel file on a local drive rather than a synchronized or remote folder.")
            Return Nothing
        Finally
            ' Runs whether or not the open succeeded, so the original always comes back. The
            ' password goes in the fifth argument.
            If needPassword Then
                mExcelApp.Workbooks.Open(mWBpath, False, False, ",", password)
            Else
                mExcelApp.Workbooks.Open(mWBpath, False)
            End If
        End Try
    End Function

#Region "Importing"

    ''' <summary>
    ''' Imports the sheets that are currently selected in the Excel app. Assumes that these are
    ''' uniquely named and will otherwise fail
    ''' </summary>
    Friend Shared Sub ImportSelectedSheets(ExcelApp As Application, getAppContainer As Func(Of AppContainer))
        getAppContainer.Invoke()
        'change the app status to working
        Dim alerts As Boolean = ExcelApp.DisplayAlerts
        Dim shouldUpdate As Boolean = ExcelApp.ScreenUpdating
        Dim interactive As Boolean = ExcelApp.Interactive

        ' Failures here are ignored so the import still runs with whatever settings Excel
        ' accepted.
        Try
            'switch off the alerts in the model bot apps this avoids the dialog box saying that the name already exists
            ExcelApp.DisplayAlerts = False

            ExcelApp.ScreenUpdating = False
            ExcelApp.Interactive = False
        Catch ex As Exception
            'ignore
        End Try

        Try
            importSelected(ExcelApp, ExcelApp.ActiveWorkbook, getNamesOfSelectedSheets(ExcelApp.ActiveWindow), New IngestorManager(ExcelApp, True))
        Finally
            If ExcelApp IsNot Nothing Then
                ExcelApp.DisplayAlerts = alerts
                ExcelApp.Interactive = interactive
                ExcelApp.ScreenUpdating = shouldUpdate
            End If
        End Try
    End Sub

    Private Shared Sub importSelected(ExcelApp As Application, activeBook As Workbook, selectedSheets As List(Of String), ingestor As IngestorManager)
        Dim mWKS As IWorkbookSet = Nothing
        Dim tempFilePath As String = Nothing
        Dim duplicates As New Dictionary(Of String, List(Of SheetRowRef))
        ' Read before the book is saved under the .xlsm name and closed.
        Dim originalFilePath = activeBook.FullName
        ' Comments come from the live Excel sheets, so they must be read before
        ' GetExcelBookInSSGear closes the workbook.
        Dim comments = getComments(activeBook, ModelMakerOptions.Instance.InputNameColumn, selectedSheets)
        Try
            ExcelApp.StatusBar = "Importing...Please wait.."

            'load the xlsm in IWorkbookSet object
            Dim mWB As IWorkbook = GetExcelBookInSSGear(activeBook)

            ' An alert has already been shown for a failed open, so return without another
            ' message.
            If mWB Is Nothing Then
                Return
            End If
            mWKS = mWB.WorkbookSet
            ' The copy's path, deleted below once SpreadsheetGear has closed it.
            tempFilePath = mWB.FullName

            For Each tSheet In selectedSheets
                ' A name repeated on several sheets merges under one key, so each marked cell
                ' lists every location.
                mergeInto(duplicates, ingestSheet(ingestor, mWB, tSheet, originalFilePath, comments))
            Next
            Messaging.ShowAlert("Finished importing the selected sheet(s)")

        Catch x As Exception
            Telemetry.SubmitException(x, Nothing)
            Messaging.ShowAlert("There was a problem importing the selected sheets. This has been reported and we are working to fix it.")
        Finally
            If mWKS IsNot Nothing Then
                ' Closing the set releases the copy so the delete below can succeed.
                mWKS.Workbooks.Close()
            End If
            'app status to not working, and update screen
            ExcelApp.StatusBar = False
        End Try

        'now remove temp file path
        Try
            If Not String.IsNullOrEmpty(tempFilePath) AndAlso File.Exists(tempFilePath) Then
                File.Delete(tempFilePath)
            End If
        Catch exdel As Exception
            'Oh well
        End Try

        'mark the duplicates in yellow
        Try
            ' The first COM error ends marking, and the remaining entries get no comment.
            markDuplicates(duplicates, ExcelApp.Workbooks(Path.GetFileName(originalFilePath)))
        Catch no As NetOfficeCOMException
            'We get here if the name is same as a builtin name, we just want to ignore these
            Telemetry.SubmitException(no, Nothing)
        End Try
    End Sub

    Private Shared Sub mergeInto(duplicates As Dictionary(Of String, List(Of SheetRowRef)), dictionary As Dictionary(Of String, List(Of SheetRowRef)))
        ' Lists already in the target are extended in place with the new locations.
        If duplicates Is Nothing OrElse dictionary Is Nothing Then Return
        For Each kvp In dictionary
            If Not duplicates.ContainsKey(kvp.Key) Then
                duplicates.Add(kvp.Key, kvp.Value)
            Else
                duplicates(kvp.Key).AddRange(kvp.Value)
            End If
        Next
    End Sub

    Private Shared Sub markDuplicates(duplicates As Dictionary(Of String, List(Of SheetRowRef)), bk As Workbook)
        If duplicates Is Nothing OrElse bk Is Nothing Then Return
        Dim sheets = ExcelTrier.tryGetworksheets(bk, False)

        If sheets Is Nothing Then Return

        ' Every location of a name gets the same text, e.g. "Revenue is repeated at: " followed by
        ' one sheet and A-column cell per line. Comments always go in column A.
        For Each kvp In duplicates
            Dim builder As New StringBuilder()
            For Each item In kvp.Value
                builder.AppendLine(item.WorksheetName & "!A" & item.RowNumber.ToString)
            Next
            Dim commentBody = kvp.Key & " is repeated at: " & builder.ToString
            For Each item In kvp.Value
                Dim ws As Worksheet = sheets(item.WorksheetName)
                Dim cell As Range = ws.Range("A" & item.RowNumber)
                ' Excel's AddComment fails on a cell that already has a comment, so that cell keeps its own.
                If cell.Comment Is Nothing Then cell.AddComment(commentBody)
            Next
        Next
    End Sub

    Private Shared Function ingestSheet(ingestor As IngestorManager, importedBook As IWorkbook, tSheet As String, fullNameOfOriginalExcelBook As String, sheetComments As Dictionary(Of String, String)) As Dictionary(Of String, List(Of SheetRowRef))
        Dim xSheet As IWorksheet = importedBook.Worksheets(tSheet)
        Dim firstInputRow As Integer = ModelMakerOptions.Instance.FirstInputFunctionRow
        ' A negative option is clamped to the first row.
        If firstInputRow < 0 Then firstInputRow = 0

        Dim usedRange = xSheet.UsedRange
        ' Row is zero-based, so this is one past the last used row. For example, used rows
        ' starting at index 2 with a count of 10 give 12, while the last used index is 11.
        Dim lastRow As Integer = usedRange.RowCount + usedRange.Row

        ' Only the first column, from the first input row down, goes to the ingestor.
        Dim mRange As IRange = xSheet.Range(firstInputRow, 0, lastRow, 0)

        ingestor.Ingest(mRange, ModelMakerOptions.Instance, tSheet, fullNameOfOriginalExcelBook, sheetComments)
        Return ingestor.DuplicateNames
    End Function

    ''' <summary>
    ''' Comment texts keyed by the trimmed text in the input name column of each commented cell's
    ''' row.
    ''' </summary>
    Private Shared Function getComments(activeBook As Workbook, nameCol As Integer, selectedSheets As List(Of String)) As Dictionary(Of String, String)
        'get comments from the selectedSheets in the activeBook
        getComments = New Dictionary(Of String, String)
        For Each sn In selectedSheets
            Dim tSheet = TryCast(activeBook.Worksheets(sn), Worksheet)
            If tSheet IsNot Nothing Then
                Dim sheetComments = tSheet.Comments
                If sheetComments.Count > 0 Then  'if there are comments do them too
                    For Each cmt As Comment In sheetComments
                        'get the name from the input name column
                        Dim xrng As Range = TryCast(cmt.Parent, Range)
                        If xrng IsNot Nothing Then
                            ' nameCol is zero-based and Column one-based. For example, nameCol 0
                            ' with a comment in column D gives 0 + 1 - 4 = -3, which lands in
                            ' column A.
                            Dim inputName = xrng.Offset(0, nameCol + 1 - xrng.Column).Text.ToString
                            If Not String.IsNullOrEmpty(inputName) Then
                                ' When two commented rows carry the same trimmed name, the later comment is kept.
                                getComments.Item(inputName.Trim) = cmt.Text
                            End If
                        End If
                    Next
                End If
            End If
        Next
    End Function

    Public Shared Function getNamesOfSelectedSheets(window As Window) As List(Of String)
        getNamesOfSelectedSheets = New List(Of String)
        For Each s In window.SelectedSheets
            Dim ws = TryCast(s, Worksheet)
            ' Chart sheets in the selection are skipped.
            If ws IsNot Nothing Then getNamesOfSelectedSheets.Add(ws.Name)
        Next
    End Function
#End Region

#Region "Checking"
    ''' <summary>
    ''' Checks the sheets for rowLabel errors. Checks for duplicate labels, and also for pos != row number
    ''' </summary>
    ''' <param name="ExcelApp">The current application</param>
    Friend Shared Sub checkSheets(ExcelApp As Application)
        If ExcelApp Is Nothing Then Exit Sub
        If ExcelApp.ActiveWindow Is Nothing OrElse ExcelApp.ActiveWorkbook Is Nothing Then
            Messaging.ShowAlert("There is no workbook open.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        'we make a copy of the workbook and close it, then delegate to the library LabelChecker class
        If Messaging.ShowAlertWithButton("Openbox will need to save and close the active workbook to check it. Are you sure you want to do this?",
                            MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
            Exit Sub
        End If
        ' Read while the window still exists, before the book is closed.
        Dim selectedSheets = getNamesOfSelectedSheets(ExcelApp.ActiveWindow)
        Dim bk = ExcelApp.ActiveWorkbook
        Dim pwd As String = ""
        Dim needsPassword As Boolean = bk.HasPassword
        If needsPassword Then
            pwd = bk.Password
        End If
        Dim wks As IWorkbookSet = SpreadsheetGear.Factory.GetWorkbookSet
        ' The check runs on a copy in the temp folder, and the original is only saved.
        Dim copyFile = IO.Path.ChangeExtension(IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName), ".xlsm")
        bk.Save()
        ' Captured after Save but before SaveAs repoints FullName at the copy.
        Dim originalFile = bk.FullName
        Dim issuesSheet As Worksheet = Nothing
        Try
            bk.SaveAs(copyFile, XlFileFormat.xlOpenXMLWorkbookMacroEnabled)
            bk.Close(False)
            Dim wb As IWorkbook
            If needsPassword Then
                wb = wks.Workbooks.Open(copyFile, pwd)
            Else
                wb = wks.Workbooks.Open(copyFile)
            End If
            Dim labelCol = InputBox("Which column are the labels in?", "Openbox")
            ' Cancelling still runs the Finally, which reopens the original.
            If String.IsNullOrEmpty(labelCol) Then Exit Sub
            Dim labelChecker = New WorkbookLabelChecker(wb, selectedSheets, AM.Interop.Excel.RangeName.GetColumnNumber(labelCol.Trim().ToUpperInvariant()), ModelMakerOptions.Instance.FirstInputFunctionRow)
            labelChecker.ProcessBook()
            If labelChecker.IssuesFound Then
                'put issues in a new xlsx workbook
                issuesSheet = createIssuesSheet(ExcelApp, labelChecker)
            End If
        Finally
            ' Reopens the original whether the check finished, was cancelled or threw. The issues
            ' sheet then moves in front of its first sheet. Then the copy is closed and deleted.
            If Not originalFile = "" Then
                Dim bk2 As Workbook
                If needsPassword Then
                    bk2 = ExcelApp.Workbooks.Open(originalFile, False, False, ",", pwd)
                Else
                    bk2 = ExcelApp.Workbooks.Open(originalFile)
                End If
                If issuesSheet IsNot Nothing Then issuesSheet.Move(bk2.Worksheets(1))
            End If
            wks.Workbooks.Close()
            IO.File.Delete(copyFile)
        End Try

    End Sub

    'Put the duplicates in a list that we can jump to with hyperlinks
    Private Shared Function createIssuesSheet(excelApp As Application, labelChecker As WorkbookLabelChecker) As Worksheet
        Dim wb As IWorkbook = SpreadsheetGear.Factory.GetWorkbook()
        Dim path As String = ""
        Try
            ' The workbook set is locked while cells are written and released in the Finally.
            wb.WorkbookSet.GetLock()
            Dim sheet = wb.Worksheets(0)
            sheet.Range("A1").Value = "Label"
            sheet.Range("B1").Value = "Locations"
            'print duplicate labels
            Dim lineCount As Integer = 1
            For Each duplicate In labelChecker.DuplicateLabels
                sheet.Cells(lineCount, 0).Value = duplicate.Key
                Dim links = duplicate.Value.Count
                For n = 1 To links
                    ' A one-argument HYPERLINK shows the location and jumps to it when clicked.
                    sheet.Cells(lineCount, n).Formula = "= HYPERLINK(""" & duplicate.Value(n - 1).ToString & """)"
                Next
                lineCount = lineCount + 1
            Next
            ' Leaves one blank row before the mismatch section. For example, two duplicate labels
            ' fill rows 1-2, and the mismatch header lands on row index 4.
            lineCount = lineCount + 1
            sheet.Cells(lineCount, 0).Value = "Label with POS mismatch"
            sheet.Cells(lineCount, 1).Value = "Location"
            lineCount = lineCount + 1
            'print pos mismatches
            For Each mismatch In labelChecker.PosMismatches
                sheet.Cells(lineCount, 0).Value = mismatch.Key
                sheet.Cells(lineCount, 1).Value = commaSepList(mismatch.Value)
                lineCount = lineCount + 1
            Next

            'save and come back
            path = IO.Path.ChangeExtension(IO.Path.GetTempFileName, ".xlsx")
            wb.SaveAs(path, FileFormat.OpenXMLWorkbook)
            wb.Close()
        Finally
            If wb IsNot Nothing AndAlso wb.WorkbookSet IsNot Nothing Then wb.WorkbookSet.ReleaseLock()
        End Try
        If path = "" Then Return Nothing
        ' Opened in Excel so the sheet can be moved into the user's workbook. NetOffice Worksheets
        ' indexing is one-based.
        Return excelApp.Workbooks.Open(path).Worksheets(1)
    End Function

    Private Shared Function commaSepList(value As List(Of SheetRowRef)) As String
        Dim builder As New StringBuilder
        For Each ref In value
            ' Each location sits on its own line ending in ", ".
            builder.AppendLine(ref.workbookLevelAddress & ", ")
        Next
        Return builder.ToString
    End Function
#End Region

End Class
