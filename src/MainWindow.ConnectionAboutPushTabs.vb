' Handles the API connection test, copying the executable's MD5 to the clipboard, filling the
' announcement links, and building the tab button template. OnTestConn saves the UI settings
' before reading them, so the test uses what is currently entered. It disables its button while
' the call is awaited. UpdatePushText stores each link's URL in a field and shows only links that
' have text. BuildTabTemplate registers a hidden underline under a fixed name so it can be found
' later.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Presenters
Imports Avalonia.Controls.Primitives
Imports Avalonia.Data
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Media.Immutable

Partial Public Class MainWindow
    Inherits Window

#Region "事件处理 - API 测试"
    ''' <summary>
    ''' 测试 API 连接按钮
    ''' </summary>
    Private Async Sub OnTestConn(sender As Object, e As Avalonia.Interactivity.RoutedEventArgs)
        SaveSettingsFromUi()
        Dim cfg = AppState.Settings.Api
        ' An empty AppId or token stops here, before any network call or button change.
        If cfg.AppId = "" OrElse cfg.AccessToken = "" Then
            ShowTestResult("请先填写 AppID 与 Access Token", False)
            Return
        End If

        TestInfoText.IsVisible = False
        ' The sender is cast directly, so this handler only works when wired to a Button.
        Dim btn = DirectCast(sender, Avalonia.Controls.Button)
        btn.IsEnabled = False
        btn.Content = "测试中…"
        SetStatus("正在测试 API 连接…")

        Try
            Dim result As String = Await VolcEngineClient.TestConnectionAsync(cfg)
            ' Success is judged only by the returned text's prefix. Any other text is shown as a
            ' failure but is still logged and set as the status.
            Dim isSuccess As Boolean = result.StartsWith("连接成功")
            ShowTestResult(result, isSuccess)
            Logger.Info("API 连接测试: " & result)
            SetStatus(result)
        Catch ex As Exception
            Logger.ErrorLog("API 连接测试失败", ex)
            ShowTestResult("连接失败：无法访问服务，请检查网络", False)
            SetStatus("API 连接测试失败")
        Finally
            ' The button is re-enabled and relabelled whether the test succeeded, failed or threw.
            btn.IsEnabled = True
            btn.Content = "测试连接"
        End Try
    End Sub
#End Region

#Region "关于/更新 Page 事件处理"
    ''' <summary>
    ''' main.exe MD5 点击复制
    ''' </summary>
    Private Async Sub OnAboutMd5Click(sender As Object, e As Avalonia.Input.PointerPressedEventArgs)
        Dim md5 = AppInfo.SelfMd5
        ' An empty MD5 copies nothing and leaves the status unchanged.
        If md5 <> "" Then
            Try
                Dim clipboard = TopLevel.GetTopLevel(Me)?.Clipboard
                ' With no top level or no clipboard, the copy is skipped silently.
                If clipboard IsNot Nothing Then
                    Await clipboard.SetTextAsync(md5)
                    StatusText.Text = "MD5 已复制到剪贴板"
                End If
            Catch ex As Exception
                Logger.ErrorLog("复制 MD5 失败", ex)
            End Try
        End If
    End Sub
#End Region

#Region "公告栏"

    ''' <summary>
    ''' 更新公告栏
    ''' </summary>
    Private Sub UpdatePushText(data As GalsarenServerService.ServerData)
        _pushUrl1 = data.PushText1_Url
        _pushUrl2 = data.PushText2_Url

        PushLink1.Text = data.PushText1
        ' Each link shows only when its text is non-empty; its URL is stored either way.
        PushLink1.IsVisible = data.PushText1 <> ""

        PushLink2.Text = data.PushText2
        PushLink2.IsVisible = data.PushText2 <> ""

        ' The label hides only when both links are empty.
        PushLabel.IsVisible = PushLink1.IsVisible OrElse PushLink2.IsVisible
    End Sub
#End Region

#Region "标签模板"
    ''' <summary>
    ''' 标签按钮模板：背景与内边距取自控件，底部下划线，内容居中
    ''' </summary>
    Private Shared Function BuildTabTemplate(scope As INameScope) As Control
        Dim root As New Border()
        root.Bind(Border.BackgroundProperty, New TemplateBinding(TemplatedControl.BackgroundProperty), BindingPriority.Template)
        root.Bind(Decorator.PaddingProperty, New TemplateBinding(TemplatedControl.PaddingProperty), BindingPriority.Template)

        Dim grid As New Grid()
        root.Child = grid

        Dim underline As New Border()
        grid.Children.Add(underline)
        underline.Name = "TabUnderline"
        ' Registering the underline lets it be looked up by the name TabUnderline.
        scope.Register("TabUnderline", underline)
        underline.SetValue(Visual.IsVisibleProperty, False, BindingPriority.Template)
        underline.SetValue(Layoutable.HeightProperty, 2.5, BindingPriority.Template)
        underline.SetValue(Of IBrush)(Border.BackgroundProperty, New ImmutableSolidColorBrush(&HFF0067C0UI), BindingPriority.Template)
        underline.SetValue(Layoutable.HorizontalAlignmentProperty, HorizontalAlignment.Stretch, BindingPriority.Template)
        underline.SetValue(Layoutable.VerticalAlignmentProperty, VerticalAlignment.Bottom, BindingPriority.Template)

        Dim presenter As New ContentPresenter()
        ' Added after the underline, the presenter draws above it in the same grid cell.
        grid.Children.Add(presenter)
        presenter.Bind(ContentPresenter.ContentProperty, New TemplateBinding(ContentControl.ContentProperty), BindingPriority.Template)
        presenter.SetValue(Layoutable.HorizontalAlignmentProperty, HorizontalAlignment.Center, BindingPriority.Template)
        presenter.SetValue(Layoutable.VerticalAlignmentProperty, VerticalAlignment.Center, BindingPriority.Template)

        Return root
    End Function
#End Region
End Class
