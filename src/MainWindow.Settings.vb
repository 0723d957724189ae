' Mirrors the application settings into the settings page controls and writes them back, saving to
' the settings file whenever a control changes. LoadSettingsToUi fills the controls while
' _settingsLoading is set, so the change events it raises don't save half-loaded values.
' WireAutoSave sends text edits through the QueueSettingsSave debounce timer and sends every other
' control straight to SaveSettingsFromUi. That method updates AppState.Settings in memory, then
' passes the whole object to SettingsService.Save. The class also fills the about panel from
' AppInfo and the usage counters, opens external links, and toggles password reveal on the two
' secret fields.
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Threading


Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Each control assignment below can raise a change event that leads to a save. Setting the
    ''' flag first makes those saves return early until the last line clears it.
    ''' </summary>
    Private Sub LoadSettingsToUi()
        _settingsLoading = True
        Dim a = AppState.Settings.Api
        Dim o = AppState.Settings.Options
        ' API
        TxtAppId.Text = a.AppId
        TxtAccessToken.Text = a.AccessToken
        TxtSecretKey.Text = a.SecretKey
        TxtBaseUrl.Text = a.BaseUrl
        ' 常规
        SelectComboByTag(CmbLanguage, o.Language)
        SelectComboByTag(CmbCaptionType, o.CaptionType)
        SelectComboByTag(CmbStaPunc, o.StaPuncMode)
        NumWordsPerLine.Value = o.WordsPerLine
        NumMaxLines.Value = o.MaxLines
        SwUsePunc.IsChecked = o.UsePunc
        SwUseItn.IsChecked = o.UseItn
        ' 变速
        SelectComboByTag(CmbTimeStretch, o.TimeStretchMode)
        NumTimeStretch.Value = o.TimeStretchCustom
        ' Runs after the mode and the custom value are set, so the numeric box's visibility
        ' matches the loaded mode.
        UpdateStretchInputState()
        ' 兜底默认
        If CmbLanguage.SelectedItem Is Nothing Then CmbLanguage.SelectedIndex = 0
        If CmbCaptionType.SelectedItem Is Nothing Then CmbCaptionType.SelectedIndex = 0
        If CmbStaPunc.SelectedItem Is Nothing Then CmbStaPunc.SelectedIndex = 2
        If CmbTimeStretch.SelectedItem Is Nothing Then CmbTimeStretch.SelectedIndex = 0

        _settingsLoading = False
    End Sub

    ''  变速控件显隐：只有选"自定义"时才显示数字输入
    ''  变速选其他模式 → 隐藏 NumTimeStretch
    Private Sub UpdateStretchInputState()
        NumTimeStretch.IsVisible = (GetComboTag(CmbTimeStretch) = "custom")
    End Sub

    ''  变速模式 ComboBox 值改变时：刷新输入框显隐 + 自动保存
    Private Sub OnStretchModeChanged(sender As Object, e As SelectionChangedEventArgs)
        ' If the numeric box field isn't assigned yet, the handler does nothing, which avoids a
        ' null access in UpdateStretchInputState.
        If NumTimeStretch Is Nothing Then Return
        UpdateStretchInputState()
        SaveSettingsFromUi()
    End Sub

    ''' <summary>
    ''' Selects the first item whose Tag text equals the tag, or the first item if none matches.
    ''' Each item is cast to ComboBoxItem, so the combo must hold only ComboBoxItem entries.
    ''' </summary>
    Private Sub SelectComboByTag(cmb As ComboBox, tag As String)
        For Each item As ComboBoxItem In cmb.Items
            If CStr(item.Tag) = tag Then
                cmb.SelectedItem = item
                Return
            End If
        Next
        cmb.SelectedIndex = 0
    End Sub

    Private Function GetComboTag(cmb As ComboBox) As String
        Dim item = TryCast(cmb.SelectedItem, ComboBoxItem)
        ' With no selection this returns an empty string, which matches no mode tag, so the
        ' stretch box stays hidden.
        If item Is Nothing Then Return ""
        Return CStr(item.Tag)
    End Function

    Private Sub SaveSettingsFromUi()
        ' Returns early while LoadSettingsToUi runs. Text values are trimmed, and a null text
        ' counts as empty.
        If _settingsLoading Then Return
        Dim a = AppState.Settings.Api
        Dim o = AppState.Settings.Options
        ' ① 从控件读取 → 写入 Settings（内存更新）
        a.AppId = If(TxtAppId.Text, "").Trim()
        a.AccessToken = If(TxtAccessToken.Text, "").Trim()
        a.SecretKey = If(TxtSecretKey.Text, "").Trim()
        a.BaseUrl = If(TxtBaseUrl.Text, "").Trim()
        ' An empty base URL is replaced by a fixed default endpoint, so an empty one is never
        ' saved.
        If a.BaseUrl = "" Then a.BaseUrl = "https://openspeech.bytedance.com/api/v1/vc"

        o.Language = GetComboTag(CmbLanguage)
        o.CaptionType = GetComboTag(CmbCaptionType)
        o.StaPuncMode = GetComboTag(CmbStaPunc)
        ' An empty numeric box yields Nothing and the default applies: a cleared words-per-line
        ' box saves 15 and a cleared line count saves 1. CInt then rounds any fraction.
        o.WordsPerLine = CInt(NumWordsPerLine.Value.GetValueOrDefault(15D))
        o.MaxLines = CInt(NumMaxLines.Value.GetValueOrDefault(1D))
        o.UsePunc = SwUsePunc.IsChecked.GetValueOrDefault(False)
        o.UseItn = SwUseItn.IsChecked.GetValueOrDefault(False)
        o.TimeStretchMode = GetComboTag(CmbTimeStretch)
        o.TimeStretchCustom = CDbl(NumTimeStretch.Value.GetValueOrDefault(1D))
        ' A zero or negative stretch factor, for example 0, is stored as 1.0.
        If o.TimeStretchCustom <= 0 Then o.TimeStretchCustom = 1.0

        ' ② Settings 内存值 → 写文件（磁盘持久化）
        SettingsService.Save(AppState.SettingsFile, AppState.Settings)

        ' ③ 日志 + 状态提示
        Logger.Info("配置已自动保存")
        SetStatus("设置已自动保存")
    End Sub

    ''' <summary>
    ''' Text boxes fire on every keystroke, so they go through the debounce timer. Combos, numeric
    ''' boxes and switches save at once.
    ''' </summary>
    Private Sub WireAutoSave()
        ' 所有文本输入 → TextChanged（每按一个字就触发，由防抖定时器合并）
        AddHandler TxtAppId.TextChanged, Sub() QueueSettingsSave()
        AddHandler TxtAccessToken.TextChanged, Sub() QueueSettingsSave()
        AddHandler TxtSecretKey.TextChanged, Sub() QueueSettingsSave()
        AddHandler TxtBaseUrl.TextChanged, Sub() QueueSettingsSave()

        '  所有下拉 → SelectionChanged
        AddHandler CmbLanguage.SelectionChanged, AddressOf SaveSettingsFromUi
        AddHandler CmbCaptionType.SelectionChanged, AddressOf SaveSettingsFromUi
        AddHandler CmbStaPunc.SelectionChanged, AddressOf SaveSettingsFromUi
        ' CmbTimeStretch 由 OnStretchModeChanged 处理，不再绑 SaveSettingsFromUi

        ' 步长/行数 → ValueChanged
        AddHandler NumWordsPerLine.ValueChanged, AddressOf SaveSettingsFromUi
        AddHandler NumMaxLines.ValueChanged, AddressOf SaveSettingsFromUi
        AddHandler NumTimeStretch.ValueChanged, AddressOf SaveSettingsFromUi

        '  全部 ToggleSwitch → IsCheckedChanged
        AddHandler SwUsePunc.IsCheckedChanged, AddressOf SaveSettingsFromUi
        AddHandler SwUseItn.IsCheckedChanged, AddressOf SaveSettingsFromUi
    End Sub

    ''' <summary>
    ''' Each call restarts a 600 ms timer. Typing five characters 100 ms apart therefore gives a
    ''' single save about 600 ms after the last key. The timer is created on first use, and its Tick
    ''' stops it before saving, so it fires once per burst.
    ''' </summary>
    Private Sub QueueSettingsSave()
        If _settingsLoading Then Return
        If _settingsSaveTimer Is Nothing Then
            _settingsSaveTimer = New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(600)}
            AddHandler _settingsSaveTimer.Tick, Sub()
                                                    _settingsSaveTimer.Stop()
                                                    SaveSettingsFromUi()
                                                End Sub
        End If
        _settingsSaveTimer.Stop()
        _settingsSaveTimer.Start()
    End Sub

    Private Sub ShowTestResult(message As String, success As Boolean)
        TestInfoText.Text = message
        ' The brush depends on success, so success and failure messages are told apart by colour
        ' before the text is made visible.
        TestInfoText.Foreground = If(success, Avalonia.Media.Brush.Parse("#107C10"), Avalonia.Media.Brush.Parse("#C42B1C"))
        TestInfoText.IsVisible = True
    End Sub


    '=========================[ 关于板块UI ]===========================

    ' 刷新关于面板所有信息（信息数字 + 版本号+MD5 + 状态栏版本）
    Private Sub RefreshAboutPanel()
        ' ① 关于页 版本 + MD5
        AboutVersion.Text = $"版本 {AppInfo.DisplayVersion}　构建日期 {AppInfo.BuildDate}"
        Dim md5 As String = AppInfo.SelfMd5
        ' An empty SelfMd5 is shown as an "unavailable" message rather than a bare prefix.
        AboutMd5.Text = If(md5 = "", "MD5 自校验不可用", "MD5 " & md5)

        ' ② 左下角状态栏版本号（尚无新版本信息时）
        If _newVersionInfo Is Nothing Then
            ' Written only while _newVersionInfo is Nothing; otherwise the status text is left as
            ' it is.
            StatusVersion.Text = $"JalraVio v{AppInfo.DisplayVersion}"
        End If

        ' ③ Settings 信息
        Dim s = AppState.Settings
        AboutGuid.Text = s.GUID
        AboutRunCount.Text = s.RunCount.ToString()
        AboutMediaCount.Text = s.MediaProcessedCount.ToString()

        ' 时长累加（语音识别计费 + 字幕对齐计费）
        Dim totalMin = s.MediaMinutesRec + s.MediaMinutesAlign
        ' Recognition and alignment minutes are summed. A total of 60 or more shows hours with one
        ' decimal (90 → 1.5 小时); a smaller total shows minutes with up to one decimal (45.24 →
        ' 45.2 分钟).
        AboutMediaMinutes.Text = If(totalMin >= 60,
            $"{totalMin / 60.0:0.0} 小时",
            $"{totalMin:0.#} 分钟")

        ' 费用预估：@ 6.5 元/小时(识别) + 5 元/小时(对齐)
        Dim costRec = s.MediaMinutesRec / 60.0 * AppInfo.PriceRecPerHour
        Dim costAlign = s.MediaMinutesAlign / 60.0 * AppInfo.PriceAlignPerHour
        Dim totalCost = costRec + costAlign
        AboutMediaCost.Text = $"≈ {totalCost:0.00} 元"
    End Sub

    ' 作者链接点击
    Private Sub OnAuthorClick(sender As Object, e As Avalonia.Input.PointerPressedEventArgs)
        ReportMod(8)  ' Mod8: About 底部，点击作者链接
        OpenUrl("https://author.example/")
    End Sub

    ' "获取火山API" 按钮（内嵌蓝色超链接样式）
    Private Sub OnGetVolcApiClick(sender As Object, e As Avalonia.Input.PointerPressedEventArgs)
        OpenUrl("https://console.volcengine.com/speech")
    End Sub

    ' Avalonia 链接
    Private Sub OnTechStackClick(sender As Object, e As Avalonia.Input.PointerPressedEventArgs)
        OpenUrl("https://www.avaloniaui.net/")
    End Sub

    ' 显隐密码
    Private Sub TogglePwd(txt As TextBox, icoOn As PathIcon, icoOff As PathIcon)
        ' 1. 翻转当前可见状态
        txt.RevealPassword = Not txt.RevealPassword

        ' 2. 直接切换可点击和不可点击按钮的显隐状态 (取反)
        icoOn.IsVisible = txt.RevealPassword          ' 可见时显示睁眼，隐藏时隐藏睁眼
        icoOff.IsVisible = Not txt.RevealPassword     ' 可见时隐藏闭眼，隐藏时显示闭眼
    End Sub

    ' 点击输入框右侧的小眼睛图标
    Private Sub OnToggleTokenEye(sender As Object, e As RoutedEventArgs)
        ' Both eye handlers share TogglePwd and each passes its own text box and icon pair, so the
        ' two fields toggle independently.
        TogglePwd(TxtAccessToken, IcoEyeTokenOn, IcoEyeTokenOff)
    End Sub

    ' (SecretKey)
    Private Sub OnToggleSecretEye(sender As Object, e As RoutedEventArgs)
        TogglePwd(TxtSecretKey, IcoEyeSecretOn, IcoEyeSecretOff)
    End Sub

End Class
