' Wraps the HTTP calls to a remote captioning service. SubmitCaptionAsync uploads MP3 audio for
' captioning, and SubmitAlignAsync uploads audio plus a script to align. Each returns the task id
' that PollAsync then queries until the result is ready, and PollAsync turns the result into a
' numbered SubtitleItem list. TestConnectionAsync probes whether the endpoint and credentials
' work. Every request shares one HttpClient and is built through BuildQuery and NewRequest. Any
' non-zero business code other than the polling code 2000 goes to ThrowError, which logs it and
' throws a FriendlyException.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json

''' <summary>火山引擎字幕生成 API 调用封装。业务 code 出错时抛 FriendlyException。</summary>
Friend Module VolcEngineClient

    ''' <summary>
    ''' One client is shared by every call in the module, so the 120-second timeout covers each
    ''' upload and each single query, not a whole polling run.
    ''' </summary>
    Private ReadOnly _http As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(120)}

#Region "内部工具"

    ''' <summary>
    ''' Content is Nothing for the GET queries. The header goes through TryAddWithoutValidation, so
    ''' the authorization string is sent exactly as concatenated.
    ''' </summary>
    Private Function NewRequest(method As HttpMethod, url As String, token As String, content As HttpContent) As HttpRequestMessage
        Dim req = New HttpRequestMessage(method, url)
        req.Headers.TryAddWithoutValidation("Authorization", "Bearer; " & token)
        If content IsNot Nothing Then req.Content = content
        Return req
    End Function

    ''' <summary>拼 URL 查询串（值做转义）。</summary>
    Private Function BuildQuery(baseUrl As String, ps As Dictionary(Of String, String)) As String
        ' Keys and values are both escaped and joined in the dictionary's enumeration order. For
        ' example, {appid: "a b", id: "x"} gives base + "?appid=a%20b&id=x", and an empty
        ' dictionary returns the base URL unchanged. A Nothing value makes EscapeDataString throw.
        Dim sb = New StringBuilder(baseUrl)
        Dim first = True
        For Each kv In ps
            sb.Append(If(first, "?"c, "&"c))
            sb.Append(Uri.EscapeDataString(kv.Key)).Append("="c).Append(Uri.EscapeDataString(kv.Value))
            first = False
        Next
        Return sb.ToString()
    End Function

    ''' <summary>从 submit 响应 JSON 中取 id；code 非 0 抛错。</summary>
    Private Function ParseSubmitResponse(body As String) As String
        ' A body that is not JSON, or has no integer "code", throws here. "id" is read only when
        ' code is 0, because ThrowError never returns.
        Using doc = JsonDocument.Parse(body)
            Dim root = doc.RootElement
            Dim code = root.GetProperty("code").GetInt32()
            If code <> 0 Then ThrowError(code, root)
            Return root.GetProperty("id").GetString()
        End Using
    End Function

    ''' <summary>解析 utterances → List(Of SubtitleItem)（ms 整数），序号 1 起编。</summary>
    Private Function ParseUtterances(root As JsonElement) As List(Of SubtitleItem)
        Dim list = New List(Of SubtitleItem)()
        Dim uttEl As JsonElement
        ' A result without "utterances" yields an empty list rather than an error.
        If Not root.TryGetProperty("utterances", uttEl) Then Return list
        Dim idx = 1
        ' Items are numbered 1, 2, 3… in array order, and a null text becomes an empty string.
        ' start_time and end_time are copied unchanged as milliseconds.
        For Each el In uttEl.EnumerateArray()
            list.Add(New SubtitleItem With {
                .Index = idx,
                .Text = If(el.GetProperty("text").GetString(), "").Trim(),
                .StartMs = el.GetProperty("start_time").GetInt64(),
                .EndMs = el.GetProperty("end_time").GetInt64()
            })
            idx += 1
        Next
        Return list
    End Function

    ''' <summary>把火山错误码映射为小白友好提示后抛 FriendlyException。</summary>
    Private Sub ThrowError(code As Integer, root As JsonElement)
        Dim plainMsg As JsonElement
        ' "message" is optional and is only written to the log, never shown to the user.
        Dim msg = If(root.TryGetProperty("message", plainMsg), plainMsg.GetString(), "")
        Dim hint As String
        ' Known codes map to fixed hints, and 1010 and 1011 share one. Any other code keeps its
        ' number in the hint so it can still be told apart.
        Select Case code
            Case 1001 : hint = "请求参数无效或重复请求"
            Case 1002 : hint = "Access Token 无效或没有权限，请检查设置中的 API 配置"
            Case 1003 : hint = "请求过于频繁（QPS 超限），请稍后再试"
            Case 1004 : hint = "API 使用次数已超额"
            Case 1010, 1011 : hint = "音频过长或文件过大"
            Case 1012 : hint = "音频格式无效"
            Case 1013 : hint = "未能从音频中识别出文本（可能是静音）"
            Case Else : hint = $"服务返回错误（code={code}）"
        End Select
        ' The log keeps the raw code and server message, while the exception carries only the
        ' hint.
        Logger.ErrorLog($"API 错误: {hint}", New Exception($"code={code}, message={msg}"))
        Throw New FriendlyException(hint)
    End Sub

#End Region

#Region "字幕生成"
    ''' <summary>提交字幕生成任务，返回顶层 id（字幕生成 id == 任务 id）。</summary>
    Public Async Function SubmitCaptionAsync(cfg As ApiConfig, opts As RecognizeOptions, mp3Bytes As Byte()) As Task(Of String)
        Dim url = BuildQuery(cfg.BaseUrl.TrimEnd("/"c) & "/submit",
            New Dictionary(Of String, String) From {
                {"appid", cfg.AppId},
                {"language", opts.Language},
                {"caption_type", opts.CaptionType},
                {"use_itn", CStr(opts.UseItn)},
                {"use_punc", CStr(opts.UsePunc)},
                {"words_per_line", opts.WordsPerLine.ToString()},
                {"max_lines", opts.MaxLines.ToString()}
            })
        Logger.DebugDetail($"字幕生成 submit: {url}")
        ' The audio is the raw request body and all options travel in the query string.
        Using content As New ByteArrayContent(mp3Bytes)
            content.Headers.ContentType = New MediaTypeHeaderValue("audio/mpeg")
            Using req = NewRequest(HttpMethod.Post, url, cfg.AccessToken, content)
                Using resp = Await _http.SendAsync(req)
                    Dim body = Await resp.Content.ReadAsStringAsync()
                    Logger.DebugDetail($"submit 响应: {body}")
                    Return ParseSubmitResponse(body)
                End Using
            End Using
        End Using
    End Function
