Imports Newtonsoft.Json.Linq

Partial Public Class AddinModule

    ''' <summary>One tool per CalmetoSession handler; each reads its arguments and returns the handler's text.</summary>
    Friend Shared Function McpTools() As Tools
        ' The session instance is fetched once here and captured by the handlers that call
        ' instance methods (PasteScope, Submit, GetStatus and the two result getters), so those
        ' tool calls share the session current when McpTools ran. The other handlers call members
        ' through the CalmetoSession type name.
        Dim s = CalmetoSession.Instance
        ' Each handler receives the call's arguments token and returns text. Non-string results
        ' are converted, as with Submit's id via ToString. Defaults differ between tools:
        ' replace_existing falls back to False for paste_scope but True for submit_model. A
        ' missing submission_id reads as 0, which the descriptions define as the latest
        ' submission.
        Return New Tools From {
            New ToolBuilder("paste_scope", "Paste a model written as DRATAREX text ([Name] = formula lines; reports as <r>item, item</r>) into Calmeto.",
                Function(a) s.PasteScope(ArgText(a, "text"), ArgBool(a, "replace_existing", False))).
                AddParameter("text", "string", "The DRATAREX text.", True).
                AddParameter("replace_existing", "boolean", "Close the open model and paste into a new one.").Build(),
            New ToolBuilder("validate", "Validate the open model and list its problems.",
                Function(a) ValidationText(CalmetoSession.RunValidation(ArgBool(a, "with_preview", False)))).
                AddParameter("with_preview", "boolean", "Validate the preview model (adds circular references).").Build(),
            New ToolBuilder("validate_in_background", "Start validating the open model in the model window and return at once.",
                Function(a) If(CalmetoSession.ValidateInBackground(ArgBool(a, "show_alerts", False)), "Validation started", "Validation could not be started")).
                AddParameter("show_alerts", "boolean", "Let the model window show its alerts.").Build(),
            New ToolBuilder("get_current_issues", "The problems found by the latest validation of the open model.",
                Function(a) CalmetoSession.CurrentIssuesText()).Build(),
            New ToolBuilder("preview_model", "Render the preview model and count its problems.",
                Function(a) CalmetoSession.PreviewModel()).Build(),
            New ToolBuilder("show_focus_tree", "Show the focus-mode tree of the open model to the user.",
                Function(a) CalmetoSession.FocusTree()).Build(),
            New ToolBuilder("submit_model", "Replace (or add to) the model with DRATAREX text and validate it in the background. Returns the submission id, or 0 when one is still running.",
                Function(a) s.Submit(ArgText(a, "text"), ArgBool(a, "replace_existing", True), ArgBool(a, "with_preview", False)).ToString()).
                AddParameter("text", "string", "The DRATAREX text.", True).
                AddParameter("replace_existing", "boolean", "Replace the open model (default true).").
                AddParameter("with_preview", "boolean", "Validate the preview model.").Build(),
            New ToolBuilder("get_status", "The status of a submission: pending, running, ready, error or unknown.",
                Function(a) s.GetStatus(ArgLong(a, "submission_id"))).
                AddParameter("submission_id", "integer", "The id submit_model returned; 0 for the latest.").Build(),
            New ToolBuilder("get_validation_results", "The validation results of a submission as JSON.",
                Function(a) s.GetValidationJson(ArgLong(a, "submission_id"))).
                AddParameter("submission_id", "integer", "The id submit_model returned; 0 for the latest.").Build(),
            New ToolBuilder("get_validation_text", "The validation results of a submission as readable text.",
                Function(a) s.GetValidationText(ArgLong(a, "submission_id"))).
                AddParameter("submission_id", "integer", "The id submit_model returned; 0 for the latest.").Build()}
    End Function

    ''' <summary>The COM automation object other add-ins reach.</summary>
    Friend Shared Function ComApi() As OpenboxApi
        ' A new instance is made on every call. At start-up it is called once and its result is
        ' stored as the automation object.
        Return New OpenboxApi()
    End Function

    Private Shared Function ValidationText(problems As List(Of ModelMakerEngine.IProblem)) As String
        ' RunValidation gives Nothing when there is no model, and this becomes a fixed message
        ' rather than an empty problem list.
        Return If(problems Is Nothing, "There is no current model", ProblemTextFormatter.Format(problems))
    End Function

    Private Shared Function ArgText(args As JToken, name As String) As String
        ' Yields an empty string when the arguments are not a JSON object or the key is absent.
        ' Other token types are turned into text, so {"text": 5} gives "5".
        Return If(TryCast(args, JObject)?(name)?.ToString(), "")
    End Function

    Private Shared Function ArgBool(args As JToken, name As String, fallback As Boolean) As Boolean
        ' Both an absent key and an explicit JSON null take the fallback. For example,
        ' {"show_alerts": null} uses the caller's default rather than False.
        Dim v = TryCast(args, JObject)?(name)
        Return If(v Is Nothing OrElse v.Type = JTokenType.Null, fallback, v.Value(Of Boolean)())
    End Function

    Private Shared Function ArgLong(args As JToken, name As String) As Long
        ' Absent or null gives 0, the value the tools treat as the latest submission.
        Dim v = TryCast(args, JObject)?(name)
        Return If(v Is Nothing OrElse v.Type = JTokenType.Null, 0L, v.Value(Of Long)())
    End Function
End Class
