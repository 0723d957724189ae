' Prompts for one line of text: callers build it with a title and initial text, show it, then read
' Confirmed and ResultText after it closes. Enter or confirm copies the text and sets Confirmed;
' cancel leaves ResultText unchanged.
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Markup.Xaml

''' <summary>
''' 通用输入弹窗。弹出单行输入框，让用户编辑后点「确定」。
''' </summary>
Public Class InputDialog
    Inherits Window

    ' 结果属性（非 AvaloniaProperty）
    Public Property ResultText As String = ""
    Public Property Confirmed As Boolean = False

    Private _input As TextBox

    Public Sub New(title As String, initial As String)
        ' The parameterless constructor loads the XAML first, so FindControl can locate InputText.
        Me.New()
        Me.Title = title
        _input = Me.FindControl(Of TextBox)("InputText")
        _input.Text = initial
        AddHandler _input.KeyDown, Sub(s, e)
                                        ' Enter reuses OnConfirm, passing Nothing for arguments it
                                        ' never reads.
                                        If e.Key = Avalonia.Input.Key.Enter Then OnConfirm(Nothing, Nothing)
                                    End Sub
    End Sub

    Public Sub New()
        AvaloniaXamlLoader.Load(Me)
    End Sub

    Protected Overrides Sub OnLoaded(e As RoutedEventArgs)
        MyBase.OnLoaded(e)
        _input.Focus()
        ' Selecting all means typing replaces the initial text at once.
        _input.SelectAll()
    End Sub

    Private Sub OnConfirm(sender As Object, e As RoutedEventArgs)
        ' A null Text becomes an empty string, so a confirmed ResultText is never Nothing.
        ResultText = If(_input.Text, "")
        Confirmed = True
        Close()
    End Sub

    Private Sub OnCancel(sender As Object, e As RoutedEventArgs)
        Confirmed = False
        Close()
    End Sub

End Class
