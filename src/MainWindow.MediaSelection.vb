' Lets the user choose media files with a file picker or by dropping them anywhere on the window.
' ApplyMediaSelectionAsync checks one path: its extension, its probed duration and whether it has
' an audio track. While it does this it fills the caller's name and meta text blocks and shows the
' caller's info panel. It returns the duration in minutes, or -1 on any failure. Window-level
' drops go to whichever page is visible: the recognition page takes one media file, and the
' alignment page takes media and document files. Problems are logged and then shown in a modal
' dialog.
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Platform.Storage
Imports System.IO

Partial Public Class MainWindow
    Inherits Window

    ' 统一的错误提示弹窗。
    Private Async Function ShowErrorAsync(title As String, message As String) As Task
        ' The dialog is modal to this window, so callers resume only after the user closes it.
        Await New MessageDialog(title, message).ShowDialog(Me)
    End Function

    ''' <summary>弹系统文件选择器选一个音频 / 视频文件，返回本地路径（取消则返回空串）。</summary>
    Private Async Function PickMediaAsync(title As String) As Task(Of String)
        ' The patterns only filter what the picker shows; ApplyMediaSelectionAsync still checks
        ' the extension with MediaService.IsSupportedMedia.
        Dim typeMedia As New FilePickerFileType("音频 / 视频文件") With {
            .Patterns = {"*.mp3", "*.wav", "*.m4a", "*.flac", "*.ogg", "*.aac", "*.wma", "*.opus",
                         "*.mp4", "*.mkv", "*.mov", "*.avi", "*.webm", "*.ts", "*.flv", "*.wmv", "*.m4v"}
        }
        Dim files = Await Me.StorageProvider.OpenFilePickerAsync(New FilePickerOpenOptions With {
            .Title = title,
            .AllowMultiple = False,
            .FileTypeFilter = {typeMedia}
        })
        ' If the picker is cancelled, the result is the empty string, which
        ' ApplyMediaSelectionAsync treats as -1 with no dialog.
        If files Is Nothing OrElse files.Count = 0 Then Return ""
        Return files(0).TryGetLocalPath()
    End Function

    ''' <summary>统一的媒体选择应用流程：支持格式校验 → 时长 / 音轨校验（拖入 / 选择共用）→ 写文件信息卡。
    ''' 返回选中媒体的总时长（分钟），校验失败（不支持 / 过长 / 无音轨）或取消返回 -1。</summary>
    Private Async Function ApplyMediaSelectionAsync(mediaPath As String,
                                                    nameTb As TextBlock, metaTb As TextBlock,
                                                    infoPanel As StackPanel) As Task(Of Double)
        If String.IsNullOrEmpty(mediaPath) Then Return -1
        If Not MediaService.IsSupportedMedia(mediaPath) Then
            Logger.Warn($"不支持的文件类型: {mediaPath}")
            Await ShowErrorAsync("不支持的文件", "请选择音频或视频文件（MP3 / WAV / M4A / FLAC / MP4 / MKV 等）")
            Return -1
        End If

        ' ── 时长 / 格式 / 音轨校验 ──
        Dim wrongTitle As String = "读取失败", wrongMessage As String = Nothing
        ' wrongMessage stays Nothing unless a check fails, and that is the only signal tested
        ' after the Try. wrongTitle keeps "读取失败" for the two exception branches.
        Dim durationMin As Double = 0

        Try
            ' The panel is shown before probing so the user sees the file name and a loading text
            ' while the await runs.
            nameTb.Text = Path.GetFileName(mediaPath)
            metaTb.Text = "读取媒体信息…"
            infoPanel.IsVisible = True
            Dim sizeStr = SrtHelper.FormatBytes(New FileInfo(mediaPath).Length)

            Dim probe = Await MediaService.ProbeAsync(mediaPath)
            durationMin = probe.DurationMinutes

            Dim durStr = SrtHelper.FormatDuration(probe.DurationMinutes * 60)
            metaTb.Text = $"{sizeStr} · {durStr}"

            ' Length is checked before audio, so a file that is both too long and silent reports
            ' only the length error.
            If probe.DurationMinutes > MediaService.MaxDurationMinutes Then
                Logger.Warn($"媒体超长: {probe.DurationMinutes:0.0} 分钟")
                wrongTitle = "文件过长"
                ' The ":0" format rounds the minutes shown, so a duration just over the limit can
                ' display as the limit itself.
                wrongMessage = $"该文件时长 {probe.DurationMinutes:0} 分钟，超过 {MediaService.MaxDurationMinutes} 分钟上限"
            ElseIf Not probe.HasAudio Then
                Logger.Warn($"媒体无音轨: {mediaPath}")
                wrongTitle = "没有音轨"
                wrongMessage = "该文件不包含音轨，无法用于字幕识别"
            End If
        Catch ex As FriendlyException
            Logger.ErrorLog(ex.Message, Nothing)
            wrongMessage = ex.Message
        Catch ex As Exception
            Logger.ErrorLog("读取媒体信息失败", ex)
            wrongMessage = "无法读取该文件的媒体信息"
        End Try

        ' Any failure hides the panel again, so no partly filled card stays visible.
        If wrongMessage IsNot Nothing Then
            infoPanel.IsVisible = False
            Await ShowErrorAsync(wrongTitle, wrongMessage)
            Return -1
        End If

        Logger.Info($"已选择媒体: {nameTb.Text}（{metaTb.Text}）")
        Return durationMin
    End Function


    ' ── 文件选择面板 ────────────────────────────────────────────────────────
    ''' <summary>窗口级兜底拖放：把文件放到窗口任意位置都生效 —
    ''' 当前在文稿匹配页交给文稿匹配页处理，在字幕识别页交给字幕识别页处理。避免用户找不到投放区。</summary>
    Private Async Sub OnWindowDrop(sender As Object, e As DragEventArgs)
        Dim paths = GetDroppedPaths(e)
        ' Drops with no file paths are ignored silently.
        If paths.Count = 0 Then Exit Sub

        ' If neither page is visible, the drop does nothing.
        If PageAlign.IsVisible Then
            Await HandleAlignDropAsync(paths)
        ElseIf PageRecognize.IsVisible Then
            Await HandleRecDropAsync(paths)
        End If
    End Sub

    ''' <summary>字幕识别页拖入：只取第一个支持的媒体文件。</summary>
    Private Async Function HandleRecDropAsync(paths As List(Of String)) As Task
        ' Unsupported paths before the first media file are skipped. The error dialog appears only
        ' when none of the dropped paths is supported.
        For Each p In paths
            If MediaService.IsSupportedMedia(p) Then
                Logger.Info($"拖入媒体文件: {p}")
                Await ApplyRecMediaAsync(p)
                Exit Function
            End If
        Next
        Await ShowErrorAsync("不支持的文件", "请选择音频或视频文件（MP3 / WAV / M4A / FLAC / MP4 / MKV 等）")
    End Function

    ''' <summary>文稿匹配页拖入：媒体走「加载音视频」，文稿走「加载文稿」。</summary>
    Private Async Function HandleAlignDropAsync(paths As List(Of String)) As Task
        Dim handled = False
        ' Unlike the recognition page, every dropped path is tried in order, so one drop can load
        ' both media and a document. Unsupported paths are skipped quietly as long as at least one
        ' other path was handled.
        For Each p In paths
            If MediaService.IsSupportedMedia(p) Then
                Logger.Info($"拖入媒体文件: {p}")
                Await ApplyAlignMediaAsync(p)
                handled = True
            ElseIf IsSupportedDoc(p) Then
                Logger.Info($"拖入文稿文件: {p}")
                Await LoadDocAsync(p)
                handled = True
            End If
        Next
        If Not handled Then
            Await ShowErrorAsync("不支持的文件", "文稿匹配页支持拖入：音频 / 视频文件，以及 .txt / .docx / .md 文稿")
        End If
    End Function

End Class
