' Picks the startup window after Avalonia loads this application's XAML; a window is set only for
' the classic desktop lifetime.
Imports Avalonia
Imports Avalonia.Controls.ApplicationLifetimes
Imports Avalonia.Markup.Xaml

Public Class App
    Inherits Application

    Public Overrides Sub Initialize()
        AvaloniaXamlLoader.Load(Me)
    End Sub

    Public Overrides Sub OnFrameworkInitializationCompleted()
        If TypeOf ApplicationLifetime Is IClassicDesktopStyleApplicationLifetime Then
            Dim desktop = CType(ApplicationLifetime, IClassicDesktopStyleApplicationLifetime)
            ' CliHandler stores a path here for -preview-test in debug mode, and the preview then
            ' opens with an empty subtitle list instead of the main window.
            If AppState.PreviewTestFile IsNot Nothing Then
                desktop.MainWindow = New MediaPreviewWindow(AppState.PreviewTestFile, New List(Of SubtitleItem)())
            Else
                desktop.MainWindow = New MainWindow()
            End If
        End If

        MyBase.OnFrameworkInitializationCompleted()
    End Sub
End Class
