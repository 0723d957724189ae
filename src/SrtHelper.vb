' Converts millisecond times to SRT and on-screen text, assembles numbered SRT blocks with
' optional time stretching, and formats byte counts and durations for display. BuildSrt formats
' each cue with MsToSrt, and GetTimeStretch supplies the factor it applies at export.
Imports System.Text

''' <summary>
''' 时间换算、SRT 构建、文件大小/时长格式化。
''' </summary>
Module SrtHelper

    ''' <summary>SRT 时间格式 HH:mm:ss,mmm（严格三位毫秒，写入 .srt 文件）</summary>
    Public Function MsToSrt(ms As Long) As String
        ' Hours are not wrapped at 24. Example: 3,723,004 ms gives 1 h, the remaining 123,004
        ' gives 2 min, then 3,004 gives 3 s and 4 ms, so "01:02:03,004".
        Dim h As Long = ms \ 3600000
        ms = ms Mod 3600000
        Dim m As Long = ms \ 60000
        ms = ms Mod 60000
        Dim s As Long = ms \ 1000
        Dim msPart As Long = ms Mod 1000
        Return $"{h:00}:{m:00}:{s:00},{msPart:000}"
    End Function

    ''' <summary>UI 展示时间：不足一小时省略小时部分，mm:ss,mmm</summary>
    Public Function MsToDisplay(ms As Long) As String
        Dim h As Long = ms \ 3600000
        ms = ms Mod 3600000
        Dim m As Long = ms \ 60000
        ms = ms Mod 60000
        Dim s As Long = ms \ 1000
        Dim msPart As Long = ms Mod 1000

        ' Hours appear unpadded and only when present: 3,723,004 ms shows "1:02:03,004", while
        ' 123,004 ms shows "02:03,004".
        If h > 0 Then
            Return $"{h}:{m:00}:{s:00},{msPart:000}"
        Else
            Return $"{m:00}:{s:00},{msPart:000}"
        End If
    End Function

    ''' <summary>时间伸缩系数（导出 SRT 时应用，不影响 App 内部数值）</summary>
    Public Function GetTimeStretch(opts As RecognizeOptions) As Double
        ' A null opts or an unknown mode gives 1.0; "film" is 25/24 and "common" is 1001/1000.
        Select Case If(opts?.TimeStretchMode, "")
            Case "common" : Return 1.001
            Case "film" : Return 1.0416666666666667
            ' A zero or negative custom factor falls back to 1.0.
            Case "custom" : Return If(opts.TimeStretchCustom > 0, opts.TimeStretchCustom, 1.0)
            Case Else : Return 1.0
        End Select
    End Function

    ''' <summary>
    ''' 将字幕条目序列拼成 SRT 格式字符串。
    ''' stretch 默认为 1.0（不伸缩），仅在用户导出时传入伸缩系数。
    ''' </summary>
    Public Function BuildSrt(items As IEnumerable(Of SubtitleItem), Optional stretch As Double = 1.0) As String
        Dim sb As New StringBuilder()
        Dim idx As Integer = 1
        For Each item In items
            Dim startMs = item.StartMs
            Dim endMs = item.EndMs

            ' CLng rounds to the nearest integer with ties to even; e.g. 1000 ms with 1.001
            ' becomes 1001 ms.
            If stretch <> 1.0 Then
                startMs = CLng(startMs * stretch)
                endMs = CLng(endMs * stretch)
            End If

            ' Cue numbers restart at 1 on each call, and lines end with CRLF, with a blank line
            ' after each cue.
            sb.Append(idx.ToString()).Append(vbCrLf)
            sb.Append(MsToSrt(startMs)).Append(" --> ").Append(MsToSrt(endMs)).Append(vbCrLf)
            sb.Append(item.Text).Append(vbCrLf)
            sb.Append(vbCrLf)
            idx += 1
        Next
        Return sb.ToString()
    End Function

    ''' <summary>将字节数格式化为人类可读字符串，如 "128.5 MB"</summary>
    Public Function FormatBytes(bytes As Long) As String
        ' 1,536 bytes gives "1.5 KB"; values below 1,024 print as whole bytes.
        If bytes >= 1048576 Then
            Return (bytes / 1048576.0).ToString("0.0") & " MB"
        ElseIf bytes >= 1024 Then
            Return (bytes / 1024.0).ToString("0.0") & " KB"
        Else
            Return CStr(bytes) & " B"
        End If
    End Function

    ''' <summary>将总秒数格式化为 "h:mm:ss" 或 "m:ss"</summary>
    Public Function FormatDuration(totalSeconds As Double) As String
        Dim ts = TimeSpan.FromSeconds(totalSeconds)
        ' 3,725 seconds gives "1:02:05"; 125 seconds gives "2:05".
        If ts.TotalHours >= 1 Then
            Return ts.ToString("h\:mm\:ss")
        Else
            Return ts.ToString("m\:ss")
        End If
    End Function

End Module
