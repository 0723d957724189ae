Imports Avalonia
Imports Avalonia.Headless
Imports Xunit

' AppState is global, so the tests run one at a time, on Avalonia's headless platform.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
<Assembly: AvaloniaTestApplication(GetType(TestEnv))>

''' <summary>Shared test set-up: a private home folder, fresh settings and helpers.</summary>
Public Class TestEnv
    Public Shared Function BuildAvaloniaApp() As AppBuilder
        Return AppBuilder.Configure(Of App)().UseHeadless(New AvaloniaHeadlessPlatformOptions())
    End Function

    Shared Sub New()
        ' Settings and logs go to Documents/JalraVio under this home, never the user's own.
        Dim home = IO.Path.Combine(IO.Path.GetTempPath(), "jalravio-tests-" & Environment.ProcessId)
        IO.Directory.CreateDirectory(IO.Path.Combine(home, "Documents"))
        Environment.SetEnvironmentVariable("HOME", home)
    End Sub

    ''' <summary>Deletes the settings and debug flag, then starts as the program does.</summary>
    Friend Shared Sub Fresh(Optional debug As Boolean = False)
        IO.Directory.CreateDirectory(AppState.SettingsDir)
        IO.File.Delete(AppState.SettingsFile)
        IO.File.Delete(AppState.DebugFlagFile)
        If debug Then IO.File.WriteAllText(AppState.DebugFlagFile, "Galsaren20260821")
        AppState.PreviewTestFile = Nothing
        AppState.Bootstrap()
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
End Class
