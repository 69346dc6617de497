Imports ModelMaker
Imports ModelMakerEngine
Imports Excel = NetOffice.ExcelApi

Partial Friend Class AIManager

    ''' <summary>
    ''' Each tranche becomes the debt items the Amy prompts prescribe: a balance
    ''' BEG() + [drawdown] - [repayment] with its drawdown, repayment and interest, and the inputs
    ''' they use, named after the tranche and carrying what it says. Items the formulas name that the
    ''' model lacks are added as placeholders. Runs on the model window's UI thread.
    ''' </summary>
    Friend Shared Sub addDebtsToModel(project As IProject, debts As TranchesOfDebt, app As AppContainer, ExcelApp As Excel.Application)
        ' A Nothing set of tranches adds nothing, and the UI thread is never called.
        If debts Is Nothing Then Return
        ' Every project edit below runs inside the delegate handed to app.Invoke, including the
        ' group lookup and the placeholder pass at the end.
        app.Invoke(Sub()
                       ' Reuses the first top-level group named exactly Debt and creates it only
                       ' when none exists, so running this twice fills the same group.
                       Dim group = If(project.TopLevelGroups.FirstOrDefault(Function(g) g.Name = "Debt"), project.AddGroup("Debt"))
                       ' put works as an upsert keyed by name: an item that already has the name
                       ' is rewritten in place, and any other name gets a new item.
                       Dim put = Sub(name As String, formula As String, units As String, comment As String)
                                     Dim node = project.FindEqnNodeByName(name, False)
                                     ' Only a new item takes its kind from the formula: BEG() at
                                     ' the start makes a balance, and anything else makes a
                                     ' variable. An existing item keeps its kind even when the new
                                     ' formula suggests the other.
                                     If node Is Nothing Then node = If(formula.StartsWith("BEG()"), project.AddNewBalance(), project.AddNewVariable())
                                     node.Name = name
                                     node.EquationLocal = formula
                                     node.Group = group
                                     ' Units and comment change only when a value is supplied, so
                                     ' passing Nothing, or an empty units string, keeps what an
                                     ' existing item already had.
                                     If Not String.IsNullOrEmpty(units) Then node.Units = New Unit(units)
                                     If comment IsNot Nothing Then node.Comment = comment
                                 End Sub
                       For i = 0 To debts.Count - 1
                           Dim t = debts(i)
                           ' A blank name falls back to the 1-based position, so the third tranche
                           ' with no name becomes Tranche 3. Two tranches with the same trimmed
                           ' name write to the same items, and the later one overwrites the
                           ' earlier.
                           Dim n = If(String.IsNullOrWhiteSpace(t.Name), "Tranche " & (i + 1), t.Name.Trim())
                           Dim cur = t.Currency
                           put($"{n} balance", $"BEG() + [{n} drawdown] - [{n} repayment]", cur, trancheSummary(t))
                           ' A pari passu tranche draws its share of the total drawdown. The share
                           ' is stored as a fraction, so 40 becomes 0.4 with units %. Any other
                           ' tranche draws its whole quantum when the financial close flag is 1.
                           If t.PariPasuDrawdown.HasValue Then
                               put($"{n} drawdown", $"[Total debt drawdown] * [{n} share of drawdowns]", cur, t.DrawdownProfile)
                               put($"{n} share of drawdowns", (t.PariPasuDrawdown.Value / 100).ToString(), "%", Nothing)
                           Else
                               put($"{n} drawdown", $"IF([Financial close flag]=1, [{n} quantum], 0)", cur, t.DrawdownProfile)
                           End If
                           ' Every branch caps the repayment at the opening balance with
                           ' MIN(BEG(...)). Flat repays quantum over the period count, so 1000
                           ' over 10 periods repays 100 each period. Level debt service repays the
                           ' level payment less interest, and any other profile repays CFADS over
                           ' the target DSCR less interest.
                           Select Case t.RepaymentProfile
                               Case RepaymentProfile.Flat
                                   put($"{n} repayment", $"IF([{n} repayment flag]=1, MIN(BEG([{n} balance]), [{n} quantum] / [{n} repayment period]), 0)", cur, Nothing)
                               Case RepaymentProfile.LevelDebtService
                                   put($"{n} repayment", $"IF([{n} repayment flag]=1, MIN(BEG([{n} balance]), [{n} level debt service] - [{n} interest]), 0)", cur, Nothing)
                               Case Else
                                   put($"{n} repayment", $"IF([{n} repayment flag]=1, MIN(BEG([{n} balance]), [CFADS] / [{n} target DSCR] - [{n} interest]), 0)", cur, Nothing)
                           End Select
                           ' Interest runs on the opening balance. For example, 1000 at 0.05 for
                           ' 90 days on a 360 basis gives 1000 * 0.05 * 90 / 360 = 12.5.
                           put($"{n} interest", $"BEG([{n} balance]) * [{n} interest rate] * [Days in period] / [{n} day count basis]", cur, Nothing)
                           put($"{n} repayment period", t.RepaymentPeriod.ToString(), "periods", Nothing)
                           ' Only Days360 gives a 360-day basis, and every other convention uses
                           ' 365.
                           put($"{n} day count basis", If(t.DayCountConvention = DayCountConvention.Days360, "360", "365"), "days", Nothing)
                           put($"{n} waterfall order", t.WaterfallOrder.ToString(), Nothing, Nothing)
                           ' The reserve items exist only for a positive month count, so a DSRA of
                           ' zero months adds nothing.
                           If t.DSRA IsNot Nothing AndAlso t.DSRA.NumberOfMonthsOfDebtService > 0 Then
                               put($"{n} DSRA months", t.DSRA.NumberOfMonthsOfDebtService.ToString(), "months", Nothing)
                               ' The target scales this period's debt service to the reserve
                               ' months. With repayment 100, interest 20, 6 months and 3 months
                               ' per period, it is 120 * 6 / 3 = 240.
                               put($"{n} DSRA target balance", $"([{n} repayment] + [{n} interest]) * [{n} DSRA months] / [Months per period]", cur, Nothing)
                           End If
                           If t.Refinancing IsNot Nothing AndAlso t.Refinancing.NotionalTenor.HasValue Then
                               put($"{n} refinancing notional tenor", t.Refinancing.NotionalTenor.Value.ToString(), "years", Nothing)
                           End If
                       Next
                       Dim ebl = debts.EquityBridgeLoan
                       If ebl IsNot Nothing AndAlso ebl.Used Then
                           put("Equity bridge loan balance", "BEG() + [Equity bridge loan drawdown] - [Equity bridge loan repayment]", Nothing,
                               If(String.IsNullOrEmpty(ebl.RepayFromTranche), Nothing, "Repaid from " & ebl.RepayFromTranche))
                           ' With no tranche named, the repayment gets an empty formula. Otherwise
                           ' it takes up to that tranche's drawdown, capped at the loan's opening
                           ' balance.
                           put("Equity bridge loan repayment", If(String.IsNullOrEmpty(ebl.RepayFromTranche), "",
                               $"MIN(BEG([Equity bridge loan balance]), [{ebl.RepayFromTranche} drawdown])"), Nothing, Nothing)
                       End If
                       ' Whatever the formulas name that the model lacks becomes a placeholder to fill in.
                       For Each node In project.EquationNodes().Where(Function(x) x.Group Is group).ToList()
                           ' The group's items are copied with ToList before this loop, so the
                           ' placeholders added here do not change the sequence being walked. Each
                           ' placeholder gets an empty formula, which makes it a variable in the
                           ' Debt group, and the ones made here are not scanned in turn.
                           For Each ref In NativeParser.References(node.EquationLocal)
                               If project.FindEqnNodeByName(ref, False) Is Nothing Then put(ref, "", Nothing, Nothing)
                           Next
                       Next
                   End Sub)
    End Sub

    ''' <summary>
    ''' Builds the balance item's comment. The four facts in the list are always present, and each
    ''' later part is added only when its data or flag is there. Parts are joined with "; ".
    ''' </summary>
    Private Shared Function trancheSummary(t As TrancheOfDebt) As String
        Dim parts As New List(Of String) From {
            $"Currency {t.Currency}", $"waterfall order {t.WaterfallOrder}",
            $"{t.RepaymentProfile} repayment over {t.RepaymentPeriod} periods", $"day count {t.DayCountConvention}"}
        If t.DSRA IsNot Nothing Then parts.Add($"DSRA of {t.DSRA.NumberOfMonthsOfDebtService} months of debt service")
        If t.Refinancing IsNot Nothing Then
            ' A missing target date reads as an open date. The cash sweep and replacement basis
            ' wording is added only when those flags are set.
            parts.Add($"refinancing by {If(t.Refinancing.TargetDate.HasValue, t.Refinancing.TargetDate.Value.ToString("yyyy-MM-dd"), "an open date")}" &
                      If(t.Refinancing.CashSweepRequired, " with a cash sweep", "") & If(t.Refinancing.ReplacementBasis, " on a replacement basis", ""))
        End If
        If t.MiniPermDebt Then parts.Add("mini-perm")
        If t.IndexedLinkedFacility Then parts.Add("index-linked")
        If t.PartialHedge Then parts.Add("partially hedged")
        If t.CoverRatio Then parts.Add("cover ratio")
        Return String.Join("; ", parts)
    End Function
End Class
