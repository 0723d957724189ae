''' <summary>
''' 轻量日志。启动时把上一份会话的 latest.log 转存为 old.log，写入新的 latest.log，并另外维护一份本次会话的内存日志。
''' </summary>
Friend Module Logger

    ''' <summary>当前会话的日志文件路径</summary>
    Private _latestFile As String = ""
    ''' <summary>
    ''' Guards both the file append and the in-memory list, so concurrent lines are not interleaved
    ''' and SessionLines copies a consistent state.
    ''' </summary>
    Private ReadOnly _sync As New Object
    Private ReadOnly _sessionLines As New List(Of String)
    ''' <summary>
    ''' Until Initialize runs, Write discards every message; earlier log calls are lost, not
    ''' buffered.
    ''' </summary>
    Private _initialized As Boolean = False

    ''' <summary>单行写入完成事件</summary>
    Public Event LineWritten As Action(Of String)

    ''' <summary>日志初始化。转存上一份 latest 为 old，并写入会话头。</summary>
    Public Sub Initialize(logsDir As String)
        Dim latest = IO.Path.Combine(logsDir, "latest.log")
        Dim old = IO.Path.Combine(logsDir, "old.log")
        ' Only one previous session is kept. Rotation errors are swallowed, and logging still
        ' starts in the new file.
        Try
            If IO.File.Exists(old) Then IO.File.Delete(old)
            If IO.File.Exists(latest) Then IO.File.Move(latest, old)
        Catch
        End Try

        _latestFile = latest
        _initialized = True

        Info($"===== JalraVio 日志开始于 {Date.Now:yyyy-MM-dd HH:mm:ss} =====")
    End Sub

    '#######################################################################################################################
    '                                                  写日志函数
    '#######################################################################################################################
    Public Sub Info(message As String)
        Write("INFO", message)
    End Sub
    Public Sub Warn(message As String)
        Write("WARN", message)
    End Sub

    ''' <summary>详细日志（仅开发者模式输出）</summary>
    Public Sub DebugDetail(message As String)
        ' When IsDebug is false, debug lines are dropped everywhere, including the memory list.
        If Not AppState.IsDebug Then Return
        Write("DEBUG", message)
    End Sub

    ''' <summary>记录错误摘要。开发者模式还把异常详情 ex.ToString() 写入日志。</summary>
    Public Sub ErrorLog(userMessage As String, Optional ex As Exception = Nothing)
        Write("ERROR", userMessage)
        If AppState.IsDebug AndAlso ex IsNot Nothing Then
            Write("ERROR", ex.ToString())
        End If
    End Sub

    ''' <summary>文件和内存同时写，写完发 LineWritten 事件</summary>
    Private Sub Write(level As String, message As String)
        If Not _initialized Then Return

        ' The level is padded to five characters, as in "[INFO ]" and "[ERROR]", so the messages
        ' line up.
        Dim line = $"[{Date.Now:HH:mm:ss.fff}] [{level,-5}] {message}"
        SyncLock _sync
            ' A failed append is ignored, so the line still reaches the memory list and the event.
            Try : IO.File.AppendAllText(_latestFile, line & Environment.NewLine) : Catch : End Try
            _sessionLines.Add(line)
        End SyncLock
        ' The event is raised outside the lock, on the writing thread.
        RaiseEvent LineWritten(line)
    End Sub

    ''' <summary>本次会话全部日志行的快照</summary>
    Public ReadOnly Property SessionLines As IReadOnlyList(Of String)
        Get
            SyncLock _sync
                ' ToArray returns a copy, so callers can enumerate while logging continues.
                Return _sessionLines.ToArray()
            End SyncLock
        End Get
    End Property
End Module
