''' <summary>
''' TryRun returns Nothing so the GUI starts when arguments are empty, the first does not start with
''' a dash, or -preview-test is accepted; otherwise it returns an exit code, 0 for success and 1 for
''' failure. A dash command first calls AppState.Bootstrap, then attaches to the parent console on
''' Windows unless output is redirected. Echo prints to that console when ready and always logs.
''' Dispatch routes to setters that save settings immediately, API and transcoding tests, and
''' -input, which compresses media, submits a recognition or script-alignment job, polls it and
''' writes an SRT file.
''' </summary>
Friend Module CliHandler

    Private Const ATTACH_PARENT_PROCESS As UInteger = &HFFFFFFFFUI

    <System.Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True)>
    Private Function AttachConsole(dwProcessId As UInteger) As Boolean
    End Function

    Private _consoleReady As Boolean = False

    Public Function TryRun(args As String()) As Integer?
        If args Is Nothing OrElse args.Length = 0 Then Return Nothing
        If Not args(0).StartsWith("-"c) Then Return Nothing

        AppState.Bootstrap()
        InitConsole()

        If args(0).Equals("-preview-test", StringComparison.OrdinalIgnoreCase) Then
            If args.Length < 2 Then
                Echo("参数不足。用法: -preview-test ""媒体文件路径""")
                Return 1
            End If
            If Not AppState.IsDebug Then
                Echo("-preview-test 仅 Debug 模式可用（需存在 debug.txt）")
                Return 1
            End If
            AppState.PreviewTestFile = args(1)
            Logger.Info("[CLI] 命令: " & String.Join(" ", args))
            Return Nothing
        End If

        ' The -set commands carry the token and secret, so only their name is logged.
        Logger.Info("[CLI] 命令: " & If(args(0).StartsWith("-set", StringComparison.OrdinalIgnoreCase), args(0), String.Join(" ", args)))
        Return Dispatch(args)
    End Function

    Private Sub InitConsole()
        Try
            Console.OutputEncoding = New System.Text.UTF8Encoding(False)
        Catch
        End Try
        If Console.IsOutputRedirected Then
            _consoleReady = True
            Return
        End If
        ' Only Windows has kernel32; a terminal elsewhere already shows the output.
        If Not OperatingSystem.IsWindows() Then _consoleReady = True : Return
        _consoleReady = AttachConsole(ATTACH_PARENT_PROCESS)
        If _consoleReady Then Console.WriteLine()
    End Sub

    Private Sub Echo(msg As String)
        If _consoleReady Then Console.WriteLine(msg)
        Logger.Info("[CLI] " & msg)
    End Sub

    Private Function Dispatch(args As String()) As Integer
        Select Case args(0).ToLowerInvariant()

            Case "-v" : EchoVersion() : Return 0
            Case "-md5"
                Dim md5 = AppInfo.SelfMd5
                If md5 = "" Then Echo("失败：MD5 自校验不可用") : Return 1
                Echo(md5) : Return 0
            Case "-st" : EchoStats() : Return 0
            Case "-help", "--help", "-h", "-?" : EchoHelp() : Return 0

            Case "-set"
                If args.Length < 4 Then
                    Echo("参数不足。用法: -set ""appid"" ""token"" ""secret""")
                    Return 1
                End If
                AppState.Settings.Api.AppId = args(1).Trim()
                AppState.Settings.Api.AccessToken = args(2).Trim()
                AppState.Settings.Api.SecretKey = args(3).Trim()
                SettingsService.Save(AppState.SettingsFile, AppState.Settings)
                Echo("API 配置已保存（appid / token / secret）")
                Return 0

            Case "-set-appid" : Return SetSingle(args, "appid")
            Case "-set-token" : Return SetSingle(args, "token")
            Case "-set-secret" : Return SetSingle(args, "secret")

            Case "-set-clear"
                AppState.Settings.Api.AppId = ""
                AppState.Settings.Api.AccessToken = ""
                AppState.Settings.Api.SecretKey = ""
                SettingsService.Save(AppState.SettingsFile, AppState.Settings)
                Echo("API 配置已清除")
                Return 0

            Case "-set-test" : Return TestApi()

            Case "-input-test"
                If args.Length < 2 Then
                    Echo("参数不足。用法: -input-test ""媒体文件路径""")
                    Return 1
                End If
                Return TestInput(args(1))

            Case "--test-ffmpeg"
                If args.Length < 2 Then
                    Echo("参数不足。用法: --test-ffmpeg ""媒体文件路径""")
                    Return 1
                End If
                Return TestInput(args(1))

            Case "-input" : Return ProcessMedia(args)

            Case Else
                Echo("未知命令: " & args(0))
                EchoHelp()
                Return 1
        End Select
    End Function

    Private Function SetSingle(args As String(), field As String) As Integer
        If args.Length < 2 Then
            Echo($"参数不足。用法: -set-{field} ""值""")
            Return 1
        End If
        Select Case field
            Case "appid" : AppState.Settings.Api.AppId = args(1).Trim()
            Case "token" : AppState.Settings.Api.AccessToken = args(1).Trim()
            Case "secret" : AppState.Settings.Api.SecretKey = args(1).Trim()
        End Select
        SettingsService.Save(AppState.SettingsFile, AppState.Settings)
        Echo($"已保存 {field}")
        Return 0
    End Function

    ' ============================================================
    '  帮助与统计
    ' ============================================================
    Private Sub EchoVersion()
        Echo($"JalraVio v{AppInfo.DisplayVersion}")
        Echo("作者: EvdaLio")
        Echo("辅助开发: Kimi K3")
        Echo("技术栈: Avalonia · Visual Basic.NET · .NET 10")
        Echo($"构建日期: {AppInfo.BuildDate}")
    End Sub

    Private Sub EchoHelp()
        Echo("JalraVio 命令行用法：")
        Echo("")
        Echo("  处理文件：")
        Echo("    -input ""媒体文件"" [-text ""文稿文件(txt/docx)""] [-output ""输出srt路径""]")
        Echo("      不写 -text 为纯音频识别模式；写了为文稿匹配模式")
        Echo("      不写 -output 默认输出到输入文件同目录（同名 .srt）")
        Echo("")
        Echo("  其他命令：")
        Echo("    -v                              输出版本 / 作者 / 构建日期")
        Echo("    -md5                            输出主程序自校验 MD5（小写 32 位 hex）")
        Echo("    -st                             输出统计信息（运行次数/处理媒体数/处理时长/估算费用）")
        Echo("    -help                           输出本帮助")
        Echo("    -set ""appid"" ""token"" ""secret""   一次性设置三项 API 参数")
        Echo("    -set-appid ""值""                 单独设置 AppID")
        Echo("    -set-token ""值""                 单独设置 Access Token")
        Echo("    -set-secret ""值""                单独设置 Secret Key")
        Echo("    -set-clear                      清除所有 API 设置")
        Echo("    -set-test                       测试 API 是否可用（输出 True/False）")
        Echo("    -input-test ""媒体文件""          测试压缩转码（成功输出 True，失败输出原因）")
        Echo("")
        Echo("  退出码：0 = 成功，1 = 失败")
    End Sub

    Private Sub EchoStats()
        Dim s = AppState.Settings
        Dim totalMin = s.MediaMinutesRec + s.MediaMinutesAlign
        Dim estCost = s.MediaMinutesRec / 60.0 * AppInfo.PriceRecPerHour + s.MediaMinutesAlign / 60.0 * AppInfo.PriceAlignPerHour
        Echo("JalraVio 统计信息：")
        Echo("  运行次数:     " & s.RunCount.ToString())
        Echo("  处理媒体数:   " & s.MediaProcessedCount.ToString())
        Echo("  处理时长:     " & If(totalMin >= 60, $"{totalMin / 60.0:0.0} 小时", $"{totalMin:0.#} 分钟"))
        Echo($"  估算费用:     ≈ {estCost:0.00} 元（按量计费第一阶梯，未含阶梯折扣/资源包优惠，偏高，仅供参考）")
    End Sub

    ' ============================================================
    '  测试命令
    ' ============================================================
    Private Function TestApi() As Integer
        Dim api = AppState.Settings.Api
        If String.IsNullOrWhiteSpace(api.AppId) OrElse String.IsNullOrWhiteSpace(api.AccessToken) Then
            Echo("False（未配置 AppID / Access Token）")
            Return 1
        End If
        Try
            Dim msg = VolcEngineClient.TestConnectionAsync(api).GetAwaiter().GetResult()
            Dim ok = msg.StartsWith("连接成功")
            Echo(If(ok, "True", "False") & "（" & msg & "）")
            Return If(ok, 0, 1)
        Catch ex As Exception
            Logger.ErrorLog("API 测试失败", ex)
            Echo("False（无法访问服务，请检查网络）")
            Return 1
        End Try
    End Function

    Private Function TestInput(mediaPath As String) As Integer
        If Not IO.File.Exists(mediaPath) Then
            Echo("失败：文件不存在 - " & mediaPath)
            Return 1
        End If
        If Not MediaService.IsSupportedMedia(mediaPath) Then
            Echo("失败：不支持的媒体格式 - " & IO.Path.GetExtension(mediaPath))
            Return 1
        End If
        ' 输出到 程序目录/input_test_{guid}.mp3
        Dim testOut = IO.Path.Combine(AppContext.BaseDirectory, "input_test_" & Guid.NewGuid().ToString("N") & ".mp3")
        Try
            MediaService.CompressToMp3Async(mediaPath, testOut).GetAwaiter().GetResult()
            Dim kb As Long = 0
            If IO.File.Exists(testOut) Then kb = New IO.FileInfo(testOut).Length \ 1024
            Echo($"True（压缩转码成功，输出 {kb} KB，测试文件已删除）")
            Return 0
        Catch ex As FriendlyException
            Echo("失败：" & ex.Message)
            Return 1
        Catch ex As Exception
            Logger.ErrorLog("输入测试失败", ex)
            Echo("失败：压缩转码出错（详见 logs\latest.log）")
            Return 1
        Finally
            Try
                If IO.File.Exists(testOut) Then IO.File.Delete(testOut)
            Catch
            End Try
        End Try
    End Function

    ' ============================================================
    '  -input：执行转写（不打开 GUI）
    '  -input "media" [-text "txt|docx"] [-output "srt"]
    ' ============================================================
    Private Function ProcessMedia(args As String()) As Integer
        Dim mediaPath = ""
        Dim textPath = ""
        Dim outputPath = ""

        Dim k = 1
        While k < args.Length
            Select Case args(k).ToLowerInvariant()
                Case "-text"
                    If k + 1 < args.Length Then
                        textPath = args(k + 1)
                        k = k + 1
                    End If
                Case "-output"
                    If k + 1 < args.Length Then
                        outputPath = args(k + 1)
                        k = k + 1
                    End If
                Case Else
                    If mediaPath = "" AndAlso Not args(k).StartsWith("-"c) Then
                        mediaPath = args(k)
                    End If
            End Select
            k = k + 1
        End While

        If mediaPath = "" Then
            Echo("参数不足。用法: -input ""媒体文件"" [-text ""文稿""] [-output ""srt""]")
            Return 1
        End If
        If Not IO.File.Exists(mediaPath) Then
            Echo("失败：输入文件不存在 - " & mediaPath)
            Return 1
        End If
        If Not MediaService.IsSupportedMedia(mediaPath) Then
            Echo("失败：不支持的媒体格式 - " & IO.Path.GetExtension(mediaPath))
            Return 1
        End If

        Dim api = AppState.Settings.Api
        If String.IsNullOrWhiteSpace(api.AppId) OrElse String.IsNullOrWhiteSpace(api.AccessToken) Then
            Echo("失败：未配置 API（先用 -set 或 GUI 设置页填写 AppID / Access Token）")
            Return 1
        End If

        ' 读文稿
        Dim script = ""
        Dim isAlign = (textPath <> "")
        If isAlign Then
            If Not IO.File.Exists(textPath) Then
                Echo("失败：文稿文件不存在 - " & textPath)
                Return 1
            End If
            Try
                If IO.Path.GetExtension(textPath).ToLowerInvariant() = ".docx" Then
                    script = DocxTextService.ExtractPlainText(textPath).Trim()
                Else
                    script = IO.File.ReadAllText(textPath, New System.Text.UTF8Encoding(True)).Trim()
                End If
            Catch ex As Exception
                Logger.ErrorLog("读取文稿失败", ex)
                Echo("失败：无法读取文稿文件")
                Return 1
            End Try
        End If

        If outputPath = "" Then
            outputPath = IO.Path.Combine(IO.Path.GetDirectoryName(mediaPath), IO.Path.GetFileNameWithoutExtension(mediaPath) & ".srt")
        End If

        Dim compressedPath = ""
        Try
            Echo("压缩音频（32kbps MP3）…")
            compressedPath = MediaService.CompressToMp3Async(mediaPath, "").GetAwaiter().GetResult()
            Dim audioBytes = IO.File.ReadAllBytes(compressedPath)
            Dim subtitles As List(Of SubtitleItem)
            If isAlign Then
                Echo("提交文稿打轴任务…")
                Dim taskId = VolcEngineClient.SubmitAlignAsync(api, AppState.Settings.Options, audioBytes, IO.Path.GetFileName(mediaPath), script).GetAwaiter().GetResult()
                Echo("任务已提交: " & taskId)
                subtitles = VolcEngineClient.PollAsync(api, taskId, True, Sub(s) Echo(s)).GetAwaiter().GetResult()
            Else
                Echo("提交字幕识别任务…")
                Dim taskId = VolcEngineClient.SubmitCaptionAsync(api, AppState.Settings.Options, audioBytes).GetAwaiter().GetResult()
                Echo("任务已提交: " & taskId)
                subtitles = VolcEngineClient.PollAsync(api, taskId, False, Sub(s) Echo(s)).GetAwaiter().GetResult()
            End If

            Dim outDir = IO.Path.GetDirectoryName(outputPath)
            If outDir <> "" Then IO.Directory.CreateDirectory(outDir)
            Dim stretch = SrtHelper.GetTimeStretch(AppState.Settings.Options)
            IO.File.WriteAllText(outputPath, SrtHelper.BuildSrt(subtitles, stretch), New System.Text.UTF8Encoding(True))
            If stretch <> 1.0 Then Echo($"已按 ×{stretch:0.00000} 校准时间轴")

            AppState.Settings.MediaProcessedCount += 1
            SettingsService.Save(AppState.SettingsFile, AppState.Settings)
            Echo($"完成：{subtitles.Count} 条字幕 → {outputPath}")
            Return 0
        Catch ex As FriendlyException
            Echo("失败：" & ex.Message)
            Return 1
        Catch ex As Exception
            Logger.ErrorLog("CLI 处理失败", ex)
            Echo("失败：任务执行出错（详见 logs\latest.log）")
            Return 1
        Finally
            Try
                If compressedPath <> "" AndAlso IO.File.Exists(compressedPath) Then IO.File.Delete(compressedPath)
            Catch
            End Try
        End Try
    End Function

End Module
