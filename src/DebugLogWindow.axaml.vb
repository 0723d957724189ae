' Shows the logger's session lines in a scrollable text block and appends each line as
' Logger.LineWritten fires, queuing every update onto the UI thread and scrolling to the end. The
' window is meant to be shown and hidden repeatedly, with ForceClose as the only path that
' unsubscribes and really closes it.
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Markup.Xaml
Imports Avalonia.Threading

''' <summary>
''' Debug 输出面板——镜像 logs/latest.log 内容。
''' 关闭时隐藏（Hide 保留窗口），订阅 Logger.LineWritten 事件实时刷新。
''' </summary>
Public Class DebugLogWindow
    Inherits Window

    Private _logText As SelectableTextBlock
    Private _logScroll As ScrollViewer
    Private _forceClose As Boolean = False

    Public Sub New()
        AvaloniaXamlLoader.Load(Me)
        _logText = Me.FindControl(Of SelectableTextBlock)("LogText")
        _logScroll = Me.FindControl(Of ScrollViewer)("LogScroll")
        ' Existing session lines are loaded before subscribing, so later lines are appended after
        ' them.
        RefreshAll()
        AddHandler Logger.LineWritten, AddressOf OnLogLine
    End Sub

    Private Sub RefreshAll()
        _logText.Text = String.Join(Environment.NewLine, Logger.SessionLines)
        ' Posting at Background priority lets layout measure the new text first, so the scroll
        ' reaches the real end.
        Dispatcher.UIThread.Post(AddressOf ScrollToEnd, DispatcherPriority.Background)
    End Sub

    Private Sub OnLogLine(line As String)
        ' Post queues the update on the UI thread, so the handler works whichever thread raises
        ' LineWritten.
        Dispatcher.UIThread.Post(Sub()
                                     ' The empty check keeps the first line from starting with a
                                     ' newline.
                                     If String.IsNullOrEmpty(_logText.Text) Then
                                         _logText.Text = line
                                     Else
                                         _logText.Text &= Environment.NewLine & line
                                     End If
                                     ScrollToEnd()
                                 End Sub)
    End Sub

    Private Sub ScrollToEnd()
        _logScroll.ScrollToEnd()
    End Sub

    Private Sub OnClearLog(sender As Object, e As RoutedEventArgs)
        ' Only the display is cleared; Logger.SessionLines is untouched, so new lines append to an
        ' empty box.
        _logText.Text = ""
    End Sub

    Public Sub ForceClose()
        ' The flag must be set before Close so OnClosing lets the close proceed instead of hiding.
        _forceClose = True
        RemoveHandler Logger.LineWritten, AddressOf OnLogLine
        Me.Close()
    End Sub

    ''' <summary>
    ''' Unless ForceClose set the flag or the owner is closing, closing is cancelled and the
    ''' window hidden, so it and its LineWritten handler survive a user close.
    ''' </summary>
    Protected Overrides Sub OnClosing(e As WindowClosingEventArgs)
        If Not _forceClose AndAlso e.CloseReason <> WindowCloseReason.OwnerWindowClosing Then
            e.Cancel = True
            Me.Hide()
        End If
        MyBase.OnClosing(e)
    End Sub

End Class
