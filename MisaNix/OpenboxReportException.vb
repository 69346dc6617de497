''' <summary>An error whose message is ready to show the user.</summary>
Public Class OpenboxReportException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
