' Shows a titled notification window whose only action closes it. The two-argument constructor
' loads the XAML first, then sets the title and the text of the control named MsgText.
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Markup.Xaml

''' <summary>
''' 应用内统一的顶层小窗（小窗只用来做通知，不承载表单）。
''' 永不出现底层的系统报错——所有异常都应该被转成一条用户友好的文字，
''' 由这个窗口展示。靠一个「确定」按钮关闭，不附带任何操作按钮。
''' </summary>
Public Class MessageDialog
    Inherits Window

    ''' <summary>无参构造（供 XAML）</summary>
    Public Sub New()
        AvaloniaXamlLoader.Load(Me)
    End Sub

    ''' <summary>构造时直接给标题和正文</summary>
    Public Sub New(title As String, message As String)
        Me.New()
        Me.Title = title
        Me.FindControl(Of TextBlock)("MsgText").Text = message
    End Sub

    Private Sub OnOk(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub
End Class
