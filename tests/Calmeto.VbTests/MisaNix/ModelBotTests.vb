Imports MisaNix
Imports System.IO
Imports System.Threading
Imports ModelMaker
Imports ModelMakerEngine

<Collection("Addin")>
Public Class ModelBotTests
    Private ReadOnly started As StartedAddin

    Public Sub New(started As StartedAddin)
        Me.started = started
    End Sub

    ''' <summary>
    ''' Reuses the active model window while it runs. Otherwise it starts one for the fixture's
    ''' Excel and waits up to 60 seconds. It then returns ActiveContainer, expecting the new window
    ''' to have become the active one.
    ''' </summary>
    Private Function ModelWindow() As AppContainer
        If AppContainer.ActiveContainer Is Nothing OrElse Not AppContainer.ActiveContainer.IsRunning Then
            Dim app = AppContainerManager.CreateAppContainer(started.Excel)
            AppContainerManager.TryRunAppContainer(app)
            SpinWait.SpinUntil(Function() app.IsRunning, 60000)
        End If
        Return AppContainer.ActiveContainer
    End Function

    ''' <summary>What the page posts reaches BluePrintJSON and closes the window with OK; a blank message leaves it open.</summary>
    Private Function Post(message As String) As String
        ' The install step makes the data folder.
        Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Open Box Models"))
        ' The form is shown on the fixture's UI thread, where the add-in's forms live. DoEvents
        ' pumps messages until the WebView2 core exists, for up to 10 seconds, and only then is
        ' the message posted. The JSON is read only when the dialog ended with OK, before Using
        ' disposes the form.
        Dim json As String = Nothing
        started.OnUI(Sub()
                         Using bot As New OpenBot
                             bot.Show()
                             SpinWait.SpinUntil(Function()
                                                    Application.DoEvents()
                                                    Return bot.WebView21.CoreWebView2 IsNot Nothing
                                                End Function, 10000)
                             bot.WebView21.PostWebMessage(message)
                             json = If(bot.DialogResult = DialogResult.OK, bot.BluePrintJSON, Nothing)
                         End Using
                     End Sub)
        Return json
    End Function

    <Fact>
    Public Sub PostedBlueprint_BuildsAModel()
        ' A blank message does not close the window with OK, so Post returns Nothing.
        Assert.Null(Post("  "))
        Dim json = Post("{""Items"":[{""Name"":""Revenue"",""Formula"":""[Price] * [Volume]""},{""Name"":""Price"",""Formula"":""5"",""Units"":""USD""}]}")
        Dim app = ModelWindow()
        AIManager.BuildModelFromJSON(json, app, started.Excel)
        ' Invoke returns only after this empty delegate has run on the window's thread, after work
        ' already queued to it. The build is therefore done before the assertion.
        app.Invoke(Sub() Return)
        Assert.Equal("[Price] * [Volume]", app.MainScreen.Project.FindEqnNodeByName("Revenue", False).EquationLocal)
    End Sub

    <Fact>
    Public Sub PostedTranches_AddTheirDebtItems()
        Dim app = ModelWindow()
        Dim project = app.MainScreen.Project
        ' From one tranche, the balance is expected to get BEG() and the currency as its units. A
        ' flat profile is expected to repay quantum divided by period. The DSRA month count of 6
        ' is kept as written, and the quantum is left as a placeholder to fill in.
        AIManager.addDebtInstruments(project, Post("[{""name"":""Senior debt"",""currency"":""EUR"",""repaymentProfile"":""Flat"",""repaymentPeriod"":18,""pariPasuDrawdown"":25,""dSRA"":{""NumberOfMonthsOfDebtService"":6}}]"), app, started.Excel)
        Dim balance = project.FindEqnNodeByName("Senior debt balance", False)
        Assert.True(balance.IsBalance)
        Assert.Equal("BEG() + [Senior debt drawdown] - [Senior debt repayment]", balance.EquationLocal)
        Assert.Equal("EUR", balance.Units.ExternalRepresentation())
        Assert.Contains("[Senior debt quantum] / [Senior debt repayment period]", project.FindEqnNodeByName("Senior debt repayment", False).EquationLocal)
        Assert.Equal("6", project.FindEqnNodeByName("Senior debt DSRA months", False).EquationLocal)
        ' A 25% share of the total drawdown is stored as a fraction.
        Assert.Equal("[Total debt drawdown] * [Senior debt share of drawdowns]", project.FindEqnNodeByName("Senior debt drawdown", False).EquationLocal)
        Assert.Equal("0.25", project.FindEqnNodeByName("Senior debt share of drawdowns", False).EquationLocal)
        Assert.True(project.FindEqnNodeByName("Senior debt quantum", False).IsPlaceholder)
    End Sub

    <Fact>
    Public Sub MalformedTranchesAndBlueprints_AreReported()
        ' The log length is taken first, so only text written during this test is searched.
        Dim before = StartedAddin.LogEnd()
        Dim app = ModelWindow()
        ' Truncated JSON is expected to be written to the log rather than thrown.
        AIManager.addDebtInstruments(app.MainScreen.Project, "[{""name"":", app, started.Excel)
        Assert.Contains("[{""name"":", StartedAddin.LogSince(before))
        AIManager.BuildModelFromJSON("{""Items"":[{""Name"":", app, started.Excel)
        Assert.Contains("{""Items"":[{""Name"":", StartedAddin.LogSince(before))
    End Sub
End Class
