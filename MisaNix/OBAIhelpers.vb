' Turns JSON text into model objects and hands them to the modelling engine. BuildModelFromJSON
' deserializes a full model blueprint and queues the make-model command onto the app's UI thread.
' addDebtInstruments checks its arguments, deserializes a list of debt tranches and passes that
' list to addDebtsToModel. When deserialization fails, the exception and the raw JSON go to
' telemetry and the user sees an alert; the error is not rethrown.
Imports ModelMakerEngine.ModelBP
Imports Newtonsoft.Json
Imports Excel = NetOffice.ExcelApi
Imports ModelMaker
Imports ModelMakerEngine

Partial Friend Class AIManager

    Friend Shared Sub BuildModelFromJSON(jsonText As String, app As AppContainer, ExcelApp As Excel.Application)
        ' Thrown outside the Try, so a missing container reaches the caller as an exception rather
        ' than as an alert.
        If app Is Nothing Then Throw New InvalidOperationException("Couldn't create an app")

        Try
            Dim blueprint As ModelBluePrint = JsonConvert.DeserializeObject(Of ModelBluePrint)(jsonText)


            ' Ensure we are on the UI thread before creating the UI
            app.BeginInvoke(Sub()
                                ' The command is built inside the lambda, so it is both created
                                ' and executed on the UI thread, using the blueprint deserialized
                                ' above.
                                Dim command As New ModelMaker.Commands.MakeModelCommand(ExcelApp)
                                command.Execute(blueprint)
                            End Sub)
        Catch ex As Exception
            ModelMakerEngine.Telemetry.SubmitException(ex, jsonText)
            ModelMaker.Messaging.ShowAlert("There was a problem reading the AI's description of the model. I've reported the issue and the Calmeto team are working on a fix")
        End Try
    End Sub

    Friend Shared Sub addDebtInstruments(projectNoDebt As IProject, jsonText As String, app As AppContainer, ExcelApp As Excel.Application)
        ' Unlike a parse failure, bad arguments are thrown to the caller before any telemetry is
        ' sent or alert shown.
        If projectNoDebt Is Nothing Then Throw New ArgumentNullException("projectNoDebt")
        If String.IsNullOrEmpty(jsonText) Then Throw New ArgumentException($"'{NameOf(jsonText)}' cannot be null or empty.", NameOf(jsonText))
        If app Is Nothing Then Throw New ArgumentNullException(NameOf(app))
        If ExcelApp Is Nothing Then Throw New ArgumentNullException(NameOf(ExcelApp))

        Dim debts As TranchesOfDebt
        Try
            debts = JsonConvert.DeserializeObject(Of TranchesOfDebt)(jsonText)
        Catch ex As Exception
            ModelMakerEngine.Telemetry.SubmitException(ex, jsonText)
            ModelMaker.Messaging.ShowAlert("There was a problem reading the AI's description of the debt instruments. I've reported the issue and the Calmeto team are working on a fix")
            ' Returning here keeps addDebtsToModel from running with an unassigned list.
            Return
        End Try
        addDebtsToModel(projectNoDebt, debts, app, ExcelApp)

    End Sub
End Class


Class TranchesOfDebt
    Inherits List(Of TrancheOfDebt)
    Property EquityBridgeLoan As EquityBridgeLoan
End Class
