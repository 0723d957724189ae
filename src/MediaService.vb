' Checks media file extensions, probes a file's duration and whether it has audio through one
' shared libvlc instance, and transcodes media into a small MP3. CompressCore first runs ProbeCore
' to reject files over MaxDurationMinutes or without audio. It then plays the file through a
' MediaPlayer whose output chain writes the MP3 instead of rendering it, and blocks on an event
' until end, error or timeout. Both async entry points move these blocking cores onto the thread
' pool, so they can run at the same time while sharing the instance from GetVlc.
Imports LibVLCSharp.Shared

''' <summary>
''' 媒体操作服务：格式校验、压缩（libvlc 转码为 32kbps MP3）、libvlc 媒体探测（时长 + 是否有音轨）。
''' </summary>
Module MediaService

    ''' <summary>
    ''' Extensions carry the leading dot and are lowercase, matching what IsSupportedMedia builds
    ''' from a path.
    ''' </summary>
    Public ReadOnly AudioExts As String() = {".mp3", ".wav", ".m4a", ".flac", ".ogg", ".aac", ".wma", ".opus"}
    Public ReadOnly VideoExts As String() = {".mp4", ".mkv", ".mov", ".avi", ".webm", ".ts", ".flv", ".wmv", ".m4v"}
    Public Const MaxDurationMinutes As Integer = 120

    ''' <summary>
    ''' Decides by extension only and never opens the file. A path with no extension yields an empty
    ''' string and returns False, and "CLIP.MP4" passes because the extension is lowercased first.
    ''' </summary>
    Public Function IsSupportedMedia(mediaPath As String) As Boolean
        Dim ext = IO.Path.GetExtension(mediaPath).ToLowerInvariant()
        If AudioExts.Contains(ext) Then Return True
        If VideoExts.Contains(ext) Then Return True
        Return False
    End Function

#Region "libvlc 单例"

    ''' <summary>
    ''' Guards the lazy creation below so concurrent callers on pool threads cannot build two
    ''' instances.
    ''' </summary>
    Private ReadOnly _vlcLock As New Object

    ''' <summary>
    ''' Created on first use and kept for the process; nothing here disposes it.
    ''' </summary>
    Private _vlc As LibVLC

    ''' <summary>
    ''' 获取进程级 libvlc 单例。LibVLC 是重量级对象，全局复用同一实例，避免反复创建/销毁带来的卡顿。
    ''' Debug 时把 libvlc 引擎日志写入 vlc.log。
    ''' </summary>
    Friend Function GetVlc() As LibVLC
        SyncLock _vlcLock
            If _vlc Is Nothing Then
                _vlc = New LibVLC("--no-video-title-show")
                ' 仅 Debug：把 libvlc 引擎日志写入 vlc.log
                If AppState.IsDebug Then
                    Dim vlcLogPath = IO.Path.Combine(AppState.LogsDir, "vlc.log")
                    Try
                        ' An older vlc.log is removed once, when the instance is created, so the
                        ' file holds only this process's engine output; a failed delete is
                        ' ignored.
                        If IO.File.Exists(vlcLogPath) Then IO.File.Delete(vlcLogPath)
                    Catch
                    End Try
                    ' Each engine message is appended as "[Level] message"; write errors are
                    ' swallowed so a locked log file cannot throw inside libvlc's callback.
                    AddHandler _vlc.Log, Sub(s, e)
                                             Try
                                                 IO.File.AppendAllText(vlcLogPath, $"[{e.Level}] {e.Message}" & Environment.NewLine)
                                             Catch
                                             End Try
                                         End Sub
                End If
                Logger.DebugDetail("libvlc 实例已初始化（媒体服务）")
            End If
            Return _vlc
        End SyncLock
    End Function

#End Region

