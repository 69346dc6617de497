Imports Cryptlex
Imports System.IO
Imports Amy.Updating

''' <summary>
''' Shared licence checks built on LexActivator. licenceOK sets the product data and ID, checks the
''' full licence, then falls back to trial checks, and records in _trialLicence which kind passed.
''' </summary>
Friend NotInheritable Class LicenceChecker

    ''' <summary>
    ''' Feature flag names looked up through LexActivator by AmyEnabled and AIPrivateBetaURL.
    ''' </summary>
    Private Const AIPrivateBetaFeatureFlagName As String = "AIBeta"
    Private Const AmyAssistantEnabled As String = "AmyEnabled"
    ''' <summary>
    ''' Marker strings that the check functions return instead of user messages, so callers can tell
    ''' an invalid licence or a no-internet state apart from a message meant for display.
    ''' </summary>
    Private Const _invalidLicence As String = "NOT_VALID"
    Private Const _noInternet As String = "NO_INTERNET"

    ''' <summary>
    ''' Set by licenceOK, trialLicenceOK and ResetLicence. It stays False until one of them records
    ''' a trial.
    ''' </summary>
    Private Shared _trialLicence As Boolean = False

    Friend Shared Sub Deactivate()
        Dim output As Integer
        Try
            output = LexActivator.DeactivateLicense()
        Catch ex As DllNotFoundException
            displayMessage("There was a problem deactivating your licence. Your installation of Calmeto may be damaged. " &
                           "We recommend uninstalling and reinstalling the latest version from www.vendor.example/download-page/, " &
                           "before trying to deactivate again.", MsgBoxStyle.Critical)
            Return
        Catch ex As Exception

        End Try

        ' Status 0 reports success, 60 reports the deactivation limit, and any other value asks
        ' the user to retry.
        Select Case output
            Case 0
                displayMessage("Your licence has been deactivated, and can now be used on another computer. You should close Excel and uninstall Calmeto from this computer.", MsgBoxStyle.Information)
            Case 60
                displayMessage("You have reached the limit of the number of times you can deactivate your licence. Please contact Calmeto support.", MsgBoxStyle.Exclamation)
            Case Else
                displayMessage("Sorry there was a problem deactivating your licence. Please try again in a minute. If this persists, please contact Calmeto support.", MsgBoxStyle.Critical)
        End Select

    End Sub

    ''' <summary>
    ''' The constructor ignores its argument; every other member is Shared.
    ''' </summary>
    Public Sub New(ByVal dummy As Boolean)
    End Sub

    Friend Shared ReadOnly Property LicenceValid As Boolean
        Get
            ' Each read repeats the whole of licenceOK, including its LexActivator calls and any
            ' message boxes it shows.
            Return licenceOK()
        End Get
    End Property

    Friend Shared ReadOnly Property TrialLicence As Boolean
        Get
            ' Reflects whatever the last run of licenceOK, trialLicenceOK or ResetLicence
            ' recorded.
            Return _trialLicence
        End Get
    End Property

    Friend Shared Sub GetOfflineLicenceFile()
        Using dlg As New System.Windows.Forms.SaveFileDialog()
            dlg.Title = "Choose where to save the offline activation file"
            dlg.Filter = "Text files (*.txt)|*.txt|All files (*.*)|*.*"

            If dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                ' Refuses to overwrite an existing file, so an earlier request file is kept.
                If File.Exists(dlg.FileName) Then
                    MsgBox("That file exists already. Please save with a new name.", MsgBoxStyle.Exclamation)
                    Return
                Else
                    ' Writes the offline activation request to the chosen file. The key file sent
                    ' back is then loaded through ApplyOfflineLicenceKey.
                    LexActivator.GenerateOfflineActivationRequest(dlg.FileName)
                    displayMessage("Please email the file to licensing@vendor.example.")
                End If

            End If
        End Using
    End Sub

    Friend Shared Sub ApplyOfflineLicenceKey()
        Using dlg As New System.Windows.Forms.OpenFileDialog()
            dlg.Title = "Choose the offline key file"
            dlg.Filter = "Text files (*.txt)|*.txt|All files (*.*)|*.*"
            dlg.CheckFileExists = True

            If dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                Dim output As Integer

                Try
                    output = LexActivator.ActivateLicenseOffline(dlg.FileName)
                    ' Status 0 is treated as success and the user is asked to restart Excel. Any
                    ' other status reports a bad file.
                    If output = 0 Then
                        displayMessage("Please close and re-open Excel to finish activating the licence.", MsgBoxStyle.Information)
                    Else
                        displayMessage("There was a problem with that licence file. Please try again", MsgBoxStyle.Exclamation)
                    End If
                Catch ex As Exception
                    displayMessage("There was an unexpected error validating that offline key file.", MsgBoxStyle.Critical)
                End Try

            End If
        End Using
    End Sub

    Friend Shared Function ResetLicence() As Boolean
        ' An empty result means the local trial was found genuine, even though the variable is
        ' named noLicenceFound.
        Dim noLicenceFound As String = checkLocalOfflineTrial()
        If String.IsNullOrEmpty(noLicenceFound) Then
            _trialLicence = True
            Return True ' returns true to mean no activating is necessary
        Else
            ' If the local trial is not genuine, tries to activate a new trial; again an empty
            ' result means success.
            noLicenceFound = activateTrial()
            If String.IsNullOrEmpty(noLicenceFound) Then
                _trialLicence = True
                Return True ' returns true to mean no activating is necessary
            Else
                _trialLicence = False
                Return False ' returns false to mean the trial needs activating
            End If
        End If

    End Function

    Friend Shared ReadOnly Property ProductID As String
        Get
            ' Passed to SetProductId in licenceOK.
            Return "<LEXACTIVATOR_PRODUCT_ID>"
        End Get
    End Property

    Friend Shared ReadOnly Property AmyEnabled As Boolean
        Get
            Dim feature As ProductVersionFeatureFlag
            Try
                ' Any LexActivatorException, such as a failure reading the flag, is sent to
                ' telemetry and treated as disabled.
                feature = LexActivator.GetProductVersionFeatureFlag(AmyAssistantEnabled)
            Catch ex As LexActivatorException
                ModelMakerEngine.Telemetry.SubmitIssue(ex.Message, Nothing)
                Return False
            End Try
            Return feature.Enabled
        End Get
    End Property

    Public Shared ReadOnly Property AIPrivateBetaURL As String
        Get
            Dim feature As ProductVersionFeatureFlag

            Try
                feature = LexActivator.GetProductVersionFeatureFlag(AIPrivateBetaFeatureFlagName)
            Catch ex As LexActivatorException
                ModelMakerEngine.Telemetry.SubmitIssue(ex.Message, Nothing)
                Return ""
            End Try

            ' The flag's Data string is returned only when the flag is enabled. Otherwise the
            ' result is an empty string, the same as on error.
            If Not feature.Enabled Then
                Return ""
            Else
                Return feature.Data
            End If

        End Get
    End Property

    Friend Shared Sub WarnMissingVisualC()
        ' Shown when the LexActivator native library cannot be loaded.
        ModelMaker.Messaging.ShowAlert("There was a problem accessing the licence checking module. It may be that your installation of Windows is not up to date." &
                        vbCrLf & "We recommend you try downloading and installing the latest Visual C++ runtimes from Microsoft from: " &
                        vbCrLf & "https://support.microsoft.com/en-us/topic/the-latest-supported-visual-c-downloads-2647da03-1eea-4433-9aff-95f26a218cc0t " &
                       vbCrLf & vbCrLf & "Select the files labelled vc_redist.x86.exe and vc_redist.x64.exe", MsgBoxStyle.Critical)
    End Sub


    Private Shared Function licenceOK() As Boolean

        Dim issue As String

        Try
            ' Product data is set before SetProductId and the licence checks. Any failure here
            ' ends the check with False.
            LexActivator.SetProductData("<LEXACTIVATOR_PRODUCT_DATA>")
        Catch ex As Exception
            displayMessage("An unexpected error occurred during licensing", MsgBoxStyle.Critical)
            ModelMakerEngine.Telemetry.SubmitException(ex, Nothing)
            Return False
        End Try

        Try
            ' Registers the product ID with per-user permission flags.
            LexActivator.SetProductId(ProductID, LexActivator.PermissionFlags.LA_USER)
        Catch ex As DllNotFoundException
            WarnMissingVisualC()
            Return False
        Catch ex As LexActivatorException
            ' Only a message mentioning WMI gets a specific explanation. Every
            ' LexActivatorException is still reported and fails the check.
            If ex.Message.Contains("(WMI)") Then
                displayMessage("The Windows Management Instrumentation Service has been disabled on your computer, and so we cannot validate your machine against your licence key. Please contact hello@vendor.example", MsgBoxStyle.Critical)
            End If
            ModelMakerEngine.Telemetry.SubmitException(ex, Nothing)
            Return False
        Catch ex As Exception
            displayMessage("An unexpected error occurred during licensing", MsgBoxStyle.Critical)
            ModelMakerEngine.Telemetry.SubmitException(ex, Nothing)
            Return False
        End Try

        issue = checkCurrentLicence()

        ' An empty issue means a genuine full licence, so any earlier trial flag is cleared.
        ' _invalidLicence falls through to the trial path, and any other text is shown and fails
        ' the check.
        If issue = "" Then
            _trialLicence = False
            Return True
        ElseIf issue = _invalidLicence Then
            ' The trial passes only if trialLicenceOK returns an empty string.
            Return String.IsNullOrEmpty(trialLicenceOK())
        Else
            displayMessage(issue, MsgBoxStyle.Exclamation)
            Return False
        End If
    End Function

    Private Shared Function trialLicenceOK() As String
        Dim issue As String

        issue = checkTrialLicence()

        ' A genuine trial passes. No internet falls back to the locally stored trial. Any other
        ' issue tries activating a fresh trial.
        If issue = "" Then
            _trialLicence = True
            Return ""
        ElseIf issue = _noInternet Then
            Return checkLocalOfflineTrial()
        Else
            If String.IsNullOrEmpty(activateTrial()) Then
                _trialLicence = True
                Return ""
            End If
        End If
        ' Reached only when activateTrial fails. The caller gets the checkTrialLicence message,
        ' not the activation error.
        Return issue
    End Function

    Private Shared Function checkLocalOfflineTrial() As String
        Dim ready As Integer

        ' Status 0 counts as genuine; any other value yields a fixed non-empty message.
        ready = LexActivator.IsLocalTrialGenuine()
        If ready = 0 Then
            Return ""
        Else
            Return "Cannot activate offline trial"
        End If


    End Function

    Private Shared Function checkTrialLicence() As String
        Dim liveness As Integer

        liveness = LexActivator.IsTrialGenuine()

        ' Status 48 becomes the _noInternet marker so trialLicenceOK can use the local trial.
        ' Status 63 triggers a trial activation and passes on its result. Unknown codes are
        ' returned with their number for support.
        Select Case liveness
            Case 0
                Return ""
            Case 25
                Return "Your trial has expired. Please contact us if you wish to purchase a full licence."
            Case 48
                Return _noInternet
            Case 63
                Return activateTrial()
            Case Else
                Return "An unexpected error occurred when checking your trial. Please contact us quoting error code: " & liveness.ToString("0")

        End Select

    End Function

    Friend Shared Function GetDaysLeft() As Integer
        ' The expiry value is treated as Unix seconds and narrowed to Integer before conversion to
        ' days.
        Return GetDaysLeft(CInt(LexActivator.GetTrialExpiryDate()))
    End Function

    Friend Shared Function GetDaysLeft(trialDate As Integer) As Integer
        ' Integer minus UInteger gives a Long, and dividing yields a Double of days that CInt
        ' rounds to nearest with ties to even. For example, 129600 s (1.5 days) gives 2, and
        ' 216000 s (2.5 days) also gives 2. A past expiry gives a negative count.
        Return CInt((trialDate - unixTimestamp()) / (60 * 60 * 24))
    End Function

    Private Shared Function unixTimestamp() As UInteger
        ' Seconds elapsed since the Unix epoch, measured from UtcNow. CUInt rounds away the
        ' fractional seconds.
        Return CUInt(DateTime.UtcNow.Subtract(New DateTime(1970, 1, 1)).TotalSeconds)
    End Function

    Private Shared Function checkCurrentLicence() As String
        Dim liveness As Integer

        Try
            ' A LexActivatorException whose message mentions fingerprint is treated as a valid
            ' licence. Any other one returns a support message, which licenceOK then shows.
            liveness = LexActivator.IsLicenseGenuine()
        Catch ex As LexActivatorException
            If ex.Message.Contains("fingerprint") Then
                Return ""
            End If
            Return "There was a problem with your license. Please contact hello+support@vendor.example, quoting error message: " & ex.Message
        End Try

        ' Statuses 0 and 63 both count as valid, and 20 gets an expiry message. Every other code
        ' becomes _invalidLicence, which sends licenceOK on to the trial checks.
        Select Case liveness
            Case 0
                Return ""
            Case 20
                Return "Your licence for CalmeTo has expired. Please contact us if you wish to renew"
            Case 63
                Return ""
            Case Else
                Return _invalidLicence
        End Select

    End Function

    Private Shared Function activateTrial() As String
        Dim output As Integer

        Try
            ' Exceptions are turned into a user message and are not sent to telemetry.
            output = LexActivator.ActivateTrial()
        Catch ex As LexActivatorException
            Return "There was a problem activating your trial: " & ex.Message &
                            vbCrLf & "If this persists, please contact us at hello@vendor.example."
        End Try

        ' Status 48 yields the _noInternet marker and 25 an expiry message. Other non-zero codes
        ' are returned with their number.
        Select Case output
            Case 0
                Return ""
            Case 25
                Return "Your trial of Calmeto has expired. Please contact us if you wish to continue using Calmeto"
            Case 48
                Return _noInternet
            Case Else
                Return "There was an unexpected error with your trial of Calmeto. Please contact us, quoting error number: " & output.ToString()
        End Select

    End Function

    Private Shared Sub displayMessage(message As String, Optional icon As MsgBoxStyle = MsgBoxStyle.OkOnly)
        ' In a non-interactive process, such as a service, no dialog can be shown, so the message
        ' is appended to a log file instead.
        If Environment.UserInteractive Then
            MsgBox(message, icon, "Calmeto")

        Else
            writeToAsyncLogFile(message)
        End If
    End Sub

    Private Shared Sub writeToAsyncLogFile(ByVal message As String)
        Const logDirectory As String = "C:\inetpub\CalmeToWebAPI\filetemp\async_requests.log" ' Adjust this path as needed
        ' Each entry is one line, prefixed with local time in yyyy-MM-dd HH:mm:ss form.
        Dim logMessage As String = String.Format("{0:yyyy-MM-dd HH:mm:ss} - {1}", System.DateTime.Now, message)

        ' Write to the log file
        Try
            ' The stream returned by Create is disposed at once, so the file handle is released
            ' before AppendAllText opens the file.
            If Not System.IO.File.Exists(logDirectory) Then
                System.IO.File.Create(logDirectory).Dispose()
            End If
            System.IO.File.AppendAllText(logDirectory, logMessage & System.Environment.NewLine)
        Catch ex As System.Exception
            ' Handle any errors in writing to the log file
            Console.WriteLine("Logging failed: " & ex.Message)
        End Try
    End Sub

End Class
