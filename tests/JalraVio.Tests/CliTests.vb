Imports Xunit

''' <summary>The command line, through CliHandler.TryRun as Program.Main calls it.</summary>
Public Class CliTests

    ''' <summary>
    ''' The version string comes from AppInfo at run time, so this test keeps passing when the
    ''' version changes.
    ''' </summary>
    <Fact>
    Public Sub VersionPrintsDisplayVersion()
        TestEnv.Fresh()
        Dim r = TestEnv.Cli("-v")
        Assert.Equal(0, r.Code)
        Assert.Contains("JalraVio v" & AppInfo.DisplayVersion, r.Output)
    End Sub

    ''' <summary>
    ''' With (?m), ^ and $ match at line ends, so the hash must sit alone on a line as exactly 32
    ''' lowercase hex digits. Uppercase or extra text on that line fails.
    ''' </summary>
    <Fact>
    Public Sub Md5PrintsLowercaseHashOfTheRunningBinary()
        TestEnv.Fresh()
        Dim r = TestEnv.Cli("-md5")
        Assert.Equal(0, r.Code)
        Assert.Matches("(?m)^[0-9a-f]{32}$", r.Output)
    End Sub

    <Fact>
    Public Sub StatsShowCountsHoursAndCost()
        ' The counters are saved to the settings file before the command runs, so -st reports what
        ' is on disk.
        TestEnv.Fresh()
        AppState.Settings.MediaProcessedCount = 3
        AppState.Settings.MediaMinutesRec = 90
        AppState.Settings.MediaMinutesAlign = 30
        SettingsService.Save(AppState.SettingsFile, AppState.Settings)
        Dim r = TestEnv.Cli("-st")
        Assert.Equal(0, r.Code)
        ' The fresh start counts one run and the command a second.
        Assert.Matches("运行次数:\s+2", r.Output)
        Assert.Matches("处理媒体数:\s+3", r.Output)
        ' 90 recognition minutes plus 30 alignment minutes give 120 minutes, shown as 2.0 hours.
        Assert.Contains("2.0 小时", r.Output)
        ' This cost and the 4.50 in the About test both fit 6.5 per hour for recognition and 5 for
        ' alignment: 1.5 × 6.5 + 0.5 × 5 = 12.25.
        Assert.Contains("≈ 12.25 元", r.Output)
    End Sub

    <Fact>
    Public Sub HelpAndUnknownCommand()
        TestEnv.Fresh()
        Dim help = TestEnv.Cli("-help")
        Assert.Equal(0, help.Code)
        Assert.Contains("-input-test", help.Output)
        Dim unknown = TestEnv.Cli("-bogus")
        ' An unknown dashed command exits with 1 and prints the usage text after the error.
        Assert.Equal(1, unknown.Code)
        Assert.Contains("未知命令: -bogus", unknown.Output)
        Assert.Contains("命令行用法", unknown.Output)
        ' Without a leading dash the GUI starts.
        Assert.Null(TestEnv.Cli("file.mp4").Code)
    End Sub

    <Fact>
    Public Sub SetValuesSurviveReloadAndClear()
        TestEnv.Fresh()
        ' The padded " app " is stored trimmed as "app".
        Assert.Equal(0, TestEnv.Cli("-set", " app ", "tok", "sec").Code)
        ' The later -set-token replaces only the token; the app id and secret from -set stay.
        Assert.Equal(0, TestEnv.Cli("-set-token", "tok2").Code)
        ' -set-secret with no value fails with 1 and leaves the stored secret alone.
        Assert.Equal(1, TestEnv.Cli("-set-secret").Code)
        Dim api = SettingsService.Load(AppState.SettingsFile).Api
        Assert.Equal(("app", "tok2", "sec"), (api.AppId, api.AccessToken, api.SecretKey))
        ' Neither the new token nor the token and secret pair from -set may appear in the session
        ' log.
        Assert.DoesNotContain(Logger.SessionLines, Function(l) l.Contains("tok2") OrElse l.Contains("tok sec"))
        ' -set needs all three values, so two arguments are refused.
        Assert.Equal(1, TestEnv.Cli("-set", "only", "two").Code)

        Assert.Equal(0, TestEnv.Cli("-set-clear").Code)
        api = SettingsService.Load(AppState.SettingsFile).Api
        Assert.Equal(("", "", ""), (api.AppId, api.AccessToken, api.SecretKey))
    End Sub

    <Fact>
    Public Sub TamperedSettingsFileResetsToDefaults()
        TestEnv.Fresh()
        ' Writing a non-default app id first lets the assert below see that the reset dropped it.
        TestEnv.Cli("-set-appid", "app")
        Dim guid = AppState.Settings.GUID
        Dim text = IO.File.ReadAllText(AppState.SettingsFile)
        Dim sha = System.Text.RegularExpressions.Regex.Match(text, """sha2"": ""([0-9a-f]+)""").Groups(1).Value
        ' Overwriting the stored sha2 value with 64 zeros leaves the JSON readable, but its
        ' checksum no longer matches.
        IO.File.WriteAllText(AppState.SettingsFile, text.Replace(sha, New String("0"c, 64)))
        Dim reset = SettingsService.Load(AppState.SettingsFile)
        Assert.Equal("", reset.Api.AppId)
        ' A reset also creates a new GUID, so the install identity changes.
        Assert.NotEqual(guid, reset.GUID)
        ' Garbage is reset too, and the rewritten file verifies again.
        IO.File.WriteAllText(AppState.SettingsFile, "not json")
        Dim fresh = SettingsService.Load(AppState.SettingsFile)
        Assert.Equal(fresh.GUID, SettingsService.Load(AppState.SettingsFile).GUID)
    End Sub

    <Fact>
    Public Sub InputTestTranscodesWavAndRejectsBadInput()
        TestEnv.Fresh()
        Dim wav = TestEnv.WriteWav(3)
        Dim ok = TestEnv.Cli("-input-test", wav)
        Assert.Equal(0, ok.Code)
        Assert.Matches("(?m)^True（压缩转码成功", ok.Output)
        ' The temporary MP3 made for the test must be deleted afterwards.
        Assert.Empty(IO.Directory.GetFiles(AppContext.BaseDirectory, "input_test_*.mp3"))

        Assert.Equal(1, TestEnv.Cli("-input-test", wav & ".missing.wav").Code)
        Dim txt = IO.Path.ChangeExtension(wav, ".txt")
        IO.File.WriteAllText(txt, "x")
        Dim bad = TestEnv.Cli("-input-test", txt)
        Assert.Equal(1, bad.Code)
        Assert.Contains("不支持的媒体格式 - .txt", bad.Output)
        ' -input-test with no path fails too.
        Assert.Equal(1, TestEnv.Cli("-input-test").Code)
    End Sub

    <Fact>
    Public Sub PreviewTestNeedsDebugMode()
        TestEnv.Fresh()
        Dim r = TestEnv.Cli("-preview-test", "clip.mp4")
        Assert.Equal(1, r.Code)
        Assert.Contains("仅 Debug 模式可用", r.Output)
        ' A refused -preview-test must not leave a file queued for the GUI.
        Assert.Null(AppState.PreviewTestFile)

        TestEnv.Fresh(debug:=True)
        ' In debug mode the command hands over to the GUI, so there is no exit code, only the file
        ' set for the preview.
        Assert.Null(TestEnv.Cli("-preview-test", "clip.mp4").Code)
        Assert.Equal("clip.mp4", AppState.PreviewTestFile)
        ' A plain Fresh turns debug mode off again before later tests run.
        TestEnv.Fresh()
    End Sub

End Class
