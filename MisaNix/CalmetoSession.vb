Imports System.Globalization
Imports System.Windows.Forms
Imports AddinExpress.MSO
Imports Amy
Imports ModelMaker
Imports ModelMakerEngine

''' <summary>
'''    Thin VB bridge between the C# MCP server and CalmeTo's live session.
'''    It encapsulates the calls the MCP tools need, so nothing VB- or UI-typed
'''    leaks into the pure-C# server assembly; keep it to thin forwarding seams.
'''
'''    Validation touches the diagram, which must run on the model's UI thread,
'''    so that work is invoked on the active container.
'''
'''    There are deliberately no user-facing dialogs here: the C# server
'''    formats the return values into the tool result text. Any stray pop-up
'''    is a hidden modal that blocks everything, so the calls here run with
'''    UIGlobals.SuppressAlerts set.
''' </summary>
Friend NotInheritable Class CalmetoSession

    ''' <summary>
    ''' One shared instance per process, so every MCP call sees the same submission state behind
    ''' _gate.
    ''' </summary>
    Private Shared ReadOnly _instance As New CalmetoSession()

    Friend Shared ReadOnly Property Instance As CalmetoSession
        Get
            Return _instance
        End Get
    End Property

    ''' <summary>
    ''' Private so that Instance stays the only instance.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "Handlers forwarded to by CalmetoMcp.exe"

#Region "Execute Tools"

#Region "Paste"

    ''' <summary>The currently open project, or Nothing.</summary>
    Friend Shared Function CurrentProject() As IProject
        ' Nothing when there is no container or it has no main screen; Project itself may also
        ' be Nothing.
        If AppContainer.ActiveContainer Is Nothing OrElse AppContainer.ActiveContainer.MainScreen Is Nothing Then Return Nothing
        Return AppContainer.ActiveContainer.MainScreen.Project
    End Function

    ''' <summary>True when a model is open in the running CalmeTo.</summary>
    Friend Shared ReadOnly Property IsModelOpen As Boolean
        Get
            Return CalmetoSession.CurrentProject() IsNot Nothing
        End Get
    End Property

    Private Shared Function hostExcel() As NetOffice.ExcelApi.Application
        ' Nothing when the running add-in module is not an AddinModule; the blank container is
        ' then created with a Nothing Excel application.
        Dim xlAddin = TryCast(ADXAddinModule.CurrentInstance, AddinModule)
        Return If(xlAddin Is Nothing, Nothing, xlAddin.ExcelApp)
    End Function


    ''' <summary>
    '''    Paste the given FOIL/DRATAREX text into CalmeTo, as if it had been
    '''    pasted into the Schematic Paste-From-Text window.
    '''    Returns a message describing the outcome. replaceExisting
    '''    is the "replace the existing model?" answer, applied with alerts suppressed.
    ''' </summary>
    Friend Function PasteScope(ByVal dratarexText As String, ByVal replaceExisting As Boolean) As String
        ' Empty text is refused here. PasteText would otherwise fall back to reading the
        ' clipboard.
        If String.IsNullOrEmpty(dratarexText) Then Return "Scope cannot be empty"

        ' The previous value is restored in Finally, so a caller that had already suppressed
        ' alerts keeps that setting.
        Dim previousSuppress As Boolean = UIGlobals.SuppressAlerts
        Try
            UIGlobals.SuppressAlerts = True

            Dim errOrMsg As String = PasteText(replaceExisting, dratarexText)

            If errOrMsg IsNot Nothing Then
                Return "Error: nothing was loaded: " & errOrMsg
            Else
                Return "Pasted scope To Calmeto"
            End If
        Catch ex As Exception
            ' Failures come back as message text; this method never throws to the server.
            Return "Error: " & ex.Message
        Finally
            UIGlobals.SuppressAlerts = previousSuppress
        End Try
    End Function

    ''' <summary>CalmetoSession.PasteText</summary>
    ''' <param name="replaceExisting">
    '''    The equivalent of the user's answer to "replace the open model?".
    '''    When True, the open model is closed and the text is pasted into a new blank one;
    '''    otherwise the text is added to the current model.
    ''' </param>
    ''' <param name="text">The text to paste; when empty, the clipboard text is used.</param>
    ''' <returns>Nothing if it succeeded, otherwise an error message.</returns>
    Friend Shared Function PasteText(ByVal replaceExisting As Boolean, text As String) As String
        Dim container As AppContainer
        If replaceExisting Then

            ' The dirty-model prompt only matters when replacing. Adding to the open model
            ' keeps its changes.
            If CurrentProject() IsNot Nothing _
                    AndAlso CurrentProject().Dirty _
                    AndAlso Not userAgreesToCloseUnsavedModel() Then
                ' That WAS the user's answer, no more shall be said
                Return "the open model has unsaved changes, and the user chose to keep it"
            End If

            ' The open container is closed before the new one is created, so the text goes
            ' into the new blank model, not the replaced one.
            AppContainerManager.TryCloseAppContainer(False, True)
            ' After its one-minute wait this can return a container that is still not running;
            ' the IsRunning check below catches that.
            container = makeNewBlankContainer(hostExcel())

            ' The close is fire-and-forget / asynchronous, give the replaced container a chance to be shut down before replacing the text
            Threading.Thread.Sleep(1000)
        Else
            If AppContainer.ActiveContainer Is Nothing Then
                container = makeNewBlankContainer(hostExcel())
            Else
                container = AppContainer.ActiveContainer
            End If
        End If

        ' This applies to both paths: a replacement container, a freshly created one, or the
        ' active one.
        If container Is Nothing OrElse Not container.IsRunning Then
            Return "no Calmeto window could be opened to paste into"
        End If

        ' Is there text to paste?
        ' We will either get it from the text parameter, or from the clipboard.
        ' If getting from the clipboard then don't attempt if there is nothing there.
        If String.IsNullOrEmpty(text) AndAlso Not Clipboard.ContainsText Then
            Messaging.ShowAlert("There is no text in the clipboard to paste into the model.", MsgBoxStyle.Exclamation)
            Return "there is no text in the clipboard"
        End If

        Dim ms As MainScreen = container.MainScreen
        Dim prj As IProject = ms.Project
        ' The clipboard is only read when text is empty. runSubmission rejects blank text
        ' before calling here, so its thread-pool thread never reaches the Clipboard calls.
        If String.IsNullOrEmpty(text) Then text = Clipboard.GetText
        Amy.TextConverter.AddFormulasToModel(text, ms, prj, container.UIDispatcher, AddressOf NativeParser.IsValidDRATAREXFormula, True, True)
        TextConverter.AddReportsToModel(text, container.UIDispatcher, prj, ms,
            AddressOf NativeParser.IsValidDRATAREXFormula)

        ' Only an Idle container is moved to Run; any other state is left as it is.
        If container.State = AppContainerState.Idle Then
            container.State = AppContainerState.Run
        End If
        Return Nothing
    End Function


    ''' <summary>
    '''    The equivalent of "are you sure you wish to close the current model without saving it?".
    '''    Used when replacing the current model with new text.
    ''' </summary>
    ''' <returns>True if the user wishes to throw away changes to the current model and overwrite it</returns>
    Private Shared Function userAgreesToCloseUnsavedModel() As Boolean
        ' Alerts are forced on so the prompt is seen even when the caller suppressed them,
        ' then restored in Finally.
        Dim previousSuppress As Boolean = UIGlobals.SuppressAlerts
        Try
            UIGlobals.SuppressAlerts = False
            ' Only Ok counts as agreement; any other answer keeps the open model.
            Return Messaging.ShowAlertAllowHideAlways(UserMessageType.ModelBeingReplacedMustBeClosed, Nothing) = MsgBoxResult.Ok
        Finally
            UIGlobals.SuppressAlerts = previousSuppress
        End Try
    End Function

    Private Shared Function makeNewBlankContainer(xlApp As NetOffice.ExcelApi.Application) As AppContainer
        Dim container As AppContainer = AppContainerManager.CreateAppContainer(xlApp)
        AppContainerManager.TryRunAppContainer(container)

        ' This polls every 500 ms for at most one minute, roughly 120 checks, and blocks the
        ' calling thread meanwhile.
        Dim started As Date = Now()
        Do
            Threading.Thread.Sleep(500)
        Loop Until container.IsRunning OrElse Now() > started.AddMinutes(1)
        Return container
    End Function

