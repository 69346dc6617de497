Imports MisaNix
Imports System.IO
Imports System.Threading
Imports ModelMakerEngine

' The add-in, the Office stand-ins and the model window are WinForms on several threads: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>What the host tests share: the add-in started as Excel starts it, and the telemetry log.</summary>
Public Class StartedAddin
    Implements IDisposable

    Public ReadOnly Addin As AddinModule
    Public ReadOnly Excel As New NetOffice.ExcelApi.Application()
    ''' <summary>Excel's main thread: the add-in's forms and the model window live on it alone (Mono's WinForms must not paint on two).</summary>
    Private ReadOnly ui As Control

    Public Sub New()
        ' Nothing listens there: the quiet update check at start-up fails quietly.
        ModelMakerOptions.ReleaseServerURL = "http://127.0.0.1:9"
        ModelMaker.UIGlobals.SuppressAlerts = True
        Dim ready As New ManualResetEventSlim()
        Dim host As Control = Nothing
        Dim t As New Thread(Sub()
                                host = New Control()
                                host.CreateControl()
                                Dim handle = host.Handle
                                ready.Set()
                                Application.Run()
                            End Sub) With {.IsBackground = True, .Name = "Excel"}
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        ready.Wait()
        ui = host
        ModelMaker.UIGlobals.HostUI = ui
        Dim made As AddinModule = Nothing
        OnUI(Sub()
                 made = New AddinModule()
                 made.OnConnection(Excel)
                 made.OnStartupComplete()
             End Sub)
        Addin = made
        SpinWait.SpinUntil(Function() Addin.LicenceChecked, 60000)
    End Sub

    ''' <summary>Runs the work on Excel's main thread, as Excel runs a ribbon click.</summary>
    Public Sub OnUI(work As Action)
        ui.Invoke(work)
    End Sub

    Public Shared Function LogSince(position As Long) As String
        Using f As New FileStream(Exceptionless.ExceptionlessClient.LogPath, FileMode.OpenOrCreate, FileAccess.Read, FileShare.ReadWrite)
            f.Position = Math.Min(position, f.Length)
            Return New StreamReader(f).ReadToEnd()
        End Using
    End Function

    Public Shared Function LogEnd() As Long
        Dim info As New FileInfo(Exceptionless.ExceptionlessClient.LogPath)
        Return If(info.Exists, info.Length, 0)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        OnUI(Sub()
                 Addin.OnBeginShutdown()
                 Addin.OnDisconnection()
             End Sub)
        ModelMaker.UIGlobals.HostUI = Nothing
        ui.BeginInvoke(New Action(AddressOf Application.ExitThread))
    End Sub
End Class

<CollectionDefinition("Addin")>
Public Class AddinCollection
    Implements ICollectionFixture(Of StartedAddin)
End Class
