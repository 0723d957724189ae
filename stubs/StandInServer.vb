' STAND-IN, for local runs and tests only: one loopback HTTP server that plays the two outside
' servers JalraVio talks to and that can't be had here.
' - The cloud caption service, under /api/v1/vc (point the BaseUrl setting at it): submit,
'   ata/submit, query and ata/query. The audio's length comes from the MP3 bytes (always 32 kbps).
'   Alignment spreads the script's lines over that length in proportion to their length. Plain
'   recognition is a plain stand-in: no speech recognition is done, it answers numbered
'   placeholder cues of a few seconds each over the audio's length.
' - The usage, notice and update server, at any other path (point JALRAVIO_SERVER_URL at it): it
'   prints the posted JSON and answers the start report (mod 0) with {"config": …}, the JSON file
'   named on the command line; other reports get {}.
' Usage: dotnet run --project stubs -- <port> <access token> <config.json>
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.Json
Imports Microsoft.AspNetCore.WebUtilities
Imports Microsoft.Net.Http.Headers

Public Module StandInServer

    Private Const CaptionPath As String = "/api/v1/vc/"
    Private Const CueMs As Long = 3000

    Private Class CaptionTask
        Public Utterances As Object()
        Public Queried As Boolean
    End Class

    Private ReadOnly _tasks As New ConcurrentDictionary(Of String, CaptionTask)

    Public Sub Main(args As String())
        If args.Length < 3 Then
            Console.WriteLine("usage: <port> <access token> <config.json>")
            Environment.Exit(1)
        End If
        Start(CInt(args(0)), args(1), args(2))
        Console.WriteLine($"stand-in listening on http://127.0.0.1:{args(0)}/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>Starts serving on 127.0.0.1:port; Stop the returned listener to end.</summary>
    Public Function Start(port As Integer, token As String, configPath As String) As HttpListener
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Task.Run(Async Function()
                     While listener.IsListening
                         Dim ctx As HttpListenerContext
                         Try
                             ctx = Await listener.GetContextAsync()
                         Catch
                             Exit While
                         End Try
                         Try
                             Await ServeAsync(ctx, token, configPath)
                         Catch ex As Exception
                             Console.WriteLine("stand-in error: " & ex.Message)
                             ctx.Response.StatusCode = 500
                             ctx.Response.Close()
                         End Try
                     End While
                 End Function)
        Return listener
    End Function

    Private Async Function ServeAsync(ctx As HttpListenerContext, token As String, configPath As String) As Task
        Dim req = ctx.Request
        Dim path = req.Url.AbsolutePath
        Console.WriteLine($"{req.HttpMethod} {req.Url.PathAndQuery}")
        If Not path.StartsWith(CaptionPath) Then
            Dim report As String
            Using reader As New StreamReader(req.InputStream, Encoding.UTF8)
                report = Await reader.ReadToEndAsync()
            End Using
            Console.WriteLine("  " & report)
            ' The config answers the start report (mod 0) alone; the program reports other events
            ' (mod 7: a notice was shown) after it, and a config there would start it over.
            Dim isStart = JsonDocument.Parse(report).RootElement.GetProperty("mod").GetInt32() = 0
            Dim config = If(isStart AndAlso File.Exists(configPath), File.ReadAllText(configPath), Nothing)
            Await ReplyAsync(ctx, If(config Is Nothing, "{}", "{""config"": " & config & "}"))
            Return
        End If

        If req.Headers("Authorization") <> "Bearer; " & token Then
            Await ReplyAsync(ctx, JsonSerializer.Serialize(New With {.code = 1002, .message = "invalid access token"}))
            Return
        End If
        Select Case path.Substring(CaptionPath.Length)
            Case "submit"
                Dim audio As New MemoryStream()
                Await req.InputStream.CopyToAsync(audio)
                Await SubmitAsync(ctx, PlaceholderCues(LengthMs(audio.Length)))
            Case "ata/submit"
                Dim text = "", audioLength As Long = 0
                Dim boundary = HeaderUtilities.RemoveQuotes(MediaTypeHeaderValue.Parse(req.ContentType).Boundary).Value
                Dim reader As New MultipartReader(boundary, req.InputStream)
                Dim section = Await reader.ReadNextSectionAsync()
                While section IsNot Nothing
                    Dim part As New MemoryStream()
                    Await section.Body.CopyToAsync(part)
                    Select Case ContentDispositionHeaderValue.Parse(section.ContentDisposition).Name.Value.Trim(""""c)
                        Case "audio-text" : text = Encoding.UTF8.GetString(part.ToArray())
                        Case "data" : audioLength = part.Length
                    End Select
                    section = Await reader.ReadNextSectionAsync()
                End While
                Await SubmitAsync(ctx, SpreadLines(text, LengthMs(audioLength)))
            Case "query", "ata/query"
                Dim task As CaptionTask = Nothing
                If Not _tasks.TryGetValue(If(req.QueryString("id"), ""), task) Then
                    Await ReplyAsync(ctx, JsonSerializer.Serialize(New With {.code = 1001, .message = "unknown id"}))
                ElseIf Not task.Queried Then
                    task.Queried = True
                    Await ReplyAsync(ctx, JsonSerializer.Serialize(New With {.code = 2000, .message = "processing"}))
                Else
                    Await ReplyAsync(ctx, JsonSerializer.Serialize(New With {.code = 0, .message = "Success", .utterances = task.Utterances}))
                End If
            Case Else
                ctx.Response.StatusCode = 404
                ctx.Response.Close()
        End Select
    End Function

    ''' <summary>32 kbps is 32 bits, 4 bytes, a millisecond.</summary>
    Private Function LengthMs(mp3Bytes As Long) As Long
        Return mp3Bytes \ 4
    End Function

    Private Function Cue(text As String, startMs As Long, endMs As Long) As Object
        Return New With {.text = text, .start_time = startMs, .end_time = endMs}
    End Function

    Private Function PlaceholderCues(lengthMs As Long) As Object()
        Dim cues As New List(Of Object)
        Dim t As Long = 0
        While t < lengthMs
            cues.Add(Cue($"字幕 {cues.Count + 1}", t, Math.Min(t + CueMs, lengthMs)))
            t += CueMs
        End While
        Return cues.ToArray()
    End Function

    Private Function SpreadLines(text As String, lengthMs As Long) As Object()
        Dim lines = text.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries)
        Dim total = Math.Max(lines.Sum(Function(l) l.Length), 1)
        Dim cues As New List(Of Object)
        Dim chars = 0
        For Each line In lines
            Dim startMs = lengthMs * chars \ total
            chars += line.Length
            cues.Add(Cue(line, startMs, lengthMs * chars \ total))
        Next
        Return cues.ToArray()
    End Function

    Private Async Function SubmitAsync(ctx As HttpListenerContext, utterances As Object()) As Task
        Dim id = Guid.NewGuid().ToString("N")
        _tasks(id) = New CaptionTask With {.Utterances = utterances}
        Await ReplyAsync(ctx, JsonSerializer.Serialize(New With {.code = 0, .message = "Success", .id = id}))
    End Function

    Private Async Function ReplyAsync(ctx As HttpListenerContext, json As String) As Task
        Dim bytes = Encoding.UTF8.GetBytes(json)
        ctx.Response.ContentType = "application/json; charset=utf-8"
        ctx.Response.ContentLength64 = bytes.Length
        Await ctx.Response.OutputStream.WriteAsync(bytes)
        ctx.Response.Close()
    End Function

End Module