#End Region


#Region "Validation"

    ''' <summary>
    '''    For the currently opened project, run validation and return
    '''    all the problems found
    '''    - if withPreview, run for the preview model
    ''' </summary>
    ''' <remarks>There is no UI here, MCP server returns the list as
    '''    its answer (in text form), in addition to whatever the loaded model's visual
    '''    indicators show
    ''' </remarks>
    Friend Shared Function RunValidation(withPreview As Boolean) As List(Of IProblem)
        ' Nothing means there is no model. An open model with no findings returns an empty
        ' list, and callers rely on that difference.
        Dim container As AppContainer = ModelMaker.AppContainer.ActiveContainer
        Dim ms As MainScreen = container?.MainScreen
        If container Is Nothing OrElse ms Is Nothing OrElse ms.Project Is Nothing Then Return Nothing

        Dim problems As List(Of IProblem) = Nothing
        Dim previousSuppress As Boolean = UIGlobals.SuppressAlerts

        Try
            UIGlobals.SuppressAlerts = True
            ' Validation touches the diagram and form, which must run on the models UI thread.
            ' On this MCP path, we want the result (the set of 'problems') to be returned
            ' to the (headless) C# server so the report can be composed and sent back to the agent.
            container.Invoke(Sub()
                                 If withPreview Then
                                     problems = ms.CreatePreviewModel
                                 Else
                                     Dim currentModelOptions As ModelMakerOptions = ModelMakerOptions.Instance
                                     Dim diagramValidator As New ModelMaker.DiagramValidator
                                     problems = diagramValidator.ValidateDiagram(ms.Project, ms.SchematicReportHandler, currentModelOptions,
                                             currentModelOptions.CalcSheetLayout = LayoutOption.MultiSheet, True, False, False)
                                 End If
                                 ' Nothing is normalised to an empty list, so only the
                                 ' no-model case above returns Nothing.
                                 If problems Is Nothing Then problems = New List(Of IProblem)
                                 ' Record the problems found on the nodes and on the project
                                 NodeLevelFindings.Append(ms.Project, problems)
                                 ' Stored on the project so that CurrentIssuesText reports
                                 ' this latest run.
                                 ms.Project.ProblemsFound = problems
                             End Sub)
        Finally
            UIGlobals.SuppressAlerts = previousSuppress
        End Try
        Return problems
    End Function

    ''' <summary>
    '''    Fire-and-forget version of the validation pass, for callers that
    '''    do not wish to obtain the validation results.
    '''    Runs MainScreen.cmdDiagramValidation(new ContentsPageHandler) on the models UI
    '''    thread, which is why it returns immediately: True when launched or when there
    '''    is no model, False when it failed to launch.
    ''' </summary>
    Friend Shared Function ValidateInBackground(showAlerts As Boolean) As Boolean
        Dim container As AppContainer = ModelMaker.AppContainer.ActiveContainer
        ' No model counts as success: there is nothing to validate.
        If container Is Nothing OrElse container.MainScreen Is Nothing OrElse CurrentProject() Is Nothing Then Return True

        Try
            ' BeginInvoke returns at once. Exceptions inside the delegate go to telemetry and
            ' never reach the caller; the Catch below only covers failing to queue it.
            container.BeginInvoke(Sub()
                                      ' The previous value is captured on the UI thread when
                                      ' the delegate runs, not when it was queued.
                                      Dim prev As Boolean = UIGlobals.SuppressAlerts
                                      Try
                                          UIGlobals.SuppressAlerts = Not showAlerts
                                          container.MainScreen.cmdDiagramValidation(New ContentsPageHandler)
                                      Catch ex As Exception
                                          Telemetry.SubmitException(ex, Nothing)
                                      Finally
                                          UIGlobals.SuppressAlerts = prev
                                      End Try
                                  End Sub)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    '''    For the currently open project, the formatted text of all the problems found.
    '''    No UI here: the returned text is the answer.
    ''' </summary>
    Friend Shared Function CurrentIssuesText() As String
        Dim prj As IProject = CurrentProject()
        If prj Is Nothing Then Return "There is no current model"
        Return ProblemTextFormatter.Format(prj.ProblemsFound)
    End Function

    ''' <summary>
    '''    Render the preview model and summarise the problems found.
    ''' </summary>
    Friend Shared Function PreviewModel() As String
        Try
            Dim problems As List(Of IProblem) = RunValidation(True)
            If problems Is Nothing Then Return "There is no current model"
            ' ModelError counts as an error. Other severities are in the total but in neither
            ' count; e.g. 2 Error, 1 ModelError, 1 Warn and 1 other give "5 problems (3
            ' errors, 1 warnings)".
            Dim errorCount As Integer = problems.Where(Function(p) p.Severity = Severity.Error OrElse p.Severity = Severity.ModelError).Count()
            Dim warningCount As Integer = problems.Where(Function(p) p.Severity = Severity.Warn).Count()
            Return "Preview rendered. " & problems.Count.ToString(CultureInfo.InvariantCulture) & " problems " &
            "(" & errorCount.ToString(CultureInfo.InvariantCulture) & " errors, " & warningCount.ToString(CultureInfo.InvariantCulture) & " warnings)."
        Catch ex As Exception
            Return "Error creating preview: " & ex.Message
        End Try
    End Function

    ''' <summary>
    '''    Show the focus-mode tree to the user.
    '''    Return: a message to the user
    ''' </summary>
    Friend Shared Function FocusTree() As String
        Dim ms As MainScreen = ModelMaker.AppContainer.ActiveContainer?.MainScreen
        If ms Is Nothing OrElse CurrentProject() Is Nothing Then Return "There is no current model"
        Try
            ms.ShowFocusTree()
            Return "Focus-mode tree shown"
        Catch ex As Exception
            Return "Error showing focus-mode tree: " & ex.Message
        End Try
    End Function

