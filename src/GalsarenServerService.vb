Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Reflection

''' <summary>
''' Calls GalsarenToServer, which posts usage data and parses the reply. Subscribers learn of push
''' notices and newer versions only through the PushReceived and NewVersionFound events.
''' </summary>
Class GalsarenServerService
    Private Const ProjectCode As String = "galsaren_voxsub"

    ''' <summary>MCC向我的web服务进行请求,用于统计usage+可能会有通知消息推送的情况，在主页弹窗通知(如Push_1)</summary>
    ' JALRAVIO_SERVER_URL, when set, points it at another server (such as the stand-in in stubs/).
    Private Shared ReadOnly serverUrl As String = If(Environment.GetEnvironmentVariable("JALRAVIO_SERVER_URL"), $"https://updates.example/server/{ProjectCode}/")

    Public Shared ReadOnly Property CurrentVersion As System.Version
        Get
            Return If(System.Reflection.Assembly.GetExecutingAssembly().GetName().Version,
                      New System.Version(1, 0, 0, 0))
        End Get
    End Property

    Private Shared ReadOnly Property UserAgent As String
        Get
            Dim asmName As AssemblyName = Assembly.GetExecutingAssembly().GetName()
            Dim arch As String = If(Environment.Is64BitProcess, "x64", "x86")
            Dim loc As String = System.Globalization.CultureInfo.InstalledUICulture.Name
            Return $"{asmName.Name}/{asmName.Version} ({Environment.OSVersion.[Platform]} {arch}; {loc})" _
                   & " (+https://updates.example)"
        End Get
    End Property

    Class ServerData
        ''' <summary>
        ''' Defaults are "" and GetStr never returns Nothing, so handlers can test these properties
        ''' for emptiness without null checks.
        ''' </summary>
        Public Property PushText1 As String = ""
        Public Property PushText2 As String = ""
        Public Property PushText1_Url As String = ""
        Public Property PushText2_Url As String = ""
    End Class

    Private Sub LoadConfigFromJson(responseJson As String)
        Try
            Using doc = JsonDocument.Parse(responseJson)
                Dim root = doc.RootElement
                Dim cfg As JsonElement
                ' Without a "config" object, no event is raised.
                If Not root.TryGetProperty("config", cfg) Then Return

                Dim data As New ServerData With {
                    .PushText1 = GetStr(cfg, "push_1"),
                    .PushText1_Url = GetStr(cfg, "url_1"),
                    .PushText2 = GetStr(cfg, "push_2"),
                    .PushText2_Url = GetStr(cfg, "url_2")
                }
                ' Raised whenever "config" exists, even if all push texts are empty.
                RaiseEvent PushReceived(data)

                ' "ver.latest" is a literal property name containing a dot, not a nested path.
                Dim latestStr As String = GetStr(cfg, "ver.latest")
                Dim latest As System.Version = Nothing
                If System.Version.TryParse(latestStr, latest) AndAlso NormalizeVer(CurrentVersion) < NormalizeVer(latest) Then
                    Dim vi As New VersionInfo With {
                        .Latest = latestStr,
                        .Message = GetStr(cfg, "ver.msg"),
                        .Warn = GetStr(cfg, "ver.warn")
                    }
                    Dim minRequired As System.Version = Nothing
                    ' "ver.warn" holds a version. A current version at or below it forces the
                    ' stronger prompt.
                    If System.Version.TryParse(vi.Warn, minRequired) AndAlso NormalizeVer(CurrentVersion) <= NormalizeVer(minRequired) Then
                        vi.ForcePrompt = True
                    End If
                    Logger.Info($"发现新版本: {vi.Latest}（当前 {CurrentVersion}，强提示={vi.ForcePrompt}）")
                    RaiseEvent NewVersionFound(vi)
                End If
            End Using
        Catch ex As Exception
            Logger.DebugDetail("服务器响应解析失败: " & ex.Message)
        End Try
    End Sub

    Private Function NormalizeVer(v As System.Version) As System.Version
        Return New System.Version(
            Math.Max(v.Major, 0),
            Math.Max(v.Minor, 0),
            Math.Max(v.Build, 0),
            Math.Max(v.Revision, 0))
    End Function

    ''' <summary>
    ''' Returns "" when the property is missing or not a JSON string.
    ''' </summary>
    Private Function GetStr(el As JsonElement, name As String) As String
        Dim child As JsonElement
        If el.TryGetProperty(name, child) AndAlso child.ValueKind = JsonValueKind.String Then
            Return If(child.GetString(), "")
        End If
        Return ""
    End Function

    Class VersionInfo
        Public Property Latest As String = ""
        Public Property Message As String = ""
        ''' <summary>
        ''' Warn keeps the raw server string. ForcePrompt becomes True only when that string parses
        ''' as a version.
        ''' </summary>
        Public Property Warn As String = ""
        Public Property ForcePrompt As Boolean = False
    End Class

    Public Event NewVersionFound(info As VersionInfo)
    Public Event PushReceived(data As ServerData)

    ''' <summary>
    ''' Fire-and-forget: any network or server failure is logged and otherwise ignored.
    ''' </summary>
    Public Async Sub GalsarenToServer(Optional modID As Integer = 0)
        Try
            ' This sets the process-wide protocol list, replacing rather than adding to it. It
            ' therefore affects every connection made through ServicePointManager.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Using client As New HttpClient()
                client.DefaultRequestHeaders.UserAgent.ParseAdd(UserAgent)
                ' When the timeout expires, PostAsync throws and execution lands in the Catch
                ' below, so no event is raised.
                client.Timeout = TimeSpan.FromSeconds(30)

                Dim requestJson As String = JsonSerializer.Serialize(New With {
                    .guid = AppState.Settings.GUID,
                    .[mod] = modID,
                    .ver = CurrentVersion.ToString(),
                    .debug = If(AppState.IsDebug, 1, 0)
                })

                Using content As New StringContent(requestJson, Encoding.UTF8, "application/json")
                    ' The status code is not checked. Any body, including an error page, goes to
                    ' LoadConfigFromJson, which catches and logs non-JSON text itself.
                    Dim response As HttpResponseMessage = Await client.PostAsync(serverUrl, content)
                    Dim responseString As String = Await response.Content.ReadAsStringAsync()
                    Logger.DebugDetail("服务器统计响应: " & responseString)

                    ' Because this is an Async Sub, callers cannot await it. Events fire later, on
                    ' whatever context resumes after the awaits.
                    LoadConfigFromJson(responseString)
                End Using
            End Using
        Catch ex As Exception
            Logger.DebugDetail("服务器统计上报失败（已忽略）: " & ex.Message)
        End Try
    End Sub

End Class