#End Region

#Region "文稿打轴"
    ''' <summary>提交文稿打轴任务（multipart），返回顶层 id（文稿打轴 id == 任务 id）。</summary>
    Public Async Function SubmitAlignAsync(cfg As ApiConfig, opts As RecognizeOptions, mp3Bytes As Byte(),
                                           audioFileName As String, docText As String) As Task(Of String)
        ' The alignment endpoint gets only appid, caption_type and sta_punc_mode. Language, ITN,
        ' punctuation and line-layout options are not sent.
        Dim url = BuildQuery(cfg.BaseUrl.TrimEnd("/"c) & "/ata/submit",
            New Dictionary(Of String, String) From {
                {"appid", cfg.AppId},
                {"caption_type", opts.CaptionType},
                {"sta_punc_mode", opts.StaPuncMode}
            })
        Logger.DebugDetail($"文稿打轴 submit: {url}")
        ' The script goes in the UTF-8 "audio-text" field and the audio goes in the "data" file
        ' part under audioFileName. Disposing the form also disposes both parts.
        Using form As New MultipartFormDataContent()
            form.Add(New StringContent(docText, Encoding.UTF8), "audio-text")
            Dim audioPart = New ByteArrayContent(mp3Bytes)
            audioPart.Headers.ContentType = New MediaTypeHeaderValue("audio/mpeg")
            form.Add(audioPart, "data", audioFileName)
            Using req = NewRequest(HttpMethod.Post, url, cfg.AccessToken, form)
                Using resp = Await _http.SendAsync(req)
                    Dim body = Await resp.Content.ReadAsStringAsync()
                    Logger.DebugDetail($"submit 响应: {body}")
                    Return ParseSubmitResponse(body)
                End Using
            End Using
        End Using
    End Function
#End Region

#Region "轮询查结果"
    ''' <summary>轮询 query 直到完成。code=2000 继续轮询，0 取结果，其它抛错。</summary>
    Public Async Function PollAsync(cfg As ApiConfig, taskId As String, isAta As Boolean,
                                    progress As Action(Of String)) As Task(Of List(Of SubtitleItem))
        ' isAta must match the submit call that produced taskId, because it alone chooses between
        ' /ata/query and /query.
        Dim basePath = cfg.BaseUrl.TrimEnd("/"c) & If(isAta, "/ata", "")
        Dim url = BuildQuery(basePath & "/query",
            New Dictionary(Of String, String) From {{"appid", cfg.AppId}, {"id", taskId}, {"blocking", "0"}})

        ' The first query runs at once, and each later one waits 2 seconds after a progress
        ' message. For example, the third query is sent after two waits with the text "第 3 次".
        ' progress must not be Nothing once a second query happens.
        Dim i = 0
        ' The loop ends only by returning utterances or by an exception, such as from ThrowError,
        ' JSON parsing or the HTTP timeout.
        Do
            i += 1
            If i > 1 Then
                progress($"处理中（第 {i} 次查询）…")
                Await Task.Delay(2000)
            End If
            Using req = NewRequest(HttpMethod.Get, url, cfg.AccessToken, Nothing)
                Using resp = Await _http.SendAsync(req)
                    Dim body = Await resp.Content.ReadAsStringAsync()
                    Logger.DebugDetail($"query 响应: {body}")
                    Using doc = JsonDocument.Parse(body)
                        Dim root = doc.RootElement
                        Dim code = root.GetProperty("code").GetInt32()
                        ' Continue Do leaves the Using blocks, so the document and response are
                        ' disposed before the next wait.
                        If code = 2000 Then Continue Do
                        If code = 0 Then Return ParseUtterances(root)
                        ThrowError(code, root)
                    End Using
                End Using
            End Using
        Loop
    End Function
