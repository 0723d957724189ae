' Shows the newest version and its notes, then either just closes or opens the download page and
' closes.
Imports Avalonia.Controls
Imports Avalonia.Markup.Xaml

Public Class UpdateDialog
    Inherits Window
    ' 点击立即更新直接跳转到分发平台的下载页

    Private Const DownloadUrl As String = "https://downloads.example/"

    Public Sub New()
        AvaloniaXamlLoader.Load(Me)
    End Sub

    ''' <param name="latestVer">最新版本号，不含 v 前缀</param>
    ''' <param name="message">更新说明文本</param>
    Public Sub New(latestVer As String, message As String)
        ' Chaining first loads the markup, so the named text blocks can be found below.
        Me.New()
        Me.FindControl(Of TextBlock)("VerText").Text = "v" & latestVer
        ' Null, empty or whitespace-only notes show a placeholder instead.
        Me.FindControl(Of TextBlock)("MsgText").Text = If(String.IsNullOrWhiteSpace(message), "暂无更新说明。", message)
    End Sub

    ' ── 事件处理 ──────────────────────────────────

    Private Sub OnLater(sender As Object, e As Avalonia.Interactivity.RoutedEventArgs)
        Close()
    End Sub

    Private Sub OnUpdate(sender As Object, e As Avalonia.Interactivity.RoutedEventArgs)
        Try
            ' Shell execute lets the system open the address in its default handler.
            Process.Start(New ProcessStartInfo(DownloadUrl) With {
                .UseShellExecute = True
            })
        Catch
            ' 打开失败时直接关闭，不阻塞用户
        End Try
        ' Runs even when launching failed, because the empty Catch swallows the error.
        Close()
    End Sub

End Class
