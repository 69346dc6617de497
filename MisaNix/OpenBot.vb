' Hosts a WebView2 browser that loads an AI page and waits for that page to post a JSON web
' message back. The constructor requires an existing data folder under local app data, points the
' browser at the overridden URL or the default one, and starts core initialization. Web messages
' are enabled once initialization completes. A non-blank message is stored as the blueprint, the
' dialog result is set to OK and the form is hidden, so the caller can then read BluePrintJSON.
Imports System.IO
Imports System.ComponentModel
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports ModelMakerEngine

Public Class OpenBot

#Region "properties"
    Private _bluePrintJSON As String
    Private ReadOnly Property financeBotURL As String
        Get
            ' An empty or Nothing override falls back to the default URL.
            Dim overridden = ModelMakerOptions.OverriddenDefaultAIURL
            If String.IsNullOrEmpty(overridden) Then
                Return ModelMakerOptions.DefaultAIBotURL
            Else
                Return overridden
            End If
        End Get
    End Property
    Public Property BluePrintJSON As String
        Get
            Return _bluePrintJSON
        End Get
        Set(ByVal value As String)
            _bluePrintJSON = value
        End Set
    End Property
#End Region


    Public Sub New()
        ' Initialize any components in the form.
        InitializeComponent()

        ' Get the folder where WebView2 will put its data.
        Dim localAppData As String = Environment.GetFolderPath(
        Environment.SpecialFolder.LocalApplicationData)
        Dim folderPath As String = Path.Combine(localAppData, "Open Box Models")
        If Not Directory.Exists(folderPath) Then
            ' The folder is not created here, so construction fails when it is absent.
            Throw New InvalidOperationException("Can't start the browser because I can't find " + folderPath)
        End If

        ' Set user data folder to Path.Combine(localAppData, "Open Box Models").
        Dim creationProperties As New CoreWebView2CreationProperties() With {
            .UserDataFolder = folderPath
        }
        WebView21.CreationProperties = creationProperties
        WebView21.Source = New Uri(financeBotURL)

        ' This call is not awaited, and IsWebMessageEnabled is only set later in the
        ' initialization-completed handler.
        WebView21.EnsureCoreWebView2Async()

    End Sub


    Private Sub WebView21_WebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs) Handles WebView21.WebMessageReceived
        Dim mJson As String = e.WebMessageAsJson
        If Not String.IsNullOrWhiteSpace(mJson) Then
            ' WebMessageAsJson returns the message JSON-encoded, so a plain string posted by the
            ' page arrives wrapped in quotes.
            BluePrintJSON = mJson
            ' we have JSON here
            DialogResult = DialogResult.OK
            Me.Hide()
        End If
    End Sub

    Private Sub WebView21_CoreWebView2InitializationCompleted(sender As Object, e As CoreWebView2InitializationCompletedEventArgs) Handles WebView21.CoreWebView2InitializationCompleted
        WebView21.CoreWebView2.Settings.IsWebMessageEnabled = True
    End Sub

    Private Sub WebView21_NavigationStarting(sender As Object, e As CoreWebView2NavigationStartingEventArgs) Handles WebView21.NavigationStarting
    End Sub
End Class
