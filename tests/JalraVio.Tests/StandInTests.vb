Imports Avalonia.Controls
Imports Avalonia.Headless.XUnit
Imports Xunit

''' <summary>Jobs that talk to the caption service and the update server, here the stand-in in stubs/.</summary>
Public Class StandInTests

    ''' <summary>
    ''' Runs the connection test with nothing configured, with the token the local test server
    ''' accepts, and with one it rejects, and tells the three apart by exit code and message.
    ''' </summary>
    <Fact>
    Public Sub SetTestChecksTheToken()
        TestEnv.Fresh()
        Dim unset = TestEnv.Cli("-set-test")
        ' With the settings just deleted, the failure text must be the entire trimmed output, not
        ' merely part of it.
        Assert.Equal((1, "False（未配置 AppID / Access Token）"), (unset.Code.Value, unset.Output.Trim()))
        TestEnv.UseStandInApi()
        Dim ok = TestEnv.Cli("-set-test")
        Assert.Equal(0, ok.Code)
        Assert.Contains(Environment.NewLine & "True（连接成功（code=1001，鉴权通过））", ok.Output)
        TestEnv.UseStandInApi("wrong-token")
        Dim bad = TestEnv.Cli("-set-test")
        Assert.Equal(1, bad.Code)
        Assert.Contains("False（连接失败：Access Token 无效或无权限（code=1002））", bad.Output)
    End Sub

    <Fact>
    Public Sub InputRecognitionWritesSrtBesideTheMedia()
        TestEnv.Fresh()
        TestEnv.UseStandInApi()
        Dim wav = TestEnv.WriteWav(7)
        ' With no -output given, the result lands beside the input with its extension changed to
        ' .srt.
        Dim r = TestEnv.Cli("-input", wav)
        Assert.Equal(0, r.Code)
        Dim cues = TestEnv.ReadSrt(IO.Path.ChangeExtension(wav, ".srt"))
        Assert.Equal({"字幕 1", "字幕 2", "字幕 3"}, cues.Select(Function(c) c.Text))
        ' The saved "common" mode stretches by 1.001; the cues cover the 7 s of audio.
        Assert.Equal(3003, cues(1).StartMs)
        Assert.InRange(cues(2).EndMs, 6700, 7300)
        ' One successful run adds exactly one to the processed-media count.
        Assert.Equal(1, AppState.Settings.MediaProcessedCount)
    End Sub

    <Fact>
    Public Sub InputAlignmentGivesTheScriptLinesInOrder()
        TestEnv.Fresh()
        TestEnv.UseStandInApi()
        AppState.Settings.Options.TimeStretchMode = "film"
        ' Saving film mode makes the command stretch the timeline by 25/24, about 1.04167, as the
        ' output checked below reports.
        SettingsService.Save(AppState.SettingsFile, AppState.Settings)
        Dim wav = TestEnv.WriteWav(6)
        Dim lines = {"第一句台词", "二", "第三句"}
        ' The same three lines go in once as plain text with blank lines between them and once as
        ' a .docx, and both must give identical cues.
        For Each script In {MainWindowTests.TempFile(".txt", String.Join(vbLf & vbLf, lines)), MainWindowTests.WriteDocx(lines)}
            ' Each run writes into a fresh folder that does not exist yet, so the command must
            ' create it before ReadSrt can read the file.
            Dim output = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"), "out.srt")
            Dim r = TestEnv.Cli("-input", wav, "-text", script, "-output", output)
            Assert.Equal(0, r.Code)
            Assert.Contains("已按 ×1.04167 校准时间轴", r.Output)
            Dim cues = TestEnv.ReadSrt(output)
            Assert.Equal(lines, cues.Select(Function(c) c.Text))
            ' Each line's share of the audio follows its length, stretched by 25/24.
            Assert.Equal(cues(0).EndMs, cues(1).StartMs)
            ' Unstretched, the cues span 6000 ms, and ×25/24 gives 6250, inside the allowed 6240
            ' to 6570.
            Assert.InRange(cues(2).EndMs, 6000 * 1.04, 6000 * 1.045 + 300)
            ' The lines have 5, 1 and 3 characters, 9 in all, so the first should end about 5/9 of
            ' the way through, and this ratio scaled by 9 lands near 5.
            Assert.InRange(cues(0).EndMs * 9 / cues(2).EndMs, 4.9, 5.1)
        Next
    End Sub

    <Fact>
    Public Sub ServiceErrorCodeGivesItsHint()
        TestEnv.Fresh()
        TestEnv.UseStandInApi("wrong-token")
        Dim r = TestEnv.Cli("-input", TestEnv.WriteWav(1))
        Assert.Equal(1, r.Code)
        Assert.Contains("失败：Access Token 无效或没有权限，请检查设置中的 API 配置", r.Output)
        Assert.Equal(0, AppState.Settings.MediaProcessedCount)
    End Sub

    <Fact>
    Public Sub UpdateServerPushesNoticesAndNewerVersions()
        TestEnv.Fresh()
        ' The config is rewritten each round and read at every request; 9.0.1 must be reported as
        ' newer, 1.0.0 must not.
        For Each latest In {"9.0.1", "1.0.0"}
            IO.File.WriteAllText(TestEnv.ServerConfig,
                "{""push_1"": ""公告"", ""url_1"": ""http://127.0.0.1/n"", ""push_2"": """", ""ver.latest"": """ & latest & """, ""ver.msg"": ""更新说明""}")
            Dim server As New GalsarenServerService()
            Dim pushed As GalsarenServerService.ServerData = Nothing
            Dim found As GalsarenServerService.VersionInfo = Nothing
            AddHandler server.PushReceived, Sub(d) pushed = d
            AddHandler server.NewVersionFound, Sub(v) found = v
            server.GalsarenToServer(0)
            ' The events may arrive after GalsarenToServer returns, so the loop polls for up to 20
            ' s, and only the push is awaited, so the version check relies on NewVersionFound
            ' having fired by then.
            Dim deadline = Date.Now.AddSeconds(20)
            While pushed Is Nothing AndAlso Date.Now < deadline
                Threading.Thread.Sleep(20)
            End While
            Assert.Equal(("公告", "http://127.0.0.1/n", ""), (pushed.PushText1, pushed.PushText1_Url, pushed.PushText2))
            If latest = "1.0.0" Then
                Assert.Null(found)
            Else
                Assert.Equal(("9.0.1", "更新说明"), (found.Latest, found.Message))
            End If
        Next
    End Sub

    <AvaloniaFact>
    Public Sub MainWindowRecognisesAndAligns()
        TestEnv.Fresh()
        TestEnv.UseStandInApi()
        Dim win = MainWindowTests.Open()
        MainWindowTests.Drop(win, TestEnv.WriteWav(4))
        TestEnv.WaitFor(Function() win.FindControl(Of Button)("BtnStartRec").IsEnabled)
        MainWindowTests.Click(win, "BtnStartRec")
        Dim recItems = win.FindControl(Of ItemsControl)("RecItems")
        ' Recognition runs in the background, and WaitFor keeps the UI loop turning until the list
        ' fills.
        TestEnv.WaitFor(Function() recItems.ItemCount > 0)
        Assert.Equal(2, recItems.ItemCount)
        Assert.Equal("2 条", MainWindowTests.Text(win, "RecCount"))
        Assert.Equal(1, AppState.Settings.MediaProcessedCount)
        ' Minutes come from the 4 s file: 4/60 ≈ 0.067, with 0.1 s of slack each way.
        Assert.InRange(AppState.Settings.MediaMinutesRec, 3.9 / 60, 4.1 / 60)

        MainWindowTests.Click(win, "TabAlign")
        MainWindowTests.Drop(win, MainWindowTests.TempFile(".txt", "甲" & vbLf & "乙丙"), TestEnv.WriteWav(3))
        TestEnv.WaitFor(Function() win.FindControl(Of Button)("BtnStartAlign").IsEnabled)
        MainWindowTests.Click(win, "BtnStartAlign")
        Dim alignItems = win.FindControl(Of ItemsControl)("AlignItems")
        TestEnv.WaitFor(Function() alignItems.ItemCount > 0)
        Assert.Equal({"甲", "乙丙"}, alignItems.Items.Cast(Of SubtitleItem)().Select(Function(s) s.Text))
        ' Recognition and alignment share one processed-media count, so it is now 2.
        Assert.Equal(2, AppState.Settings.MediaProcessedCount)
        Assert.InRange(AppState.Settings.MediaMinutesAlign, 2.9 / 60, 3.1 / 60)
        win.Close()
    End Sub

End Class
