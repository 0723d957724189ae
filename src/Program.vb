Imports Avalonia

Module Program
    ''' <summary>
    ''' 程序入口。先 <see cref="CliHandler"/> 截获处理无头命令，
    ''' 命中则直接返回、不启动任何 GUI。未命中才走正常启动流程：先初始化 <see cref="AppState"/>，再启动界面。
    ''' </summary>
    <STAThread>
    Public Function Main(args As String()) As Integer
        ' Checked before Bootstrap and before any window is created. A returned value is used as
        ' the process exit code.
        Dim cliResult = CliHandler.TryRun(args)
        If cliResult.HasValue Then Return cliResult.Value

        AppState.Bootstrap()
        BuildAvaloniaApp().StartWithClassicDesktopLifetime(args)
        ' The GUI path always exits with 0.
        Return 0
    End Function

    ''' <summary>
    ''' Avalonia 的 AppBuilder。使用嵌入的 Inter 字体。
    ''' </summary>
    Public Function BuildAvaloniaApp() As AppBuilder
        Return AppBuilder.Configure(Of App)().
            UsePlatformDetect().
            WithInterFont().
            LogToTrace()
    End Function
End Module
