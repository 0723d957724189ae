' Runs the script-alignment workflow: a media file is picked, compressed to MP3 and submitted with
' the document text to VolcEngineClient, which is polled until timed subtitles come back for
' display and SRT export. Picking media clears the alignment subtitles and stores the path and
' minutes that starting needs. Starting is gated on the shared _busy flag, non-empty _docText and
' a valid API configuration. ExportSrtAsync is the shared writer and reports through its Boolean
' whether a file was written.
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Platform.Storage
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Text

Partial Public Class MainWindow
    Inherits Window

#Region "文稿打轴"
    Private Async Sub OnPickAlign(sender As Object, e As RoutedEventArgs)
        Dim mediaPath = Await PickMediaAsync("选择音频 / 视频文件")
        ' An empty path is skipped, so the current selection and subtitles stay as they were.
        If mediaPath <> "" Then Await ApplyAlignMediaAsync(mediaPath)

    End Sub

    ''' <summary>选择打轴媒体后统一更新媒体标签和开始按钮状态。</summary>
    Private Async Function ApplyAlignMediaAsync(mediaPath As String) As Task
        ' Old results are cleared before the new file is checked, so even a rejected file leaves
        ' no stale subtitles.
        ClearSubtitles(_subtitlesAlign, AlignScroll, AlignEmpty, AlignCount, BtnExportAlign, BtnPreviewAlign)

        Dim minutes = Await ApplyMediaSelectionAsync(mediaPath, AlignFileName, AlignFileMeta, AlignFileInfo)
        ' A negative minutes value marks a rejected file; path and minutes are then reset so
        ' OnStartAlign's guard refuses to run.
        If minutes >= 0 Then
            _alignMediaPath = mediaPath
            _alignMediaMinutes = minutes
            ' Start stays disabled while busy, while the document is being edited, or while there
            ' is no document text.
            BtnStartAlign.IsEnabled = Not _busy AndAlso Not _docEditing AndAlso _docText <> ""
            SetStatus($"已选择 {Path.GetFileName(mediaPath)}")
        Else
            _alignMediaPath = ""
            _alignMediaMinutes = 0
            BtnStartAlign.IsEnabled = False
        End If
    End Function


    Private Async Sub OnStartAlign(sender As Object, e As RoutedEventArgs)
        ' The same conditions are checked again here rather than relying only on the button state.
        If _busy OrElse _alignMediaPath = "" OrElse _docText = "" Then Return
        If Not CheckApiConfig() Then Return
        ReportMod(1)

        SetBusy(True, "正在压缩音频…")
        Dim tmpMp3 = ""
        ' The message is held until after Finally so the error dialog opens only once busy state
        ' is released.
        Dim errorMessage As String = Nothing
        Try
            Logger.Info("===== 开始文稿打轴任务 =====")
            tmpMp3 = Await MediaService.CompressToMp3Async(_alignMediaPath, "")
            ReportMod(2)
            ' The whole temporary MP3 is read into memory before Finally deletes it.
            Dim audio = File.ReadAllBytes(tmpMp3)

            SetStatus("提交打轴任务…")
            Dim taskId = Await VolcEngineClient.SubmitAlignAsync(AppState.Settings.Api, AppState.Settings.Options, audio, Path.GetFileName(_alignMediaPath), _docText)
            Logger.Info($"任务已提交: {taskId}")


            Dim subs = Await VolcEngineClient.PollAsync(AppState.Settings.Api, taskId, True, AddressOf SetStatus)
            LoadSubtitles(_subtitlesAlign, subs, AlignScroll, AlignEmpty, AlignCount, BtnExportAlign, BtnPreviewAlign)
            ' Processed minutes are registered only on the success path.
            RegisterMediaProcessed(_alignMediaMinutes, True)
            ReportMod(4)
            SetStatus($"打轴完成 · {subs.Count} 条字幕")
            Logger.Info($"文稿打轴完成，共 {subs.Count} 条")
        Catch ex As FriendlyException
            Logger.ErrorLog(ex.Message, Nothing)
            SetStatus("打轴失败：" & ex.Message)
            errorMessage = ex.Message
        Catch ex As Exception
            Logger.ErrorLog("文稿打轴任务失败", ex)
            SetStatus("打轴失败")
            errorMessage = "任务执行失败，请查看日志或稍后重试"
        Finally
            ' If compression threw, tmpMp3 is still "" when it reaches TryDelete.
            TryDelete(tmpMp3)
            SetBusy(False, "")  '' 始终重新启用防护
        End Try
        If errorMessage IsNot Nothing Then
            Await ShowErrorAsync("打轴失败", errorMessage)
        End If
    End Sub


    Private Async Sub OnExportAlign(sender As Object, e As RoutedEventArgs)
        ReportMod(5)
        ' For example, media "talk.mp4" suggests "talk.srt".
        Dim stem = If(_alignMediaPath = "", "output_字幕打轴", Path.GetFileNameWithoutExtension(_alignMediaPath))
        Await ExportSrtAsync(_subtitlesAlign, stem & ".srt")
    End Sub

#End Region

#Region "工具类"
    ''' <summary>保存 SRT 文件。返回是否已写入。</summary>
    Private Async Function ExportSrtAsync(items As ObservableCollection(Of SubtitleItem),
                                          suggestName As String) As Task(Of Boolean)
        ' An empty list returns False without opening the picker.
        If items.Count = 0 Then Return False
        Dim srtFile = New FilePickerFileType("SRT 字幕文件") With {.Patterns = {"*.srt"}},
           picked = Await StorageProvider.SaveFilePickerAsync(New FilePickerSaveOptions With {
            .Title = "导出 SRT 字幕",
            .SuggestedFileName = suggestName,
            .FileTypeChoices = {srtFile}})
        If picked Is Nothing Then Return False
        Dim writeError As Boolean = False
        Try
            Dim stretch = SrtHelper.GetTimeStretch(AppState.Settings.Options)
            Dim content = SrtHelper.BuildSrt(items, stretch)
            Using outStream As Stream = Await picked.OpenWriteAsync()
                Dim bytes = New UTF8Encoding(True).GetBytes(content)
                Await outStream.WriteAsync(bytes, 0, bytes.Length)
            End Using
            ' The suffix appears only when the stretch differs from 1.0, e.g. 1.001 shows
            ' "×1.00100".
            Dim suffix = If(stretch <> 1.0, $"（已按 ×{stretch:0.00000} 校准）", "")
            Logger.Info($"SRT 已导出: {picked.Name}（{items.Count} 条）{suffix}")
            SetStatus("已导出 " & picked.Name & suffix)
        Catch ex As Exception
            Logger.ErrorLog("导出 SRT 失败", ex)
            writeError = True
        End Try
        If writeError Then Await ShowErrorAsync("导出失败", "写入文件失败，请检查目标位置权限")
        ' Cancelling the picker also returns False, so False alone does not mean a write error.
        Return Not writeError
    End Function

#End Region

End Class
