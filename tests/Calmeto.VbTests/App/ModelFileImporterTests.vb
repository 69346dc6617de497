Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Amy
Imports ModelMaker
Imports ModelMakerEngine

Namespace App

    Public Class ModelFileImporterTests

        ''' <summary>
        ''' The rows cover text before the bracket being ignored, units in braces with a trailing *
        ''' marking a constant, and a line without "=" giving no equation. Results are joined with
        ''' "|", so any extra match would break the equality.
        ''' </summary>
        <Theory>
        <InlineData("Here: [Revenue] = [Sales] * [Price]", "Revenue", "[Sales] * [Price]", "", False)>
        <InlineData("[Days in year] = 365 {days} *", "Days in year", "365", "days", True)>
        <InlineData("[Revenue] is the output", "", "", "", False)>
        Public Sub ParseEquationText_FindsBracketedEquationsInAnAnswer(answer As String, name As String, equation As String, units As String, constant As Boolean)
            Dim found = ModelFileImporter.ParseEquationText(answer)
            Assert.Equal(name, String.Join("|", found.Select(Function(e) e.GetName())))
            Assert.Equal(equation, String.Join("|", found.Select(Function(e) e.GetEquation())))
            Assert.Equal(units, String.Join("|", found.Select(Function(e) e.GetUnits())))
            Assert.Equal(constant, found.Any(Function(e) e.GetIsConstant()))
        End Sub

        <Fact>
        Public Sub ExtractFileText_TakesNoFileType_ForItsTypesAreHidden()
            ' A fresh file name per run. The file is deleted only after the assertion passes.
            Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".txt")
            IO.File.WriteAllText(file, "plan")
            Assert.Throws(Of ArgumentException)(Function() ModelFileImporter.ExtractFileText(file))
            IO.File.Delete(file)
        End Sub

        <Fact>
        Public Sub SaveSheetsAsFiles_WritesEachSheetAsCsv_InTheWorksheetsFolder()
            ' Each run gets a folder with a unique name, removed at the end together with the
            ' workbook and the CSV files.
            Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
            Dim excel As New NetOffice.ExcelApi.Application
            Dim book = excel.Workbooks.Add()
            Dim first = CType(book.Sheets(1), NetOffice.ExcelApi.Worksheet)
            first.Name = "Sales" : first.Range("A1").Value = 7
            book.Sheets.Add(After:=first).Name = "Costs"
            book.SaveAs(Path.Combine(folder, "plan.xlsx"))
            ' Excel is quit before the asserts, so a failing assertion does not leave it running.
            Dim files = ModelFileImporter.SaveSheetsAsFiles(book)
            excel.Quit()
            ' The keys come back in sheet order, and each CSV goes in a folder named after the
            ' workbook plus .Worksheets, beside it.
            Assert.Equal({"Sales", "Costs"}, files.Keys.ToArray())
            Assert.Equal(Path.Combine(folder, "plan.Worksheets", "Sales.csv"), files("Sales"))
            Assert.Equal("7", IO.File.ReadAllText(files("Sales")).Trim())
            Directory.Delete(folder, True)
        End Sub

        <Fact>
        Public Sub ImportEquationLines_AddsAndUpdatesNodes_TurnsAStockToAFlow_AndKeepsDeclinedLinesAsComments()
            Dim project As New Project()
            ' The lower-case name is still found by [Cash], so the import updates this balance
            ' instead of adding one, which the count of 3 confirms. Names used only in formulas,
            ' such as Income and Costs, become no items.
            Dim cash = project.AddNewBalance() : cash.Name = "cash"
            ModelFileImporter.ImportEquationLines(project, New MainScreen(project),
                New List(Of String) From {"[Cash] = [Income] - [Costs]", "[Days] = 365 {days} *", "[Notes] = later"}, Function(v) v <> "later")
            Dim node = project.FindEqnNodeByName("Cash", True)
            Assert.False(TypeOf node Is IStockNode)
            Assert.Equal("[Income] - [Costs]", node.EquationLocal)
            Assert.True(project.FindEqnNodeByName("Days", True).IsConstant)
            Assert.Equal({"", "later"}, {project.FindEqnNodeByName("Notes", True).EquationLocal, project.FindEqnNodeByName("Notes", True).Comment})
            Assert.Equal(3, project.EquationNodes().Count())
        End Sub

        <Fact>
        Public Sub ImportAmyResponses_StoresAPercentInputAsAFraction()
            ' AppendResponse hands Amy the answer text directly, so no server is contacted.
            AIWrapperFactory.SetAPIKey(LLMToUse.ClaudeSonnet4_5, "test-key")
            Dim amy = AIWrapperFactory.AI(AmyType.EditModel, Function(d) Nothing)
            amy.AppendResponse("[Growth] = 20" & vbLf & "[Loaves] = 20")
            Dim project As New Project()
            Dim growth = project.AddNewVariable() : growth.Name = "Growth" : growth.EquationLocal = "5" : growth.Units = New Unit("%")
            ModelFileImporter.ImportAmyResponses(project, amy, Function(v) True)
            ' The fraction is compared through ToString, so the current culture's decimal
            ' separator matches.
            Assert.Equal((0.2).ToString(), growth.EquationLocal)
            ' Loaves is new and has no % units, so 20 stays 20.
            Assert.Equal("20", project.FindEqnNodeByName("Loaves", True).EquationLocal)
        End Sub

        ''' <summary>
        ''' Tax and Rent have no formula and act as placeholders, while Sales has one. Tax appears
        ''' on both reports, negated on the first.
        ''' </summary>
        Private Shared Function ReportProject() As Project
            Dim project As New Project()
            For Each name In {"Tax", "Rent", "Sales"}
                Dim node = project.AddNewVariable() : node.Name = name : node.StandardDescription = New NodeMeaning(name & " meaning")
            Next
            project.FindEqnNodeByName("Sales", True).EquationLocal = "[Units] * [Price]"
            Dim income = project.AddReport("Income")
            income.AddLine("Sales") : income.AddLine("-Tax") : income.AddLine("Rent")
            project.AddReport("Cash").AddLine("Tax")
            Return project
        End Function

        <Theory>
        <InlineData(False, "-Tax,Rent,Tax")>
        <InlineData(True, "Tax,Rent")>
        Public Sub CollectPlaceholderMeanings_FirstLineOfANameWins(unNegated As Boolean, expected As String)
            ' With unNegated False, "-Tax" and "Tax" are separate keys. With True the minus sign
            ' is dropped, and the later Tax line adds no key.
            Dim meanings = ModelFileImporter.CollectPlaceholderMeanings(ReportProject(), False, unNegated)
            Assert.Equal(expected, String.Join(",", meanings.Keys))
            Assert.Equal("Tax meaning", meanings(If(unNegated, "Tax", "-Tax")))
        End Sub

        <Fact>
        Public Sub NameLists_SplitPlaceholdersFromFormulas()
            Dim project = ReportProject()
            ' Sales is left out of the placeholder lists because it has a formula. Names come back
            ' in creation order.
            Assert.Equal({"Tax", "Rent"}, ModelFileImporter.GetEmptyPlaceholders(project).Select(Function(n) n.Name))
            Assert.Equal({"Sales"}, ModelFileImporter.ListEquationNamesWithValue(project))
            Assert.Equal({"Tax", "Rent", "Sales"}, ModelFileImporter.ListAllNodeNames(project))
            Assert.Equal({"Tax", "Rent"}, ModelFileImporter.GetInputOrPlaceholderNames(project))
        End Sub

        <Fact>
        Public Sub DescribeGroup_LeavesOutModelConstantsSubgroups()
            Dim project As New Project()
            Dim calculations = project.TopLevelGroups.First(Function(g) Not g.IsInputsGroup)
            ' Items in a group flagged as model constants are left out of the non-input export but
            ' still appear in DescribeProjectGroups with False.
            Dim constants = calculations.AddGroup("Constants") : constants.IsModelConstantsGroup = True
            Dim a = project.AddNewVariable() : a.Name = "Shown" : a.Group = calculations.AddGroup("Sub")
            Dim b = project.AddNewVariable() : b.Name = "Hidden" : b.Group = constants : b.EquationLocal = "[Shown] + 1"
            Dim text = ModelFileImporter.ExportNonInputGroups(project)
            Assert.Contains("Shown", text)
            Assert.DoesNotContain("Hidden", text)
            Assert.Contains("Hidden", ModelFileImporter.DescribeProjectGroups(project, False))
        End Sub

        <Fact>
        Public Sub SetTimeAxis_SetsThePrimaryAxis()
            Dim project As New Project()
            ' Sets 8 quarterly periods, which are read back as text for one comparison.
            ModelFileImporter.SetTimeAxis(project, New MainScreen(project), New DateTime(2027, 4, 1), 8, timeStep.Quarterly)
            Dim axis = project.TimeAxes(TimeAxis.Primary)
            Assert.Equal({"2027-04-01", "8", "Quarterly"}, {axis.StartDate.ToString("yyyy-MM-dd"), axis.NumberOfPeriods.ToString(), axis.TimeStep.ToString()})
        End Sub

        <Fact>
        Public Sub Generate_WritesAFormulaThroughAmy_ForEachPlaceholderOfTheReportLines()
            ' Binding to port 0 lets the system pick a free port. The listener is then stopped so
            ' the server can take that port.
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            Using server As New OpenAIServer.Server(port)
                ' The doubled braces leave literal {0} and {1} in the format.
                ModelMakerOptions.ApiUrlFormat = $"http://127.0.0.1:{port}/{{0}}/{{1}}"
                AIWrapperFactory.SetAPIKey(LLMToUse.ClaudeSonnet4_5, "test-key")
                Dim outputs As New List(Of String)
                ' Only Tax and Rent lack formulas, so exactly two requests go out, one per
                ' placeholder and in creation order.
                ModelFormulaGenerator.Generate(AIWrapperFactory.AI(AmyType.EditModel, Function(d) Nothing), ReportProject(), Sub(s) outputs.Clear(), Sub(s) outputs.Add(s))
                Assert.Equal(2, outputs.Count)
                Assert.EndsWith("please just write the formula for Tax and nothing else for me.", outputs(0))
                Assert.EndsWith("please just write the formula for Rent and nothing else for me.", outputs(1))
            End Using
            ' With the server gone the failed request reaches the caller.
            Assert.ThrowsAny(Of Exception)(Sub() ModelFormulaGenerator.Generate(AIWrapperFactory.AI(AmyType.EditModel, Function(d) Nothing), ReportProject(), Sub(s) Return, Sub(s) Return))
        End Sub

        <Theory>
        <InlineData(True)>
        <InlineData(False)>
        Public Sub IssueReport_SendsOnlyServerMessagesToTelemetry(isServerMessage As Boolean)
            ' A unique message keeps lines from earlier runs from matching.
            Dim message = "issue " & Guid.NewGuid().ToString("N")
            Dim report As New IssueReport(message, isServerMessage)
            Assert.Equal(isServerMessage, report.IsSubmitEnabled())
            Dim log = Exceptionless.ExceptionlessClient.LogPath
            ' The log file may not exist when no server message has ever been logged, hence the
            ' check for the file first.
            Assert.Equal(isServerMessage, IO.File.Exists(log) AndAlso IO.File.ReadAllText(log).Contains("Claude Server Message: " & message))
        End Sub

        <Fact>
        Public Sub ImageResources_LoadBothBitmaps()
            Assert.NotNull(ImageResources.GetRobotBitmap())
            Assert.NotNull(ImageResources.GetUserBitmap())
        End Sub

    End Class

End Namespace
