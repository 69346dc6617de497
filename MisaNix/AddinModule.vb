Imports System.ComponentModel
Imports AddinExpress.MSO
Imports ModelMaker
Imports ModelMakerEngine
Imports NetOffice.ExcelApi

''' <summary>
''' The add-in's start. Excel loads it, hands it the host application, and at start-up it sets
''' going the licence check, telemetry tags, the MCP pipe server, the COM automation object and the
''' quiet update check. Its ribbon buttons call the add-in's commands.
''' </summary>
Partial Public Class AddinModule
    Inherits ADXAddinModule

    ''' <summary>
    ''' Shadows the base property to return the typed module. TryCast gives Nothing if the current
    ''' base instance is not an AddinModule.
    ''' </summary>
    Public Shared Shadows ReadOnly Property CurrentInstance As AddinModule
        Get
            Return TryCast(ADXAddinModule.CurrentInstance, AddinModule)
        End Get
    End Property

    ''' <summary>
    ''' The shared flag stays False until the background check finishes. The instance flag
    ''' LicenceChecked becomes True at that point whatever the outcome, so together they tell "not
    ''' checked yet" from "invalid".
    ''' </summary>
    Public Shared Property LicenceValid As Boolean
    Public Property LicenceChecked As Boolean

    Public ReadOnly Property ExcelApp As NetOffice.ExcelApi.Application
        Get
            ' CType throws if the host is not an Excel application object.
            Return CType(HostApplication, NetOffice.ExcelApi.Application)
        End Get
    End Property

    Public Sub New()
        MyBase.New()
        ' Each entry becomes one ribbon button, with the key passed to the button's constructor
        ' and the value run on click.
        Dim commands As New Dictionary(Of String, Action) From {
            {"Licence", Sub()
                            Using form As New LicenceKeyForm
                                form.ShowDialog()
                            End Using
                        End Sub},
            {"Check for updates", Sub() CheckForUpdates(True)},
            {"Model bot", AddressOf ModelBot},
            {"Import selected sheets", Sub() SheetIngestor.ImportSelectedSheets(ExcelApp, AddressOf ModelWindow)},
            {"Check sheets", Sub() SheetIngestor.checkSheets(ExcelApp)},
            {"Table link", AddressOf TableLink}}
        For Each entry In commands
            Dim button As New ADXRibbonButton(Me, entry.Key)
            ' Copying the action to a local gives each click handler the action of its own entry.
            Dim run As Action = entry.Value
            AddHandler button.OnClick, Sub() run()
        Next
    End Sub

    Private Sub AddinModule_AddinStartupComplete(sender As Object, e As EventArgs) Handles Me.AddinStartupComplete
        Dim checker As New BackgroundLicenceChecker
        AddHandler checker.DoWork, Sub(s, ev)
                                       ' Runs on the worker thread. A missing native library is
                                       ' caught here and turned into a False result plus a flag.
                                       ' Any other exception reaches the completion handler
                                       ' through ev.Error.
                                       Try
                                           ev.Result = LicenceChecker.LicenceValid
                                       Catch ex As DllNotFoundException
                                           checker.DLLExceptionOccurred = True
                                           ev.Result = False
                                       End Try
                                   End Sub
        AddHandler checker.RunWorkerCompleted, Sub(s, ev)
                                                   If checker.DLLExceptionOccurred Then LicenceChecker.WarnMissingVisualC()
                                                   If ev.Error IsNot Nothing Then telemetryHandler.TryToReportToExceptionless(ev.Error)
                                                   ' Valid only with no error and a True result. For
                                                   ' example, a missing DLL gives no error but a False
                                                   ' result, so LicenceValid is False and the Visual C
                                                   ' warning is shown.
                                                   LicenceValid = ev.Error Is Nothing AndAlso CBool(ev.Result)
                                                   LicenceChecked = True
                                                   Telemetry.SubmitLog("Licence checked, valid: " & LicenceValid)
                                               End Sub
        checker.RunWorkerAsync()

        ' Stays Nothing if reading the separator setting throws, and the tagging call then
        ' receives Nothing.
        Dim useSysSep As Boolean? = Nothing
        Try
            useSysSep = ExcelApp.UseSystemSeparators
        Catch ex As Exception
        End Try
        ' The handler object is created only to call this method and is not kept.
        Call New telemetryHandler(ExcelApp).addExceptionlessReportingTags(useSysSep)

        ' The pipe server, the automation object and the update check start after the licence
        ' worker is launched and do not wait for its result.
        PipeManager.StartPipeServer(McpTools())
        AddinAutomationObject = ComApi()
        CheckForUpdates(False)
    End Sub

    Private Sub AddinModule_OnError(sender As Object, e As ADXErrorEventArgs) Handles Me.OnError
        telemetryHandler.TryToReportToExceptionless(e.ADXError)
    End Sub

    ''' <summary>Asked by the button, the check runs at once and may warn; at start-up it runs quietly in the background.</summary>
    Private Sub CheckForUpdates(warnUser As Boolean)
        If warnUser Then
            ' Runs synchronously with the warning flag set, and offers the update only when one is
            ' found.
            If updateHandler.LookForUpdate(True) Then OfferUpdate()
        Else
            Dim worker As New BackgroundWorker
            AddHandler worker.DoWork, Sub(s, ev) ev.Result = updateHandler.LookForUpdate(False)
            AddHandler worker.RunWorkerCompleted, Sub(s, ev)
                                                      ' An error in the background lookup is only
                                                      ' reported, and no update is offered.
                                                      If ev.Error IsNot Nothing Then
                                                          telemetryHandler.TryToReportToExceptionless(ev.Error)
                                                      ElseIf CBool(ev.Result) Then
                                                          OfferUpdate()
                                                      End If
                                                  End Sub
            worker.RunWorkerAsync()
        End If
    End Sub

    Private Sub OfferUpdate()
        ' With no download address, nothing is shown even when a newer version was reported.
        If String.IsNullOrEmpty(updateHandler.UpdateURL) Then Return
        Using form As New UpdateForm($"Version {updateHandler.LatestVersion} of Calmeto is available (you have {updateHandler.versionNo()}). Would you like to update now?")
            ' The update is deployed only on Yes. Any other answer closes the form.
            If form.ShowDialog() = DialogResult.Yes Then updateHandler.deployMSIUpdate(ExcelApp)
        End Using
    End Sub

    ''' <summary>A blueprint builds a model; a list of tranches of debt goes into the open model.</summary>
    Private Sub ModelBot()
        Using bot As New OpenBot
            ' Cancelling the dialog returns before any model window is looked up or created.
            If bot.ShowDialog() <> DialogResult.OK Then Return
            Dim app As AppContainer = ModelWindow()
            ' Leading whitespace is ignored. For example, "  [{...}]" is read as a list of debt
            ' tranches for the open project, while "{...}" builds a new model.
            If bot.BluePrintJSON.TrimStart().StartsWith("[") Then
                AIManager.addDebtInstruments(app.MainScreen.Project, bot.BluePrintJSON, app, ExcelApp)
            Else
                AIManager.BuildModelFromJSON(bot.BluePrintJSON, app, ExcelApp)
            End If
        End Using
    End Sub

    ''' <summary>The active model window, created if none is open.</summary>
    Private Function ModelWindow() As AppContainer
        Dim app = AppContainer.ActiveContainer
        ' When no window is active, one is created and started, then the code waits up to 60000 ms
        ' (60 s) for it to report running. The container is returned whether or not that happens
        ' within the wait.
        If app Is Nothing Then
            app = AppContainerManager.CreateAppContainer(ExcelApp)
            AppContainerManager.TryRunAppContainer(app)
            Threading.SpinWait.SpinUntil(Function() app.IsRunning, 60000)
        End If
        Return app
    End Function

    ''' <summary>Links the selected table cell: asks for the column to look up on and the destination cell.</summary>
    Private Sub TableLink()
        Dim source = TryCast(ExcelApp.Selection, Range)
        ' A selection that is not a cell range, or a range for which no table columns are found,
        ' ends the command.
        Dim columns = If(source Is Nothing, Nothing, GetTableColumns(source))
        If columns Is Nothing Then Return
        ' The first column is offered as the default. A cancelled prompt returns an empty string
        ' and stops the command at the next line.
        ColumnToLookupOn = InputBox("Column to look up on: " & String.Join(", ", columns), "Table link", columns(0))
        If ColumnToLookupOn = "" Then Return
        GetTableIdentifiers(source)
        Dim destination = InputBox("Cell for the formula, e.g. Sheet2!B2", "Table link")
        If destination = "" Then Return
        ' "Sheet2!B2" gives sheet Sheet2 and cell B2. With "'My Sheet'!C3", the quotes are trimmed
        ' to give My Sheet. A plain "B2" has no "!", so the active sheet is used, and Last picks
        ' the whole text as the address.
        Dim parts = destination.Split("!"c)
        Dim sheet = If(parts.Length > 1, CType(ExcelApp.ActiveWorkbook.Worksheets(parts(0).Trim("'"c)), Worksheet), ExcelApp.ActiveWorkbook.ActiveSheet)
        InsertFormula(source, sheet.Range(parts.Last()), TableName, GetTableCellType(source))
    End Sub
End Class
