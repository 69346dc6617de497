Imports CalmetoMcp.Core.Dto
Imports ModelMakerEngine

''' <summary>
''' Turns an engine problem into the shared problem shape: Error and ModelError are "error",
''' Warn is "warning", anything else "info".
''' </summary>
Friend NotInheritable Class ProblemMapper
    Friend Shared Function Map(p As IProblem) As ProblemDto
        If p Is Nothing Then Return Nothing
        Return New ProblemDto With {.Code = p.Code, .Severity = SeverityName(p.Severity), .Message = p.Message,
            .Item = If(String.IsNullOrEmpty(p.ItemName), Nothing, p.ItemName)}
    End Function

    Friend Shared Function SeverityName(s As Severity) As String
        Select Case s
            Case Severity.Error, Severity.ModelError : Return "error"
            Case Severity.Warn : Return "warning"
            Case Else : Return "info"
        End Select
    End Function
End Class
