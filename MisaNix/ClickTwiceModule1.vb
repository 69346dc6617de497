Imports AddinExpress.Deployment

Partial Public Class ClickTwiceModule1

    Private Shared _defaultInstance As ClickTwiceModule1

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' Starts an update check through the base module's updater, passing False. The
    ''' OnUpdaterBeforeCheckForUpdates handler below logs just before such a check runs.
    ''' </summary>
    Public Sub DoUpdate()
        MyBase.CheckForUpdates_UpdaterMethod(False)
    End Sub

    Private Sub ClickTwiceModule1_OnBeforeInstall(ByVal sender As Object, ByVal e As AddinExpress.Deployment.ADXClickTwiceBeforeInstallEventArgs) Handles Me.OnBeforeInstall
        ' Every exception from telemetry is caught and dropped, so a logging failure cannot
        ' interrupt the install event.
        Try
            ModelMakerEngine.Telemetry.LogUserAction("Before automatic install", Nothing)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ClickTwiceModule1_OnInitialize(ByVal sender As Object, ByVal e As AddinExpress.Deployment.ADXClickTwiceInitializeEventArgs) Handles Me.OnInitialize
        ' Same pattern as the other handlers: the telemetry call is wrapped so that its failure
        ' never reaches the updater.
        Try
            ModelMakerEngine.Telemetry.LogUserAction("Auto updating initialised", Nothing)
        Catch ex As Exception

        End Try

    End Sub
    Private Sub ClickTwiceModule1_OnUpdaterBeforeCheckForUpdates(ByVal sender As Object, ByVal e As AddinExpress.Deployment.ADXClickTwiceUpdaterBeforeCheckForUpdatesEventArgs) Handles Me.OnUpdaterBeforeCheckForUpdates
        Try
            ModelMakerEngine.Telemetry.LogUserAction("About to do auto update check", Nothing)
        Catch ex As Exception

        End Try
    End Sub
End Class
