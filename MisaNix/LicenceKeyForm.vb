' Lets the user enter a product key, activate it through the LexActivator library, and see the
' current licence state. The constructor fills the status label and button states from flags on
' AddinModule and LicenceChecker. setStatusBox is private and only the constructor calls it, so
' activating from this form does not refresh the label. TryActivateLicence is shared and turns
' every outcome into a string, empty meaning success; the click handler shows that string and
' reports failures. The other buttons hand reset, deactivation and offline steps to
' LicenceChecker.
Imports Cryptlex
Imports ModelMaker
Imports ModelMakerEngine


Public Class LicenceKeyForm

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        setStatusBox()

        Dim isValid As Boolean = LicenceChecker.LicenceValid
    End Sub

    ''' <summary>
    ''' An empty return from TryActivateLicence means success; any other text is shown to the user
    ''' and also submitted as a telemetry issue with the same wording.
    ''' </summary>
    Public Sub activateBtn_Click(sender As Object, e As EventArgs) Handles activateBtn.Click
        Telemetry.LogUserAction("Processing licence key entry", Nothing)
        ' Trim strips surrounding whitespace, so a box holding only spaces still enables this
        ' button but sends an empty key.
        Dim errMsg As String = TryActivateLicence(productKeyBox.Text.Trim)
        If String.IsNullOrEmpty(errMsg) Then
            Messaging.ShowInfo("Licence activated successfully. Thank you!")
        Else
            Messaging.ShowAlert(errMsg)
            Telemetry.SubmitIssue(errMsg, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Works in two stages: the key is stored first, and online activation is tried only if that
    ''' succeeds. Exceptions other than LexActivatorException raised during activation are not
    ''' caught here and reach the caller.
    ''' </summary>
    Public Shared Function TryActivateLicence(key As String) As String
        Try
            LexActivator.SetLicenseKey(key)
        Catch ex As Exception
            ' Any exception while storing the key is treated as an invalid key, and both an issue
            ' and the exception go to telemetry.
            Telemetry.SubmitIssue("licence key could not be set, was not valid", Nothing)
            Telemetry.SubmitException(ex, Nothing)
            Return "That key does not appear to be valid. Please try again"
        End Try

        Try
            'trigger hit server and try to activate
            Dim activationResult As Integer = LexActivator.ActivateLicense()
            ' Maps the activation result to a message; codes sharing a message are grouped, and 0
            ' is the only value treated as success.
            Select Case activationResult
                Case 0
                    'all good
                    Return ""
                Case 20
                    Return "That licence has expired or is suspended."
                Case 21
                    Return "That licence has expired or is suspended."
                Case 45
                    Return "There was a problem writing the license file to your computer. Please check your user permissions"
                Case 46
                    Return "The Windows Management Instrumentation service has been disabled and so OpenBox could not generate a fingerprint for your machine."
                Case 47, 69
                    Return "The time on your system does not match the network time, or has been modified or back-dated. Please check your computer's clock and try again."
                Case 48, 49
                    Return "There was a problem connecting to the internet."
                Case 53
                    'license has been revoked
                    Return "That license key has been revoked. Please contact us for a new key"
                Case 54
                    'License key is not valid
                    Return "That is not a valid license key."
                Case 58
                    Return "That licence key has been used by too many users already."
                Case 81, 82
                    Return "You appear to be in a country or region which Openbox cannot be sold to. Please contact us to resolve this."
                ' Unlisted codes are reported and echoed to the user, e.g. a result of 99 yields a
                ' message containing "error code 99".
                Case Else
                    Telemetry.SubmitIssue("Activation error " & activationResult, Nothing)
                    Return "There was an unexpected error processing your licence, error code " & activationResult & ". Please contact us for support."
            End Select
        Catch ex As LexActivatorException
            ' This match returns the same text as result 54; any other library exception is
            ' reported, and its message is shown where a code would be.
            If ex.Message.Contains("Invalid license key") Then
                Return "That is not a valid license key."
            Else
                Telemetry.SubmitException(ex, Nothing)
                Return "There was an unexpected error processing your licence, error code " & ex.Message & ". Please contact us for support."
            End If
        End Try
    End Function

    ''' <summary>
    ''' A trial or unlicensed state enables the site button and disables deactivation, while a valid
    ''' non-trial licence does the reverse.
    ''' </summary>
    Private Sub setStatusBox()

        Dim statusText As String

        If AddinModule.CurrentInstance.LicenceChecked Then
            If LicenceChecker.TrialLicence Then
                If AddinModule.LicenceValid Then
                    statusText = "Active trial"
                Else
                    statusText = "Trial expired"
                End If
                btnGoToSite.Enabled = True
                btnDeactivate.Enabled = False
            Else
                If LicenceChecker.LicenceValid Then
                    statusText = "Current licence is valid - thank you"
                    btnGoToSite.Enabled = False
                    btnDeactivate.Enabled = True
                Else
                    statusText = "Viewer mode"
                    btnGoToSite.Enabled = True
                    btnDeactivate.Enabled = False
                End If
            End If
        Else
            ' Until the licence check finishes the state is unknown, so both buttons stay enabled.
            statusText = "Checking licence - please wait"
            Me.btnGoToSite.Enabled = True
            Me.btnDeactivate.Enabled = True
        End If
        Me.statusLabel.Text = statusText
    End Sub


    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        Me.Hide()
    End Sub

    Private Sub btnOffline_Click(sender As Object, e As EventArgs)
        LicenceChecker.GetOfflineLicenceFile()
    End Sub

    Private Sub btnActivateOffline_Click(sender As Object, e As EventArgs)
        LicenceChecker.ApplyOfflineLicenceKey()
    End Sub

    Private Sub btnResetLicence_Click(sender As Object, e As EventArgs) Handles btnResetLicence.Click
        LicenceChecker.ResetLicence()
    End Sub

    Private Sub btnGoToSite_Click(sender As Object, e As EventArgs) Handles btnGoToSite.Click
        Process.Start("https://www.vendor.example/")
    End Sub

    Private Sub productKeyBox_TextChanged(sender As Object, e As EventArgs) Handles productKeyBox.TextChanged
        activateBtn.Enabled = Not String.IsNullOrEmpty(productKeyBox.Text)
    End Sub

    Private Sub btnDeactivate_Click(sender As Object, e As EventArgs) Handles btnDeactivate.Click
        ' Only a Yes answer deactivates; any other response leaves the licence as it is.
        Dim msgButtons As MsgBoxStyle = MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.Question
        Dim response As MsgBoxResult = Messaging.ShowAlert("You are about to deactivate your Openbox licence on this computer. This means you will not be able to use Openbox on it. Are you sure you want to do this?", msgButtons)
        If response = MsgBoxResult.Yes Then
            LicenceChecker.Deactivate()
        End If
    End Sub
End Class
