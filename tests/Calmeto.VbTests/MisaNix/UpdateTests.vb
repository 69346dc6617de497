Imports MisaNix
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports ModelMakerEngine

''' <summary>The update check against the release server stand-in, started on a free 127.0.0.1 port.</summary>
<Collection("Addin")>
Public Class UpdateTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own random folder under the temp path, created here; Dispose
    ''' deletes it together with everything Serve wrote into it.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly port As Integer
    Private server As Process
    Private ReadOnly started As StartedAddin

    Public Sub New(started As StartedAddin)
        Me.started = started
        ' Binding to port 0 lets the operating system choose a free loopback port; the listener is
        ' stopped once the port is read so that the server process can bind it.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        ' Every update check in this class then goes to that loopback port, whether or not Serve
        ' has started anything on it.
        ModelMakerOptions.ReleaseServerURL = $"http://127.0.0.1:{port}"
    End Sub

    ''' <summary>
    ''' Serve writes release.json describing one file with the relative url files/setup.msi, whose
    ''' text "installer " plus the version shows which download arrived, then starts
    ''' ReleaseServer.exe under mono with the folder and port.
    ''' </summary>
    Private Sub Serve(version As String, platform As String)
        Directory.CreateDirectory(Path.Combine(folder, "files"))
        File.WriteAllText(Path.Combine(folder, "files", "setup.msi"), "installer " & version)
        File.WriteAllText(Path.Combine(folder, "release.json"),
            $"{{""version"":""{version}"",""platform"":""{platform}"",""notes"":""n"",""files"":[{{""name"":""setup.msi"",""url"":""files/setup.msi""}}]}}")
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ReleaseServer.exe")
        server = Process.Start(New ProcessStartInfo("mono", $"""{exe}"" ""{folder}"" {port}") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' ReadLine blocks until the server writes its first line, so no request is sent before it
        ' can answer.
        server.StandardOutput.ReadLine() ' it is listening
    End Sub

    <Theory>
    <InlineData("99.0.0.0", "windows", "99.0.0.0", "")>
    <InlineData("0.0.1.0", "windows", "0.0.1.0", "")>
    <InlineData("99.0.0.0", "mac", Nothing, "The status code was NotFound")>
    Public Sub LookForUpdate_FindsOnlyANewerRelease(version As String, platform As String, latest As String, logged As String)
        ' Every row passes a version, so a server always runs here; the mac row serves a release
        ' for another platform and expects NotFound in the log and no URL.
        If version IsNot Nothing Then Serve(version, platform)
        ' LogEnd marks the current end of the log, so LogSince returns only what this check wrote.
        Dim before = StartedAddin.LogEnd()
        Assert.True(updateHandler.LookForUpdate(False))
        If latest IsNot Nothing Then Assert.Equal(latest, updateHandler.LatestVersion)
        If version = "99.0.0.0" AndAlso platform = "windows" Then
            Assert.Equal($"http://127.0.0.1:{port}/files/setup.msi", updateHandler.UpdateURL)
            Assert.Equal("installer 99.0.0.0", File.ReadAllText(updateHandler.DownloadedUpdateFile(updateHandler.UpdateURL)))
        Else
            Assert.Equal("", updateHandler.UpdateURL)
            Assert.Contains(logged, StartedAddin.LogSince(before))
        End If
    End Sub

    <Fact>
    Public Sub CheckForUpdates_WithTheServerDown_ReportsTheProblem()
        ' Serve is not called, so nothing listens on the port; the click runs on the UI thread and
        ' Record.Exception catches what it raises.
        Dim reported = Record.Exception(Sub() started.OnUI(Sub() started.Addin.RibbonButtons.First(Function(b) b.Caption = "Check for updates").Click()))
        ' When nothing is raised, the ?. yields Nothing and StartsWith fails.
        Assert.StartsWith("There was a problem accessing the update server.", reported?.GetBaseException().Message)
    End Sub

    ''' <summary>A book never saved stays open, and an installer that does not download leaves every book open: then nothing is installed.</summary>
    <Theory>
    <InlineData(False, "files/setup.msi", 0)>
    <InlineData(True, "files/setup.msi", 1)>
    <InlineData(False, "files/none.msi", 1)>
    Public Sub DeployUpdate_ClosesTheWorkbooks_SavingThoseWithAPath_ThenStartsTheInstaller(newBook As Boolean, file As String, left As Integer)
        Serve("99.0.0.0", "windows")
        ' UpdateURL is set directly instead of through LookForUpdate; files/none.msi is never
        ' written, so its download fails.
        updateHandler.UpdateURL = $"http://127.0.0.1:{port}/{file}"
        Dim xl As New NetOffice.ExcelApi.Application()
        Dim saved = Path.Combine(folder, "book.xlsx")
        xl.Workbooks.Add().SaveAs(saved)
        ' The saved book is reopened and A1 is changed without saving, so "kept" can only reach
        ' the disk if deployMSIUpdate saves the book.
        xl.Workbooks.Open(saved).Worksheets(1).Range("A1").Value = "kept"
        If newBook Then xl.Workbooks.Add()
        Dim started = Record.Exception(Sub() updateHandler.deployMSIUpdate(xl))
        Assert.Equal(left, xl.Workbooks.Count)
        ' When the saved book was closed, a fresh Excel opens it from disk to prove the edit was
        ' saved; otherwise it is still the first open book.
        Assert.Equal("kept", If(left = 0 OrElse newBook, New NetOffice.ExcelApi.Application().Workbooks.Open(saved), xl.Workbooks(1)).Worksheets(1).Range("A1").Value)
        ' Starting a Windows installer is the host's part; under Mono it fails with the platform's error.
        If started IsNot Nothing Then Assert.IsType(Of ComponentModel.Win32Exception)(started)
        ' With any book left open, the installer must not have been started, so nothing was
        ' raised.
        If left > 0 Then Assert.Null(started)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If server IsNot Nothing AndAlso Not server.HasExited Then server.Kill()
        ' updateHandler is shared by the tests in the collection, so the URL set here must not
        ' reach the next one.
        updateHandler.UpdateURL = Nothing
        Directory.Delete(folder, True)
    End Sub
End Class
