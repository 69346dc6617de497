' Example of App: runs the model-import helpers on the files made for it (files/), and
' ModelFormulaGenerator through Amy on the OpenAI stand-in server. Argument: the server's address
' format (default http://127.0.0.1:5005/{0}/{1}).
Imports Amy
Imports ModelMaker
Imports ModelMakerEngine

''' <summary>
''' Runs each model-import helper in turn and prints its result under a heading through Show. Later
''' steps work on the project filled by earlier ones, so the order of steps matters.
''' </summary>
Module Program

    ''' <summary>
    ''' Both the files folder and the out folder are resolved against the program's own folder.
    ''' </summary>
    Private ReadOnly Here As String = AppDomain.CurrentDomain.BaseDirectory

    Sub Main(args As String())
        Dim outDir = Path.Combine(Here, "out")
        Directory.CreateDirectory(outDir)
        ' Set before anything can log, so the IssueReport step at the end writes to
        ' out/telemetry.log and can read the line back.
        Environment.SetEnvironmentVariable("CALMETO_TelemetryLog", Path.Combine(outDir, "telemetry.log"))
        ' The first argument wins, then a format already set, then the local default. Each keeps
        ' its {0} and {1} slots.
        ModelMakerOptions.ApiUrlFormat = If(args.FirstOrDefault(), If(ModelMakerOptions.ApiUrlFormat, "http://127.0.0.1:5005/{0}/{1}"))

        ' SaveSheetsAsFiles: a workbook with two sheets, each saved as CSV in budget.Worksheets.
        Dim xlsx = Path.Combine(outDir, "budget.xlsx")
        ' The workbook is built, saved and closed, then reopened from disk, so SaveSheetsAsFiles
        ' gets a workbook that has a file path.
        Dim excel As New NetOffice.ExcelApi.Application
        Dim made = excel.Workbooks.Add()
        Dim sales = CType(made.Sheets(1), NetOffice.ExcelApi.Worksheet)
        sales.Name = "Sales"
        sales.Range("A1").Value = "Loaves" : sales.Range("B1").Value = 2000
        Dim costs = made.Sheets.Add(After:=sales)
        costs.Name = "Costs"
        costs.Range("A1").Value = "Staff" : costs.Range("B1").Value = 4
        made.SaveAs(xlsx)
        made.Close(False)
        ' In Workbooks.Open the third argument is ReadOnly, so the reopened copy cannot be saved
        ' over budget.xlsx.
        Dim workbook = excel.Workbooks.Open(xlsx, False, True)
        For Each pair In ModelFileImporter.SaveSheetsAsFiles(workbook)
            ' Prints the sheet name with its parent folder/file name and the trimmed CSV text.
            Show("SaveSheetsAsFiles: " & pair.Key, Path.GetFileName(Path.GetDirectoryName(pair.Value)) & "/" & Path.GetFileName(pair.Value) & ": " & File.ReadAllText(pair.Value).Trim())
        Next
        workbook.Close(False)
        excel.Quit()

        ' ExtractFileText: its file types are hidden strings, so it takes no file here.
        Try
            ' Only ArgumentException is caught, so any other exception from this call still ends
            ' the program.
            ModelFileImporter.ExtractFileText(Path.Combine(Here, "files", "plan.txt"))
        Catch ex As ArgumentException
            Show("ExtractFileText(plan.txt)", ex.GetType().Name & " (the file types are hidden)")
        End Try

        ' ParseEquationText: the bracketed equations of an AI answer.
        Dim answer = File.ReadAllText(Path.Combine(Here, "files", "answer.txt"))
        Show("ParseEquationText", String.Join(Environment.NewLine, ModelFileImporter.ParseEquationText(answer).Select(Function(e) Describe(e))))

        ' ImportEquationLines: new and existing items, a stock turned to a flow, units, a constant,
        ' and a line the overwrite function declines (kept as the comment).
        Dim project As New Project()
        Dim screen As New MainScreen(project)
        Dim existing = project.AddNewVariable() : existing.Name = "Revenue"
        Dim stock = project.AddNewBalance() : stock.Name = "Cash"
        Show("Before ImportEquationLines", Nodes(project))
        ' Splits on CRLF or LF, drops empty lines and keeps only lines that open with a bracket.
        Dim lines = answer.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.StartsWith("[")).ToList()
        ' The function declines any value starting with "to be", and the importer keeps such a
        ' line as the comment.
        ModelFileImporter.ImportEquationLines(project, screen, lines, Function(value) Not value.StartsWith("to be"))
        Show("ImportEquationLines", Nodes(project))

        ' ImportAmyResponses: an existing percent input given 20 stores 0.2.
        AIWrapperFactory.SetAPIKey(LLMToUse.ClaudeSonnet4_5, "example-key")
        Dim amy = AIWrapperFactory.AI(AmyType.EditModel, Function(d) Nothing)
        Dim growth = project.AddNewVariable() : growth.Name = "Growth rate" : growth.EquationLocal = "5" : growth.Units = New Unit("%")
        ' Wait blocks until the answer has arrived, so the parse below sees it.
        amy.GetResponse("Please set" & vbLf & "[Growth rate] = 20" & vbLf & "[Loaves sold] = 2000", False).Wait()
        Show("ParseAmyResponses", String.Join(Environment.NewLine, ModelFileImporter.ParseAmyResponses(amy).Select(Function(e) Describe(e))))
        ' The function accepts every value. Growth rate already exists with % units, so 20 is
        ' stored as 0.2.
        ModelFileImporter.ImportAmyResponses(project, amy, Function(value) True)
        Show("ImportAmyResponses", Nodes(project))

        ' Describing groups.
        Dim inputs = project.TopLevelGroups.First(Function(g) g.IsInputsGroup)
        ' Growth is moved into the Inputs group before the group exports, so it appears in them.
        growth.Group = inputs
        Show("DescribeGroup(Inputs)", ModelFileImporter.DescribeGroup(inputs))
        Show("ExportNonInputGroups", ModelFileImporter.ExportNonInputGroups(project))
        Show("ExportFirstInputsGroup", ModelFileImporter.ExportFirstInputsGroup(project))
        Show("DescribeProjectGroups", ModelFileImporter.DescribeProjectGroups(project, True))

        ' CollectPlaceholderMeanings: placeholders on report lines; the first line of a name wins.
        Dim tax = project.AddNewVariable() : tax.Name = "Tax" : tax.StandardDescription = New NodeMeaning("Corporation tax paid")
        Dim rent = project.AddNewVariable() : rent.Name = "Rent" : rent.StandardDescription = New NodeMeaning("Rent of the shop")
        Dim income = project.AddReport("Income statement")
        ' "-Tax" is a negated line. Tax also appears on the Cash flow report, so the name occurs
        ' twice and the first occurrence gives the meaning.
        income.AddLine("Revenue") : income.AddLine("-Tax") : income.AddLine("Rent")
        project.AddReport("Cash flow").AddLine("Tax")
        ' Runs once with negated names kept as separate keys and once with the minus sign dropped.
        For Each unNegated In {False, True}
            Show("CollectPlaceholderMeanings(un-negated names: " & unNegated & ")", String.Join(Environment.NewLine, ModelFileImporter.CollectPlaceholderMeanings(project, True, unNegated).Select(Function(p) p.Key & " -> " & p.Value)))
        Next

        ' Sets 24 quarterly periods on the primary axis, then reads them back to show.
        ModelFileImporter.SetTimeAxis(project, screen, New DateTime(2026, 1, 1), 24, timeStep.Quarterly)
        Dim axis = project.TimeAxes(TimeAxis.Primary)
        Show("SetTimeAxis", axis.StartDate.ToString("yyyy-MM-dd") & ", " & axis.NumberOfPeriods & " periods, " & axis.TimeStep.ToString())

        Show("GetEmptyPlaceholders", String.Join(", ", ModelFileImporter.GetEmptyPlaceholders(project).Select(Function(n) n.Name)))
        Show("ListEquationNamesWithValue", String.Join(", ", ModelFileImporter.ListEquationNamesWithValue(project)))
        Show("ListAllNodeNames", String.Join(", ", ModelFileImporter.ListAllNodeNames(project)))
        Show("GetInputOrPlaceholderNames", String.Join(", ", ModelFileImporter.GetInputOrPlaceholderNames(project)))

        ' ModelFormulaGenerator: a formula written through Amy for each placeholder of the report lines.
        Dim writer = AIWrapperFactory.AI(AmyType.EditModel, Function(d) Nothing)
        Dim outputs As New List(Of String)
        ' The first callback clears the list and the second appends an answer, so the list ends up
        ' holding the answers of the last run.
        ModelFormulaGenerator.Generate(writer, project, Sub(s) outputs.Clear(), Sub(s) outputs.Add(s))
        ' Prints the second line of each answer. An answer with no line break would make index 1
        ' throw.
        Show("ModelFormulaGenerator.Generate (" & outputs.Count & " answers)", String.Join(Environment.NewLine, outputs.Select(Function(s) s.Split({vbLf}, StringSplitOptions.None)(1))))

        ' IssueReport: a server message goes to the telemetry log.
        Dim report As New IssueReport("The server is busy (example)", True)
        ' Last throws if no logged line contains the message, so a missing telemetry entry ends
        ' the program here.
        Show("IssueReport", report.GetDetail() & ", submit enabled: " & report.IsSubmitEnabled() & Environment.NewLine &
             File.ReadAllLines(Environment.GetEnvironmentVariable("CALMETO_TelemetryLog")).Last(Function(l) l.Contains("The server is busy")))

        Dim robot = ImageResources.GetRobotBitmap()
        Dim user = ImageResources.GetUserBitmap()
        Show("ImageResources", "robot " & robot.Width & "x" & robot.Height & ", user " & user.Width & "x" & user.Height)
    End Sub

    Private Sub Show(what As String, result As String)
        Console.WriteLine("== " & what & ":" & Environment.NewLine & result)
    End Sub

    Private Function Describe(e As ModelFileImporter.ImportedEquation) As String
        Return "name '" & e.GetName() & "', equation '" & e.GetEquation() & "', units '" & e.GetUnits() & "', constant " & e.GetIsConstant()
    End Function

    Private Function Nodes(project As IProject) As String
        ' Each item is listed as stock when it implements IStockNode and as flow otherwise.
        Return String.Join(Environment.NewLine, project.EquationNodes().Select(Function(n) $"{n.Name} ({If(TypeOf n Is IStockNode, "stock", "flow")}) = '{n.EquationLocal}', units '{n.Units}', constant {n.IsConstant}, comment '{n.Comment}'"))
    End Function

End Module
