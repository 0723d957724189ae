''' <summary>
''' Holds process-wide paths and settings under a JalraVio folder in the user's Documents directory.
''' Bootstrap must run before anything reads Settings or logs. It creates the settings and logs
''' folders and starts the logger. It turns debug mode on only when debug.txt exists and contains a
''' fixed marker, and any read error leaves it off. It then loads the settings, adds one to the run
''' count and saves them straight back.
''' </summary>
Friend Module AppState

    Public ReadOnly Property SettingsDir As String = IO.Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "JalraVio")

    Public ReadOnly Property SettingsFile As String = IO.Path.Combine(SettingsDir, "AppSetting.json")
    Public ReadOnly Property LogsDir As String = IO.Path.Combine(SettingsDir, "logs")
    Public ReadOnly Property DebugFlagFile As String = IO.Path.Combine(SettingsDir, "debug.txt")

    ' 内部测试：-preview-test "文件名"，由 App.axaml.vb 消费
    Public PreviewTestFile As String = Nothing

    Public Property IsDebug As Boolean = False

    Public Property Settings As AppSettingsData

    Public Sub Bootstrap()
        IO.Directory.CreateDirectory(SettingsDir)
        IO.Directory.CreateDirectory(LogsDir)
        Logger.Initialize(LogsDir)

        IsDebug = DetectDebugMode()
        If IsDebug Then Logger.Info("DEBUG 模式已启用（debug.txt 校验通过）")

        Settings = SettingsService.Load(SettingsFile)
        Settings.RunCount += 1
        SettingsService.Save(SettingsFile, Settings)

        Logger.Info($"JalraVio 启动，第 {Settings.RunCount} 次运行")
        Logger.DebugDetail($"设置目录: {SettingsDir}")
    End Sub

    Private Function DetectDebugMode() As Boolean
        Try
            If Not IO.File.Exists(DebugFlagFile) Then Return False
            Return IO.File.ReadAllText(DebugFlagFile).Contains("Galsaren20260821")
        Catch
            Return False
        End Try
    End Function

End Module
