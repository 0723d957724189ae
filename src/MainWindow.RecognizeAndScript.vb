' Handles the recognition page (choosing an audio or video source, running cloud caption
' recognition and exporting SRT) and loads the proofreading script. Picking a file feeds
' ApplyRecMediaAsync, which stores _recMediaPath and _recMediaMinutes. OnStartRec reads those
' fields to compress, submit and poll, then fills _subtitlesRec, which OnExportRec writes out. The
' shared _busy flag gates the Start buttons, and LoadDocAsync fills _docText for the alignment
' step.
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Media
Imports Avalonia.Platform.Storage
Imports System.IO

Partial Public Class MainWindow
    Inherits Window

    ' ---- 识别页：选择音视频源 ----
    Private Async Sub OnPickRec(sender As Object, e As RoutedEventArgs)
        Dim path = Await PickMediaAsync("选择音频 / 视频文件")
        If path <> "" Then Await ApplyRecMediaAsync(path)
    End Sub

    ''' <summary>应用识别源文件：探测时长 → 切换到"文件已选择"状态展示 → 校验时长</summary>
    Private Async Function ApplyRecMediaAsync(mediaPath As String) As Task
        ' Old subtitles are cleared before probing, so results from a previous file never stay
        ' beside a new selection, even one that is then rejected.
        ClearSubtitles(_subtitlesRec, RecScroll, RecEmpty, RecCount, BtnExportRec, BtnPreviewRec)
        Dim minutes As Double =
            Await ApplyMediaSelectionAsync(mediaPath, RecFileName, RecFileMeta, RecFileInfo)
        ' A negative duration marks a rejected file; zero or more is accepted. The Start button
        ' also stays off while another task holds _busy.
        If minutes >= 0 Then
            _recMediaPath = mediaPath
            _recMediaMinutes = minutes
            BtnStartRec.IsEnabled = Not _busy
            SetStatus($"已选择 {Path.GetFileName(mediaPath)}")
        Else
            _recMediaPath = ""
            _recMediaMinutes = 0
            BtnStartRec.IsEnabled = False
        End If
    End Function

    Private Async Sub OnStartRec(sender As Object, e As RoutedEventArgs)
        ' Start does nothing while busy, with no accepted source, or when the API settings fail
        ' their check.
        If _busy OrElse _recMediaPath = "" OrElse Not CheckApiConfig() Then Return

        ReportMod(1)
        SetBusy(True, "正在压缩音频…")

        ' temp starts empty so the Finally block still has a value to pass to TryDelete if
        ' compression throws before producing a file.
        Dim temp As String = ""
        ' The error text is kept until after SetBusy(False) so the dialog appears once the window
        ' is usable again.
        Dim errMsg As String = Nothing
        Try
            Logger.Info("===== 开始字幕识别任务 =====")
            temp = Await MediaService.CompressToMp3Async(_recMediaPath, "")
            ReportMod(2)
            Dim audio = File.ReadAllBytes(temp)

            SetStatus("提交识别任务…")
            Dim taskId = Await VolcEngineClient.SubmitCaptionAsync(AppState.Settings.Api, AppState.Settings.Options, audio)
            Logger.Info($"任务已提交: {taskId}")

            Dim subs = Await VolcEngineClient.PollAsync(AppState.Settings.Api, taskId, False, AddressOf SetStatus)

            LoadSubtitles(_subtitlesRec, subs, RecScroll, RecEmpty, RecCount, BtnExportRec, BtnPreviewRec)
            ' Processed minutes are recorded only after subtitles load, so any failure path leaves
            ' usage unchanged.
            RegisterMediaProcessed(_recMediaMinutes, False)
            ReportMod(3)
            SetStatus($"识别完成 · {subs.Count} 条字幕")
            Logger.Info($"字幕识别完成，共 {subs.Count} 条")
        Catch ex As FriendlyException
            Logger.ErrorLog(ex.Message, Nothing)
            SetStatus("识别失败：" & ex.Message)
            errMsg = ex.Message
        Catch ex As Exception
            Logger.ErrorLog("字幕识别任务失败", ex)
            SetStatus("识别失败")
            errMsg = "任务执行失败，请查看日志或稍后重试"
        Finally
            TryDelete(temp)
            SetBusy(False, "")
        End Try

        If errMsg IsNot Nothing Then Await ShowErrorAsync("识别失败", errMsg)
    End Sub

    ' ---- 识别页：导出 SRT ----
    Private Async Sub OnExportRec(sender As Object, e As RoutedEventArgs)
        ReportMod(5)
        ' With a source of "talk.mp4" the suggested name is "talk.srt"; with no source the fixed
        ' default is used.
        Dim defaultName = If(_recMediaPath = "", "output_字幕生成.srt", Path.GetFileNameWithoutExtension(_recMediaPath) & ".srt")
        Await ExportSrtAsync(_subtitlesRec, defaultName)
    End Sub

    ' ---- 校对页：选择文稿 ----
    Private Async Sub OnPickDoc(sender As Object, e As RoutedEventArgs)
        Dim files = Await StorageProvider.OpenFilePickerAsync(New FilePickerOpenOptions() With {
            .Title = "选择文稿",
            .AllowMultiple = False,
            .FileTypeFilter = {New FilePickerFileType("文稿文件（txt / docx / md）") With {
                .Patterns = {"*.txt", "*.docx", "*.md"}
            }}
        })
        If files IsNot Nothing AndAlso files.Count > 0 Then
            ' LoadDocAsync returns early on a null or empty path, so a picked file with no local
            ' path is ignored.
            Await LoadDocAsync(files(0).TryGetLocalPath())
        End If
    End Sub

    Private Async Function LoadDocAsync(docPath As String) As Task
        If String.IsNullOrEmpty(docPath) Then Return
        Dim bad As Boolean = False
        ' This default message is shown for unexpected errors; a FriendlyException replaces it
        ' with its own text.
        Dim msg As String = "无法读取文稿文件，请确认是 UTF-8 编码的 .txt/.md 或有效的 .docx 文件"
        Try
            ' The extension is lowercased so ".DOCX" matches. Any extension other than .docx or
            ' .md is read as plain UTF-8 text.
            Dim ext = Path.GetExtension(docPath).ToLowerInvariant()
            If ext = ".docx" Then
                _docText = DocxTextService.ExtractPlainText(docPath).Trim()
            ElseIf ext = ".md" Then
                _docText = MarkdownStripper.StripToPlainText(File.ReadAllText(docPath, New System.Text.UTF8Encoding(True))).Trim()
                ' Only Markdown that strips to nothing is an error; an empty .txt or .docx is
                ' accepted.
                If _docText = "" Then Throw New FriendlyException("未能从 Markdown 文档中提取到正文文本")
            Else
                _docText = File.ReadAllText(docPath, New System.Text.UTF8Encoding(True)).Trim()
            End If
            ' Both line-break characters split and empty pieces are dropped, so "a\r\nb\n\nc"
            ' counts 3 lines and blank lines are never counted.
            Dim lines = _docText.Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries).Length

            ' 显示文件信息
            DocFileName.Text = Path.GetFileName(docPath)
            DocFileMeta.Text = $"{lines} 行 · {_docText.Length} 字"
            DocFileInfo.IsVisible = True

            ' 更新预览
            DocPreview.Text = _docText
            DocPreview.Foreground = Brushes.Black

            ' 显示编辑按钮
            BtnDocEdit.IsVisible = True

            ' 检查音频是否已选择，更新开始校对按钮状态
            BtnStartAlign.IsEnabled = Not _busy AndAlso Not _docEditing AndAlso _alignMediaPath <> ""

            Logger.Info($"已选择文稿: {DocFileName.Text}（{lines} 行）")
            SetStatus($"已选择文稿 {DocFileName.Text}")
        Catch ex As FriendlyException
            Logger.ErrorLog(ex.Message, Nothing)
            _docText = ""
            bad = True
            msg = ex.Message
        Catch ex As Exception
            Logger.ErrorLog("读取文稿失败", ex)
            _docText = ""
            bad = True
        End Try
        If bad Then
            ' The cleared text takes the last document's card, preview and Start with it.
            DocFileInfo.IsVisible = False : BtnDocEdit.IsVisible = False : BtnStartAlign.IsEnabled = False
            DocPreview.Text = ""
            Await ShowErrorAsync("读取失败", msg)
        End If
    End Function

End Class
