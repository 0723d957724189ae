' Plain data classes for persisted settings (usage counters, API access, recognition options,
' window placement) and for an editable subtitle row. AppSettingsData creates one instance of each
' nested settings class up front, so a fresh object has no null sections. SubtitleItem notifies
' bindings when Text changes and also announces CharCount, since that value comes from the text.
' Its time strings are recomputed from StartMs and EndMs on every read.
Imports System.ComponentModel

''' <summary>
''' 应用配置：使用统计、访问配置、识别选项、窗口位置。
''' </summary>
Public Class AppSettingsData
    Public Property FirstRun As String = ""
    Public Property LastUpdate As String = ""
    Public Property GUID As String = ""
    Public Property RunCount As Integer = 0
    Public Property MediaProcessedCount As Integer = 0
    ''' <summary>
    ''' Media durations are added up in minutes as Double, with recognition and alignment tracked
    ''' separately.
    ''' </summary>
    Public Property MediaMinutesRec As Double = 0.0
    Public Property MediaMinutesAlign As Double = 0.0
    Public Property Api As New ApiConfig
    Public Property Options As New RecognizeOptions
    Public Property Window As New WindowPlacement
End Class

''' <summary>API 访问配置</summary>
Public Class ApiConfig
    Public Property AppId As String = ""
    Public Property AccessToken As String = ""
    Public Property SecretKey As String = ""
    Public Property BaseUrl As String = "https://openspeech.bytedance.com/api/v1/vc"
End Class

''' <summary>识别选项（字幕生成参数）</summary>
Public Class RecognizeOptions
    Public Property Language As String = "zh-CN"
    Public Property CaptionType As String = "speech"
    Public Property WordsPerLine As Integer = 15
    Public Property MaxLines As Integer = 1
    Public Property UsePunc As Boolean = False
    Public Property UseItn As Boolean = False
    Public Property StaPuncMode As String = "3"
    Public Property TimeStretchMode As String = "common"
    Public Property TimeStretchCustom As Double = 1.0
End Class

''' <summary>窗口位置和大小</summary>
Public Class WindowPlacement
    Public Property X As Integer = -1
    Public Property Y As Integer = -1
    Public Property W As Double = 0.0
    Public Property H As Double = 0.0
End Class

''' <summary>单条字幕，所有时间均为整数毫秒。Text 变更时通知 UI</summary>
Public Class SubtitleItem
    Implements INotifyPropertyChanged

    Private _text As String = ""

    Public Property Index As Integer
    Public Property StartMs As Long
    Public Property EndMs As Long

    Public Property Text As String
        Get
            Return _text
        End Get
        Set(value As String)
            ' Assigning an identical string raises nothing, so the UI does not refresh needlessly.
            If _text <> value Then
                _text = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Text)))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CharCount)))
            End If
        End Set
    End Property

    ''' <summary>字幕字数</summary>
    Public ReadOnly Property CharCount As Integer
        Get
            ' Null text counts as 0; Length counts UTF-16 code units, not visible characters.
            Return If(_text?.Length, 0)
        End Get
    End Property

    Public ReadOnly Property StartText As String
        Get
            Return SrtHelper.MsToDisplay(StartMs)
        End Get
    End Property

    Public ReadOnly Property EndText As String
        Get
            Return SrtHelper.MsToDisplay(EndMs)
        End Get
    End Property

    Public ReadOnly Property DurationText As String
        Get
            ' Floating-point division: StartMs 1500 and EndMs 4250 give 2750 / 1000 = 2.75, shown
            ' as "2.75s"; a 1 ms span shows "0.00s".
            Return ((EndMs - StartMs) / 1000.0).ToString("0.00") & "s"
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
