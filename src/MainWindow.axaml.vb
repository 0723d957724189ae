' Runs the main window of a subtitle tool with three tab pages: recognition of a media file,
' alignment of a media file against a text document, and settings. The constructor loads the XAML,
' resolves each named control into a field through Ctl, installs templates built in code, and
' binds each subtitle list to its own ObservableCollection. OnLoaded then fills the settings,
' wires drag-and-drop and starts the server service, whose events are posted back to the UI
' thread. Recognition and alignment keep parallel state: media path, minutes and subtitle
' collection. SetBusy and SetDocEditMode both recompute button enablement from _busy, _docEditing,
' the media paths and _docText, so the two must stay in step.
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Threading
Imports Avalonia.Media
Imports Avalonia.Markup.Xaml
Imports Avalonia.Platform.Storage
Imports System.Collections.ObjectModel
Imports System.IO

Partial Public Class MainWindow
    Inherits Window
    ''' <summary>
    ''' Each tab button's Tag ("recognize", "align" or "settings") is what OnTabClick compares to
    ''' pick the page.
    ''' </summary>
    Dim TabRecognize As Button
    Dim TabAlign As Button
    Dim TabSettings As Button

    ''' <summary>
    ''' After OnTabClick runs, only the page whose tag matched is visible.
    ''' </summary>
    Dim PageRecognize As Grid
    Dim PageAlign As Grid
    Dim PageSettings As Grid

    ''' <summary>
    ''' StatusProgress is shown, in indeterminate mode, only while SetBusy(True) is in effect.
    ''' </summary>
    Dim StatusText As TextBlock
    Dim StatusDebug As TextBlock
    Dim StatusProgress As ProgressBar

    Dim BtnDebugBadge As Button
    Dim BtnPickRec As Button
    Dim BtnStartRec As Button
    Dim BtnExportRec As Button
    Dim BtnPreviewRec As Button
    Dim RecFileInfo As StackPanel
    Dim RecFileName As TextBlock
    Dim RecFileMeta As TextBlock
    Dim RecCount As TextBlock
    Dim RecEmpty As TextBlock
    Dim RecScroll As ScrollViewer
    Dim RecItems As ItemsControl

    ''' <summary>
    ''' DocPreviewScroll and DocEditor swap visibility in SetDocEditMode; only one of them shows at
    ''' a time.
    ''' </summary>
    Dim BtnPickDoc As Button
    Dim BtnPickAlign As Button
    Dim BtnStartAlign As Button
    Dim BtnExportAlign As Button
    Dim BtnPreviewAlign As Button
    Dim DocFileInfo As StackPanel
    Dim DocFileName As TextBlock
    Dim DocFileMeta As TextBlock
    Dim DocPreview As TextBlock
    Dim DocPreviewScroll As ScrollViewer
    Dim DocEditor As TextBox
    Dim BtnDocEdit As Button
    Dim BtnDocSaveEdit As Button
    Dim BtnDocCancelEdit As Button
    Dim AlignFileInfo As StackPanel
    Dim AlignFileName As TextBlock
    Dim AlignFileMeta As TextBlock
    Dim AlignCount As TextBlock
    Dim AlignEmpty As TextBlock
    Dim AlignScroll As ScrollViewer
    Dim AlignItems As ItemsControl

    Dim TxtAppId As TextBox
    Dim TxtAccessToken As TextBox
    Dim TxtSecretKey As TextBox
    Dim TxtBaseUrl As TextBox
    Dim CmbLanguage As ComboBox
    Dim CmbCaptionType As ComboBox
    Dim CmbStaPunc As ComboBox
    Dim CmbTimeStretch As ComboBox
    Dim NumTimeStretch As NumericUpDown
    Dim NumWordsPerLine As NumericUpDown
    Dim NumMaxLines As NumericUpDown
    Dim SwUsePunc As ToggleSwitch
    Dim SwUseItn As ToggleSwitch
    Dim TestInfoText As TextBlock
    Dim _settingsLoading As Boolean = False
    Dim _settingsSaveTimer As DispatcherTimer
    ''' <summary>
    ''' About fields are refreshed by RefreshAboutPanel, which runs on load, on each switch to the
    ''' settings tab and after each processed media file.
    ''' </summary>
    Dim AboutGuid As TextBlock
    Dim AboutRunCount As TextBlock
    Dim AboutMediaCount As TextBlock
    Dim AboutMediaMinutes As TextBlock
    Dim AboutMediaCost As TextBlock
    Dim AboutVersion As TextBlock
    Dim AboutMd5 As TextBlock
    Dim IcoEyeTokenOn As PathIcon
    Dim IcoEyeTokenOff As PathIcon
    Dim IcoEyeSecretOn As PathIcon
    Dim IcoEyeSecretOff As PathIcon

    Dim StatusVersion As TextBlock
    Dim PushLink1, PushLink2, PushLabel As TextBlock

    ''' <summary>
    ''' Created in OnLoaded, so it is Nothing before then; ReportMod checks for that.
    ''' </summary>
    Private _galsarenServer As GalsarenServerService

    ''' <summary>
    ''' Set by OnNewVersionFound; ShowUpdateDialog reads its members, so it may only run once this
    ''' is set, which OnVersionClick checks.
    ''' </summary>
    Private _newVersionInfo As GalsarenServerService.VersionInfo = Nothing

    ''' <summary>
    ''' An empty value means no link; OpenUrl returns at once on empty or whitespace.
    ''' </summary>
    Private _pushUrl1 As String = ""
    Private _pushUrl2 As String = ""

    ''' <summary>
    ''' ReadOnly and bound as ItemsSource in the constructor, so contents are replaced with Clear
    ''' and Add rather than by assigning a new collection.
    ''' </summary>
    Private ReadOnly _subtitlesRec As New ObservableCollection(Of SubtitleItem)()
    Private ReadOnly _subtitlesAlign As New ObservableCollection(Of SubtitleItem)()

    ''' <summary>
    ''' An empty string means no media is chosen; it gates the start buttons and OpenPreview.
    ''' </summary>
    Private _recMediaPath As String = ""
    Private _alignMediaPath As String = ""

    ''' <summary>
    ''' Minutes added to the running totals by RegisterMediaProcessed.
    ''' </summary>
    Private _recMediaMinutes As Double = 0
    Private _alignMediaMinutes As Double = 0

    ''' <summary>
    ''' Current document text, already trimmed; starting alignment requires it to be non-empty.
    ''' </summary>
    Private _docText As String = ""
    Private _docEditing As Boolean = False

    ''' <summary>
    ''' Read by SetDocEditMode so that leaving edit mode does not re-enable buttons while a task is
    ''' running.
    ''' </summary>
    Private _busy As Boolean = False

    ''' <summary>
    ''' Kept so the debug window is created once and shown again on later requests.
    ''' </summary>
    Private _debugWin As DebugLogWindow = Nothing

    Public Sub New()
        ' Must run before BindControls, because FindControl searches the tree that Load builds;
        ' any missing name makes Ctl throw here.
        AvaloniaXamlLoader.Load(Me)
        BindControls()
        ' Both templates are built in code: the tab buttons' and the subtitle rows'.
        Dim tabTemplate As New Avalonia.Controls.Templates.FuncControlTemplate(Of Button)(Function(b, scope) BuildTabTemplate(scope))
        ' One template instance serves all three buttons; the function builds a fresh tree for
        ' each button that uses it.
        TabRecognize.Template = tabTemplate : TabAlign.Template = tabTemplate : TabSettings.Template = tabTemplate
        Dim rowTemplate As New Avalonia.Controls.Templates.FuncDataTemplate(Of SubtitleItem)(Function(item, scope) BuildSubtitleRow())
        RecItems.ItemTemplate = rowTemplate : AlignItems.ItemTemplate = rowTemplate
        RecItems.ItemsSource = _subtitlesRec
        AlignItems.ItemsSource = _subtitlesAlign
        ' Size and manual position are applied before the window opens; the check that the
        ' position is still on a screen waits for OnLoaded.
        RestoreWindowPlacement()
    End Sub

    Private Sub RestoreWindowPlacement()
        Dim place = AppState.Settings.Window
        ' The saved size applies only if both dimensions reach the minimums; with MinWidth 800, a
        ' saved W of 640 leaves width and height at their defaults.
        If place.W >= MinWidth AndAlso place.H >= MinHeight Then
            Width = place.W
            Height = place.H
        End If
        ' X = -1 and Y = -1 together mean no saved position; if either differs, for example X = -1
        ' and Y = 200, the window is placed manually.
        If place.X <> -1 OrElse place.Y <> -1 Then
            WindowStartupLocation = Avalonia.Controls.WindowStartupLocation.Manual
            Position = New Avalonia.PixelPoint(place.X, place.Y)
        End If
    End Sub

    Private Sub ValidateWindowPlacement()
        ' Only manually placed windows are checked; centred startup needs no correction.
        If WindowStartupLocation <> Avalonia.Controls.WindowStartupLocation.Manual Then Return
        ' Rectangle in device pixels: a 1000x700 client area at RenderScaling 1.5 becomes
        ' 1500x1050.
        Dim winRect As New Avalonia.PixelRect(Position, Avalonia.PixelSize.FromSize(ClientSize, RenderScaling))
        Dim visible As Boolean = False
        For Each screen In Screens.All
            Dim workArea = screen.Bounds.Intersect(winRect)
            ' At least 100x40 pixels must overlap one screen; a thin sliver at the edge of a
            ' monitor does not count as visible.
            If workArea.Width >= 100 AndAlso workArea.Height >= 40 Then
                visible = True
                Exit For
            End If
        Next
        If Not visible Then
            ' The window is already open, so the startup location no longer applies; the stale
            ' off-screen position is replaced by the centre of the primary screen's work area.
            WindowStartupLocation = Avalonia.Controls.WindowStartupLocation.CenterScreen
            ' Uses the first screen when no primary is reported; with an area 1920 wide at X 0 and
            ' a window 1500 wide, X becomes 0 + (1920 - 1500) \ 2 = 210, and a window wider than
            ' the area gets a negative offset and overhangs both sides equally.
            Dim area = If(Screens.Primary, Screens.All(0)).WorkingArea
            Position = New Avalonia.PixelPoint(area.X + (area.Width - winRect.Width) \ 2, area.Y + (area.Height - winRect.Height) \ 2)
            Logger.Warn("上次窗口位置已不在任何显示器可视区内，回退为居中")
        Else
            Logger.DebugDetail($"窗口几何已恢复: {Position.X},{Position.Y} {Width}x{Height}")
        End If
    End Sub

    Private Sub SaveWindowPlacement()
        ' Maximised or minimised geometry is not stored, so the next start restores the last
        ' normal bounds; the whole settings object is saved at once.
        If WindowState <> WindowState.Normal Then Return
        Dim place = AppState.Settings.Window
        place.X = Position.X : place.Y = Position.Y
        place.W = Width : place.H = Height
        SettingsService.Save(AppState.SettingsFile, AppState.Settings)
        Logger.DebugDetail($"窗口几何已保存: {place.X},{place.Y} {place.W}x{place.H}")
    End Sub

    ''' <summary>
    ''' Fails fast: a name not found in the loaded tree throws with that name in the message, so a
    ''' renamed control in the XAML stops construction.
    ''' </summary>
    Private Function Ctl(Of T As Control)(name As String) As T
        Dim c = Me.FindControl(Of T)(name)
        If c Is Nothing Then Throw New InvalidOperationException($"控件未找到: {name}")
        Return c
    End Function

    Private Sub BindControls()
        TabRecognize = Ctl(Of Button)("TabRecognize")
        TabAlign = Ctl(Of Button)("TabAlign")
        TabSettings = Ctl(Of Button)("TabSettings")


        PageRecognize = Ctl(Of Grid)("PageRecognize")
        PageAlign = Ctl(Of Grid)("PageAlign")
        PageSettings = Ctl(Of Grid)("PageSettings")

        StatusText = Ctl(Of TextBlock)("StatusText")
        StatusDebug = Ctl(Of TextBlock)("StatusDebug")
        StatusProgress = Ctl(Of ProgressBar)("StatusProgress")

        BtnDebugBadge = Ctl(Of Button)("BtnDebugBadge")
        BtnPickRec = Ctl(Of Button)("BtnPickRec")
        BtnStartRec = Ctl(Of Button)("BtnStartRec")
        BtnExportRec = Ctl(Of Button)("BtnExportRec")
        BtnPreviewRec = Ctl(Of Button)("BtnPreviewRec")
        RecFileInfo = Ctl(Of StackPanel)("RecFileInfo")
        RecFileName = Ctl(Of TextBlock)("RecFileName")
        RecFileMeta = Ctl(Of TextBlock)("RecFileMeta")
        RecCount = Ctl(Of TextBlock)("RecCount")
        RecEmpty = Ctl(Of TextBlock)("RecEmpty")
        RecScroll = Ctl(Of ScrollViewer)("RecScroll")
        RecItems = Ctl(Of ItemsControl)("RecItems")

        BtnPickDoc = Ctl(Of Button)("BtnPickDoc")
        BtnPickAlign = Ctl(Of Button)("BtnPickAlign")
        BtnStartAlign = Ctl(Of Button)("BtnStartAlign")
        BtnExportAlign = Ctl(Of Button)("BtnExportAlign")
        BtnPreviewAlign = Ctl(Of Button)("BtnPreviewAlign")
        DocFileInfo = Ctl(Of StackPanel)("DocFileInfo")
        DocFileName = Ctl(Of TextBlock)("DocFileName")
        DocFileMeta = Ctl(Of TextBlock)("DocFileMeta")
        DocPreview = Ctl(Of TextBlock)("DocPreview")
        DocPreviewScroll = Ctl(Of ScrollViewer)("DocPreviewScroll")
        DocEditor = Ctl(Of TextBox)("DocEditor")
        BtnDocEdit = Ctl(Of Button)("BtnDocEdit")
        BtnDocSaveEdit = Ctl(Of Button)("BtnDocSaveEdit")
        BtnDocCancelEdit = Ctl(Of Button)("BtnDocCancelEdit")
        AlignFileInfo = Ctl(Of StackPanel)("AlignFileInfo")
        AlignFileName = Ctl(Of TextBlock)("AlignFileName")
        AlignFileMeta = Ctl(Of TextBlock)("AlignFileMeta")
        AlignCount = Ctl(Of TextBlock)("AlignCount")
        AlignEmpty = Ctl(Of TextBlock)("AlignEmpty")
        AlignScroll = Ctl(Of ScrollViewer)("AlignScroll")
        AlignItems = Ctl(Of ItemsControl)("AlignItems")

        TxtAppId = Ctl(Of TextBox)("TxtAppId")
        TxtAccessToken = Ctl(Of TextBox)("TxtAccessToken")
        TxtSecretKey = Ctl(Of TextBox)("TxtSecretKey")
        TxtBaseUrl = Ctl(Of TextBox)("TxtBaseUrl")
        CmbLanguage = Ctl(Of ComboBox)("CmbLanguage")
        CmbCaptionType = Ctl(Of ComboBox)("CmbCaptionType")
        CmbStaPunc = Ctl(Of ComboBox)("CmbStaPunc")
        CmbTimeStretch = Ctl(Of ComboBox)("CmbTimeStretch")
        NumTimeStretch = Ctl(Of NumericUpDown)("NumTimeStretch")
        NumWordsPerLine = Ctl(Of NumericUpDown)("NumWordsPerLine")
        NumMaxLines = Ctl(Of NumericUpDown)("NumMaxLines")
        SwUsePunc = Ctl(Of ToggleSwitch)("SwUsePunc")
        SwUseItn = Ctl(Of ToggleSwitch)("SwUseItn")
        TestInfoText = Ctl(Of TextBlock)("TestInfoText")

        AboutGuid = Ctl(Of TextBlock)("AboutGuid")
        AboutRunCount = Ctl(Of TextBlock)("AboutRunCount")
        AboutMediaCount = Ctl(Of TextBlock)("AboutMediaCount")
        AboutMediaMinutes = Ctl(Of TextBlock)("AboutMediaMinutes")
        AboutMediaCost = Ctl(Of TextBlock)("AboutMediaCost")
        AboutVersion = Ctl(Of TextBlock)("AboutVersion")
        AboutMd5 = Ctl(Of TextBlock)("AboutMd5")
        IcoEyeTokenOn = Ctl(Of PathIcon)("IcoEyeTokenOn")
        IcoEyeTokenOff = Ctl(Of PathIcon)("IcoEyeTokenOff")
        IcoEyeSecretOn = Ctl(Of PathIcon)("IcoEyeSecretOn")
        IcoEyeSecretOff = Ctl(Of PathIcon)("IcoEyeSecretOff")

        StatusVersion = Ctl(Of TextBlock)("StatusVersion")
        PushLink1 = Ctl(Of TextBlock)("PushLink1")
        PushLink2 = Ctl(Of TextBlock)("PushLink2")
        PushLabel = Ctl(Of TextBlock)("PushLabel")
    End Sub

    Protected Overrides Sub OnLoaded(e As RoutedEventArgs)
        MyBase.OnLoaded(e)
        ' The position is checked first, so an off-screen window is moved before the rest of the
        ' loading work runs.
        ValidateWindowPlacement()
        LoadSettingsToUi()
        WireAutoSave()
        WireDragDrop()
        RefreshAboutPanel()
        Logger.Info("主窗口已加载")
        ' Debug mode shows the badge and the debug status line, and opens the log window at once.
        If AppState.IsDebug Then
            BtnDebugBadge.IsVisible = True
            StatusDebug.IsVisible = True
            ShowDebugWindow()
        End If

        ' Both handlers are attached before GalsarenToServer(0) is called, so events raised by
        ' that call can reach them.
        _galsarenServer = New GalsarenServerService()
        AddHandler _galsarenServer.NewVersionFound, AddressOf OnNewVersionFound
        AddHandler _galsarenServer.PushReceived, AddressOf OnPushReceived
        _galsarenServer.GalsarenToServer(0)
    End Sub

    Private Sub OnNewVersionFound(info As GalsarenServerService.VersionInfo)
        ' The event may arrive on another thread; Post queues the work on the UI thread, where the
        ' controls may be touched.
        Avalonia.Threading.Dispatcher.UIThread.Post(
            Sub()
                ' The message is appended, with a leading space, only when it is not blank.
                Dim msg = If(String.IsNullOrWhiteSpace(info.Message), "", $" {info.Message}")
                StatusVersion.Text = $"新版本{info.Latest}可供下载{msg}"
                StatusVersion.Foreground = Brushes.Gold
                StatusVersion.Cursor = New Avalonia.Input.Cursor(Avalonia.Input.StandardCursorType.Hand)
                ' Stored so that a later click on StatusVersion reopens the dialog.
                _newVersionInfo = info
                ShowUpdateDialog()
            End Sub)
    End Sub

    Private Sub OnPushReceived(data As GalsarenServerService.ServerData)
        Avalonia.Threading.Dispatcher.UIThread.Post(
            Sub()
                UpdatePushText(data)

                ' Code 7 is reported only when the push carries a first link URL.
                If String.IsNullOrWhiteSpace(data.PushText1_Url) Then Return
                ReportMod(7)
            End Sub)
    End Sub

    Private Sub OnVersionClick(sender As Object, e As Avalonia.Input.PointerPressedEventArgs)
        If _newVersionInfo IsNot Nothing Then ShowUpdateDialog()
    End Sub

    Private Sub ShowUpdateDialog()
        ' ShowDialog is not awaited: the dialog opens modal over this window and the method
        ' returns at once.
        Dim dlg As New UpdateDialog(_newVersionInfo.Latest, _newVersionInfo.Message)
        dlg.ShowDialog(Me)
    End Sub

    ''' <summary>
    ''' A no-op before OnLoaded has created the service.
    ''' </summary>
    Private Sub ReportMod(modID As Integer)
        If _galsarenServer Is Nothing Then Return
        _galsarenServer.GalsarenToServer(modID)
    End Sub

    Private Sub OnPushLink1Click(sender As Object, e As Avalonia.Input.PointerPressedEventArgs)
        ' Code 9 is reported before the link is opened, even when OpenUrl then rejects an empty or
        ' invalid URL.
        ReportMod(9)
        OpenUrl(_pushUrl1)
    End Sub

    Private Sub OnPushLink2Click(sender As Object, e As Avalonia.Input.PointerPressedEventArgs)
        ReportMod(9)
        OpenUrl(_pushUrl2)
    End Sub

    Private Sub OpenUrl(url As String)
        If String.IsNullOrWhiteSpace(url) Then Return
        Dim target As Uri = Nothing
        ' Only absolute http or https URIs pass; relative text or another scheme such as file is
        ' logged and ignored.
        If Not Uri.TryCreate(url.Trim(), UriKind.Absolute, target) OrElse
           (target.Scheme <> Uri.UriSchemeHttp AndAlso target.Scheme <> Uri.UriSchemeHttps) Then
            Logger.Warn("不支持的链接: " & url)
            Return
        End If
        Try
            ' UseShellExecute hands the normalised AbsoluteUri to the system's default handler;
            ' any failure is logged and not rethrown.
            System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(target.AbsoluteUri) With {.UseShellExecute = True})
        Catch ex As Exception
            Logger.ErrorLog("打开链接失败: " & url, ex)
        End Try
    End Sub

    Private Sub OnTabClick(sender As Object, e As RoutedEventArgs)
        ' A button with no Tag matches no page, so all three pages would hide; CheckApiConfig
        ' calls this with e = Nothing, which the handler never reads.
        Dim tag As String = CStr(DirectCast(sender, Button).Tag)
        TabRecognize.Classes.Set("active", tag = "recognize")
        TabAlign.Classes.Set("active", tag = "align")
        TabSettings.Classes.Set("active", tag = "settings")
        PageRecognize.IsVisible = (tag = "recognize")
        PageAlign.IsVisible = (tag = "align")
        PageSettings.IsVisible = (tag = "settings")
        ' The about panel is refreshed on each visit so its counters are current.
        If tag = "settings" Then RefreshAboutPanel()
    End Sub

    Private Sub ShowDebugWindow()
        If _debugWin Is Nothing Then
            _debugWin = New DebugLogWindow()
            ' The first show passes Me as owner; later calls only re-show and activate the same
            ' instance.
            _debugWin.Show(Me)
        Else
            _debugWin.Show()
            _debugWin.Activate()
        End If
    End Sub

    Private Sub OnDebugBadgeClick(sender As Object, e As RoutedEventArgs)
        ShowDebugWindow()
    End Sub

    Protected Overrides Sub OnClosing(e As Avalonia.Controls.WindowClosingEventArgs)
        SaveWindowPlacement()
        Logger.Info("主窗口关闭，程序退出")
        ' The debug window is closed through ForceClose before base closing runs.
        If _debugWin IsNot Nothing Then _debugWin.ForceClose()
        MyBase.OnClosing(e)
    End Sub

    Private Sub SetStatus(text As String)
        StatusText.Text = text
    End Sub

    ''' <summary>
    ''' Pick buttons depend only on busy. Start needs a media path, and alignment also needs a
    ''' non-empty document and no edit in progress. An empty statusText leaves the status line
    ''' unchanged.
    ''' </summary>
    Private Sub SetBusy(busy As Boolean, Optional statusText As String = "")
        _busy = busy
        StatusProgress.IsVisible = busy
        StatusProgress.IsIndeterminate = busy

        BtnPickRec.IsEnabled = Not busy
        BtnPickAlign.IsEnabled = Not busy
        BtnPickDoc.IsEnabled = Not busy AndAlso Not _docEditing
        BtnStartRec.IsEnabled = Not busy AndAlso _recMediaPath <> ""
        BtnStartAlign.IsEnabled = Not busy AndAlso Not _docEditing AndAlso _alignMediaPath <> "" AndAlso _docText <> ""
        If statusText <> "" Then SetStatus(statusText)
    End Sub

    Private Sub WireDragDrop()
        ' handledEventsToo = True, so drag and drop events still reach the window when a child
        ' control has already marked them handled.
        Me.AddHandler(Avalonia.Input.DragDrop.DragOverEvent, New EventHandler(Of DragEventArgs)(AddressOf OnDragOver), RoutingStrategies.Bubble, True)
        Me.AddHandler(Avalonia.Input.DragDrop.DropEvent, New EventHandler(Of DragEventArgs)(AddressOf OnWindowDrop), RoutingStrategies.Bubble, True)
    End Sub

    Private Sub OnDragOver(sender As Object, e As DragEventArgs)
        ' Only file drags get the copy effect; any other data is left unhandled.
        If e.Data.Contains(DataFormats.Files) Then
            e.DragEffects = DragDropEffects.Copy
            e.Handled = True
        End If
    End Sub

    Private Function IsSupportedDoc(p As String) As Boolean
        ' Case-insensitive: "Notes.DOCX" passes, and a path without an extension gives "" and
        ' fails.
        Dim ext = Path.GetExtension(p).ToLowerInvariant()
        Return ext = ".txt" OrElse ext = ".docx" OrElse ext = ".md"
    End Function

    Private Function GetDroppedPaths(e As DragEventArgs) As List(Of String)
        Dim result As New List(Of String)
        Dim files = e.Data.GetFiles()
        ' GetFiles returns Nothing when the drag carries no files, which gives an empty list.
        If files Is Nothing Then Return result
        For Each item As IStorageItem In files
            ' Items with no local file path are skipped, so the result can be shorter than the
            ' dropped set, or empty.
            Dim localPath = item.TryGetLocalPath()
            If Not String.IsNullOrEmpty(localPath) Then result.Add(localPath)
        Next
        Return result
    End Function

    Private Sub OnPreviewRec(sender As Object, e As RoutedEventArgs)
        OpenPreview(_recMediaPath, _subtitlesRec)
    End Sub

    Private Sub OnPreviewAlign(sender As Object, e As RoutedEventArgs)
        OpenPreview(_alignMediaPath, _subtitlesAlign)
    End Sub

    Private Sub OpenPreview(mediaPath As String, items As ObservableCollection(Of SubtitleItem))
        ' Needs both a media path and at least one subtitle; code 6 is reported only when the
        ' window actually opens.
        If mediaPath = "" OrElse items.Count = 0 Then Return
        ReportMod(6)
        Logger.Info($"打开媒体预览: {Path.GetFileName(mediaPath)}")
        ' Passes the same collection instance that the page's list shows.
        Dim win As New MediaPreviewWindow(mediaPath, items)
        win.Show(Me)
    End Sub

    Private Sub SetDocEditMode(editing As Boolean)
        _docEditing = editing
        ' The edit button is hidden while editing and whenever there is no document text.
        BtnDocEdit.IsVisible = (Not editing AndAlso _docText <> "")
        BtnDocSaveEdit.IsVisible = editing
        BtnDocCancelEdit.IsVisible = editing
        DocPreviewScroll.IsVisible = Not editing
        DocEditor.IsVisible = editing
        BtnPickDoc.IsEnabled = (Not editing) AndAlso Not _busy
        BtnStartAlign.IsEnabled = (Not editing) AndAlso Not _busy AndAlso _alignMediaPath <> "" AndAlso _docText <> ""
    End Sub

    Private Sub OnDocEdit(sender As Object, e As RoutedEventArgs)
        ' The editor is seeded from _docText each time, so a cancelled edit is discarded.
        DocEditor.Text = _docText
        SetDocEditMode(True)
        DocEditor.Focus(Avalonia.Input.NavigationMethod.Unspecified)
        SetStatus("正在编辑文稿…")
        Logger.DebugDetail("进入文稿编辑模式")
    End Sub

    Private Sub OnDocSaveEdit(sender As Object, e As RoutedEventArgs)
        ' Nothing becomes "" before trimming.
        _docText = If(DocEditor.Text, "").Trim()
        DocPreview.Text = _docText
        ' Splitting on both LF and CR with empty entries removed counts a CRLF once and skips
        ' blank lines: "a" CRLF CRLF "b" gives 2. Length counts characters, including line breaks.
        Dim lineCount = If(_docText = "", 0, _docText.Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries).Length)
        DocFileMeta.Text = $"{lineCount} 行 · {_docText.Length} 字"
        ' Runs after _docText is updated, so the Start button reflects the new text.
        SetDocEditMode(False)
        SetStatus("文稿已更新")
        Logger.Info($"文稿已手动编辑（{lineCount} 行 · {_docText.Length} 字）")
    End Sub

    Private Sub OnDocCancelEdit(sender As Object, e As RoutedEventArgs)
        ' _docText is left untouched; the editor text is hidden and overwritten on the next
        ' OnDocEdit.
        SetDocEditMode(False)
        SetStatus("已退出编辑，修改未保存")
        Logger.DebugDetail("退出文稿编辑模式（未保存）")
    End Sub

    Private Sub ClearSubtitles(target As ObservableCollection(Of SubtitleItem),
                               scroll As ScrollViewer,
                               emptyHint As TextBlock,
                               countTb As TextBlock,
                               exportBtn As Button,
                               previewBtn As Button)
        ' Returns early when the list is already empty and hidden, so the log line is not
        ' repeated.
        If target.Count = 0 AndAlso Not scroll.IsVisible Then Return
        target.Clear()
        scroll.IsVisible = False
        emptyHint.IsVisible = True
        countTb.Text = ""
        exportBtn.IsEnabled = False
        previewBtn.IsEnabled = False
        Logger.DebugDetail("字幕列表已清空（选择了新媒体）")
    End Sub

    Private Sub LoadSubtitles(target As ObservableCollection(Of SubtitleItem),
                              items As List(Of SubtitleItem),
                              scroll As ScrollViewer,
                              emptyHint As TextBlock,
                              countTb As TextBlock,
                              exportBtn As Button,
                              previewBtn As Button)
        ' Contents are copied item by item into the bound collection. With zero items the list
        ' still shows "0 条", but export and preview stay disabled.
        target.Clear()
        For Each it In items
            target.Add(it)
        Next
        scroll.IsVisible = True
        emptyHint.IsVisible = False
        countTb.Text = items.Count & " 条"
        exportBtn.IsEnabled = items.Count > 0
        previewBtn.IsEnabled = items.Count > 0
    End Sub

    Private Sub RegisterMediaProcessed(minutes As Double, isAlign As Boolean)
        ' The count rises by one per call, while minutes go to the alignment or recognition total;
        ' settings are saved at once.
        AppState.Settings.MediaProcessedCount += 1
        If isAlign Then
            AppState.Settings.MediaMinutesAlign += minutes
        Else
            AppState.Settings.MediaMinutesRec += minutes
        End If
        SettingsService.Save(AppState.SettingsFile, AppState.Settings)
        RefreshAboutPanel()
    End Sub

    Private Sub TryDelete(filePath As String)
        If String.IsNullOrEmpty(filePath) Then Return
        Try
            ' A missing file, or a failed delete, is ignored without any message.
            If File.Exists(filePath) Then File.Delete(filePath)
        Catch
        End Try
    End Sub

    Private Function CheckApiConfig() As Boolean
        Dim cfg = AppState.Settings.Api
        ' Only AppId and AccessToken are required here; the secret key and base URL are not
        ' checked.
        If String.IsNullOrWhiteSpace(cfg.AppId) OrElse String.IsNullOrWhiteSpace(cfg.AccessToken) Then
            Logger.Warn("API 配置不完整，任务被阻止")
            SetStatus("请先在「设置」中填写 API 配置")
            ' On failure it switches to the settings tab, shows a modal message and returns False,
            ' so the caller stops the task.
            OnTabClick(TabSettings, Nothing)
            Dim dlg As New MessageDialog("缺少配置", "请先在「设置」页填写火山引擎的 AppID 与 Access Token。")
            dlg.ShowDialog(Me)
            Return False
        End If
        Return True
    End Function
End Class
