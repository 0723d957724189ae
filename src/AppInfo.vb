' Supplies app-wide identity values: a three-part display version read from the running assembly,
' fixed per-hour prices, and an MD5 hash of the process's own executable that is computed on first
' use. The hash is kept in a module field once it succeeds. A failure is logged through ErrorLog
' and returns an empty string, so callers must treat "" as unknown.
Imports System.Reflection
Imports System.Security.Cryptography

''' <summary>
''' 应用自身的信息：显示用的 a.b.c 版本号、发布日期、计费单价、自身 MD5。
''' </summary>
Public Module AppInfo
    ''' <summary>发布日期。</summary>
    Public Const BuildDate As String = "2026-08-24"
    ''' <summary>识别单价（每小时音频）。</summary>
    Public Const PriceRecPerHour As Double = 6.5
    ''' <summary>对齐单价（每小时音频）。</summary>
    Public Const PriceAlignPerHour As Double = 5
    ''' <summary>显示用版本号 "a.b.c"。</summary>
    Public ReadOnly Property DisplayVersion As String
        Get
            Dim v = Assembly.GetExecutingAssembly().GetName().Version
            If v Is Nothing Then Return "1.0.0"
            ' Math.Max clamps Build because an unset build component is -1, so version 2.3 with no
            ' build shows as "2.3.0".
            Return $"{v.Major}.{v.Minor}.{Math.Max(v.Build, 0)}"
        End Get
    End Property

    Private _selfMd5Cache As String = ""

    ''' <summary>本进程自身二进制的 MD5，小写 16 进制。</summary>
    Public ReadOnly Property SelfMd5 As String
        Get
            ' An empty string also means "not computed yet", so after a failure every later read
            ' tries hashing again.
            If _selfMd5Cache <> "" Then Return _selfMd5Cache
            Try
                Dim path = System.Environment.ProcessPath
                If String.IsNullOrEmpty(path) OrElse Not IO.File.Exists(path) Then Return ""
                Using hasher = MD5.Create(), fs = IO.File.OpenRead(path)
                    ' BitConverter gives "A1-B2-…", which becomes "a1b2…".
                    _selfMd5Cache = BitConverter.ToString(hasher.ComputeHash(fs)).Replace("-", "").ToLowerInvariant()
                End Using
            Catch ex As Exception
                ErrorLog("MD5 自校验失败", ex)
            End Try
            Return _selfMd5Cache
        End Get
    End Property
End Module
