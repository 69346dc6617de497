Imports System.Text.RegularExpressions
Imports Amy
Imports ModelMakerEngine

Module ModelFormulaGenerator

	Private insideLink As New Regex(ResourceStrings.GetDecodedString(-225895215), RegexOptions.Compiled)

	Friend Sub Generate(amyWrapper As AmyWrapperBase, project As IProject, clearOutput As Action(Of String), onOutput As Action(Of String))
		WriteComponents(amyWrapper, project, clearOutput, onOutput)
	End Sub

	Private Sub WriteComponents(amyWrapper As AmyWrapperBase, project As IProject, clearOutput As Action(Of String), onOutput As Action(Of String))
#If DebugPromptAgents = False Then
		' The Try wraps the whole loop, so one failure stops all remaining components and goes on to
		' the caller.
		Try
#End If
		For Each pair In ModelFileImporter.CollectPlaceholderMeanings(project, True, True)
			Dim component As String = pair.Key

			Dim summary = amyWrapper.GetRelevantSummary(component)

			Dim prompt = "Let's think step by step. Given the following description: " & summary & " please write a formula for the component named " & component & " according to this command: " & pair.Value & ResourceStrings.GetDecodedString(-225895347)
			Dim examples = amyWrapper.FewShotComponents(prompt, 0.0, 3)

			WriteComponentAndDependencies(amyWrapper, project, component, examples, clearOutput, onOutput, 0)
		Next
#If DebugPromptAgents = False Then
		Catch ex As Exception
			Debugger.Break()
			Throw
		End Try
#End If
	End Sub

	Private Sub WriteComponentAndDependencies(amyWrapper As AmyWrapperBase, project As IProject, component As String, examples As String, clearOutput As Action(Of String), onOutput As Action(Of String), depth As Integer)
		'Requires recursion, as it may result in some deps also having prompt links (e.g. first draft of a design naturally contains output from prior design, or some other prior runs). In such cases, we need to define these too.

		If depth > 3 Then
			' Depth starts at 0, so components are written at most four levels deep (0 through 3).
			' This bounds the recursion if responses keep linking new names.
			Return
		End If

		'Determine any new components added in response that need to be processed.
		Dim componentsBeforeProcessing = ModelFileImporter.ListAllNodeNames(project)
		' The name list is captured before the call so that links to components that already
		' existed are not written again.
		Dim response = amyWrapper.WriteOneFormulaOrAssumptionFor(examples, component)
		onOutput.Invoke(response)
		Dim newComponents = GetPromptLinksFromResponse(response, componentsBeforeProcessing)
		For Each newComponent In newComponents
			' Dependencies reuse the root component's examples rather than fetching their own.
			WriteComponentAndDependencies(amyWrapper, project, newComponent, examples, clearOutput, onOutput, depth + 1)
		Next
	End Sub

	Private Function GetPromptLinksFromResponse(response As String, existingComponentNames As List(Of String)) As List(Of String)
		Dim linksFound As New List(Of String)
		For Each match In insideLink.Matches(response)
			Dim component = match.ToString().TrimEnd("]"c).TrimStart("["c)

			If existingComponentNames.Contains(component) Then
				Continue For
			End If

			' Each new link is followed once per response, in first-seen order.
			If Not linksFound.Contains(component) Then
				linksFound.Add(component)
			End If
		Next
		Return linksFound
	End Function

End Module
