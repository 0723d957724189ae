' Builds the control tree for one subtitle list row: a bottom-bordered Border holding a
' five-column Grid with index, start/end times, duration, an editable subtitle cell and a
' character count. Every bound value is read by property name from the DataContext the row
' inherits, so the bound item needs Index, StartText, EndText, DurationText, Text and CharCount.
' Each call constructs a new, independent tree.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Data
Imports Avalonia.Layout
Imports Avalonia.Media

Partial Public Class MainWindow
    Inherits Window

    Private Shared Function BuildSubtitleRow() As Control
        Dim rowBorder As New Border()
        rowBorder.BorderBrush = New SolidColorBrush(Color.FromUInt32(&HFFEFEFEFUI))
        ' Only the bottom edge is drawn, so stacked rows show a single divider line between them.
        rowBorder.BorderThickness = New Thickness(0, 0, 0, 1)
        rowBorder.Padding = New Thickness(10, 6, 10, 6)

        Dim rowGrid As New Grid()
        ' Index takes a fixed 44 px and the count a fixed 52 px, times and duration size to
        ' content, and the star column hands all remaining width to the subtitle editor.
        rowGrid.ColumnDefinitions = New ColumnDefinitions("44,Auto,Auto,*,52")
        rowBorder.Child = rowGrid

        Dim indexText As New TextBlock()
        Grid.SetColumn(indexText, 0)
        ' The bindings name no Source, so they resolve against the row's inherited DataContext.
        indexText.Bind(TextBlock.TextProperty, New Binding("Index"))
        indexText.Foreground = New SolidColorBrush(Color.FromUInt32(&HFF8A8A8AUI))
        indexText.FontSize = 12
        indexText.TextAlignment = TextAlignment.Right
        indexText.VerticalAlignment = VerticalAlignment.Center
        rowGrid.Children.Add(indexText)

        Dim timePanel As New StackPanel()
        Grid.SetColumn(timePanel, 1)
        timePanel.VerticalAlignment = VerticalAlignment.Center
        timePanel.Margin = New Thickness(24, 0, 0, 0)
        rowGrid.Children.Add(timePanel)

        Dim startText As New TextBlock()
        startText.Bind(TextBlock.TextProperty, New Binding("StartText"))
        startText.FontFamily = New FontFamily("Cascadia Mono, Consolas")
        startText.FontSize = 11
        startText.Foreground = New SolidColorBrush(Color.FromUInt32(&HFF606060UI))
        timePanel.Children.Add(startText)

        Dim endText As New TextBlock()
        endText.Bind(TextBlock.TextProperty, New Binding("EndText"))
        endText.FontFamily = New FontFamily("Cascadia Mono, Consolas")
        endText.FontSize = 11
        endText.Foreground = New SolidColorBrush(Color.FromUInt32(&HFF606060UI))
        timePanel.Children.Add(endText)

        Dim durationText As New TextBlock()
        Grid.SetColumn(durationText, 2)
        durationText.Bind(TextBlock.TextProperty, New Binding("DurationText"))
        durationText.FontSize = 11
        durationText.Foreground = New SolidColorBrush(Color.FromUInt32(&HFF8A8A8AUI))
        durationText.VerticalAlignment = VerticalAlignment.Center
        durationText.Margin = New Thickness(24, 0, 0, 0)
        rowGrid.Children.Add(durationText)

        Dim subCell As New Border()
        Grid.SetColumn(subCell, 3)
        subCell.Classes.Add("subcell")
        ' The -6 top and bottom margins cancel the row Border's 6 px vertical padding, letting the
        ' subtitle cell fill the row's full height.
        subCell.Margin = New Thickness(24, -6, 0, -6)
        rowGrid.Children.Add(subCell)

        Dim cellGrid As New Grid()
        subCell.Child = cellGrid

        Dim subEdit As New TextBox()
        subEdit.Classes.Add("subedit")
        ' Only this binding is TwoWay, so typing writes back to the item's Text; every other
        ' binding only displays.
        subEdit.Bind(TextBox.TextProperty, New Binding("Text") With {.Mode = BindingMode.TwoWay})
        subEdit.FontSize = 13
        cellGrid.Children.Add(subEdit)

        ' Added after the TextBox in the same single-cell Grid, so it is layered over the editor;
        ' its look comes from styles matching the "subfocus" class.
        Dim subFocus As New Border()
        subFocus.Classes.Add("subfocus")
        cellGrid.Children.Add(subFocus)

        Dim countPanel As New StackPanel()
        Grid.SetColumn(countPanel, 4)
        countPanel.Orientation = Orientation.Horizontal
        countPanel.HorizontalAlignment = HorizontalAlignment.Right
        countPanel.VerticalAlignment = VerticalAlignment.Center
        rowGrid.Children.Add(countPanel)

        Dim countText As New TextBlock()
        countText.Bind(TextBlock.TextProperty, New Binding("CharCount"))
        countText.FontSize = 11
        countText.Foreground = New SolidColorBrush(Color.FromUInt32(&HFF8A8A8AUI))
        countPanel.Children.Add(countText)

        Dim unitText As New TextBlock()
        ' A fixed unbound suffix shown right after the bound count.
        unitText.Text = " 字"
        unitText.FontSize = 11
        unitText.Foreground = New SolidColorBrush(Color.FromUInt32(&HFF8A8A8AUI))
        countPanel.Children.Add(unitText)

        Return rowBorder
    End Function
End Class
