Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Markup.Xaml
Imports Avalonia.Threading
Imports LibVLCSharp.Avalonia
Imports LibVLCSharp.Shared

''' <summary>
''' 媒体预览：播放媒体，视频下方显示当前时间所在的字幕，可用 <see cref="InputDialog"/> 编辑该条字幕。
''' </summary>
Public Class MediaPreviewWindow
    Inherits Window

    Private ReadOnly _mediaPath As String
    Private ReadOnly _items As IList(Of SubtitleItem)
    Private ReadOnly _player As MediaPlayer
    Private ReadOnly _timer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(200)}
    Private ReadOnly _subtitleText As TextBlock
    Private ReadOnly _timeText As TextBlock
    ' The subtitle shown under the video, or Nothing between cues.
    Private _current As SubtitleItem

    Public Sub New(mediaPath As String, items As IList(Of SubtitleItem))
        AvaloniaXamlLoader.Load(Me)
        _mediaPath = mediaPath
        _items = items
        _subtitleText = Me.FindControl(Of TextBlock)("SubtitleText")
        _timeText = Me.FindControl(Of TextBlock)("TimeText")
        Title = "媒体预览 · " & IO.Path.GetFileName(mediaPath)
        ' The player shares MediaService's LibVLC singleton.
        _player = New MediaPlayer(MediaService.GetVlc())
        AddHandler _timer.Tick, Sub() ShowPosition(_player.Time)
        ShowPosition(0)
    End Sub

    Protected Overrides Sub OnOpened(e As EventArgs)
        MyBase.OnOpened(e)
        Dispatcher.UIThread.Post(AddressOf StartPlayback, DispatcherPriority.Background)
    End Sub

    Private Sub StartPlayback()
        ' Playback starts once the VideoView's native window exists, so the video lands in it.
        Me.FindControl(Of VideoView)("Video").MediaPlayer = _player
        Using m As New Media(MediaService.GetVlc(), _mediaPath, FromType.FromPath)
            _player.Play(m)
        End Using
        _timer.Start()
    End Sub

    Private Sub ShowPosition(timeMs As Long)
        ' Time is -1 while nothing plays.
        timeMs = Math.Max(timeMs, 0)
        _current = _items.FirstOrDefault(Function(s) s.StartMs <= timeMs AndAlso timeMs <= s.EndMs)
        _subtitleText.Text = If(_current?.Text, "")
        _timeText.Text = SrtHelper.MsToDisplay(timeMs)
    End Sub

    Private Sub OnPlayPause(sender As Object, e As RoutedEventArgs)
        ' IsPlaying changes on libvlc's thread, so the label follows the state before the toggle.
        Dim wasPlaying = _player.IsPlaying
        If wasPlaying Then _player.Pause() Else _player.Play()
        DirectCast(sender, Button).Content = If(wasPlaying, "播放", "暂停")
    End Sub

    Private Async Sub OnEditSubtitle(sender As Object, e As RoutedEventArgs)
        Dim item = _current
        If item Is Nothing Then Return
        Dim dlg As New InputDialog("编辑字幕", item.Text)
        Await dlg.ShowDialog(Me)
        ' The item is shared with the main window's list, which shows the new text at once.
        If dlg.Confirmed Then item.Text = dlg.ResultText
        _subtitleText.Text = If(_current?.Text, "")
    End Sub

    Protected Overrides Sub OnClosing(e As WindowClosingEventArgs)
        _timer.Stop()
        ' The player stops and leaves the VideoView while its native window still exists.
        _player.Stop()
        Me.FindControl(Of VideoView)("Video").MediaPlayer = Nothing
        MyBase.OnClosing(e)
    End Sub

    Protected Overrides Sub OnClosed(e As EventArgs)
        _player.Dispose()
        MyBase.OnClosed(e)
    End Sub

End Class
