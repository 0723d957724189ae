' Builds in code the visual tree for one subtitle row: a Border holding a five-column grid that
' shows the line number, start and end times, duration, an editable text cell and a character
' count. Each displayed value binds by name to the row's DataContext, so the bound object must
' expose Index, StartText, EndText, DurationText, Text and CharCount. Only Text is bound two-way,
' so edits in the text box flow back to the data object.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Data
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Media.Immutable

Partial Public Class MainWindow
    Inherits Avalonia.Controls.Window

    Partial Private Class SubtitleRowTemplate

        ''' <summary>
        ''' Each call creates a new set of controls, so no two rows share control instances; the
        ''' serviceProvider argument is not used.
        ''' </summary>
        Public Shared Function Build(serviceProvider As IServiceProvider) As Object
            Dim row As New Border()
            row.BorderBrush = New ImmutableSolidColorBrush(&HFFEFEFEFUI)
            ' Only the bottom edge gets a border, so stacked rows show one divider line between
            ' them.
            row.BorderThickness = New Thickness(0, 0, 0, 1)
            row.Padding = New Thickness(10, 6, 10, 6)

            Dim layoutGrid As New Grid()
            row.Child = layoutGrid
            Dim columns As New ColumnDefinitions()
            ' The first and last columns have fixed widths, the two Auto columns size to their
            ' content, and the Star column takes whatever is left. At a 600 px row, minus 20 px of
            ' horizontal padding, the text cell gets 580 − 44 − 52 − the two Auto widths.
            columns.Add(New ColumnDefinition(New GridLength(44, GridUnitType.Pixel)))
            columns.Add(New ColumnDefinition(New GridLength(0, GridUnitType.Auto)))
            columns.Add(New ColumnDefinition(New GridLength(0, GridUnitType.Auto)))
            columns.Add(New ColumnDefinition(New GridLength(1, GridUnitType.Star)))
            columns.Add(New ColumnDefinition(New GridLength(52, GridUnitType.Pixel)))
            layoutGrid.ColumnDefinitions = columns

            ' Line number
            Dim indexText As New TextBlock()
            layoutGrid.Children.Add(indexText)
            Grid.SetColumn(indexText, 0)
            ' The binding names no source, so it resolves against the DataContext that the row's
            ' controls inherit.
            indexText.Bind(TextBlock.TextProperty, New Binding("Index"))
            indexText.Foreground = New ImmutableSolidColorBrush(&HFF8A8A8AUI)
            indexText.FontSize = 12
            indexText.TextAlignment = TextAlignment.Right
            indexText.VerticalAlignment = VerticalAlignment.Center

            ' Start and end times
            Dim timesPanel As New StackPanel()
            layoutGrid.Children.Add(timesPanel)
            Grid.SetColumn(timesPanel, 1)
            timesPanel.VerticalAlignment = VerticalAlignment.Center
            timesPanel.Margin = New Thickness(24, 0, 0, 0)

            Dim startText As New TextBlock()
            timesPanel.Children.Add(startText)
            startText.Bind(TextBlock.TextProperty, New Binding("StartText"))
            startText.FontFamily = New FontFamily("Cascadia Mono, Consolas")
            startText.FontSize = 11
            startText.Foreground = New ImmutableSolidColorBrush(&HFF606060UI)

            Dim endText As New TextBlock()
            timesPanel.Children.Add(endText)
            endText.Bind(TextBlock.TextProperty, New Binding("EndText"))
            endText.FontFamily = New FontFamily("Cascadia Mono, Consolas")
            endText.FontSize = 11
            endText.Foreground = New ImmutableSolidColorBrush(&HFF606060UI)

            ' Duration
            Dim durationText As New TextBlock()
            layoutGrid.Children.Add(durationText)
            Grid.SetColumn(durationText, 2)
            durationText.Bind(TextBlock.TextProperty, New Binding("DurationText"))
            durationText.FontSize = 11
            durationText.Foreground = New ImmutableSolidColorBrush(&HFF8A8A8AUI)
            durationText.VerticalAlignment = VerticalAlignment.Center
            durationText.Margin = New Thickness(24, 0, 0, 0)

            ' Editable subtitle text
            Dim subCell As New Border()
            layoutGrid.Children.Add(subCell)
            Grid.SetColumn(subCell, 3)
            subCell.Classes.Add("subcell")
            ' The −6 top and bottom margins cancel the row's 6 px vertical padding, so the
            ' editable cell fills the full row height.
            subCell.Margin = New Thickness(24, -6, 0, -6)

            Dim subGrid As New Grid()
            subCell.Child = subGrid

            Dim subEdit As New TextBox()
            subGrid.Children.Add(subEdit)
            ' Its look comes from style selectors matching these class names; nothing here sets
            ' it.
            subEdit.Classes.Add("subedit")
            Dim textBinding As New Binding("Text")
            ' TwoWay mode makes typed text write back to the Text property; the other bindings
            ' only read.
            textBinding.Mode = BindingMode.TwoWay
            subEdit.Bind(TextBox.TextProperty, textBinding)
            subEdit.FontSize = 13

            Dim subFocus As New Border()
            ' subFocus is added after subEdit in the same grid cell, so it draws on top of the
            ' text box.
            subGrid.Children.Add(subFocus)
            subFocus.Classes.Add("subfocus")

            ' Character count
            Dim countPanel As New StackPanel()
            layoutGrid.Children.Add(countPanel)
            Grid.SetColumn(countPanel, 4)
            ' A horizontal layout keeps the number and its unit on one line, aligned right within
            ' the 52 px column.
            countPanel.Orientation = Orientation.Horizontal
            countPanel.HorizontalAlignment = HorizontalAlignment.Right
            countPanel.VerticalAlignment = VerticalAlignment.Center

            Dim countText As New TextBlock()
            countPanel.Children.Add(countText)
            countText.Bind(TextBlock.TextProperty, New Binding("CharCount"))
            countText.FontSize = 11
            countText.Foreground = New ImmutableSolidColorBrush(&HFF8A8A8AUI)

            Dim unitText As New TextBlock()
            countPanel.Children.Add(unitText)
            ' This suffix is a fixed literal, not bound, so it is the same on every row.
            unitText.Text = " 字"
            unitText.FontSize = 11
            unitText.Foreground = New ImmutableSolidColorBrush(&HFF8A8A8AUI)

            Return row
        End Function

    End Class

End Class
