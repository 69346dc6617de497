Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports NetOffice.ExcelApi.Enums
Imports iTextSharp.text.pdf
Imports ModelMakerEngine
Imports ModelMaker
Imports Amy

''' <summary>
''' General functions to process a project description file into objects
''' </summary>
Friend Module ModelFileImporter

	''' <summary>
	''' The units in curly brackets: the capture spans from the first "{" to the last "}". For
	''' example, "[Price] = 3.2 {EUR}" captures "EUR".
	''' </summary>
	Private _bracketRegex As Regex = New Regex("\{(.*)\}", RegexOptions.Compiled)

	''' <summary>
	''' Convert a .csv or Excel file to a string
	''' </summary>
	''' <param name="filePath">Path to file</param>
	''' <returns>String version of the file as a markdown code block, or an error text</returns>
	''' <exception cref="ArgumentNullException">If path is null or empty</exception>
	''' <exception cref="ArgumentException">If path doesn't resolve to an actual file</exception>
	Private Function ConvertFileToString(filePath As String) As String
		If String.IsNullOrEmpty(filePath) Then
			Throw New ArgumentNullException("Path cannot be null or empty")
		End If

		If Not File.Exists(filePath) Then
			Throw New ArgumentException($"File {filePath} does not exist.")
		End If

		Dim sheetsText As New StringBuilder
		Dim fileText As String = String.Empty
		Dim extension As String = Path.GetExtension(filePath).ToLowerInvariant()

		' Any failure inside this block, including an unsupported extension, goes to telemetry and
		' comes back as text instead of an exception. Only the argument checks above throw.
		Try
			If extension = ".csv" Then
				' Handle .csv file
				fileText = ReadAllTextFile(filePath)
			ElseIf extension.StartsWith(".xlsx") Then
				' Handle .xlsx file
				Dim sheetFiles = SaveWorkbookAsCSV(filePath)
				For Each kvp As KeyValuePair(Of String, String) In sheetFiles
					sheetsText.AppendLine($"Worksheet: {kvp.Key}")
					sheetsText.AppendLine(ReadAllTextFile(kvp.Value))
				Next
				fileText = sheetsText.ToString()
			Else
				Throw New InvalidOperationException("Unsupported file type. Only .txt and .xlsx are supported.")
			End If

			Return ConvertToMarkdown(fileText)

		Catch ex As Exception
			Telemetry.SubmitException(ex, Nothing)
			Return ResourceStrings.GetDecodedString(-225894492)
		End Try

	End Function

	''' <summary>
	''' Reads an .xlsx file and writes each of its sheets as csvs
	''' </summary>
	''' <param name="filePath">The Path to the xlsx file</param>
	''' <returns>Dictionary: Key = worksheet name, Value = path to csv</returns>
	Private Function SaveWorkbookAsCSV(filePath As String) As Dictionary(Of String, String)
		' Initialize Excel application
		Dim excelApp As New NetOffice.ExcelApi.Application

		' Open the workbook
		Dim workbook As NetOffice.ExcelApi.Workbook = excelApp.Workbooks.Open(filePath, False, True)

		' Get the text files of the workbook
		Dim TextFiles As Dictionary(Of String, String) = SaveSheetsAsFiles(workbook)

		' Clean-up: Close the workbook and quit the Excel application
		workbook.Close(False) ' Close without saving changes
		excelApp.Quit()

		Return TextFiles
	End Function

	''' <summary>
	''' Save the sheets of a workbook as csvs in a subdirectory
	''' </summary>
	''' <param name="workbook">The workbook to read</param>
	''' <returns>Dictionary of the sheet names and the file paths to the csv files</returns>
	Public Function SaveSheetsAsFiles(workbook As NetOffice.ExcelApi.Workbook) As Dictionary(Of String, String)
		Dim csvFiles As New Dictionary(Of String, String)

		' Directory to save CSV files
		Dim wbPath = workbook.FullName
		' The CSV files go next to the workbook in a "<name>.Worksheets" folder, so "plan.xlsx"
		' gives "plan.Worksheets\Sheet1.csv".
		Dim directoryPath = Path.Combine(Path.GetDirectoryName(wbPath), Path.GetFileNameWithoutExtension(wbPath) & ".Worksheets")

		' CreateDirectory does nothing when the folder already exists.
		Directory.CreateDirectory(directoryPath)

		For Each worksheet As NetOffice.ExcelApi.Worksheet In workbook.Sheets
			Dim csvFilePath As String = Path.Combine(directoryPath, $"{worksheet.Name}.csv")
			worksheet.SaveAs(csvFilePath, XlFileFormat.xlCSV)
			' Add throws on a duplicate key, and Excel keeps sheet names unique within a workbook.
			csvFiles.Add(worksheet.Name, csvFilePath) ' Add name and path to dictionary
		Next

		Return csvFiles
	End Function

	''' <summary>
	''' Reads a file as text
	''' </summary>
	''' <param name="filepath">Path to file</param>
	''' <returns>Text of the file, one line break per line</returns>
	Private Function ReadAllTextFile(ByVal filepath As String) As String
		Dim returnString As New StringBuilder

		' Line endings become Environment.NewLine, and one is added after the last line as well.
		For Each line In File.ReadAllLines(filepath)
			returnString.AppendLine(line)
		Next
		Return returnString.ToString
	End Function

	''' <summary>
	''' Converts a string to markdown
	''' </summary>
	''' <param name="input">String to convert</param>
	''' <returns>String with the codeblock markdown</returns>
	Private Function ConvertToMarkdown(input As String) As String
		Dim retVal As New StringBuilder("```")
		retVal.AppendLine()
		' Input that already ends with a line break leaves a blank line before the closing fence,
		' so "a,b" plus a line break becomes "```", "a,b", "", "```".
		retVal.AppendLine(input)
		retVal.AppendLine("```")
		Return retVal.ToString()
	End Function

	''' <summary>
	''' Parse LLM response text for bracketed equations
	''' </summary>
	''' <param name="responses">LLM response text</param>
	''' <returns>List of imported equations</returns>
	Friend Function ParseEquationText(responses As String) As List(Of ImportedEquation)
		Return ParseEquationMatches(responses)
	End Function

	''' <summary>
	''' Parse all responses of the assistant for bracketed equations
	''' </summary>
	''' <param name="wrapper">The assistant holding the responses</param>
	''' <returns>List of imported equations</returns>
	Friend Function ParseAmyResponses(wrapper As AmyWrapperBase) As List(Of ImportedEquation)
		Dim variables As New List(Of ImportedEquation)

		' Responses are parsed in order, so equations keep the order of the conversation.
		For Each response As String In wrapper.AllResponses()
			variables.AddRange(ParseEquationText(response.ToString()))
		Next

		Return variables
	End Function

	''' <summary>
	''' Go through LLM response text, returning a list of recognized variables (in brackets and with an equals sign following)
	''' </summary>
	''' <param name="responses">LLM response text to be searched</param>
	Friend Function ParseEquationMatches(responses As String) As List(Of ImportedEquation)
		Dim variables As New List(Of ImportedEquation)

		' Only a bracketed run without nested brackets counts, and only when the next non-space
		' character is "=". The match runs on to the end of the line, so it holds the equation too.
		Dim RegexPattern As String = "\[([^\[\]]+)\]\s*=.*"

		For Each found As Match In Regex.Matches(responses, RegexPattern)
			If Not found.Success Then Continue For

			Dim imported As ImportedEquation = ParseVariables(found.Value)
			If Not IsNothing(imported) Then
				variables.Add(imported)
			End If
		Next

		Return variables

	End Function

	''' <summary>
	''' Convert variable text into an imported equation
	''' </summary>
	''' <param name="variableText">Text representing a variable. In the case of an LLM response it will be the entire pair ([Codename],{Units}) = {Full Name}</param>
	''' <returns>Imported equation, or Nothing if the text has no equals sign</returns>
	Private Function ParseVariables(variableText As String) As ImportedEquation

		'Split the variable text between codename and full name
		Dim Parts As String() = variableText.Split(New Char() {"="c}, 2)

		' Check if there are exactly 2 parts after the split
		If Parts.Length = 2 Then

			' Separate the equation, codename, units
			Dim equation As String = Parts(1).Trim()
			' The constant flag below is read from the end of the whole text, not from a star
			' stripped here.
			Dim codename As String = Parts(0).Trim.TrimEnd("*")
			Dim units = String.Empty

			' remove brackets if they are there
			If codename.StartsWith("[") Then
				codename = codename.Substring(1)
			End If
			If codename.EndsWith("]") Then
				codename = codename.Substring(0, codename.Length - 1)
			End If

			'Check the variable text against the regex
			Dim matches As MatchCollection = _bracketRegex.Matches(variableText)
			' If successful, separate the units out
			If matches.Count > 0 Then
				units = matches(0).Groups(1).Value
				' Once units are found, everything from the first "{" onward is dropped, so
				' "Sales {EUR}" becomes "Sales".
				equation = equation.Split(New Char() {"{"c}, 2)(0).Trim()
			End If

			' Put the string together to make the imported equation
			Dim isConstant As Boolean = variableText.Trim.EndsWith("*")

			' The text after "=" becomes the equation, and the curly-bracket capture becomes the
			' units. Trim removes any brackets left on either end of the name.
			Return New ImportedEquation(codename.Trim("[", "]"), equation, units, isConstant)
		End If

		' Text without "=" yields Nothing, and every caller skips it.
		Return Nothing
	End Function

	''' <summary>
	''' Apply equations and units to the schematic from the input list
	''' </summary>
	''' <param name="project">Project to modify</param>
	''' <param name="screen">The UI mechanisms through which edits to the model are made</param>
	''' <param name="lines">List of lines, each one containing a bracketed variable and its equation</param>
	''' <param name="overwrite">Function which decides whether an equation is written or kept as a comment</param>
	Friend Sub ImportEquationLines(project As IProject, screen As MainScreen, lines As List(Of String), overwrite As Func(Of String, Boolean))
		Dim wasSuppressAlertsSet As Boolean = UIGlobals.SuppressAlerts

		' Alerts stay suppressed for the whole batch. Finally restores the previous setting rather
		' than False, so an outer caller's suppression survives.
		UIGlobals.SuppressAlerts = True
		Try

			For Each line In lines
				' Populate the variable object
				Dim imported As ImportedEquation = ParseVariables(line)
				If imported Is Nothing Then Continue For
				Dim varName = imported.GetName().ToUpper()

				' Find the target in the schematic
				Dim targetEquationNodes = project.EquationNodes().Where(Function(eq) eq.Name.ToUpper = varName)
				Dim node As IEquationNode = Nothing

				If targetEquationNodes.Any Then
					node = targetEquationNodes.First
					' AndAlso binds tighter than OrElse. Sum-of-above nodes are always skipped,
					' but balances are skipped only when they are also report line items.
					If node.IsBalance AndAlso node.IsReportLineItem OrElse node.IsSumOfAbove Then
						Continue For
					End If
				End If

				' A marker in the equation text makes this line a balance. A missing node is
				' created as a balance, and an existing node that is not a stock is converted to
				' one.
				If imported.GetEquation().Contains(ResourceStrings.GetDecodedString(-225894890)) Then
					If node Is Nothing Then
						node = project.AddNewBalance()
					ElseIf Not TypeOf node Is IStockNode Then
						screen.CmdChangeToBalance(New List(Of INode) From {node})
					End If
					If Not String.IsNullOrEmpty(imported.GetUnits()) Then
						node.Units = New Unit(imported.GetUnits())
					End If

					Dim equation As String
					' An equation that already starts with the prefix is used as it is. Otherwise
					' the name and the equation are wrapped in the surrounding pieces.
					If imported.GetEquation().StartsWith(ResourceStrings.GetDecodedString(-225894878)) Then
						equation = imported.GetEquation()
					Else
						equation = ResourceStrings.GetDecodedString(-225894854) & imported.GetName() & ResourceStrings.GetDecodedString(-225898014) & imported.GetEquation() & ResourceStrings.GetDecodedString(-225898008)
					End If
					ApplyEquationVariables(node, equation, overwrite)
				Else
					If node Is Nothing Then
						node = project.AddNewVariable()
					End If
					' A node found as a stock is converted to a flow, because a line without the
					' balance marker is written as a plain variable.
					If TypeOf node Is IStockNode Then
						screen.CmdChangeToFlow(New List(Of INode) From {node})
					End If
					If Not String.IsNullOrEmpty(imported.GetUnits()) Then
						node.Units = New Unit(imported.GetUnits())
					End If
					ApplyEquationVariables(node, imported.GetEquation(), overwrite)
				End If

				' The name is assigned even to a node that was found, so an existing node takes
				' the imported casing.
				node.Name = imported.GetName()
				' The constant flag is applied only to placeholders and inputs; other nodes keep
				' their own flag.
				If node.IsPlaceholder OrElse node.IsInput Then
					node.IsConstant = imported.GetIsConstant()
				End If
			Next
		Finally
			UIGlobals.SuppressAlerts = wasSuppressAlertsSet
		End Try
	End Sub

	''' <summary>
	''' Apply LLM responses to the current base schematic
	''' </summary>
	''' <param name="project">Project to modify</param>
	''' <param name="wrapper">The assistant holding the responses</param>
	''' <param name="overwrite">Function which decides whether an equation is written or kept as a comment</param>
	Friend Sub ImportAmyResponses(project As IProject, wrapper As AmyWrapperBase, overwrite As Func(Of String, Boolean))

		For Each variable In ParseAmyResponses(wrapper)
			' Populate the variable object
			Dim varName = variable.GetName().ToUpper

			' Apply to the schematic
			Dim targetEquationNodes = project.EquationNodes().Where(Function(eq) eq.Name.ToUpper = varName)
			Dim node As IEquationNode
			' Unlike the line import, this neither converts between balance and flow nor sets
			' units or the constant flag. A node that is found keeps its name and type.
			If targetEquationNodes.Any Then
				node = targetEquationNodes.First
			Else
				node = project.AddNewVariable
				node.Name = variable.GetName()
			End If

			ApplyEquationVariables(node, variable.GetEquation(), overwrite)
		Next

	End Sub

	''' <summary>
	''' Set values from LLM responses
	''' </summary>
	''' <param name="eq">Equation node to make the variable from</param>
	''' <param name="value">The equation text, formatted as a value whenever possible (0.2 instead of 20%)</param>
	''' <param name="overwrite">Function which returns a boolean that determines whether the equation should be overwritten</param>
	Private Sub ApplyEquationVariables(eq As IEquationNode, value As String, overwrite As Func(Of String, Boolean))

		Dim number As Double
		value = value.Trim

		' Write the equation if we are instructed to overwrite, otherwise keep the value as a comment
		If overwrite(value) Then
			' Numeric text for a percent input or placeholder is divided by 100, so "20" is stored
			' as "0.2". TryParse and ToString use the current culture. Text such as "20%" does not
			' parse and is stored unchanged.
			If eq.Units.IsPercent AndAlso
			 (eq.IsInput OrElse eq.IsPlaceholder) Then
				' If we're trying to set % for an input and the value is unparseable to double, store value as it is
				' Otherwise, when an input also has a unit of percent, set it to a decimal number
				Dim isNumber = Double.TryParse(value, number)
				If Not isNumber Then
					eq.EquationLocal = value
				Else
					eq.EquationLocal = (number / 100).ToString()
				End If
			Else
				' If there are no percent units, proceed normally
				eq.EquationLocal = value
			End If
		Else
			' When overwrite declines, the equation is left untouched and the text replaces the
			' comment.
			eq.Comment = value
		End If

	End Sub

	''' <summary>
	''' Read the text of a project description file
	''' </summary>
	''' <param name="filePath">Path to the file</param>
	''' <returns>The text of the file</returns>
	Public Function ExtractFileText(filePath As String) As String
		If String.IsNullOrEmpty(filePath) Then
			Throw New ArgumentNullException(ResourceStrings.GetDecodedString(-225898000))
		End If

		Dim fileText As String
		' The extension is lowercased, so ".PDF" and ".pdf" take the same branch.
		Dim extension As String = Path.GetExtension(filePath).ToLower()

		If extension = ResourceStrings.GetDecodedString(-225897987) Then
			fileText = ResourceStrings.GetDecodedString(-225898072) & ReadPdfText(filePath)
		ElseIf extension = ResourceStrings.GetDecodedString(-225898102) OrElse extension = ResourceStrings.GetDecodedString(-225898089) Then
			fileText = ResourceStrings.GetDecodedString(-225898072) & ReadWordText(filePath)
		ElseIf extension = ResourceStrings.GetDecodedString(-225898077) Then
			fileText = ResourceStrings.GetDecodedString(-225898072) & File.ReadAllText(filePath)
		ElseIf extension.StartsWith(".xlsx") Then
			' ConvertFileToString returns error text instead of throwing, so this result can be
			' the prefix followed by that error text.
			fileText = ResourceStrings.GetDecodedString(-225898153) & ConvertFileToString(filePath)
		Else
			' Any other extension throws, and the message includes the extension.
			Throw New ArgumentException(ResourceStrings.GetDecodedString(-225898223) & extension)
		End If

		Return fileText
	End Function

	''' <summary>
	''' Describe all top level groups which aren't input groups
	''' </summary>
	Public Function ExportNonInputGroups(project As IProject) As String
		Dim sb As New StringBuilder

		For Each group In project.TopLevelGroups.Where(Function(g) Not g.IsInputsGroup)
			sb.AppendLine(DescribeGroup(group))
		Next

		Return sb.ToString()
	End Function

	''' <summary>
	''' Describe the first top level input group
	''' </summary>
	Public Function ExportFirstInputsGroup(project As IProject) As String
		Dim inputsGroup As IGroupNode = project.TopLevelGroups.Where(Function(g) g.IsInputsGroup).FirstOrDefault()

		' A project without an inputs group gives an empty string.
		If inputsGroup Is Nothing Then
			Return String.Empty
		End If

		Return DescribeGroup(inputsGroup)
	End Function

	''' <summary>
	''' Describe a group with the names of its equation nodes and its subgroups
	''' </summary>
	Public Function DescribeGroup(group As IGroupNode) As String
		Dim sb As StringBuilder
		Dim groupName As String = group.FullyQualifiedName
		sb = New StringBuilder

		sb.AppendLine(ResourceStrings.GetDecodedString(-225898191) & groupName & ResourceStrings.GetDecodedString(-225898191))

		For Each eq In group.Children.OfType(Of IEquationNode)()
			sb.AppendLine(ResourceStrings.GetDecodedString(-225898184) & eq.Name & ResourceStrings.GetDecodedString(-225898304))
		Next

		For Each subGroup In group.Children.OfType(Of IGroupNode)()
			' Model-constants subgroups are left out at every depth.
			If Not subGroup.IsModelConstantsGroup Then
				sb.AppendLine(DescribeGroup(subGroup))
			End If
		Next

		Return sb.ToString()
	End Function

	''' <summary>
	''' Describe a group with the equations of its nodes which are neither inputs nor placeholders
	''' </summary>
	Friend Function DescribeGroupEquations(group As IGroupNode, includeSubgroups As Boolean, detailed As Boolean) As String
		Dim sb As New StringBuilder

		If group.IsTopLevelNode Then
			sb.AppendLine(ResourceStrings.GetDecodedString(-225898296) & group.Name)
		Else
			sb.AppendLine(ResourceStrings.GetDecodedString(-225898280) & group.Name)
		End If

		' Inputs and placeholders are omitted, and only computed equations are listed.
		For Each eq In group.Children.OfType(Of IEquationNode)().Where(Function(e) Not e.IsInput AndAlso Not e.IsPlaceholder)
			sb.Append(eq.Name)
			sb.Append("="c)
			sb.AppendLine(eq.EquationDRATAREXInternal)
		Next

		' Subgroups always recurse with True, so the whole subtree is described. Unlike
		' DescribeGroup, constants groups are included here.
		If includeSubgroups Then
			For Each subGroup In group.Children.OfType(Of IGroupNode)()
				sb.AppendLine(DescribeGroupEquations(subGroup, True, detailed))
			Next
		End If

		Return sb.ToString()
	End Function

	''' <summary>
	''' Describe the equations of all top level groups and their subgroups
	''' </summary>
	Friend Function DescribeProjectGroups(project As IProject, detailed As Boolean) As String
		Dim sb As New StringBuilder

		For Each group In project.TopLevelGroups
			sb.AppendLine(DescribeGroupEquations(group, True, detailed))
		Next

		Return sb.ToString()
	End Function

	''' <summary>
	''' Read the text of all pages of a pdf file
	''' </summary>
	Private Function ReadPdfText(filePath As String) As String
		Using reader As New PdfReader(filePath)
			Dim sb As New StringBuilder(ResourceStrings.GetDecodedString(-225898262))
			sb.AppendLine()
			' iText numbers pages from 1, and pages are joined with no separator.
			For page As Integer = 1 To reader.NumberOfPages
				sb.Append(iTextSharp.text.pdf.parser.PdfTextExtractor.GetTextFromPage(reader, page))
			Next
			Return sb.ToString()
		End Using
	End Function

	''' <summary>
	''' Read the text of a Word document
	''' </summary>
	Private Function ReadWordText(filePath As String) As String
		Dim wordApp As New NetOffice.WordApi.Application
		wordApp.Visible = False

		Dim document As NetOffice.WordApi.Document = wordApp.Documents.Open(filePath, False, True)
		Dim documentText As String = ResourceStrings.GetDecodedString(-225898333) & document.Content.Text

		document.Close()
		wordApp.Quit()

		Return documentText
	End Function

	''' <summary>
	''' Collect the meanings of the placeholders on the report lines
	''' </summary>
	''' <returns>Dictionary: Key = report line name, Value = full name of the standard description</returns>
	Friend Function CollectPlaceholderMeanings(project As IProject, skipMarkedReports As Boolean, useUnNegatedNames As Boolean) As Dictionary(Of String, String)
		Dim reportLine As IReportLine
		Dim meanings As New Dictionary(Of String, String)

		For Each report As IReport In project.Reports
			If skipMarkedReports Then
				' Reports whose title starts with the marker are skipped only when
				' skipMarkedReports is set.
				If report.Title.StartsWith(ResourceStrings.GetDecodedString(-225898389)) Then
					Continue For
				End If
			End If

			For i As Integer = 0 To report.ReportLines.Count - 1
				reportLine = report.ReportLines(i)
				If reportLine.AssociatedSchematicNode IsNot Nothing AndAlso Not reportLine.IsSumOfAbove AndAlso reportLine.AssociatedSchematicNode.IsPlaceholder Then
					Dim lineName As String
					' The choice of name decides the key, so negated and un-negated lines may
					' collapse into one entry or stay separate.
					If useUnNegatedNames Then
						lineName = reportLine.UnNegatedName
					Else
						lineName = reportLine.Name
					End If

					' The first report line with a given name wins, and later lines with the same
					' name in any report are ignored.
					If Not meanings.ContainsKey(lineName) Then
						Dim meaning As INodeMeaning = reportLine.AssociatedSchematicNode.StandardDescription
						If meaning Is Nothing Then
							' A missing description is stored as an empty string, so the name is
							' still recorded.
							meanings.Add(lineName, String.Empty)
						Else
							meanings.Add(lineName, meaning.FullName)
						End If
					End If
				End If
			Next
		Next

		Return meanings
	End Function

	''' <summary>
	''' Set the start date, the number of periods and the time step of the project
	''' </summary>
	Friend Sub SetTimeAxis(project As IProject, screen As MainScreen, startDate As DateTime, periods As Integer, stepSize As timeStep)
		Dim axisNode As ITimeNode = NodeFactory.Instance.TimeNode()
		axisNode.StartDate = startDate
		axisNode.TimeStep = stepSize
		axisNode.NumberOfPeriods = periods

		' Only the primary axis is passed, built from a new time node.
		screen.UpdateTime(project, New Dictionary(Of TimeAxis, ITimeNode) From {{TimeAxis.Primary, axisNode}}, False)
	End Sub

	''' <summary>
	''' Get the placeholders without an equation
	''' </summary>
	Friend Function GetEmptyPlaceholders(project As IProject) As IEnumerable(Of IEquationNode)
		' The query is evaluated lazily, so it reflects the project at the time it is enumerated.
		Return project.EquationNodes().Where(Function(eq) eq.IsPlaceholder AndAlso String.IsNullOrEmpty(eq.EquationDRATAREXInternal))
	End Function

	''' <summary>
	''' List the names of the equation nodes which have an equation or sum the lines above
	''' </summary>
	Friend Function ListEquationNamesWithValue(project As IProject) As List(Of String)
		' Sum-of-above nodes count as having a value even when their equation is empty.
		Return project.EquationNodes().Where(Function(eq) Not String.IsNullOrEmpty(eq.EquationDRATAREXInternal) OrElse eq.IsSumOfAbove).Select(Function(eq) eq.Name).ToList()
	End Function

	''' <summary>
	''' List the names of all equation nodes
	''' </summary>
	Friend Function ListAllNodeNames(project As IProject) As List(Of String)
		Return project.EquationNodes().Select(Function(eq) eq.Name).ToList()
	End Function

	''' <summary>
	''' Get the names of the inputs and placeholders
	''' </summary>
	Friend Function GetInputOrPlaceholderNames(project As IProject) As IEnumerable(Of String)
		' The query is evaluated lazily, like GetEmptyPlaceholders.
		Return project.EquationNodes().Where(Function(eq) eq.IsInput OrElse eq.IsPlaceholder).Select(Function(eq) eq.Name)
	End Function

	''' <summary>
	''' A variable parsed from a project description
	''' </summary>
	Friend NotInheritable Class ImportedEquation
		''' <summary>
		''' All fields are read-only, so a parsed equation never changes after construction.
		''' </summary>
		ReadOnly _name As String
		ReadOnly _equation As String
		ReadOnly _units As String
		ReadOnly _isConstant As Boolean

		Public Sub New(name As String, equation As String, units As String, isConstant As Boolean)

			_name = name
			_equation = equation
			_units = units
			_isConstant = isConstant

		End Sub

		Public Function GetName() As String
			Return _name
		End Function

		Public Function GetEquation() As String
			Return _equation
		End Function

		Public Function GetUnits() As String
			Return _units
		End Function

		Public Function GetIsConstant() As Boolean
			Return _isConstant
		End Function

	End Class

End Module
