' Persists AppSettingsData as a JSON shell whose data field holds the inner JSON in Base64 and
' whose sha2 field holds the lowercase hex SHA-256 of that Base64 text. Load reads the shell,
' verifies the hash, then decodes and deserializes. A missing file, a hash mismatch or any
' exception ends in a new default that is saved at once. The module-level _created value is
' shared: Load copies it from the shell, CreateDefault resets it, and Save writes it back so the
' creation time survives rewrites.
Imports System.Text
Imports System.Text.Json
Imports System.Security.Cryptography

''' <summary>
''' 配置文件 settings.json：读取时校验 SHA2，校验失败或解析异常则删除并重建默认配置。
''' 外层壳含 data（Base64 编码的内层 JSON）与 sha2（data 的 SHA2 校验和）。
''' </summary>
Module SettingsService

    Private Const ProjectName As String = "JalraVio"
    Private Const SettingVer As String = "1.0"
    Private Const TimeFormat As String = "yyyy-MM-ddTHH:mm:ss"

    ''' <summary>
    ''' Holds the shell's creation time between Load and Save; Save fills it with the current time
    ''' if it is still empty.
    ''' </summary>
    Private _created As String = ""
    Private ReadOnly _jsonOpts As New JsonSerializerOptions() With {.WriteIndented = False}

    ''' <summary>加载配置。文件不存在→建默认并保存；校验失败/解析异常→删除重建。</summary>
    Public Function Load(path As String) As AppSettingsData
        If Not IO.File.Exists(path) Then
            Logger.Info("未找到配置文件，按首次运行创建")
            Dim fresh = CreateDefault()
            Save(path, fresh)
            Return fresh
        End If

        Try
            ' GetProperty throws when "data" is missing, which lands in the Catch and resets the
            ' file; sha2 and created are optional at this step.
            Using doc = JsonDocument.Parse(IO.File.ReadAllText(path, Encoding.UTF8))
                Dim root = doc.RootElement
                Dim dataB64 As String = root.GetProperty("data").GetString()
                Dim shaEl As JsonElement
                Dim sha2 As String = If(root.TryGetProperty("sha2", shaEl), shaEl.GetString(), "")
                Dim createdEl As JsonElement
                _created = If(root.TryGetProperty("created", createdEl), createdEl.GetString(), "")

                ' A shell without sha2 fails verification, since VerifySha2 rejects an empty
                ' expected value.
                If String.IsNullOrEmpty(dataB64) OrElse Not VerifySha2(dataB64, sha2) Then
                    Logger.Warn("配置文件 SHA2 校验失败，已重置为首次启动状态")
                    Dim reset = CreateDefault()
                    Save(path, reset)
                    Return reset
                End If

                Dim innerJson = Encoding.UTF8.GetString(Convert.FromBase64String(dataB64))
                Dim data = JsonSerializer.Deserialize(Of AppSettingsData)(innerJson)
                If data Is Nothing Then Throw New IO.InvalidDataException("内层配置为空")
                ' Sub-objects left null by the inner JSON are replaced with fresh defaults so
                ' callers can dereference them.
                If data.Api Is Nothing Then data.Api = New ApiConfig()
                If data.Options Is Nothing Then data.Options = New RecognizeOptions()
                If data.Window Is Nothing Then data.Window = New WindowPlacement()
                Logger.DebugDetail("配置加载成功，SHA2 校验通过")
                Return data
            End Using
        Catch ex As Exception
            ' Bad Base64, invalid inner JSON and a null result all end here, as does a missing
            ' data field.
            Logger.ErrorLog("配置文件损坏或无法解析，已重置为首次启动状态", ex)
            Dim fresh = CreateDefault()
            Save(path, fresh)
            Return fresh
        End Try
    End Function

    ''' <summary>保存配置：序列化内层→Base64→SHA2→写壳。LastUpdate 由此处自动更新。</summary>
    Public Sub Save(path As String, data As AppSettingsData)
        Try
            ' Save mutates the passed object: LastUpdate is stamped on it before serializing, so
            ' the caller's copy matches the file.
            data.LastUpdate = DateTime.Now.ToString(TimeFormat)
            If String.IsNullOrEmpty(_created) Then _created = DateTime.Now.ToString(TimeFormat)

            ' The inner JSON is compact while the shell is indented; the hash covers the Base64
            ' text exactly as written, so any edit to data invalidates it.
            Dim innerJson = JsonSerializer.Serialize(data, _jsonOpts)
            Dim dataB64 = Convert.ToBase64String(Encoding.UTF8.GetBytes(innerJson))
            Dim sha2 = ComputeSha2(dataB64)

            ' Anonymous-type property names become the JSON keys as written; Load looks up data,
            ' sha2 and created with these exact spellings.
            Dim shell = New With {
                .Project = ProjectName,
                .ver = SettingVer,
                .created = _created,
                .data = dataB64,
                .sha2 = sha2
            }
            Dim shellJson = JsonSerializer.Serialize(shell, New JsonSerializerOptions() With {.WriteIndented = True})
            ' Written as UTF-8 without a byte-order mark.
            IO.File.WriteAllText(path, shellJson, New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False))
            Logger.DebugDetail("配置已保存")
        Catch ex As Exception
            ' Failures are only logged, so Load still returns the in-memory default when saving it
            ' fails.
            Logger.ErrorLog("保存配置失败", ex)
        End Try
    End Sub

    ''' <summary>创建默认配置（首次运行 / 校验失败时的重置）。</summary>
    Private Function CreateDefault() As AppSettingsData
        Dim nowText = DateTime.Now.ToString(TimeFormat)
        ' Resetting _created here gives a reset file a new creation time instead of the one Load
        ' read.
        _created = nowText
        Return New AppSettingsData() With {
            .FirstRun = nowText,
            .LastUpdate = nowText,
            .GUID = GenerateCustomGuid(),
            .RunCount = 0,
            .MediaProcessedCount = 0,
            .Api = New ApiConfig(),
            .Options = New RecognizeOptions()
        }
    End Function

    ''' <summary>
    ''' 生成自定义格式 GUID：xxxxx-xxxxx-xxxxx-xxxxx
    ''' 计算：① 32 字节密钥 → Base64 编码（约 44 字符），
    '''       ② + 当前时间戳（ticks + UTC ISO 时间）+ GUID（去横线） 拼成 ≥64 字符，截断到 64 个；
    '''       ③ 对该 64 字符串求 SHA256，取前 20 个 hex 字符；
    '''       ④ 前三位替换为系统标识（win / mac / lin），
    '''       ⑤ 切成 xxxxx-xxxxx-xxxxx-xxxxx 返回。
    ''' </summary>
    Private Function GenerateCustomGuid() As String
        ' ① 32 字节密钥 → Base64（约 44 字符）
        Dim keyBytes(31) As Byte
        Using rng = System.Security.Cryptography.RandomNumberGenerator.Create()
            rng.GetBytes(keyBytes)
        End Using
        ' 32 random bytes always encode to 44 Base64 characters, so the key alone fills most of
        ' the 64-character window.
        Dim keyBase64 As String = Convert.ToBase64String(keyBytes)

        ' ② 拼接时间与唯一性杂质，凑到 ≥64 字符，截取首 64 字符
        Dim joined As String = keyBase64 &
                               DateTime.Now.Ticks.ToString() &
                               DateTime.UtcNow.ToString("o") &
                               Guid.NewGuid().ToString("N")
        ' Doubling guarantees at least 64 characters before the cut.
        Do While joined.Length < 64
            joined &= joined
        Loop
        joined = joined.Substring(0, 64)

        ' ③ 对 64 字符串求 SHA256，取前 20 个 hex 字符
        Dim hashBytes As Byte() = SHA256.HashData(Encoding.UTF8.GetBytes(joined))
        Dim hashHex As String = Convert.ToHexString(hashBytes).ToLowerInvariant()
        Dim guidBody As String = hashHex.Substring(0, 20)

        ' ④ 前三位替换为系统标识（win / mac / lin）
        Dim sysPrefix As String
        If OperatingSystem.IsWindows() Then
            sysPrefix = "win"
        ElseIf OperatingSystem.IsMacOS() Then
            sysPrefix = "mac"
        Else
            sysPrefix = "lin"
        End If
        ' Three prefix characters plus the remaining 17 hex characters keep the body at 20, which
        ' splits into four groups of five, e.g. "win12-34567-89abc-def01".
        guidBody = sysPrefix & guidBody.Substring(3)

        ' ⑤ 切成 xxxxx-xxxxx-xxxxx-xxxxx 返回
        Return $"{guidBody.Substring(0, 5)}-{guidBody.Substring(5, 5)}-{guidBody.Substring(10, 5)}-{guidBody.Substring(15, 5)}"
    End Function

    Private Function ComputeSha2(base64Text As String) As String
        Return Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(base64Text))).ToLowerInvariant()
    End Function

    Private Function VerifySha2(base64Text As String, expectedSha2 As String) As Boolean
        If String.IsNullOrEmpty(expectedSha2) Then Return False
        ' Hex case is ignored, so an uppercase sha2 still verifies.
        Return String.Equals(ComputeSha2(base64Text), expectedSha2, StringComparison.OrdinalIgnoreCase)
    End Function

End Module
