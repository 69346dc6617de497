' Turns a worksheet's used range into a Word table in a new landscape document, then deletes the
' worksheet. Excel screen updating, events and alerts are switched off during the copy and turned
' back on before returning. On success Word is shown and activated, the COM references are
' released, and True is returned. If Word cannot be created, or the copy, paste or table setup
' throws, the sheet is kept and False is returned.
Imports Exceptionless.DateTimeExtensions
Imports NetOffice.ExcelApi.Enums
Imports NetOffice.ExcelApi
Imports NetOffice.WordApi

Friend Module WordLateBinding

    Public Function ExcelRangeToWord(sht As Worksheet) As Boolean
        Dim xlApp As NetOffice.ExcelApi.Application = sht.Application
        xlApp.ScreenUpdating = False
        xlApp.EnableEvents = False
        ' Alerts stay off so that sht.Delete later does not stop on a confirmation prompt.
        xlApp.DisplayAlerts = False
        ' UsedRange covers only the occupied block of cells, not the whole sheet.
        Dim sourceRange As NetOffice.ExcelApi.Range = sht.UsedRange
        Dim WrdApp As New NetOffice.WordApi.Application
        If WrdApp Is Nothing Then
            xlApp.ScreenUpdating = True
            xlApp.EnableEvents = True
            Return False
        End If
        Dim docNew As NetOffice.WordApi.Document
        Dim tabWord As NetOffice.WordApi.Table
        ' A failed copy, paste or table lookup closes Word and gives Excel its settings back.
        Try
            docNew = WrdApp.Documents.Add
            docNew.PageSetup.Orientation = NetOffice.WordApi.Enums.WdOrientation.wdOrientLandscape
            sourceRange.Copy()
            ' Pastes as a plain Word table that is not linked to Excel and does not keep Excel's
            ' formatting.
            docNew.Range.PasteExcelTable(False, False, False)
            docNew.Range.ParagraphFormat.SpaceAfter = 0
            ' A fresh document holds only the pasted table, so index 1 is that table.
            tabWord = docNew.Tables.Item(1)
            tabWord.AutoFitBehavior(NetOffice.WordApi.Enums.WdAutoFitBehavior.wdAutoFitWindow)
            SetTableBorders(WrdApp.Options, tabWord)
        Catch ex As Exception
            ' Quit(False) closes Word without saving the new document.
            WrdApp.Quit(False)
            xlApp.DisplayAlerts = True
            xlApp.ScreenUpdating = True
            xlApp.EnableEvents = True
            Return False
        End Try
        ' Reached only after a successful paste, so the source data is never lost on failure.
        sht.Delete()
        xlApp.DisplayAlerts = True
        xlApp.ScreenUpdating = True
        xlApp.EnableEvents = True
        WrdApp.Visible = True
        WrdApp.Activate()
        ' The sheet is released after it is deleted, and each released variable is cleared.
        ModelMakerEngine.DummyMarshal.ReleaseCOMObject(sourceRange)
        sourceRange = Nothing
        ModelMakerEngine.DummyMarshal.ReleaseCOMObject(sht)
        sht = Nothing
        ModelMakerEngine.DummyMarshal.ReleaseCOMObject(tabWord)
        tabWord = Nothing
        ModelMakerEngine.DummyMarshal.ReleaseCOMObject(docNew)
        ModelMakerEngine.DummyMarshal.ReleaseCOMObject(WrdApp)
        WrdApp = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Applies Word's default border line style, width and color to the table's four outer edges
    ''' and its inner horizontal and vertical lines.
    ''' </summary>
    Private Sub SetTableBorders(Options As NetOffice.WordApi.Options, table As NetOffice.WordApi.Table)
        'NOTE - must use -1 to -6 as this set is for tables only. 1 -> 6 refers to borders around paragraph only!
        Dim border1 As NetOffice.WordApi.Border = table.Borders(NetOffice.WordApi.Enums.WdBorderType.wdBorderTop)
        border1.LineStyle = Options.DefaultBorderLineStyle
        border1.LineWidth = Options.DefaultBorderLineWidth
        border1.Color = Options.DefaultBorderColor
        Dim border2 As NetOffice.WordApi.Border = table.Borders(NetOffice.WordApi.Enums.WdBorderType.wdBorderLeft)
        border2.LineStyle = Options.DefaultBorderLineStyle
        border2.LineWidth = Options.DefaultBorderLineWidth
        border2.Color = Options.DefaultBorderColor
        Dim border3 As NetOffice.WordApi.Border = table.Borders(NetOffice.WordApi.Enums.WdBorderType.wdBorderBottom)
        border3.LineStyle = Options.DefaultBorderLineStyle
        border3.LineWidth = Options.DefaultBorderLineWidth
        border3.Color = Options.DefaultBorderColor
        Dim border4 As NetOffice.WordApi.Border = table.Borders(NetOffice.WordApi.Enums.WdBorderType.wdBorderRight)
        border4.LineStyle = Options.DefaultBorderLineStyle
        border4.LineWidth = Options.DefaultBorderLineWidth
        border4.Color = Options.DefaultBorderColor
        Dim border5 As NetOffice.WordApi.Border = table.Borders(NetOffice.WordApi.Enums.WdBorderType.wdBorderHorizontal)
        border5.LineStyle = Options.DefaultBorderLineStyle
        border5.LineWidth = Options.DefaultBorderLineWidth
        border5.Color = Options.DefaultBorderColor
        Dim border6 As NetOffice.WordApi.Border = table.Borders(NetOffice.WordApi.Enums.WdBorderType.wdBorderVertical)
        border6.LineStyle = Options.DefaultBorderLineStyle
        border6.LineWidth = Options.DefaultBorderLineWidth
        border6.Color = Options.DefaultBorderColor
    End Sub

End Module
