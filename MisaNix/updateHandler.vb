Imports System
Imports System.Collections.Generic
Imports Microsoft.VisualBasic
Imports System.Linq
Imports System.Net
Imports ModelMaker.Tools.ZipTools.Unzip
Imports ModelMaker.Tools.FTP

Imports ModelMaker.Tools.StringUtils
Imports ModelMaker.Tools.SystemUtils
Imports ModelMaker.Tools.RegistryTools
Imports System.IO

Imports System.Net.Http

Imports ModelMaker
Imports ModelMaker.Tools.EncodeTools
Imports ModelMakerEngine
Imports NetOffice.ExcelApi
Imports Newtonsoft.Json

''' <summary>
''' A private constructor leaves only shared members. Together they ask the release server for a
''' newer build, store its download URL, and can download and launch the installer after closing
''' Excel's workbooks.
''' </summary>
Friend NotInheritable Class updateHandler

    Private Shared ReadOnly Property _apiUrl As String
        Get
            Return ModelMakerOptions.ReleaseServerURL
        End Get
    End Property
    ''' <summary>
    ''' Written only through UpdateURL, so every change raises UpdateStatusChanged.
    ''' </summary>
    Private Shared _updateURL As String

    Friend Shared Event UpdateStatusChanged(ByVal updateAvailable As Boolean)

    Private Sub New()
    End Sub

    Friend Shared Property UpdateURL As String
        Get
            Return _updateURL
        End Get
        Set(ByVal value As String)
            _updateURL = value
            ' Raised on every assignment, even when the value is unchanged. The flag is True only
            ' for a non-empty URL.
            RaiseEvent UpdateStatusChanged(Not String.IsNullOrEmpty(value))
        End Set
    End Property

    ''' <summary>
    ''' Uses the stored UpdateURL. The installer is started only if the download succeeded and every
    ''' workbook could be closed. Otherwise nothing is launched and Excel keeps running.
    ''' </summary>
    Friend Shared Sub deployMSIUpdate(xlApp As NetOffice.ExcelApi.Application)
        Dim updateFileLocation As String = DownloadedUpdateFile(UpdateURL)
        If Not String.IsNullOrEmpty(updateFileLocation) AndAlso closeAllWorkbooks(xlApp) Then
            ' Starting an .msi path through the shell opens it with its associated handler.
            System.Diagnostics.Process.Start(updateFileLocation)
            xlApp.Quit()
            xlApp.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Read-only workbooks close without saving, and workbooks that already have a file path are
    ''' saved and closed. New, never-saved workbooks have an empty Path and stay open. The final
    ''' count then is not zero, so the function returns False and deployMSIUpdate skips the install.
    ''' </summary>
    Private Shared Function closeAllWorkbooks(excelApp As NetOffice.ExcelApi.Application) As Boolean
        For Each wb As NetOffice.ExcelApi.Workbook In excelApp.Workbooks
            If wb.ReadOnly Then
                wb.Close(False)
            ElseIf wb.Path <> "" Then
                wb.Close(True)
            End If
        Next
        Return excelApp.Workbooks.Count = 0
    End Function


    Friend Shared Function versionNo() As String
        Return My.Application.Info.Version.ToString
    End Function


    ''' <summary>
    ''' Returns False when offline or when a native component fails to load, and True otherwise.
    ''' True only means the check ran; whether an update exists is seen through UpdateURL or
    ''' UpdateStatusChanged. An OpenboxReportException from the server call is not caught and
    ''' reaches the caller.
    ''' </summary>
    Friend Shared Function LookForUpdate(warnUser As Boolean) As Boolean

        ' If the connectivity test itself throws, the error is ignored and the check continues as
        ' if online.
        Try
            If Not (InternetCS.IsNetConnectOnline()) Then
                If warnUser Then _
                    Messaging.ShowAlert("You don't appear to be connected to the Internet, so Openbox cannot check for updates. Please check your connection and try again.",
                                        MsgBoxStyle.Exclamation)
                Return False
            End If
        Catch e As Exception

        End Try
        Dim versionID = versionNo()

        Try
            ' Assigning UpdateURL raises UpdateStatusChanged. An empty result also clears any URL
            ' found earlier.
            UpdateURL = updateHandler.LatestReleaseURL(LicenceChecker.ProductID, myLicenceKey(), versionID)
        Catch ex As BadImageFormatException
            warnInstallationDamaged(ex)
            Return False
        Catch ex As DllNotFoundException
            warnInstallationDamaged(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Trial licences send a fixed key. Otherwise the activated key comes from the licensing
    ''' library, with an empty key if that call fails or its DLL is missing.
    ''' </summary>
    Private Shared Function myLicenceKey() As String
        If LicenceChecker.TrialLicence Then
            Return "TRIAL-LICENCE-KEY-PLACEHOLDER"
        End If

        Try
            Return Cryptlex.LexActivator.GetLicenseKey
        Catch ex As Cryptlex.LexActivatorException
            Return ""
        Catch ex As DllNotFoundException
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Shows a critical alert and also sends the exception to telemetry.
    ''' </summary>
    Private Shared Sub warnInstallationDamaged(ex As Exception)
        Messaging.ShowAlert("Openbox had an issue checking your licence or checking for an update. " &
                            "Your installation may be damaged. " &
                            "We recommend uninstalling Openbox and then downloading the latest version from " &
                            "www.product-site.example/download-page/.", MsgBoxStyle.Critical)
        Telemetry.SubmitException(ex)
    End Sub

    ''' <summary>
    ''' Returns the installer URL of a newer release. It returns an empty string when the request
    ''' fails, when the status is unsuccessful, or when the server's version is not later than
    ''' currentVersion.
    ''' </summary>
    Friend Shared Function LatestReleaseURL(ByVal productID As String, key As String,
                                            currentVersion As String) As String
        ' It may be less confusing for the user to use the cryptlex function for getting the latest version
        ' but it depends on Cryptlex accurately interpreting that a release intended for Excel is not applicable to
        ' a customer if it interprets the license identified as the one they need as being for Word
        ' anyway I'm going to try to implement this myself!

        Dim response As HttpResponseMessage
        Try
            response = GetLatestRelease(_platform, productID, key, ModelMakerOptions.ReleaseChannel)
        Catch rptEx As OpenboxReportException
            ' Caught before the general handler so its user-facing message reaches the caller
            ' instead of being logged and dropped.
            Throw
        Catch ex As Exception
            Telemetry.SubmitException(ex)
            Return ""
        End Try

        If response Is Nothing Then
            Return ""
        ElseIf response.IsSuccessStatusCode Then
            Return getFileFromJSONContent(response.Content, currentVersion)
        Else
            Return ""
        End If
    End Function

    Private Shared Function isLaterVersionThan(ByVal newVersion As String, ByVal currentVersion As String) As Boolean
        Return New Version(newVersion).CompareTo(New Version(currentVersion)) > 0
    End Function

    ''' <summary>
    ''' Last version the server reported, exposed through LatestVersion. A reply without a version
    ''' sets it to Nothing.
    ''' </summary>
    Private Shared _latestVersion As String = "0.0.0.0"

    Private Shared Function getFileFromJSONContent(content As HttpContent, currentVersion As String) As String
        Dim resp As response = JsonConvert.
            DeserializeObject(Of response)(content.ReadAsStringAsync().Result)
        _latestVersion = resp.version
        Telemetry.SubmitLog($"The server says that the latest version is {_latestVersion}")
        ' When files is absent, files?.Count is Nothing, and the comparison with 0 is then not
        ' True. AndAlso therefore stops and the empty string is returned.
        If _latestVersion IsNot Nothing AndAlso resp.files?.Count > 0 AndAlso isLaterVersionThan(_latestVersion, currentVersion) Then
            Return resp.files(0).url
        Else
            Return ""
        End If
    End Function

    Private Const _platform As String = "windows"

    ''' <summary>
    ''' Saves the download under a random name with an .msi extension in the temp folder and returns
    ''' that path. Any failure returns an empty string.
    ''' </summary>
    Friend Shared Function DownloadedUpdateFile(fromURL As String) As String
        Dim previousSecurityProtocol As SecurityProtocolType
        Dim toLocation As String = Path.ChangeExtension(Path.Combine(Path.GetTempPath, Path.GetRandomFileName), "msi")
        Using webClient As New Net.WebClient
            Try
                previousSecurityProtocol = ServicePointManager.SecurityProtocol
                ' The protocol setting is process-wide and applies to other connections that use
                ' ServicePointManager. For that reason Finally restores the previous value after
                ' the download.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                webClient.DownloadFile(fromURL, toLocation)
            Catch wex As WebException
                ' A WebException is logged as an issue rather than submitted as an exception
                ' report.
                Telemetry.SubmitIssue("Temporary delay downloading the update to " & toLocation)
                Return ""
            Catch ex As Exception
                Telemetry.SubmitException(ex)
                Return ""
            Finally
                ServicePointManager.SecurityProtocol = previousSecurityProtocol
            End Try
        End Using
        Return toLocation
    End Function

    ''' <summary>
    ''' Builds the query URL and logs a copy with the key masked. It returns the raw response, which
    ''' may be Nothing or unsuccessful, after logging either case, and leaves the decision to
    ''' LatestReleaseURL.
    ''' </summary>
    Private Shared Function GetLatestRelease(platform As String, productId As String, key As String, channel As String) _
        As HttpResponseMessage
        Dim fetchPath As String =
                $"{_apiUrl}/releases/latest?platform={platform}&channel={channel}&productId={productId}&key={key}"
        Dim loggedPath As String =
                $"{_apiUrl}/releases/latest?platform={platform}&channel={channel}&productId={productId}&key=***"
        Telemetry.SubmitLog("Contacting the update server, with the following string: " & loggedPath)
        Dim response As HttpResponseMessage = GetHttpResponse(fetchPath)

        If response Is Nothing Then
            Telemetry.SubmitIssue("Could not get a response for the latest release URL")
        ElseIf Not response.IsSuccessStatusCode Then
            Telemetry.SubmitIssue("Could not get the latest release URL. The status code was " &
                                  response.StatusCode.ToString)
        End If
        Return response
    End Function

    ''' <summary>
    ''' Shape of the server's release JSON. Newtonsoft matches property names case-insensitively
    ''' when deserializing. Only version and files are read.
    ''' </summary>
    Private Class response
        Property name As String
        Property channel As String
        Property version As String
        Property platform As String
        Property published As Boolean
        Property productId As String
        Property notes As String
        Property files As List(Of File)
        Property id As String
        Property createdAt As DateTime
        Property updatedAt As DateTime
    End Class

    ''' <summary>
    ''' Only url is used, and only from the first listed file.
    ''' </summary>
    Private Class File
        Property name As String
        Property url As String
        Property size As Integer
        Property checksum As String
        Property releaseId As String
        Property id As String
        Property createdAt As DateTime
        Property updatedAt As DateTime
    End Class

    ''' <summary>
    ''' One client, created lazily on first use and reused for every request.
    ''' </summary>
    Private Shared _client As HttpClient

    Private Shared ReadOnly Property client As HttpClient
        Get
            If _client Is Nothing Then
                _client = New HttpClient()
                ' Each request sent through the shared client may take up to three minutes.
                _client.Timeout = New TimeSpan(0, 3, 0)
            End If
            Return _client
        End Get
    End Property


    ''' <summary>
    ''' Sends a GET and waits synchronously. A faulted task becomes an OpenboxReportException, with
    ''' a separate message when the base cause is an authentication failure during the secure
    ''' connection.
    ''' </summary>
    Private Shared Function GetHttpResponse(url As String) As HttpResponseMessage
        Dim responseTask As Task(Of HttpResponseMessage)
        Dim req As New HttpRequestMessage() With {
                .Method = HttpMethod.Get,
                .RequestUri = New Uri(url)
            }

        responseTask = client.SendAsync(req)

        Try
            ' Wait throws when the task faults or is cancelled. A cancelled task has no Exception,
            ' so that case returns Nothing, while a faulted one falls through to the checks below.
            responseTask.Wait()
        Catch ex As Exception
            Telemetry.SubmitIssue("There was a problem with accessing the Internet: " & ex.Message)
            If responseTask.Exception Is Nothing Then Return Nothing
        End Try

        Dim ae As AggregateException = responseTask.Exception
        If ae Is Nothing Then Return responseTask.Result
        Telemetry.SubmitIssue(ae.Message)
        Dim authEx As Security.Authentication.AuthenticationException = TryCast(ae.GetBaseException(), Security.Authentication.AuthenticationException)
        If authEx IsNot Nothing Then
            Throw New OpenboxReportException(
            "There was a security issue with accessing the update server: " & authEx.Message &
            ". Please check your firewall and internet connection")
        Else
            Throw New OpenboxReportException(
            "There was a problem accessing the update server. " &
                "Please try again in a few minutes. " &
                "If this persists, please check your firewall and internet connection.")
        End If
    End Function

    Friend Shared ReadOnly Property LatestVersion As String
        Get
            Return _latestVersion
        End Get
    End Property
End Class
