' Opens a .docx read-only and joins the trimmed, non-empty text of body paragraphs with newlines.
' Every failure reaches the caller as FriendlyException: ones raised inside are rethrown
' unchanged, others are logged and replaced by a generic message, and a document with no text is
' rejected too.
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' 从 Word 文档（.docx）提取纯文本。
''' </summary>
Friend Module DocxTextService
    ''' <summary>把 docx 正文按段落拼成纯文本（换行分隔），失败抛出用户友好的 <see cref="FriendlyException"/>。</summary>
    Public Function ExtractPlainText(path As String) As String
        Dim lines As New List(Of String)
        Try
            Using doc = WordprocessingDocument.Open(path, False)
                Dim body = doc.MainDocumentPart?.Document?.Body
                If body Is Nothing Then Throw New FriendlyException("该 Word 文档没有正文内容")
                ' Elements(Of Paragraph) returns only direct children of the body, so paragraphs
                ' nested in tables are skipped.
                For Each p As Paragraph In body.Elements(Of Paragraph)()
                    Dim t = If(p.InnerText, "").Trim()
                    If t <> "" Then lines.Add(t)
                Next
            End Using
        Catch ex As FriendlyException
            ' Rethrowing keeps the specific "no body" message instead of the generic one below.
            Throw
        Catch ex As Exception
            ErrorLog("Word 文档解析失败", ex)
            Throw New FriendlyException("无法解析该 Word 文档，请确认是有效的 .docx 文件")
        End Try

        If lines.Count = 0 Then Throw New FriendlyException("未能从 Word 文档中提取到正文文本")
        DebugDetail($"Word 解析完成: {lines.Count} 个正文段落")
        Return String.Join(Environment.NewLine, lines)
    End Function
End Module
