Imports Avalonia
Imports Avalonia.Headless
Imports Xunit

' AppState is global, so the tests run one at a time, on Avalonia's headless platform.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
<Assembly: AvaloniaTestApplication(GetType(TestEnv))>

''' <summary>Shared test set-up: a private home folder, the stand-in servers, fresh settings and helpers.</summary>
Public Class TestEnv
    Friend Const Token As String = "test-token"
    Friend Shared ReadOnly Home As String = IO.Path.Combine(IO.Path.GetTempPath(), "jalravio-tests-" & Environment.ProcessId)
    ''' <summary>The update server's JSON config, read by the stand-in at each request.</summary>
    Friend Shared ReadOnly ServerConfig As String = IO.Path.Combine(Home, "server-config.json")
    Friend Shared ReadOnly StandInUrl As String

    Public Shared Function BuildAvaloniaApp() As AppBuilder
        Return AppBuilder.Configure(Of App)().UseHeadless(New AvaloniaHeadlessPlatformOptions())
    End Function

    Shared Sub New()
        ' Settings and logs go to Documents/JalraVio under this home, never the user's own.
        IO.Directory.CreateDirectory(IO.Path.Combine(Home, "Documents"))
        Environment.SetEnvironmentVariable("HOME", Home)
        ' Both outside servers are the stand-in in stubs/, on a free loopback port.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        StandIn.StandInServer.Start(port, Token, ServerConfig)
        StandInUrl = $"http://127.0.0.1:{port}"
        Environment.SetEnvironmentVariable("JALRAVIO_SERVER_URL", StandInUrl & "/server/galsaren_voxsub/")
    End Sub

    ''' <summary>Deletes the settings and debug flag, then starts as the program does.</summary>
    Friend Shared Sub Fresh(Optional debug As Boolean = False)
        IO.Directory.CreateDirectory(AppState.SettingsDir)
        IO.File.Delete(AppState.SettingsFile)
        IO.File.Delete(AppState.DebugFlagFile)
        If debug Then IO.File.WriteAllText(AppState.DebugFlagFile, "Galsaren20260821")
        IO.File.WriteAllText(ServerConfig, "{}")
        AppState.PreviewTestFile = Nothing
        AppState.Bootstrap()
    End Sub

    ''' <summary>Points the saved API settings at the stand-in caption service.</summary>
    Friend Shared Sub UseStandInApi(Optional token As String = Token)
        AppState.Settings.Api.AppId = "app"
        AppState.Settings.Api.AccessToken = token
        AppState.Settings.Api.BaseUrl = StandInUrl & "/api/v1/vc"
        SettingsService.Save(AppState.SettingsFile, AppState.Settings)
    End Sub

    ''' <summary>Runs a command as Program.Main does and returns its exit code and output.</summary>
    Friend Shared Function Cli(ParamArray args As String()) As (Code As Integer?, Output As String)
        Dim sw As New IO.StringWriter()
        Dim old = Console.Out
        Console.SetOut(sw)
        Try
            Dim code = CliHandler.TryRun(args)
            Return (code, sw.ToString())
        Finally
            Console.SetOut(old)
        End Try
    End Function

    ''' <summary>Writes a 16 kHz mono 16-bit WAV of a 440 Hz tone.</summary>
    Friend Shared Function WriteWav(seconds As Double) As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".wav")
        Dim n = CInt(16000 * seconds)
        Using w As New IO.BinaryWriter(IO.File.Create(path))
            w.Write("RIFF".ToCharArray()) : w.Write(36 + n * 2) : w.Write("WAVEfmt ".ToCharArray())
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(16000) : w.Write(32000)
            w.Write(CShort(2)) : w.Write(CShort(16)) : w.Write("data".ToCharArray()) : w.Write(n * 2)
            For i = 0 To n - 1
                w.Write(CShort(8000 * Math.Sin(2 * Math.PI * 440 * i / 16000)))
            Next
        End Using
        Return path
    End Function

    ''' <summary>Parses an SRT file into (start ms, end ms, text) cues.</summary>
    Friend Shared Function ReadSrt(path As String) As List(Of (StartMs As Long, EndMs As Long, Text As String))
        Dim cues As New List(Of (StartMs As Long, EndMs As Long, Text As String))
        For Each block In IO.File.ReadAllText(path).Split(vbCrLf & vbCrLf, StringSplitOptions.RemoveEmptyEntries)
            Dim lines = block.Split(vbCrLf)
            Dim times = lines(1).Split(" --> ").Select(Function(t) CLng(TimeSpan.ParseExact(t, "hh\:mm\:ss\,fff", Nothing).TotalMilliseconds)).ToArray()
            cues.Add((times(0), times(1), lines(2)))
        Next
        Return cues
    End Function

    ''' <summary>Runs the UI thread's jobs until the condition holds (at most 20 s).</summary>
    Friend Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim deadline = Date.Now.AddSeconds(20)
        While Not condition()
            If Date.Now > deadline Then Throw New TimeoutException()
            ' The dispatcher's own loop, timers included, runs for 20 ms.
            Avalonia.Threading.Dispatcher.UIThread.MainLoop(New System.Threading.CancellationTokenSource(20).Token)
        End While
    End Sub
End Class
