Imports System.Text.RegularExpressions
Imports ModelMaker
Imports ModelMakerEngine

Namespace Amy

    ''' <summary>
    ''' Reads DRATAREX text into a model: formula lines "[Name] = formula" (also inside &lt;f&gt; tags,
    ''' with optional {units} at the end and a trailing * for a constant) and reports written as
    ''' &lt;r&gt;item, item&lt;/r&gt;. A formula starting with BEG() makes its item a balance. The model is
    ''' changed on the model window's UI thread.
    ''' </summary>
    Public Module TextConverter

        Private ReadOnly formulaLine As New Regex("^\s*(?:<f>\s*\[?(?<n>[^\[\]=<>]+?)\]?|\[(?<n>[^\[\]]+)\])\s*=(?<f>.*?)(?:</f>)?\s*$", RegexOptions.Multiline)
        Private ReadOnly trailingUnits As New Regex("^(?<f>.*?)\s*\{(?<u>[^{}]*)\}$")
        Private ReadOnly numberList As New Regex("^\s*-?[\d.]+%?(\s*[,;]\s*-?[\d.]+%?)*\s*$")
        Private ReadOnly reportTags As New Regex("<r>(.*?)</r>", RegexOptions.Singleline Or RegexOptions.IgnoreCase)

        Private Sub onUiThread(dispatcher As ModelDispatcher, work As Action)
            If dispatcher Is Nothing Then work() Else dispatcher.Invoke(work)
        End Sub

        ''' <summary>
        ''' Adds or updates one item per formula line. An item that already has a formula keeps it
        ''' unless overwrite is set; the new formula then goes to its comment. Formulas isValid
        ''' refuses are still stored (validation reports them) and, with showInvalid, listed in an alert.
        ''' </summary>
        Public Sub AddFormulasToModel(text As String, screen As MainScreen, project As IProject, dispatcher As ModelDispatcher,
                                      isValid As Func(Of String, Boolean), overwrite As Boolean, showInvalid As Boolean)
            Dim invalid As New List(Of String)
            Dim lines = formulaLine.Matches(If(text, "").Replace(vbCr, ""))
            onUiThread(dispatcher,
                Sub()
                    For Each m As Match In lines
                        Dim name = m.Groups("n").Value.Trim()
                        Dim formula = m.Groups("f").Value.Trim()
                        Dim isConstant = formula.EndsWith("*")
                        If isConstant Then formula = formula.TrimEnd("*"c).Trim()
                        Dim units As String = Nothing
                        Dim u = trailingUnits.Match(formula)
                        If u.Success AndAlso Not numberList.IsMatch(u.Groups("u").Value) Then
                            units = u.Groups("u").Value.Trim()
                            formula = u.Groups("f").Value.Trim()
                        End If
                        Dim isBalance = formula.Replace(" ", "").StartsWith("BEG()", StringComparison.OrdinalIgnoreCase)

                        Dim node = project.FindEqnNodeByName(name, False)
                        Dim isNew = node Is Nothing
                        If isNew Then
                            node = If(isBalance, project.AddNewBalance(), project.AddNewVariable())
                            node.Name = name
                        ElseIf node.EquationDRATAREXInternal <> "" AndAlso Not overwrite Then
                            node.Comment = formula
                            Continue For
                        ElseIf isBalance <> node.IsBalance Then
                            If isBalance Then screen.CmdChangeToBalance(New List(Of INode) From {node}) Else screen.CmdChangeToFlow(New List(Of INode) From {node})
                        End If

                        node.EquationLocal = formula
                        If units IsNot Nothing Then node.Units = New Unit(units)
                        If isConstant Then node.IsConstant = True
                        If isNew AndAlso node.IsInput Then
                            node.Group = project.TopLevelGroups.FirstOrDefault(Function(g) g.IsInputsGroup)
                        End If
                        If formula <> "" AndAlso Not isValid(formula) Then invalid.Add("[" & name & "] = " & formula)
                    Next
                End Sub)
            If showInvalid AndAlso invalid.Count > 0 Then
                Messaging.ShowAlert("These formulas could not be read:" & vbCrLf & String.Join(vbCrLf, invalid))
            End If
        End Sub

        ''' <summary>
        ''' Adds each &lt;r&gt;...&lt;/r&gt; list as a report, "Report 1", "Report 2" and so on; a report
        ''' with the same lines as one the model has is not added again. Items isValid refuses as
        ''' [name] are left out.
        ''' </summary>
        Public Sub AddReportsToModel(text As String, dispatcher As ModelDispatcher, project As IProject, screen As MainScreen,
                                     isValid As Func(Of String, Boolean))
            For Each m As Match In reportTags.Matches(If(text, ""))
                Dim items = m.Groups(1).Value.Split(","c).Select(Function(s) s.Trim()).
                    Where(Function(s) s <> "" AndAlso isValid("[" & s.TrimStart("-"c).Trim() & "]")).ToList()
                If items.Count = 0 Then Continue For
                onUiThread(dispatcher,
                    Sub()
                        If project.Reports.Any(Function(r) r.ReportLines.Select(Function(l) l.Name).SequenceEqual(items, StringComparer.OrdinalIgnoreCase)) Then Return
                        Dim report = project.AddReport("Report " & (project.Reports.Count + 1))
                        For Each item In items
                            report.AddLine(item)
                        Next
                    End Sub)
            Next
        End Sub

    End Module

End Namespace
