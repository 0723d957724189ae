' Converts Markdown to plain text in two stages: whole-text regexes first delete fenced code
' blocks, HTML comments and tags, then each line is handled on its own. Rules and table separator
' rows are dropped, table rows become their cells joined by spaces, and heading, quote and list
' markers are stripped before StripInline removes inline markup. Lines left blank are discarded,
' and the rest are joined with the platform newline.
Imports System.Text.RegularExpressions

''' <summary>
''' 把 Markdown 转纯文本，供 TTS 朗读。
''' </summary>
Module MarkdownStripper

    Public Function StripToPlainText(md As String) As String
        If String.IsNullOrWhiteSpace(md) Then Return ""

        Dim s As String = md
        ' An unclosed fence matches up to \z, so everything after it is dropped.
        s = Regex.Replace(s, "```[\s\S]*?(```|\z)", "")
        s = Regex.Replace(s, "<!--[\s\S]*?-->", "")
        s = Regex.Replace(s, "</?[A-Za-z][^>]*>", "")
        Dim lines As New List(Of String)
        ' Turning CRLF and lone CR into LF first means one split handles every line-ending style.
        For Each raw As String In s.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(New String() {vbLf}, StringSplitOptions.None)
            Dim l As String = raw
            Dim trimmed As String = l.Trim()
            If Regex.IsMatch(trimmed, "^([-*_]\s*){3,}$") Then Continue For
            If trimmed.Contains("|"c) AndAlso trimmed.Contains("-"c) AndAlso
                    Regex.IsMatch(trimmed, "^\|?[\s:\-|]+\|?$") Then Continue For
            If trimmed.Contains("|"c) AndAlso Regex.IsMatch(trimmed, "^\|.*\|?$") Then
                Dim cells As New List(Of String)
                ' A row like "| a | **b** |" becomes "a b", and empty cells are omitted.
                For Each cell In trimmed.Trim("|"c).Split("|"c)
                    Dim cleaned As String = StripInline(cell.Trim())
                    If cleaned <> "" Then cells.Add(cleaned)
                Next
                Dim joined As String = String.Join(" ", cells).Trim()
                If joined <> "" Then lines.Add(joined)
                Continue For
            End If
            l = Regex.Replace(l, "^\s{0,3}#{1,6}\s+", "")
            l = Regex.Replace(l, "^\s{0,3}>\s?", "")
            l = Regex.Replace(l, "^\s*[-*+]\s+", "")
            l = Regex.Replace(l, "^\s*\d+[.)]\s+", "")
            l = StripInline(l).Trim()
            If l <> "" Then lines.Add(l)
        Next

        Return String.Join(Environment.NewLine, lines)
    End Function

    Private Function StripInline(s As String) As String
        s = Regex.Replace(s, "!\[[^\]]*\]\([^)]*\)", "")
        s = Regex.Replace(s, "\[([^\]]*)\]\([^)]*\)", "$1")
        s = Regex.Replace(s, "\[([^\]]*)\]\[[^\]]*\]", "$1")
        s = Regex.Replace(s, "<[^>]+>", "")
        ' Double markers go first so the single-asterisk pass below never sees "**" pairs.
        s = s.Replace("**", "").Replace("__", "").Replace("~~", "").Replace("`", "")
        s = Regex.Replace(s, "\*([^*]+)\*", "$1")
        ' The lookarounds keep underscores inside words such as my_var_name.
        s = Regex.Replace(s, "(?<![A-Za-z0-9])_([^_]+)_(?![A-Za-z0-9])", "$1")
        Return s
    End Function

End Module