#End Region

#Region "Asynchronous submissions"

    ' Async solve session state. The getters below are polled by the MCP
    ' server on their own thread, while the work runs on a background task
    ' started by Submit(); hence the lock.
    Friend Const StatusPending As String = "pending"
    ''' <summary>
    ''' Lifecycle: unknown until the first Submit, then pending, running, and finally ready or
    ''' error.
    ''' </summary>
    Friend Const StatusRunning As String = "running"
    Friend Const StatusReady As String = "ready"
    Friend Const StatusError As String = "error"
    Friend Const StatusUnknown As String = "unknown"

    Private ReadOnly _gate As New Object()
    ''' <summary>
    ''' This only increases, so submission ids are positive and unique for the process; 0 stays
    ''' free to mean "latest" or "rejected".
    ''' </summary>
    Private _nextId As Long
    Private _currentId As Long
    Private _status As String = StatusUnknown
    Private _resultJson As String
    Private _resultText As String

    ''' <summary>
    '''    Kick off an asynchronous "replace the model and validate it"
    '''    operation: dratarexText is pasted to update the model,
    '''    then validation is run. Returns immediately.
    ''' </summary>
    ''' <returns>A positive submission id correlating the result
    '''    with this call, or 0 when a submission is already pending or running.</returns>
    Friend Function Submit(dratarexText As String, replaceExisting As Boolean, withPreview As Boolean) As Long
        Dim id As Long
        SyncLock _gate
            ' Only one submission at a time. 0 tells the caller nothing was started.
            If _status = StatusPending OrElse _status = StatusRunning Then Return 0L
            _nextId += 1
            id = _nextId
            _currentId = id
            _status = StatusPending
            ' Results are cleared so a poll under the new id never returns the previous
            ' submission's output.
            _resultJson = Nothing
            _resultText = Nothing
        End SyncLock

        ' This runs on the thread pool, so the sleeps in PasteText and makeNewBlankContainer
        ' block that thread and not the caller's.
        Task.Run(Sub() runSubmission(id, dratarexText, replaceExisting, withPreview))
        Return id
    End Function

    Private Sub runSubmission(id As Long, dratarexText As String, replaceExisting As Boolean, withPreview As Boolean)
        Try
            ' Claim the session; a superseded submission stops here.
            SyncLock _gate
                ' The publish methods make the same id check, so only the current submission
                ' ever writes status or results.
                If id <> _currentId Then Return
                _status = StatusRunning
            End SyncLock

            ' Whitespace-only text is refused here, unlike PasteScope. This also keeps
            ' PasteText from falling back to the clipboard on this background thread.
            If String.IsNullOrWhiteSpace(dratarexText) Then
                publishError(id, CalmetoMcp.Core.Abstractions.ErrorCode.InvalidArgument, "The model description was empty.")
                Return
            End If

            Dim previousSuppress As Boolean = UIGlobals.SuppressAlerts
            Dim pasteError As String = Nothing
            Try
                UIGlobals.SuppressAlerts = True
                pasteError = PasteText(replaceExisting, dratarexText)

            Finally
                UIGlobals.SuppressAlerts = previousSuppress
            End Try

            If pasteError IsNot Nothing Then
                publishError(id, CalmetoMcp.Core.Abstractions.ErrorCode.Internal, "Nothing was loaded: " & pasteError & ".")
                Return
            End If

            ' This marshals to the model's UI thread and waits for it.
            Dim problems As List(Of IProblem) = RunValidation(withPreview)
            If problems Is Nothing Then
                publishError(id, CalmetoMcp.Core.Abstractions.ErrorCode.NoModelOpen, "There is no current model")
                Return
            End If

            ' JSON and text are built from the same list, so both getters report the same
            ' findings.
            publishReady(id, ValidationJson(problems), ProblemTextFormatter.Format(problems))
        Catch ex As Exception
            Telemetry.SubmitException(ex, Nothing)
            publishError(id, CalmetoMcp.Core.Abstractions.ErrorCode.Internal, ex.Message)
        End Try
    End Sub

    ''' <summary>
    '''    The state of a submitted operation: pending, running, ready, error.
    '''    When this is called with submissionId = 0, check
    '''    the most recently submitted;
    '''    for any other id, anything but the current submission reports unknown.
    ''' </summary>
    Friend Function GetStatus(submissionId As Long) As String
        SyncLock _gate
            ' Before any Submit, even id 0 reports unknown.
            If _currentId = 0 Then Return StatusUnknown
            ' Id 0 means the most recent submission; any other id must match it exactly.
            If submissionId <> 0 AndAlso submissionId <> _currentId Then Return StatusUnknown
            Return _status
        End SyncLock
    End Function

    ''' <summary>
    '''    The validation results for a submitted operation, as the JSON
    '''    text of a result object. If running or pending, or unknown, return an error object.
    '''    Otherwise the problem findings.
    ''' </summary>
    Friend Function GetValidationJson(submissionId As Long) As String
        Dim status As String = GetStatus(submissionId)
        ' The error status also has a result, namely the error envelope written by
        ' publishError.
        If status = StatusReady OrElse status = StatusError Then
            ' Status and result are read under separate locks. A Submit in between clears the
            ' result and yields the fallback below.
            SyncLock _gate
                If _resultJson IsNot Nothing Then Return _resultJson
            End SyncLock
            Return ErrorJson(CalmetoMcp.Core.Abstractions.ErrorCode.Internal, "No result was recorded for that submission.")
        End If
        If status = StatusPending OrElse status = StatusRunning Then
            Return ErrorJson(CalmetoMcp.Core.Abstractions.ErrorCode.ValidationPending, "That submission is still running.")
        End If
        Return ErrorJson(CalmetoMcp.Core.Abstractions.ErrorCode.NotFound, "Unknown submission id " & submissionId.ToString(CultureInfo.InvariantCulture) & ".")
    End Function

    ''' <summary>
    '''    The validation results for a submitted operation, as the human
    '''    readable errors-and-warnings summary (a failure reason on error),
    '''    otherwise the problem findings.
    ''' </summary>
    Friend Function GetValidationText(submissionId As Long) As String
        Dim status As String = GetStatus(submissionId)
        If status = StatusReady OrElse status = StatusError Then
            SyncLock _gate
                If _resultText IsNot Nothing Then Return _resultText
            End SyncLock
            Return "No result was recorded for that submission."
        End If
        If status = StatusPending OrElse status = StatusRunning Then Return "That submission is still running."
        Return "Unknown submission id " & submissionId.ToString(CultureInfo.InvariantCulture) & "."
    End Function

    Private Sub publishReady(id As Long, json As String, text As String)
        SyncLock _gate
            ' Results for an id that is no longer current are dropped.
            If id <> _currentId Then Return
            _resultJson = json
            _resultText = text
            _status = StatusReady
        End SyncLock
    End Sub
    Private Sub publishError(id As Long, code As CalmetoMcp.Core.Abstractions.ErrorCode, message As String)
        SyncLock _gate
            If id <> _currentId Then Return
            _resultJson = ErrorJson(code, message)
            ' The text result is the bare message, while the JSON wraps it in the shared error
            ' envelope.
            _resultText = message
            _status = StatusError
        End SyncLock
    End Sub

#End Region

#End Region

    ''' <summary>JSON payload for a newly-obtained validation (get_validation_results tool)</summary>
    Friend Shared Function ValidationJson(problems As IEnumerable(Of IProblem)) As String
        Dim dtos As New List(Of CalmetoMcp.Core.Dto.ProblemDto)
        ' Nothing yields a result with no problems.
        If problems IsNot Nothing Then
            For Each p As IProblem In problems
                Dim dto As CalmetoMcp.Core.Dto.ProblemDto = ProblemMapper.Map(p)
                ' Problems that map to Nothing are left out, so the JSON can list fewer than
                ' were found.
                If dto IsNot Nothing Then dtos.Add(dto)
            Next
        End If
        Return CalmetoMcp.Core.Json.CalmetoJson.Serialize(
            CalmetoMcp.Core.Dto.ValidateResult.From(dtos, New List(Of String)))
    End Function

    ''' <summary>JSON payload for a tool failure (the shared Core envelope).</summary>
    Friend Shared Function ErrorJson(code As CalmetoMcp.Core.Abstractions.ErrorCode, message As String) As String
        Return CalmetoMcp.Core.Tools.ToolResult.Error(code, message, Nothing).Json
    End Function

#End Region

End Class