#Region "媒体探测"

    ''' <summary>
    ''' Result of ProbeCore; DurationMinutes is fractional, e.g. a 5,400,000 ms file gives 90.0.
    ''' </summary>
    Public Class MediaProbe
        ''' <summary>时长（分钟）</summary>
        Public Property DurationMinutes As Double
        ''' <summary>是否包含音轨</summary>
        Public Property HasAudio As Boolean
    End Class

    ''' <summary>
    ''' Blocks the calling thread: Parse is awaited synchronously with a 15-second limit, which is
    ''' why callers wrap it in Task.Run. The Media object is disposed on every path, including the
    ''' throw.
    ''' </summary>
    Private Function ProbeCore(mediaPath As String) As MediaProbe
        Dim vlc = GetVlc()
        Using mediaItem As New Media(vlc, mediaPath, FromType.FromPath)
            Dim status As MediaParsedStatus
            Try
                status = mediaItem.Parse(MediaParseOptions.ParseLocal, 15000).GetAwaiter().GetResult()
            Catch ex As Exception
                Logger.ErrorLog("媒体探测异常", ex)
                status = MediaParsedStatus.Failed
            End Try

            ' A parse that reports Done but a non-positive duration is also rejected, since
            ' CompressCore relies on the duration for its length limit and its timeout.
            If status <> MediaParsedStatus.Done OrElse mediaItem.Duration <= 0 Then
                Logger.ErrorLog($"无法读取媒体信息（parse={status}, duration={mediaItem.Duration}ms）", Nothing)
                Throw New FriendlyException("无法读取该文件的媒体信息，文件可能已损坏或格式不受支持")
            End If

            ' HasAudio is true if at least one track is audio; video-only files are rejected later
            ' by CompressCore.
            Dim hasAudio = mediaItem.Tracks.Any(Function(t) t.TrackType = TrackType.Audio)
            Dim minutes = mediaItem.Duration / 60000.0
            Logger.DebugDetail($"媒体探测: {minutes:0.00} 分钟, 音轨={hasAudio} ({mediaPath})")
            Return New MediaProbe With {.DurationMinutes = minutes, .HasAudio = hasAudio}
        End Using
    End Function

    Public Async Function ProbeAsync(mediaPath As String) As Task(Of MediaProbe)
        Return Await Task.Run(Function() ProbeCore(mediaPath))
    End Function

#End Region

