Imports System.Text
Imports ModelMakerEngine

''' <summary>
''' The readable summary of validation problems: a count line, then one line per problem, errors
''' first, then warnings, then the rest.
''' </summary>
Friend NotInheritable Class ProblemTextFormatter
    Friend Shared Function Format(problems As IEnumerable(Of IProblem)) As String
        Dim list = If(problems, Enumerable.Empty(Of IProblem)()).Where(Function(p) p IsNot Nothing).ToList()
        If list.Count = 0 Then Return "No problems found."
        Dim sb As New StringBuilder()
        sb.Append(list.Count).Append(" problem(s): ").
            Append(list.Where(Function(p) ProblemMapper.SeverityName(p.Severity) = "error").Count()).Append(" error(s), ").
            Append(list.Where(Function(p) p.Severity = Severity.Warn).Count()).AppendLine(" warning(s).")
        For Each p In list.OrderBy(Function(x) If(ProblemMapper.SeverityName(x.Severity) = "error", 0, If(x.Severity = Severity.Warn, 1, 2)))
            sb.Append("- ").Append(ProblemMapper.SeverityName(p.Severity)).Append(": ").AppendLine(p.Message)
        Next
        Return sb.ToString()
    End Function
End Class