#End Region

#Region "测试连接"
    ''' <summary>测试连通性：对 /query 查询一个不存在的任务（id=jalravio_ping）。code=1002 视为 Token 无效或无权限，其它 code 视为连通且鉴权通过。</summary>
    Public Async Function TestConnectionAsync(cfg As ApiConfig) As Task(Of String)
        ' The probe always uses the plain /query path, whichever endpoint later jobs use.
        Dim url = BuildQuery(cfg.BaseUrl.TrimEnd("/"c) & "/query",
            New Dictionary(Of String, String) From {{"appid", cfg.AppId}, {"id", "jalravio_ping"}, {"blocking", "0"}})
        Using req = NewRequest(HttpMethod.Get, url, cfg.AccessToken, Nothing)
            Using resp = Await _http.SendAsync(req)
                Dim body = Await resp.Content.ReadAsStringAsync()
                Logger.DebugDetail($"测试连接响应: {body}")
                ' doc is declared outside the Try so the Using block below can own it after a
                ' successful parse.
                Dim doc As JsonDocument = Nothing
                Try
                    doc = JsonDocument.Parse(body)
                Catch
                    ' 非 JSON 响应：按 HTTP 状态码判断是否算"连通"
                    If resp.IsSuccessStatusCode Then Return "连接成功（服务已响应，鉴权通过）"
                    Return $"连接失败：HTTP {CInt(resp.StatusCode)}"
                End Try
                Using doc
                    Dim el As JsonElement
                    ' Only code 1002 counts as failure. A JSON body with another code is reported as
                    ' success; one with no code is judged by the HTTP status code.
                    If doc.RootElement.TryGetProperty("code", el) Then
                        Dim code = el.GetInt32()
                        If code = 1002 Then Return "连接失败：Access Token 无效或无权限（code=1002）"
                        ' 其它业务 code 说明请求到达服务端且鉴权通过
                        Return $"连接成功（code={code}，鉴权通过）"
                    End If
                    ' With no "code" in the JSON, the HTTP status alone decides the outcome.
                    If Not resp.IsSuccessStatusCode Then Return $"连接失败：HTTP {CInt(resp.StatusCode)}"
                    Return "连接成功（服务已响应，鉴权通过）"
                End Using
            End Using
        End Using
    End Function
#End Region

End Module
