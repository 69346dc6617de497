Imports ModelMaker
Imports ModelMakerEngine

''' <summary>DRATAREX text into a model (Amy.TextConverter), as the paste and submit jobs use it.</summary>
Public Class TextConverterTests

    ''' <summary>
    ''' Builds a fresh project unless one is passed in, so repeated pastes pile into the same model.
    ''' Formulas are added before reports so that a report line can be tied to an item pasted in the
    ''' same text. Both steps read the whole text, and each picks out only the lines it handles.
    ''' </summary>
    Private Shared Function Paste(text As String, Optional p As Project = Nothing, Optional overwrite As Boolean = True) As Project
        p = If(p, New Project())
        Dim ms As New MainScreen(p)
        Amy.TextConverter.AddFormulasToModel(text, ms, p, Nothing, AddressOf NativeParser.IsValidDRATAREXFormula, overwrite, False)
        Amy.TextConverter.AddReportsToModel(text, Nothing, p, ms, AddressOf NativeParser.IsValidDRATAREXFormula)
        Return p
    End Function

    ''' <summary>
    ''' Only the BEG() row is expected to become a balance (stock) item. Text in braces becomes the
    ''' units and is removed from the formula, so a line with no braces has empty units. The
    ''' &lt;f&gt; tag row shows that a name without brackets, spaces included, is also read.
    ''' </summary>
    <Theory>
    <InlineData("[Cash] = BEG() + [In] - [Out] {USD}", "Cash", "BEG() + [In] - [Out]", "USD", True)>
    <InlineData("<f>Energy price = 5 {US dollars}</f>", "Energy price", "5", "US dollars", False)>
    <InlineData("[Sales] = {500,500,1000}", "Sales", "{500,500,1000}", "", False)>
    <InlineData("[Interest rate] = 5% {%}", "Interest rate", "5%", "%", False)>
    <InlineData("[Costs] =", "Costs", "", "", False)>
    Public Sub FormulaLine_BecomesAnItem(line As String, name As String, formula As String, units As String, balance As Boolean)
        ' A line of plain prose comes first, so each row also checks that other lines do not stop
        ' the formula line from being read. For example, "[Cash] = BEG() + [In] - [Out] {USD}"
        ' gives the name Cash, the formula "BEG() + [In] - [Out]", the units USD and a stock node.
        Dim n = Paste("Some words first" & vbCrLf & line).FindEqnNodeByName(name, True)
        Assert.Equal(formula, n.EquationDRATAREXInternal)
        Assert.Equal(units, n.Units.ExternalRepresentation())
        Assert.Equal(balance, TypeOf n Is IStockNode)
    End Sub

    <Fact>
    Public Sub ExistingFormula_KeptUnlessOverwrite_BalanceTurnsToFlow()
        Dim p = Paste("[Debt] = BEG() + [Drawdown]")
        ' With overwrite off, the existing formula stays, and the second formula is kept in the
        ' item's Comment rather than lost.
        Paste("[Debt] = [Drawdown] * 2", p, overwrite:=False)
        Assert.Equal("BEG() + [Drawdown]", p.FindEqnNodeByName("Debt", True).EquationDRATAREXInternal)
        Assert.Equal("[Drawdown] * 2", p.FindEqnNodeByName("Debt", True).Comment)
        ' With overwrite on, the new formula has no BEG(), so the item that was a balance is
        ' expected to stop being one.
        Paste("[Debt] = [Drawdown] * 2", p)
        Assert.False(p.FindEqnNodeByName("Debt", True).IsBalance)
    End Sub

    <Fact>
    Public Sub Reports_AddedOnce_NegatedLinesNameTheirItem()
        ' This text uses a bare LF while the theory above uses CR LF, so both line endings are
        ' exercised.
        Dim p = Paste("[Revenue] = 1" & vbLf & "<r>Revenue, -Costs</r>")
        ' The same report is pasted again, and Single() below proves that no second report was
        ' made.
        Paste("<r>Revenue, -Costs</r>", p)
        Dim lines = p.Reports.Single().ReportLines
        ' "-Costs" keeps its bare name but has no node, because no Costs item exists. Revenue was
        ' defined in the first paste, so it is linked.
        Assert.Equal("Costs", lines(1).UnNegatedName)
        Assert.Null(lines(1).AssociatedSchematicNode)
        Assert.Equal("Revenue", lines(0).AssociatedSchematicNode.Name)
    End Sub

    <Fact>
    Public Sub CopiedModel_PastesBackTheSame()
        Dim text = IO.File.ReadAllText(IO.Path.Combine(ModelMakerOptions.LibraryLocation, "Prompts", "Conceptual model - Healthspan.md"))
        ' The round trip goes paste, copy out, paste that copy, copy again. Equal texts show that
        ' the copied form reads back to the same model.
        Dim copy As New Commands.CopyFormulasCommand(Paste(text))
        copy.Execute(Nothing)
        Dim again As New Commands.CopyFormulasCommand(Paste(copy.LastModel))
        again.Execute(Nothing)
        Assert.Equal(copy.LastModel, again.LastModel)
        Assert.Contains("[Members] = BEG() + [Monthly joiners] - [Members leaving] {members}", again.LastModel)
    End Sub
End Class
