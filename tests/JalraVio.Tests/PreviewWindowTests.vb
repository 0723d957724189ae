Imports Avalonia.Controls
Imports Avalonia.Headless.XUnit
Imports Avalonia.Interactivity
Imports Avalonia.Threading
Imports Xunit

''' <summary>
''' Drives the media preview window headlessly: at the start it must show the first subtitle, and
''' confirming the edit dialog must rewrite that item in the caller's list and on screen while
''' leaving the other item untouched.
''' </summary>
Public Class PreviewWindowTests

    <AvaloniaFact>
    Public Sub PreviewShowsCurrentSubtitleAndEditsIt()
        TestEnv.Fresh()
        Dim items As New List(Of SubtitleItem) From {
            New SubtitleItem With {.Index = 1, .StartMs = 0, .EndMs = 60000, .Text = "第一句"},
            New SubtitleItem With {.Index = 2, .StartMs = 60000, .EndMs = 90000, .Text = "第二句"}}
        Dim win As New MediaPreviewWindow(TestEnv.WriteWav(2), items)
        win.Show()
        Assert.Equal("第一句", win.FindControl(Of TextBlock)("SubtitleText").Text)

        win.FindControl(Of Button)("BtnEditSubtitle").RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
        ' Running the queued UI jobs lets the click open its dialog, so OwnedWindows holds exactly
        ' one window when it is checked.
        Dispatcher.UIThread.RunJobs()
        Dim dlg = Assert.IsType(Of InputDialog)(Assert.Single(win.OwnedWindows))
        dlg.FindControl(Of TextBox)("InputText").Text = "改过的"
        dlg.FindControl(Of Button)("BtnConfirm").RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
        Dispatcher.UIThread.RunJobs()

        Assert.Equal("改过的", items(0).Text)
        Assert.Equal("第二句", items(1).Text)
        Assert.Equal("改过的", win.FindControl(Of TextBlock)("SubtitleText").Text)
        win.Close()
    End Sub

End Class
