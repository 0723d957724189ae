Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Headless
Imports Avalonia.Headless.XUnit
Imports Avalonia.Input
Imports Avalonia.Input.Raw
Imports Avalonia.Interactivity
Imports Avalonia.Threading
Imports Avalonia.VisualTree
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports Xunit

''' <summary>The main window, headless, as the program builds it.</summary>
Public Class MainWindowTests

    Friend Shared Function Open() As MainWindow
        ' Show, then RunJobs to run work the window queued on the dispatcher while opening.
        ' UpdateLayout then gives controls their bounds before tests read or press them.
        Dim win As New MainWindow()
        win.Show()
        Dispatcher.UIThread.RunJobs()
        win.UpdateLayout()
        Return win
    End Function

    Friend Shared Sub Click(win As Window, name As String)
        ' Raising ClickEvent directly skips pointer input and hit testing, so the button needn't
        ' be on screen. RunJobs then runs any work the handler queued.
        win.FindControl(Of Button)(name).RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
        Dispatcher.UIThread.RunJobs()
    End Sub

    Friend Shared Sub Press(win As Window, target As Control)
        ' Used for controls that react to pointer input rather than Click. BringIntoView and
        ' UpdateLayout make the center point land on the target in window coordinates before the
        ' press and release.
        target.BringIntoView()
        win.UpdateLayout()
        Dim p = target.TranslatePoint(New Point(target.Bounds.Width / 2, target.Bounds.Height / 2), win).Value
        win.MouseDown(p, MouseButton.Left)
        win.MouseUp(p, MouseButton.Left)
        Dispatcher.UIThread.RunJobs()
    End Sub

    ''' <summary>Drops local files on the window, as a file manager does.</summary>
    Friend Shared Sub Drop(win As Window, ParamArray paths As String())
        Dim data As New DataObject()
        ' The files travel as storage items from the window's own StorageProvider, in the Files
        ' format. Result blocks until each lookup finishes.
        data.Set(DataFormats.Files, paths.Select(Function(p) win.StorageProvider.TryGetFileFromPathAsync(New Uri(p)).Result).ToArray())
        ' Enter, over and drop follow in that order, as in a real drag, all at the same point.
        For Each kind In {RawDragEventType.DragEnter, RawDragEventType.DragOver, RawDragEventType.Drop}
            win.DragDrop(New Point(20, 120), kind, data, DragDropEffects.Copy)
        Next
        Dispatcher.UIThread.RunJobs()
    End Sub

    Friend Shared Function Text(win As Window, name As String) As String
        Return win.FindControl(Of TextBlock)(name).Text
    End Function

    Friend Shared Function Shown(win As Window, name As String) As Boolean
        ' IsVisible is the control's own flag; a control inside a hidden parent still reports
        ' True.
        Return win.FindControl(Of Control)(name).IsVisible
    End Function

    Friend Shared Function Dialog(Of T As Window)(owner As Window) As T
        ' Dialogs open asynchronously, so this waits until the owner holds a window of type T. It
        ' then returns the last one in the owner's list.
        TestEnv.WaitFor(Function() owner.OwnedWindows.OfType(Of T)().Any())
        Return owner.OwnedWindows.OfType(Of T)().Last()
    End Function

    Friend Shared Function TempFile(ext As String, Optional content As String = "") As String
        ' A GUID name keeps files from separate tests apart; the files are not deleted.
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ext)
        IO.File.WriteAllText(path, content)
        Return path
    End Function

    Friend Shared Function WriteDocx(ParamArray paragraphs As String()) As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".docx")
        Using doc = WordprocessingDocument.Create(path, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
            ' Each string becomes one paragraph with a single run. An empty string gives an empty
            ' paragraph, which the align test expects to be dropped.
            doc.AddMainDocumentPart().Document = New W.Document(New W.Body(
                paragraphs.Select(Function(t) New W.Paragraph(New W.Run(New W.Text(t))))))
        End Using
        Return path
    End Function

    <AvaloniaFact>
    Public Sub WindowComesBackAtItsSavedSize()
        TestEnv.Fresh()
        AppState.Settings.Window = New WindowPlacement With {.X = 30, .Y = 20, .W = 900, .H = 600}
        SettingsService.Save(AppState.SettingsFile, AppState.Settings)
        Dim win = Open()
        ' The saved 900 × 600 placement is applied on open.
        Assert.Equal((900.0, 600.0), (win.Width, win.Height))
        win.Width = 950
        win.Close()
        ' Closing writes the current width back to the settings file.
        Assert.Equal(950.0, SettingsService.Load(AppState.SettingsFile).Window.W)
        ' A saved size below the minimum is ignored.
        AppState.Settings.Window.W = 100
        Dim small = Open()
        Assert.Equal(1000.0, small.Width)
        small.Close()
    End Sub

    <AvaloniaFact>
    Public Sub TabsSwitchPagesAndUnderline()
        TestEnv.Fresh()
        Dim win = Open()
        Click(win, "TabAlign")
        Assert.Equal((False, True, False), (Shown(win, "PageRecognize"), Shown(win, "PageAlign"), Shown(win, "PageSettings")))
        ' Each tab button has exactly one Border named TabUnderline in its visual tree; Single
        ' fails on zero or several. Only the selected tab's underline is visible.
        Dim underline = Function(tab As String) win.FindControl(Of Button)(tab).GetVisualDescendants().OfType(Of Border)().Single(Function(b) b.Name = "TabUnderline").IsVisible
        Assert.True(underline("TabAlign"))
        Assert.False(underline("TabRecognize"))
        Click(win, "TabSettings")
        Assert.True(Shown(win, "PageSettings"))
        Assert.False(Shown(win, "PageAlign"))
        win.Close()
    End Sub

    <AvaloniaFact>
    Public Sub SettingsPageShowsAndSavesSettings()
        TestEnv.Fresh()
        AppState.Settings.Api.AppId = "app1"
        AppState.Settings.Options.Language = "ja-JP"
        AppState.Settings.Options.TimeStretchMode = "custom"
        AppState.Settings.Options.TimeStretchCustom = 1.5
        SettingsService.Save(AppState.SettingsFile, AppState.Settings)
        Dim win = Open()
        Assert.Equal("app1", win.FindControl(Of TextBox)("TxtAppId").Text)
        ' Each language item carries its code in Tag, so the selection is checked by Tag, not by
        ' display text.
        Assert.Equal("ja-JP", CStr(CType(win.FindControl(Of ComboBox)("CmbLanguage").SelectedItem, ComboBoxItem).Tag))
        Assert.Equal(1.5D, win.FindControl(Of NumericUpDown)("NumTimeStretch").Value.Value)
        ' The number box shows only while the stretch mode is "custom".
        Assert.True(Shown(win, "NumTimeStretch"))

        ' Index 2 is the "film" mode, which hides the custom number box.
        win.FindControl(Of ComboBox)("CmbTimeStretch").SelectedIndex = 2
        Assert.False(Shown(win, "NumTimeStretch"))
        win.FindControl(Of ToggleSwitch)("SwUsePunc").IsChecked = True
        ' The combo box and toggle are saved at once, with no wait, unlike the text boxes below.
        Dim saved = SettingsService.Load(AppState.SettingsFile).Options
        Assert.Equal(("film", True), (saved.TimeStretchMode, saved.UsePunc))

        ' Text is saved after a 600 ms pause in typing.
        win.FindControl(Of TextBox)("TxtAppId").Text = "app2"
        ' Right after typing, the file still holds the old app id.
        Assert.Equal("app1", SettingsService.Load(AppState.SettingsFile).Api.AppId)
        TestEnv.WaitFor(Function() SettingsService.Load(AppState.SettingsFile).Api.AppId = "app2")
        win.Close()
    End Sub

    <AvaloniaFact>
    Public Sub EyeButtonsRevealAndMask()
        TestEnv.Fresh()
        Dim win = Open()
        Click(win, "TabSettings")
        Dim token = win.FindControl(Of TextBox)("TxtAccessToken")
        ' The eye button has no name of its own, so it is found as the button around the off icon.
        Dim eye = win.FindControl(Of PathIcon)("IcoEyeTokenOff").FindAncestorOfType(Of Button)()
        Assert.False(token.RevealPassword)
        eye.RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
        ' Each click flips RevealPassword and swaps which of the two icons is visible.
        Assert.Equal((True, True, False), (token.RevealPassword, Shown(win, "IcoEyeTokenOn"), Shown(win, "IcoEyeTokenOff")))
        eye.RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
        Assert.Equal((False, False, True), (token.RevealPassword, Shown(win, "IcoEyeTokenOn"), Shown(win, "IcoEyeTokenOff")))
        win.Close()
    End Sub

    <AvaloniaFact>
    Public Sub AboutShowsStatsAndCopiesMd5()
        TestEnv.Fresh()
        ' These counters are set in memory without saving; the window reads them from AppState
        ' when it opens.
        AppState.Settings.MediaProcessedCount = 4
        AppState.Settings.MediaMinutesRec = 30
        AppState.Settings.MediaMinutesAlign = 15
        Dim win = Open()
        Click(win, "TabSettings")
        Assert.Equal(AppState.Settings.GUID, Text(win, "AboutGuid"))
        Assert.Equal(AppState.Settings.RunCount.ToString(), Text(win, "AboutRunCount"))
        ' 30 recognition minutes plus 15 alignment minutes give 45 minutes.
        Assert.Equal(("4", "45 分钟", "≈ 4.50 元"), (Text(win, "AboutMediaCount"), Text(win, "AboutMediaMinutes"), Text(win, "AboutMediaCost")))
        Assert.Contains(AppInfo.DisplayVersion, Text(win, "AboutVersion"))
        Assert.Equal("MD5 " & AppInfo.SelfMd5, Text(win, "AboutMd5"))

        ' Pressing the MD5 line copies it; the status text is awaited because the copy runs
        ' asynchronously.
        Press(win, win.FindControl(Of TextBlock)("AboutMd5"))
        TestEnv.WaitFor(Function() Text(win, "StatusText") = "MD5 已复制到剪贴板")
        Assert.Equal(AppInfo.SelfMd5, win.Clipboard.GetTextAsync().Result)
        win.Close()
    End Sub

    <AvaloniaFact>
    Public Sub AlignPageLoadsScriptsAndEditsThem()
        TestEnv.Fresh()
        Dim win = Open()
        Click(win, "TabAlign")
        ' The blank line is not counted as a line. 10 matches the file's full length with both
        ' CRLF pairs (3 + 4 + 3).
        Drop(win, TempFile(".txt", "第一行" & vbCrLf & vbCrLf & "第二行"))
        Assert.Equal("2 行 · 10 字", Text(win, "DocFileMeta"))
        ' Markdown heading, list and bold markers are stripped, and lines are joined with the
        ' platform newline.
        Drop(win, TempFile(".md", "# 标题" & vbLf & "- **要点**"))
        Assert.Equal("标题" & Environment.NewLine & "要点", Text(win, "DocPreview"))
        ' The empty docx paragraph is dropped, as the blank line of the text file was.
        Drop(win, WriteDocx("甲段", "", "乙段"))
        Assert.Equal("甲段" & Environment.NewLine & "乙段", Text(win, "DocPreview"))

        Click(win, "BtnDocEdit")
        Dim editor = win.FindControl(Of TextBox)("DocEditor")
        Assert.True(editor.IsVisible)
        Assert.Equal(Text(win, "DocPreview"), editor.Text)
        ' Saving trims the edit, so the script becomes one line of 4 characters.
        editor.Text = "  新的一行  "
        Click(win, "BtnDocSaveEdit")
        Assert.Equal(("新的一行", "1 行 · 4 字"), (Text(win, "DocPreview"), Text(win, "DocFileMeta")))
        Click(win, "BtnDocEdit")
        ' Cancel throws the change away and hides the editor.
        editor.Text = "丢弃"
        Click(win, "BtnDocCancelEdit")
        Assert.Equal("新的一行", Text(win, "DocPreview"))
        Assert.False(editor.IsVisible)

        ' A Markdown script with no text is refused with a dialog.
        Drop(win, TempFile(".md", "---"))
        Assert.Equal("读取失败", Dialog(Of MessageDialog)(win).Title)
        win.Close()
    End Sub

    <AvaloniaFact>
    Public Sub DroppedMediaIsProbedAndUnsupportedFilesRefused()
        TestEnv.Fresh()
        Dim win = Open()
        ' On the recognize page a .txt drop is refused, while the align page takes it as a script.
        Drop(win, TempFile(".txt", "x"))
        Assert.Equal("不支持的文件", Dialog(Of MessageDialog)(win).Title)

        Dim wav = TestEnv.WriteWav(3)
        Drop(win, wav)
        ' Probing runs in the background, and the start button enables once it ends. The meta then
        ' ends with the duration, 0:03 for WriteWav(3).
        TestEnv.WaitFor(Function() win.FindControl(Of Button)("BtnStartRec").IsEnabled)
        Assert.True(Shown(win, "RecFileInfo"))
        Assert.Equal(IO.Path.GetFileName(wav), Text(win, "RecFileName"))
        Assert.EndsWith("· 0:03", Text(win, "RecFileMeta"))
        win.Close()
    End Sub

    <AvaloniaFact>
    Public Sub StartWithoutApiConfigGoesToSettings()
        ' Fresh settings have no API credentials.
        TestEnv.Fresh()
        Dim win = Open()
        Drop(win, TestEnv.WriteWav(2))
        TestEnv.WaitFor(Function() win.FindControl(Of Button)("BtnStartRec").IsEnabled)
        Click(win, "BtnStartRec")
        ' Starting without credentials shows the dialog and moves to the settings page.
        Assert.Equal("缺少配置", Dialog(Of MessageDialog)(win).Title)
        Assert.True(Shown(win, "PageSettings"))
        Assert.False(Shown(win, "PageRecognize"))
        win.Close()
    End Sub

    <AvaloniaFact>
    Public Sub DebugModeShowsBadgeAndLiveLog()
        TestEnv.Fresh(debug:=True)
        Dim win = Open()
        Assert.True(Shown(win, "BtnDebugBadge"))
        Assert.True(Shown(win, "StatusDebug"))
        ' In debug mode the main window opens the log window itself as an owned window.
        Dim debugWin = Dialog(Of DebugLogWindow)(win)
        Logger.Info("live line")
        ' New log lines reach the window through the dispatcher, so jobs are run before checking.
        Dispatcher.UIThread.RunJobs()
        Assert.Contains("live line", Text(debugWin, "LogText"))
        Click(debugWin, "BtnClearLog")
        ' Lines logged by background work after the clear may follow; the old ones are gone.
        Assert.DoesNotContain("live line", Text(debugWin, "LogText"))
        debugWin.Close()
        ' Closing the log window by hand only hides it, and the badge shows the same window again.
        Assert.False(debugWin.IsVisible)
        Click(win, "BtnDebugBadge")
        Assert.True(debugWin.IsVisible)
        win.Close()
        ' Closing the main window closes the debug window it owns, not just hides it.
        Dim again = Open()
        again.Close()
        Assert.False(again.IsVisible)
        ' Reset to non-debug so later tests don't open a log window.
        TestEnv.Fresh()
    End Sub

End Class