#Region "压缩：libvlc 转码 32kbps MP3"

    ''' <summary>
    ''' 用 libvlc 把媒体转码为 32kbps 单声道 MP3。
    ''' 返回输出 mp3 的绝对路径。
    ''' </summary>
    Private Function CompressCore(mediaPath As String, outPath As String) As String
        ' The probe runs before any output path is chosen, so a rejected file leaves no output
        ' file behind.
        Dim probe = ProbeCore(mediaPath)
        If probe.DurationMinutes > MaxDurationMinutes Then
            Logger.Warn($"媒体超长被拒绝: {probe.DurationMinutes:0.0} 分钟 > {MaxDurationMinutes} 分钟")
            Throw New FriendlyException($"文件时长 {probe.DurationMinutes:0} 分钟，超过 {MaxDurationMinutes} 分钟上限")
        End If
        If Not probe.HasAudio Then
            Logger.Warn($"媒体无音轨被拒绝: {mediaPath}")
            Throw New FriendlyException("该文件不包含音轨，无法用于字幕识别")
        End If

        ' 默认输出到临时文件
        Dim tempOut = (outPath = "")
        ' An empty outPath selects a temporary file; a given outPath only gets its parent
        ' directory created, and a bare file name with an empty parent skips that step.
        If tempOut Then
            ' Every call gets a unique file under temp/JalraVio. This method deletes it only when
            ' compression fails, since the caller then never learns its path.
            Dim tmpDir = IO.Path.Combine(IO.Path.GetTempPath(), "JalraVio")
            IO.Directory.CreateDirectory(tmpDir)
            outPath = IO.Path.Combine(tmpDir, Guid.NewGuid().ToString("N") & ".mp3")
        Else
            Dim dir = IO.Path.GetDirectoryName(outPath)
            If dir <> "" Then IO.Directory.CreateDirectory(dir)
        End If

        Logger.Info("开始压缩音频（32kbps MP3）…")

        Dim vlc = GetVlc()
        Dim player As MediaPlayer = Nothing
        Dim mediaItem As Media = Nothing
        ' 等待转码完成（EndReached / 错误 / 超时）
        Dim done As New System.Threading.ManualResetEventSlim(False)
        Dim errMsg As String = Nothing
        ' Both handlers only record the outcome and release the wait; the error handler also sets
        ' errMsg, which is checked after cleanup.
        Dim endHandler As EventHandler(Of EventArgs) = Sub(s, e) done.Set()
        Dim errHandler As EventHandler(Of EventArgs) = Sub(s, e)
                                                           errMsg = "libvlc 转码引擎报错"
                                                           done.Set()
                                                       End Sub

        ' The destination is embedded in quotes inside the sout option string, with backslashes
        ' turned into forward slashes.
        Dim outUnix = outPath.Replace("\"c, "/"c)
        Dim sout = $":sout=#transcode{{vcodec=none,scodec=none,acodec=mp3,ab=32,channels=1,samplerate=16000}}:standard{{access=file,mux=raw,dst=""{outUnix}""}}"

        Dim timedOut = False
        Dim asyncError As Exception = Nothing
        Try
            mediaItem = New Media(vlc, mediaPath, FromType.FromPath)
            ' The sout option on the media makes the player write transcoded audio to outPath
            ' instead of playing it, with video and subtitle streams dropped.
            mediaItem.AddOption(sout)
            Logger.DebugDetail($"转码参数: {sout}")

            player = New MediaPlayer(vlc)
            AddHandler player.EndReached, endHandler
            AddHandler player.EncounteredError, errHandler

            ' MediaPlayer.Play 返回 False 时事件不会触发、done 不会被置位，
            ' 必须立即记为失败，不能继续等待
            Dim played = player.Play(mediaItem)
            If Not played Then
                asyncError = New Exception("MediaPlayer.Play 返回 False")
            Else
                ' 超时上限：时长 * 系数(3)，不少于 120s，最多 30 分钟
                Dim timeoutMs = CInt(Math.Min(Math.Max(probe.DurationMinutes * 3.0 * 60000.0, 120000), 1800000))
                ' Wait returning False means neither handler fired in time.
                timedOut = Not done.Wait(timeoutMs)
            End If
        Catch ex As Exception
            asyncError = ex
        Finally
            ' Cleanup runs whether the transcode finished, failed or timed out; handlers are
            ' detached before Stop and Dispose, and each step's exceptions are swallowed so one
            ' failing call does not skip the rest.
            If player IsNot Nothing Then
                Try
                    RemoveHandler player.EndReached, endHandler
                    RemoveHandler player.EncounteredError, errHandler
                Catch
                End Try
                Try
                    If player.IsPlaying Then player.Stop()
                Catch
                End Try
                Try
                    player.Dispose()
                Catch
                End Try
            End If
            If mediaItem IsNot Nothing Then
                Try
                    mediaItem.Dispose()
                Catch
                End Try
            End If
            ' The event is disposed only after the handlers that set it have been removed.
            done.Dispose()
        End Try

        ' Outcomes are checked after cleanup in this order: timeout, engine error, exception, then
        ' missing or empty output. Only a temporary output is deleted; a caller-supplied path
        ' keeps whatever was written.
        If timedOut Then
            Logger.ErrorLog("libvlc 转码超时", Nothing)
            If tempOut Then IO.File.Delete(outPath)
            Throw New FriendlyException("音频压缩超时，请确认文件可正常播放")
        End If
        If errMsg IsNot Nothing Then
            Logger.ErrorLog(errMsg, Nothing)
            If tempOut Then IO.File.Delete(outPath)
            Throw New FriendlyException("音频压缩失败，请确认文件可正常播放且含有音轨")
        End If
        If asyncError IsNot Nothing Then
            Logger.ErrorLog("libvlc 转码失败", asyncError)
            If tempOut Then IO.File.Delete(outPath)
            Throw New FriendlyException("音频压缩失败，请确认文件可正常播放且含有音轨")
        End If
        ' Even with no reported error, a missing or zero-byte file counts as failure.
        If Not IO.File.Exists(outPath) OrElse New IO.FileInfo(outPath).Length = 0 Then
            Logger.ErrorLog("libvlc 转码输出为空", Nothing)
            If tempOut Then IO.File.Delete(outPath)
            Throw New FriendlyException("音频压缩失败，请确认文件可正常播放且含有音轨")
        End If

        Logger.Info($"压缩完成: {New IO.FileInfo(outPath).Length \ 1024} KB")
        Logger.DebugDetail($"压缩输出: {outPath}")
        Return outPath
    End Function

    ''' <summary>
    ''' 把媒体压缩为 32kbps MP3（16kHz 单声道）。
    ''' 不管原音频/视频是什么格式（wav/flac/mp4/mkv 等都能读到时长、能读出音轨），最终都统一转成 mp3。
    ''' 时长超 120 分钟、无音轨均早失败；超时为时长 3 倍（不少于 120 秒）与 30 分钟中较小者。
    ''' </summary>
    Public Async Function CompressToMp3Async(mediaPath As String, Optional outPath As String = "") As Task(Of String)
        ' The whole probe and transcode run on a pool thread, so the caller's thread never blocks
        ' on the wait.
        Return Await Task.Run(Function() CompressCore(mediaPath, outPath))
    End Function

#End Region

End Module
