''' <summary>
''' Wraps an issue message; a server message is sent to telemetry on construction and is the only
''' kind flagged as submittable.
''' </summary>
Friend NotInheritable Class IssueReport

    Private ReadOnly detail As String
    Private ReadOnly submitEnabled As Boolean

    Friend Sub New(message As String, isServerMessage As Boolean)
        detail = message
        submitEnabled = isServerMessage

        If isServerMessage Then
            ' Sent once per instance, with a prefix that marks the message as coming from the
            ' server.
            ModelMakerEngine.Telemetry.SubmitIssue("Claude Server Message: " + message, Nothing)
        End If
    End Sub

    Friend Function GetDetail() As String
        Return Me.detail
    End Function

    Friend Function IsSubmitEnabled() As Boolean
        Return Me.submitEnabled
    End Function

End Class
