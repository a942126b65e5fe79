Imports System.Text.RegularExpressions
Imports System.IO

Module JboxSyncResident
    '定数
    Public Const CloudBackupStop_file As String = "CloudBackupStop.txt"
    Public Const CloudBackupDebugOn_file As String = "CloudBackupDebugOn.txt"
    Public Const CloudBackupDebugOff_file As String = "CloudBackupDebugOff.txt"
    ''' <summary>
    ''' Appended to ConfigPath by LoadConf to form BackupDataPath, the directory that
    ''' GetBackupFileList scans and from which SyncFile1http opens the file to upload.
    ''' </summary>
    Public Const BackupPathSub As String = "UserData\AutoBackup"
    ''' <summary>
    ''' MakeSyncUrl falls back to this base when the JboxSyncURL key is absent, then appends "?ID="
    ''' and the license key.
    ''' </summary>
    Public Const CloudUriDef As String = "https://cloud-backup.example/Sync/"
    ''' <summary>
    ''' Split on commas in GetBackupFileList, and each entry becomes a "*.entry" search pattern
    ''' exactly as written, so entries must not carry spaces.
    ''' </summary>
    Public BackupExt As String = "jzp7,jzp75,img"   'バックアップ対象拡張子
    ''' <summary>
    ''' Caps how many files one scan puts into BackupFileList and FileSendList; any further
    ''' qualifying files are left out of that scan.
    ''' </summary>
    Public BackupSendLimitCount As Integer = 200    '送信数リミット
    Public BackupSendLimitDateY As Integer = -2    '送信リミット月
    ''' <summary>
    ''' Compared as text against each file's write time formatted "yyyy/MM/dd HH:mm:ss"; a file is
    ''' listed only when its timestamp string sorts after this value.
    ''' </summary>
    Public BackupSendLimitDate As String = ""   '送信リミット月yyyyMM
    ''' <summary>
    ''' 104857600 bytes: the first chunk size tried for each file, and the size of the shared send
    ''' buffer. Each failed chunk halves the working size from here.
    ''' </summary>
    Public Const SendSizeMax As Integer = 10485760 * 10    '送信分割サイズ(100MB)
    ''' <summary>
    ''' 1048576 bytes. Halving from SendSizeMax with integer division gives 52428800, 26214400,
    ''' 13107200, 6553600, 3276800, 1638400, then 819200, which is below this limit, so a file is
    ''' abandoned on the seventh failure.
    ''' </summary>
    Public Const SendSizeMin As Integer = 1024 * 1024      '送信分割サイズ(1MB)
    ''' <summary>
    ''' Timer interval in milliseconds (30 seconds), applied in JboxSync_Init.
    ''' </summary>
    Public Const JboxSyncTimerInerval As Integer = 30000
    ''' <summary>
    ''' Number of timer ticks between configuration and proxy reloads. At 30 seconds per tick this
    ''' is roughly six minutes, plus the time spent inside each tick, because the timer is stopped
    ''' while a tick runs.
    ''' </summary>
    Public Const ReloadConfCountLimit As Integer = 12
    ''' <summary>
    ''' Maximum number of SyncFile1 rounds that SyncFileN runs in one timer tick.
    ''' </summary>
    Public Const SendFileLimit As Integer = 10   'Fileのループ制限

    ''デバックスイッチ
    Public DebugOn As Boolean = False
    Public DebugF_SendFileList As Boolean = False
    Public DebugF_SendFileFlag As Boolean = False
    Public DebugF_SystemFlag As Boolean = False
    Public DebugF_ProxyMode As Boolean = False
    Public DebugF_ProxyTest As Boolean = False
    Public Property DebugF_SyncGoFlag As Boolean = False

    Public DebugF_JboxConfig As Boolean = False
    Public DebugFlag As Integer = CInt(DebugF_SendFileList)
    Public DebugDir As Boolean = False
    ''' <summary>
    ''' Read from ConfigPath by LoadJboxConf; only its dbServer entry is used.
    ''' </summary>
    Public ConfigJboxName As String = "JBOXLogin.ini"
    ''' <summary>
    ''' ReadConfig loads ConfigName0 and then ConfigName1, so a key present in both files ends up
    ''' with the value from the second.
    ''' </summary>
    Public ConfigName0 As String = "CloudBackup.conf"
    Public ConfigName1 As String = "CloudBackup.conf0"

    '変数
    Public SyncUri As String = ""
    ''' <summary>
    ''' 32 hex digits from make_SyncGuid, sent as the SyncGuid field with each list check and chunk.
    ''' SyncFile1http replaces it after a failed chunk.
    ''' </summary>
    Public SyncGuid As String = ""
    ''' <summary>
    ''' Declared WithEvents so TimerSync_Tick can handle its Tick event; a Windows Forms timer
    ''' raises ticks on the UI thread.
    ''' </summary>
    Public WithEvents TimerSync As New System.Windows.Forms.Timer
    Public CloudUri As String = CloudUriDef
    ''' <summary>
    ''' Base directory for every configuration and backup path, each built as ConfigPath &amp; "\"
    ''' &amp; name; it must be set before JboxSync_Init runs.
    ''' </summary>
    Public ConfigPath As String = ""
    ''' <summary>
    ''' Set True only after ReadConfigDatabase succeeds; TimerSync_Tick and CloudBackupUploadGo
    ''' upload only while it is True.
    ''' </summary>
    Public ConfigRady As Boolean = False
    ''' <summary>
    ''' Counted down once per tick. When it reaches zero or below, TimerSync_Tick reloads the
    ''' configuration, and LoadConf resets it to ReloadConfCountLimit.
    ''' </summary>
    Public ReloadConfCount As Integer = 0
    Public BackupDataPath As String = ""
    ''' <summary>
    ''' Chosen by SetHttpProxy; CheckBackupFileHttp and SyncFile1httpDiv read it to decide how their
    ''' HttpClient reaches SyncUri.
    ''' </summary>
    Private HttpProxyActiveMode As HttpProxyMode = HttpProxyMode.HttpProxyNocheck
    ''' <summary>
    ''' Proxy URL and credentials stored by TestProxy_HttpsProxy when a proxy test succeeds, then
    ''' reused for the Cnf and JDb modes.
    ''' </summary>
    Dim HttpProxy_proxy_url As String
    Dim HttpProxy_proxy_id As String
    Dim HttpProxy_proxy_pw As String
    ''' <summary>
    ''' Rebuilt from scratch by each GetBackupFileList call and holds the full paths chosen for
    ''' sending.
    ''' </summary>
    Public BackupFileList As New ArrayList()
    Public BackupDateList As New ArrayList()
    ''' <summary>
    ''' One tab-led record per candidate, in the form tab, number, tab, file name, tab, date. It is
    ''' sent to the server, which picks the next file to upload.
    ''' </summary>
    Public FileSendList As String = ""
    ''' <summary>
    ''' Chunk state shared between SyncFile1http and SyncFile1httpDiv: S is the offset of the next
    ''' chunk, and E is the end offset that SyncFile1httpDiv writes after a successful post.
    ''' </summary>
    Public SyncFile1http_FilePointS As Integer = 0
    Public SyncFile1http_FilePointE As Integer = 0
    Public SyncFile1http_FileSize As Integer = 0
    Public SyncFile1http_FileDate As String = ""
    Public SyncFile1http_FilePath As String = ""
    ''' <summary>
    ''' VB array bounds are inclusive, so this holds SendSizeMax + 1 bytes. It is allocated once and
    ''' reused for every chunk, so only one upload may run at a time.
    ''' </summary>
    Public SyncFile1http_Buffer(SendSizeMax) As Byte
    ''' <summary>
    ''' Working chunk size. It is halved after each failed chunk and reset to SendSizeMax when
    ''' SyncFile1http finishes with a file.
    ''' </summary>
    Public SyncFile1http_SendSizeTmp As Integer = SendSizeMax

    '暫定
    Enum SyncFileResult
        SnenBsy = -1
        SendOk
        SendDv
        SendNg = 9
    End Enum

    ''' <summary>
    ''' Nocheck connects directly, Cnf uses the proxy from the config files, JDb uses the proxy from
    ''' the database, and Sys uses HttpClient's default proxy settings.
    ''' </summary>
    Private Enum HttpProxyMode
        HttpProxyNocheck
        HttpsProxyNon
        HttpsProxyCnf
        HttpsProxyJDb
        HttpsProxySys
    End Enum

    ''' <summary>
    ''' Configuration values keyed by the trimmed, upper-cased name, which makes lookups
    ''' case-insensitive; ConfigWriteEnv sets ConfigModify whenever a value actually changes.
    ''' </summary>
    Public ConfVal As New Hashtable
    Public ConfigModify As Boolean = False

    'Jboxデータベース設定
    Public DbServer As String = ""
    Public DSN70 As String = "tosho"
    Public DSN75 As String = "tosho"
    Public DbDatabase70 As String = "tosho"
    Public DbDatabase75 As String = "tosho"
    Public DbUser70 As String = "jboxuser"
    Public DbUser75 As String = "jboxuser"
    Public DbPassword70 As String = "<DB_PASSWORD_70>"
    Public DbPassword75 As String = "<DB_PASSWORD_75>"
    Public DSN_ConnectString As String = ""
    ''' <summary>
    ''' One builder and one connection are shared by the 70 and 75 open and close routines, so only
    ''' one database connection can exist at a time.
    ''' </summary>
    Public odbcConBuilder As New System.Data.Odbc.OdbcConnectionStringBuilder
    Public odbcCon As System.Data.Odbc.OdbcConnection
    ''' <summary>
    ''' The Db_ values are filled from the first rows of m_library and m_network by
    ''' ReadConfigDatabase. The license key and passwd are posted as sid and spw, and the proxy
    ''' fields drive TestProxy_HttpsProxyJDb.
    ''' </summary>
    Public Db_license_key As String = ""
    Public Db_passwd As String = ""
    Public Db_libname As String = ""
    Public Db_proxy_addr As String = ""
    Public Db_proxy_port As String = ""
    Public Db_protocol As String = ""
    Public Db_proxy_basic As String = ""
    Public Db_proxy_user As String = ""
    Public Db_proxy_password As String = ""

    '共通関数
    Public Sub make_SyncGuid()
        SyncGuid = System.Guid.NewGuid.ToString
        SyncGuid = SyncGuid.Replace("-", "")
    End Sub

    ''' <summary>
    ''' JboxSync_Init stops the timer, sets the interval and starts it again; TimerSync_Tick uses
    ''' Stop and Start directly so that ticks never overlap.
    ''' </summary>
    Public Sub JboxSync_TimerStart()
        TimerSync.Enabled = True
        TimerSync.Start()
    End Sub
    Public Sub JboxSync_TimerStop()
        TimerSync.Stop()
        TimerSync.Enabled = False
    End Sub

    ''' <summary>
    ''' Lowers each character code by 1, 2, 3, 4, 1, … according to its 1-based position (position
    ''' Mod 4, with 0 treated as 4). For example, "BDFH" gives A, B, C, D. It is applied to the
    ''' database proxy password before that password is used.
    ''' </summary>
    Private Function cfDecodeString(ByVal pStr As String) As String
        Dim retStr As String = ""
        Dim cnt As Integer
        Dim cnt2 As Integer
        Dim mdVal As Integer
        Dim strTemp As String

        For cnt = 1 To pStr.Length
            mdVal = (cnt Mod 4)
            If mdVal = 0 Then mdVal = 4
            cnt2 = Asc(pStr.Substring(cnt - 1, 1))
            cnt2 = cnt2 - mdVal
            strTemp = Chr(cnt2)
            retStr = retStr & strTemp
        Next
        Return retStr
    End Function

    Public Function MakeSyncUrl() As String
        Dim retStr As String = ""

        If ConfigReadEnv("JboxSyncURL").Length > 0 Then
            If ConfigReadEnv("JboxSyncHttps") = "On" Then
                retStr = "https://" & ConfigReadEnv("JboxSyncURL") & "?ID=" & Db_license_key
            Else
                retStr = "http://" & ConfigReadEnv("JboxSyncURL") & "?ID=" & Db_license_key
            End If
        Else
            retStr = CloudUriDef & "?ID=" & Db_license_key
        End If
        Return retStr
    End Function

    ''' <summary>
    ''' 送信候補取得
    ''' </summary>
    Public Function GetBackupFileList() As Integer
        Dim retNum As Integer = 0
        Dim strList() As String

        Dim FileCnt As Integer = 0
        Dim tTmpFileList As New ArrayList()
        Dim tTmpDateList As New ArrayList()
        BackupFileList.Clear()
        BackupDateList.Clear()

        strList = BackupExt.Split(New Char() {","c})
        For Each FileExt In strList
            ' The Try surrounds each extension separately, so a missing directory or a bad pattern
            ' only skips that extension and yields no files for it.
            Try
                Dim files As String() = System.IO.Directory.GetFiles(BackupDataPath, "*." & FileExt)
                For Each filename As String In files
                    tTmpFileList.Add(filename)
                    ' The zero-padded, year-first format makes text order match time order, which
                    ' the comparison with BackupSendLimitDate relies on.
                    tTmpDateList.Add(File.GetLastWriteTime(filename).ToString("yyyy/MM/dd HH:mm:ss"))
                Next
            Catch ex As Exception
            End Try
        Next

        ' Both lists are reversed together so that index i still pairs a file with its date. The
        ' resulting order puts the last extension's files first; it is not sorted by date.
        tTmpFileList.Reverse()
        tTmpDateList.Reverse()

        FileSendList = ""
        ' retNum both counts and numbers the kept entries from 1. For example, with 250 qualifying
        ' files and a limit of 200, only the first 200 in the reversed order are listed, numbered
        ' 1 to 200.
        For FileCnt = 0 To tTmpFileList.Count - 1
            If retNum < BackupSendLimitCount Then
                If tTmpDateList(FileCnt).ToString > BackupSendLimitDate Then
                    '送信数カウントアップ
                    retNum += 1
                    BackupFileList.Add(tTmpFileList(FileCnt))
                    FileSendList = FileSendList & vbTab & retNum.ToString & vbTab & Path.GetFileName(tTmpFileList(FileCnt).ToString) & vbTab & tTmpDateList(FileCnt).ToString
                End If
            End If
        Next
        FormDebug.DispDebugMessage(DebugF_SendFileList, "= 送信ファイル候補 ===============================")
        FormDebug.DispDebugMessage(DebugF_SendFileList, FileSendList)
        Return retNum
    End Function


    ''' <summary>
    ''' JBOXINIファイルロード
    ''' </summary>
    ''' <returns></returns>
    Public Function LoadJboxConf() As Boolean
        Dim retF As Boolean = False
        Dim pos As Integer

        Dim _confFile As String = ConfigPath & "\" & ConfigJboxName
        If File.Exists(_confFile) Then
            Dim _sr As StreamReader
            Try
                _sr = New StreamReader(_confFile)
            Catch ex As Exception
                Return False
            End Try

            Dim _buf As String
            While _sr.Peek() >= 0
                _buf = _sr.ReadLine
                pos = InStr(_buf, "=")
                ' pos > 1 skips lines without "=" (pos 0) and lines that begin with "=" (pos 1).
                If pos > 1 Then
                    If String.Compare("dbServer", Mid(_buf, 1, pos - 1).Trim, True) = 0 Then
                        DbServer = Mid(_buf, pos + 1).Trim
                        If String.Compare("(local)", DbServer, True) = 0 Then DbServer = "localhost"
                    End If
                End If
            End While
            _sr.Close()
            If Not DbServer.Length > 0 Then
                retF = False
            Else
                retF = True
            End If
        End If
        Return retF
    End Function


    ''' <summary>
    ''' Clears ConfigRady first, so a failed database read leaves uploads disabled until the next
    ''' reload. The counter is reset even on failure, so the next attempt comes after
    ''' ReloadConfCountLimit ticks. ConfVal is not cleared, so keys removed from the files keep
    ''' their old values.
    ''' </summary>
    Public Sub LoadConf()
        '読込開始
        ConfigRady = False '設定値有効フラグOFF
        If ReadConfigDatabase() Then
            ConfigRady = True
            ConfigModify = False
            ReadConfig(ConfigName0)
            ReadConfig(ConfigName1)
            BackupDataPath = ConfigPath & "\" & BackupPathSub
        End If
        ReloadConfCount = ReloadConfCountLimit
    End Sub

    ''' <summary>
    ''' Parses "key=value" lines with the same rule as LoadJboxConf and stores every pair through
    ''' ConfigWriteEnv. It returns False if the file is missing or cannot be opened, and clears
    ''' ConfigModify after a full read.
    ''' </summary>
    Public Function ReadConfig(ConfFn As String) As Boolean
        Dim cf As String = ConfigPath & "\" & ConfFn
        If Not File.Exists(cf) Then Return False

        Dim sr As StreamReader
        Try
            sr = New StreamReader(cf)
        Catch ex As Exception
            Return False
        End Try

        Dim pos As Integer
        Dim buf As String
        Dim Var As String
        Dim Val As String
        While sr.Peek() >= 0
            buf = sr.ReadLine
            pos = InStr(buf, "=")
            If pos > 1 Then
                Var = Mid(buf, 1, pos - 1).Trim
                Val = Mid(buf, pos + 1).Trim
                ConfigWriteEnv(Var, Val)
            End If
        End While

        sr.Close()
        ConfigModify = False
        Return True
    End Function

    ''' <summary>
    ''' For example, "proxyPort" is looked up as "PROXYPORT". A missing key yields an empty result
    ''' rather than an error.
    ''' </summary>
    Public Function ConfigReadEnv(ByRef VName As String) As String
        If ConfVal.ContainsKey(UCase(VName.Trim)) Then
            Return ConfVal.Item(UCase(VName.Trim)).ToString
        Else
            Return ""
        End If
    End Function

    Public Sub ConfigWriteEnv(ByRef VName As String, ByRef VVal As String)
        If ConfVal.ContainsKey(UCase(VName.Trim)) Then
            ' An unchanged value returns early, leaving ConfigModify untouched.
            If ConfVal.Item(UCase(VName.Trim)).ToString = VVal Then Return
        End If
        ConfVal.Item(UCase(VName.Trim)) = VVal
        ConfigModify = True
    End Sub

    Public Sub ConfigDeleteEnv(ByRef VName As String)
        ConfigModify = True
        ConfVal.Remove(UCase(VName.Trim))
    End Sub

    ''' <summary>
    ''' Tries the 75 connection first and the 70 connection only if that one fails to open. Either
    ''' way it copies the first row of m_library and then of m_network into the Db_ fields, and
    ''' returns False if neither opens or if either table has no row.
    ''' </summary>
    Public Function ReadConfigDatabase() As Boolean
        'データベース接続
        FormDebug.DispDebugMessage(DebugF_JboxConfig, "Dsn Open")
        Dim odbcComm As System.Data.Odbc.OdbcCommand
        Dim odbcReader As System.Data.Odbc.OdbcDataReader

        ' When both connections are reachable, the 75 database is the one read.
        If DsnOpen75() Then
            odbcComm = odbcCon.CreateCommand()
            odbcComm.CommandText = "SELECT license_key,passwd,libname FROM m_library"
            odbcReader = odbcComm.ExecuteReader()
            If Not odbcReader.Read() Then
                odbcReader.Close()
                DsnClose75()
                Return False
            End If
            FormDebug.DispDebugMessage(DebugF_JboxConfig, "license_key = " & odbcReader.Item("license_key").ToString)
            FormDebug.DispDebugMessage(DebugF_JboxConfig, "passwd      = " & "********")
            FormDebug.DispDebugMessage(DebugF_JboxConfig, "libname     = " & odbcReader.Item("libname").ToString)
            Db_license_key = odbcReader.Item("license_key").ToString
            Db_passwd = odbcReader.Item("passwd").ToString
            Db_libname = odbcReader.Item("libname").ToString
            odbcReader.Close()

            odbcComm.CommandText = "SELECT proxy_addr,proxy_port,protocol,proxy_basic,proxy_user,proxy_password FROM m_network"
            odbcReader = odbcComm.ExecuteReader()
            If Not odbcReader.Read() Then
                odbcReader.Close()
                DsnClose75()
                Return False
            End If
            FormDebug.DispDebugMessage(DebugF_JboxConfig, "proxy_addr      = " & odbcReader.Item("proxy_addr").ToString)
            FormDebug.DispDebugMessage(DebugF_JboxConfig, "proxy_port      = " & odbcReader.Item("proxy_port").ToString)
            FormDebug.DispDebugMessage(DebugF_JboxConfig, "protocol        = " & odbcReader.Item("protocol").ToString)
            FormDebug.DispDebugMessage(DebugF_JboxConfig, "proxy_basic     = " & odbcReader.Item("proxy_basic").ToString)
            FormDebug.DispDebugMessage(DebugF_JboxConfig, "proxy_user      = " & odbcReader.Item("proxy_user").ToString)
            FormDebug.DispDebugMessage(DebugF_JboxConfig, "proxy_password  = " & "********")
            Db_proxy_addr = odbcReader.Item("proxy_addr").ToString
            Db_proxy_port = odbcReader.Item("proxy_port").ToString
            Db_protocol = odbcReader.Item("protocol").ToString
            Db_proxy_basic = odbcReader.Item("proxy_basic").ToString
            Db_proxy_user = odbcReader.Item("proxy_user").ToString
            Db_proxy_password = odbcReader.Item("proxy_password").ToString
            odbcReader.Close()
            DsnClose75()
        ElseIf DsnOpen70() Then
            odbcComm = odbcCon.CreateCommand()
            odbcComm.CommandText = "SELECT license_key,passwd,libname FROM m_library"
            odbcReader = odbcComm.ExecuteReader()
            If Not odbcReader.Read() Then
                odbcReader.Close()
                DsnClose70()
                Return False
            End If
            FormDebug.DispDebugMessage(DebugF_JboxConfig, "license_key = " & odbcReader.Item("license_key").ToString)
            FormDebug.DispDebugMessage(DebugF_JboxConfig, "passwd      = " & "********")
            FormDebug.DispDebugMessage(DebugF_JboxConfig, "libname     = " & odbcReader.Item("libname").ToString)
            Db_license_key = odbcReader.Item("license_key").ToString
            Db_passwd = odbcReader.Item("passwd").ToString
            Db_libname = odbcReader.Item("libname").ToString
            odbcReader.Close()

            odbcComm.CommandText = "SELECT proxy_addr,proxy_port,protocol,proxy_basic,proxy_user,proxy_password FROM m_network"
            odbcReader = odbcComm.ExecuteReader()
            If Not odbcReader.Read() Then
                odbcReader.Close()
                DsnClose70()
                Return False
            End If
            FormDebug.DispDebugMessage(DebugF_JboxConfig, "proxy_addr      = " & odbcReader.Item("proxy_addr").ToString)
            FormDebug.DispDebugMessage(DebugF_JboxConfig, "proxy_port      = " & odbcReader.Item("proxy_port").ToString)
            FormDebug.DispDebugMessage(DebugF_JboxConfig, "protocol        = " & odbcReader.Item("protocol").ToString)
            FormDebug.DispDebugMessage(DebugF_JboxConfig, "proxy_basic     = " & odbcReader.Item("proxy_basic").ToString)
            FormDebug.DispDebugMessage(DebugF_JboxConfig, "proxy_user      = " & odbcReader.Item("proxy_user").ToString)
            FormDebug.DispDebugMessage(DebugF_JboxConfig, "proxy_password  = " & "********")
            Db_proxy_addr = odbcReader.Item("proxy_addr").ToString
            Db_proxy_port = odbcReader.Item("proxy_port").ToString
            Db_protocol = odbcReader.Item("protocol").ToString
            Db_proxy_basic = odbcReader.Item("proxy_basic").ToString
            Db_proxy_user = odbcReader.Item("proxy_user").ToString
            Db_proxy_password = odbcReader.Item("proxy_password").ToString
            odbcReader.Close()
            DsnClose70()
        Else
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The builder is cleared first so no keys are left over from the other database. The
    ''' connection string combines the DSN with Server, Database, UID, PWD and Port 5432. On an open
    ''' failure the connection is disposed and False is returned.
    ''' </summary>
    Public Function DsnOpen70() As Boolean
        'データベース接続開始
        odbcConBuilder.Clear()
        odbcConBuilder.Dsn = DSN70

        odbcConBuilder.Add("Server", DbServer)
        odbcConBuilder.Add("Database", DbDatabase70)
        odbcConBuilder.Add("UID", DbUser70)
        odbcConBuilder.Add("PWD", DbPassword70)
        odbcConBuilder.Add("Port", 5432)
        odbcCon = New System.Data.Odbc.OdbcConnection(odbcConBuilder.ToString)
        Try
            odbcCon.Open()
        Catch ex As Exception
            odbcCon.Dispose()
            odbcConBuilder.Clear()
            Return False
        End Try
        Return True
    End Function

    Public Function DsnOpen75() As Boolean
        'データベース接続開始
        odbcConBuilder.Clear()
        odbcConBuilder.Dsn = DSN75

        odbcConBuilder.Add("Server", DbServer)
        odbcConBuilder.Add("Database", DbDatabase75)
        odbcConBuilder.Add("UID", DbUser75)
        odbcConBuilder.Add("PWD", DbPassword75)
        odbcConBuilder.Add("Port", 5432)
        odbcCon = New System.Data.Odbc.OdbcConnection(odbcConBuilder.ToString)
        Try
            odbcCon.Open()
        Catch ex As Exception
            odbcCon.Dispose()
            odbcConBuilder.Clear()
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' DsnClose75 and DsnClose70 do the same thing, since both release the single shared
    ''' connection.
    ''' </summary>
    Public Sub DsnClose75()
        'データベース接続終了
        odbcCon.Dispose()
        odbcConBuilder.Clear()
    End Sub

    Public Sub DsnClose70()
        'データベース接続終了
        odbcCon.Dispose()
        odbcConBuilder.Clear()
    End Sub

    ''' <summary>
    ''' Order matters here: the timer is stopped, the ini file must load (otherwise the method
    ''' returns False and the timer stays off), then the database and config files are read, the
    ''' proxy is detected, and the timer is restarted. A failed database read still returns True,
    ''' and later ticks retry the load.
    ''' </summary>
    Public Async Function JboxSync_Init() As Task(Of Boolean)
        '初期処理

        JboxSync_TimerStop()
        TimerSync.Interval = JboxSyncTimerInerval
        If Not LoadJboxConf() Then
            Return False
        End If
        'Jboxデーターベース設定取得
        LoadConf()

        Await SetHttpProxy()     'プロキシー確認

        JboxSync_TimerStart()
        Return True
    End Function

    ''' <summary>
    ''' The timer is stopped on entry and restarted at the end, so the awaited reload and upload
    ''' work cannot overlap with another tick. Starting from 12 after LoadConf, the 12th tick
    ''' reloads.
    ''' </summary>
    Public Async Sub TimerSync_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerSync.Tick
        '定時起動処理
        TimerSync.Stop()

        '内部処理

        '打ち切りファイルチェック（デバッグ処理）
        FormDebug.Check_StopFile()
        FormDebug.Check_DebubFile()

        '設定値再読込チェック
        ReloadConfCount -= 1
        If ReloadConfCount <= 0 Then
            LoadConf()
            Await SetHttpProxy()     'プロキシー確認
        End If

        FormDebug.DispDebugMessage(DebugF_SystemFlag, "ReloadConfCount =" & ReloadConfCount.ToString)

        ' Processes pending window messages before the possibly long upload starts.
        Application.DoEvents()

        If ConfigRady Then
            '外部処理
            FormDebug.DispDebugMessage(DebugF_SyncGoFlag, "同期実行")
            Await CloudBackupUploadGo()
        End If

        TimerSync.Start()
    End Sub

    ''' <summary>
    ''' Resets the mode to direct, rebuilds SyncUri, then tries the config-file proxy, the database
    ''' proxy and the system default, in that order, keeping the first that works. Each test posts
    ''' "TEST" as sid and counts as success only when the reply contains "Auth Error 001". If all
    ''' three fail, the mode stays at direct.
    ''' </summary>
    Private Async Function SetHttpProxy() As Task(Of HttpProxyMode)
        'プロキシー

        'デフォルト設定
        HttpProxyActiveMode = HttpProxyMode.HttpProxyNocheck

        '同期先確認
        SyncUri = MakeSyncUrl()

        '優先順位（指定有り、JBOX有り、WindowsIE)
        If Await TestProxy_HttpsProxyCnf() Then
            HttpProxyActiveMode = HttpProxyMode.HttpsProxyCnf
            Return HttpProxyActiveMode
        ElseIf Await TestProxy_HttpsProxyJDb() Then
            HttpProxyActiveMode = HttpProxyMode.HttpsProxyJDb
            Return HttpProxyActiveMode
        ElseIf Await TestProxy_HttpsProxySys() Then
            HttpProxyActiveMode = HttpProxyMode.HttpsProxySys
            Return HttpProxyActiveMode
        End If
        Return HttpProxyActiveMode
    End Function

    ''' <summary>
    ''' Reads the port from proxyPort (or proxy_port), the host from ProxyHttp (or ProxyHttps), and
    ''' the credentials from ProxyHttpsId and ProxyHttpsPw. It tests only when the port contains
    ''' digits and a host is given.
    ''' </summary>
    Private Async Function TestProxy_HttpsProxyCnf() As Task(Of Boolean)
        'Proxy設定使用確認

        Dim WProxy_proxy_http As String
        Dim WProxy_proxy_port As String
        Dim WProxy_proxy_id As String
        Dim WProxy_proxy_pw As String

        WProxy_proxy_port = ConfigReadEnv("proxyPort")
        If WProxy_proxy_port.Length = 0 Then WProxy_proxy_port = ConfigReadEnv("proxy_port")
        Dim Result As Match = Regex.Match(WProxy_proxy_port, "(-?)([0-9]+)")
        If Result.Success Then
            If Result.Groups(1).Value > "" Then Return False
            If Result.Groups(2).Value < "" Then Return False

            WProxy_proxy_http = ConfigReadEnv("ProxyHttp")
            If WProxy_proxy_http.Length = 0 Then WProxy_proxy_http = ConfigReadEnv("ProxyHttps")

            If WProxy_proxy_http.Length > 0 Then
                WProxy_proxy_id = ConfigReadEnv("ProxyHttpsId")
                WProxy_proxy_pw = ConfigReadEnv("ProxyHttpsPw")
                If Await TestProxy_HttpsProxy(WProxy_proxy_http, WProxy_proxy_port, WProxy_proxy_id, WProxy_proxy_pw, SyncUri) Then Return True
            End If

        End If
        Return False
    End Function

    ''' <summary>
    ''' Uses the m_network values. Basic credentials are sent only when proxy_basic is "1", and the
    ''' password goes through cfDecodeString first; otherwise empty credentials are used.
    ''' </summary>
    Private Async Function TestProxy_HttpsProxyJDb() As Task(Of Boolean)
        'Proxy JBOX設定使用確認

        Dim WProxy_proxy_http As String
        Dim WProxy_proxy_port As String
        Dim WProxy_proxy_id As String
        Dim WProxy_proxy_pw As String

        WProxy_proxy_port = Db_proxy_port
        FormDebug.DispDebugMessage(DebugF_ProxyMode, "TestProxy_HttpsProxyJDb()")
        Dim Result As Match = Regex.Match(WProxy_proxy_port, "(-?)([0-9]+)")
        If Result.Success Then
            If Result.Groups(1).Value > "" Then Return False
            If Result.Groups(2).Value < "" Then Return False

            WProxy_proxy_http = Db_proxy_addr
            FormDebug.DispDebugMessage(DebugF_ProxyMode, "WProxy_proxy_http = " & WProxy_proxy_http)
            If WProxy_proxy_http.Length > 0 Then
                If Db_proxy_basic = "1" Then
                    WProxy_proxy_id = Db_proxy_user
                    WProxy_proxy_pw = cfDecodeString(Db_proxy_password)
                    If Await TestProxy_HttpsProxy(WProxy_proxy_http, WProxy_proxy_port, WProxy_proxy_id, WProxy_proxy_pw, SyncUri) Then Return True
                Else
                    If Await TestProxy_HttpsProxy(WProxy_proxy_http, WProxy_proxy_port, "", "", SyncUri) Then Return True
                End If
            End If


        End If
        Return False
    End Function

    ''' <summary>
    ''' A plain HttpClient applies the default system proxy settings. The 3-second timeout and the
    ''' swallowed exceptions leave the reply empty on any failure, which makes the test return
    ''' False.
    ''' </summary>
    Private Async Function TestProxy_HttpsProxySys() As Task(Of Boolean)
        'Proxy Windows設定使用確認

        Dim client2 As New System.Net.Http.HttpClient()
        Dim contents As New System.Net.Http.MultipartFormDataContent()
        Dim res As String = ""
        contents.Add(New System.Net.Http.StringContent("TEST"), "sid")
        client2.Timeout = TimeSpan.FromSeconds(3)

        Try
            '同期要求 
            Dim result2 As System.Net.Http.HttpResponseMessage = Await client2.PostAsync(SyncUri, contents)

            '結果を取り出し 
            res = Await result2.Content.ReadAsStringAsync()

        Catch ex As Exception

        End Try
        client2.Dispose()

        Dim mResult As Match = Regex.Match(res, "Auth Error 001")
        If mResult.Success Then
            Return True
        End If
        Return False
    End Function

    Private Async Function TestProxy_HttpsProxy(Proxy_http As String, Proxy_port As String, Proxy_id As String, Proxy_pw As String, SyncUri As String) As Task(Of Boolean)
        'ProxyJBOX設定使用

        Dim handler As New System.Net.Http.HttpClientHandler

        FormDebug.DispDebugMessage(DebugF_ProxyTest, "TestProxy_HttpsProxy(" & Proxy_http & " , " & Proxy_port & " , " & Proxy_id & " , " & "********" & " , " & SyncUri & " )")

        '空時は処理終
        If Proxy_http.Length = 0 Then Return False

        Dim Result As Match = Regex.Match(Proxy_http, "(http://|https://)?([^:/]+)")
        If Result.Success Then Proxy_http = Result.Groups(2).Value

        ' Uses the first run of digits in the port. For example, "8080" stays 8080, and text with
        ' no digits falls back to 80.
        Result = Regex.Match(Proxy_port, "(\d+)")
        If Result.Success Then
            Proxy_port = Result.Groups(1).Value
        Else
            Proxy_port = "80"
        End If
        handler.Proxy = New System.Net.WebProxy("http://" & Proxy_http & ":" & Proxy_port)
        handler.Proxy.Credentials = New System.Net.NetworkCredential(Proxy_id, Proxy_pw)
        handler.UseProxy = True
        Dim client2 As New System.Net.Http.HttpClient(handler)
        Dim contents As New System.Net.Http.MultipartFormDataContent()
        Dim res As String = ""
        contents.Add(New System.Net.Http.StringContent("TEST"), "sid")
        client2.Timeout = TimeSpan.FromSeconds(3)
        Try
            '同期要求 
            Dim result2 As System.Net.Http.HttpResponseMessage = Await client2.PostAsync(SyncUri, contents)

            '結果を取り出し 
            res = Await result2.Content.ReadAsStringAsync()

        Catch ex As Exception

        End Try
        client2.Dispose()

        Result = Regex.Match(res, "Auth Error 001")
        If Result.Success Then
            HttpProxy_proxy_url = "http://" & Proxy_http & ":" & Proxy_port
            HttpProxy_proxy_id = Proxy_id
            HttpProxy_proxy_pw = Proxy_pw
            FormDebug.DispDebugMessage(DebugF_ProxyTest, "Return True")
            Return True
        End If
        FormDebug.DispDebugMessage(DebugF_ProxyTest, "Return False")
        Return False
    End Function

    ''' <summary>
    ''' Refreshes SyncUri from the current configuration before sending, so a changed JboxSyncURL
    ''' takes effect without a proxy re-test.
    ''' </summary>
    Public Async Function CloudBackupUploadGo() As Task
        If Not ConfigRady Then Return

        SyncUri = MakeSyncUrl()

        Await SyncFileN()
    End Function


    ''' <summary>
    ''' A round returns False when there is nothing to send, when the reply names no file, or when
    ''' the upload fails, so the loop ends early in any of those cases.
    ''' </summary>
    Public Async Function SyncFileN As Task
        For SendFileNum = 0 To SendFileLimit - 1
            Dim ResultTmp As Boolean = Await SyncFile1()
            If ResultTmp = False Then
                Exit For
            End If
        Next
        Return
    End Function

    ''' <summary>
    ''' Each round rescans the directory and posts the list. The reply must contain "New Upload
    ''' n:name&lt;BR&gt;", where the name uses only letters, digits, "_", "-" and "."; only the
    ''' first such match is uploaded. SendOk and SendDv continue the loop, while anything else ends
    ''' it.
    ''' </summary>
    Public Async Function SyncFile1 As Task(Of Boolean)
        Dim respons As String = ""
        Dim SendFileFlag As Boolean = False

        FormDebug.DispDebugMessage(DebugF_SendFileFlag, "送信ファイルチェック")

        If GetBackupFileList() > 0 Then
            respons = Await CheckBackupFileHttp()
            FormDebug.DispDebugMessage(DebugF_SendFileFlag, respons)
        Else
            FormDebug.DispDebugMessage(DebugF_SendFileFlag, "= Sendfile None =================")
            SendFileFlag = False
            Return SendFileFlag
        End If

        Dim MR As Match
        'New Upload 1:sync-nen-s.png<BR>

        Dim ResultTmp As SyncFileResult

        MR = Regex.Match(respons, "New Upload ([0-9]+):([0-9a-zA-Z_\-\.]+)<BR>")
        If MR.Success Then
            ResultTmp = Await SyncFile1http(CInt(MR.Groups(1).Value), MR.Groups(2).Value)
            Select Case ResultTmp
                Case SyncFileResult.SendOk
                    SendFileFlag = True
                Case SyncFileResult.SendDv
                    SendFileFlag = True
                Case SyncFileResult.SendNg
                    SendFileFlag = False
            End Select
        Else
            SendFileFlag = False
        End If

        Return SendFileFlag
    End Function

    ''' <summary>
    ''' Builds a client that matches HttpProxyActiveMode: the stored proxy for Cnf and JDb, the
    ''' default client for Sys, and a handler with UseProxy off otherwise. It then posts the
    ''' credentials, the GUID and FileSendList with a 10-second timeout. Any failure yields an empty
    ''' reply.
    ''' </summary>
    Public Async Function CheckBackupFileHttp() As Task(Of String)
        Dim handler As System.Net.Http.HttpClientHandler
        Dim client As System.Net.Http.HttpClient

        Select Case HttpProxyActiveMode
            Case HttpProxyMode.HttpsProxyCnf
                FormDebug.DispDebugMessage(DebugF_ProxyMode, "プロキシー HttpProxyMode.HttpsProxyCnf")
                handler = New System.Net.Http.HttpClientHandler
                handler.Proxy = New System.Net.WebProxy(HttpProxy_proxy_url)
                handler.Proxy.Credentials = New System.Net.NetworkCredential(HttpProxy_proxy_id, HttpProxy_proxy_pw)
                handler.UseProxy = True
                client = New System.Net.Http.HttpClient(handler)
            Case HttpProxyMode.HttpsProxyJDb
                FormDebug.DispDebugMessage(DebugF_ProxyMode, "プロキシー HttpProxyMode.HttpsProxyJDb")
                handler = New System.Net.Http.HttpClientHandler
                handler.Proxy = New System.Net.WebProxy(HttpProxy_proxy_url)
                handler.Proxy.Credentials = New System.Net.NetworkCredential(HttpProxy_proxy_id, HttpProxy_proxy_pw)
                handler.UseProxy = True
                client = New System.Net.Http.HttpClient(handler)
            Case HttpProxyMode.HttpsProxySys
                FormDebug.DispDebugMessage(DebugF_ProxyMode, "プロキシー Windows設定")
                client = New System.Net.Http.HttpClient()
            Case Else
                FormDebug.DispDebugMessage(DebugF_ProxyMode, "プロキシー 直接")
                handler = New System.Net.Http.HttpClientHandler
                handler.UseProxy = False
                client = New System.Net.Http.HttpClient(handler)
        End Select

        Dim contents As New System.Net.Http.MultipartFormDataContent()
        Dim res As String = ""
        contents.Add(New System.Net.Http.StringContent(Db_license_key), "sid")
        contents.Add(New System.Net.Http.StringContent(Db_passwd), "spw")
        contents.Add(New System.Net.Http.StringContent("CB"), "ConType")
        contents.Add(New System.Net.Http.StringContent(SyncGuid), "SyncGuid")
        contents.Add(New System.Net.Http.StringContent(FileSendList), "FileSendList")
        client.Timeout = TimeSpan.FromSeconds(10)
        Try
            Dim result2 As System.Net.Http.HttpResponseMessage = Await client.PostAsync(SyncUri, contents)
            '結果を取り出し 
            res = Await result2.Content.ReadAsStringAsync()
        Catch ex As Exception

        End Try
        client.Dispose()

        Return res
    End Function

    ''' <summary>
    ''' Sends the file chunk by chunk starting at offset 0. For example, a 262144000-byte file goes
    ''' as 104857600 at 0, 104857600 at 104857600, then 52428800 at 209715200, each returning
    ''' SendDv. A zero-length file sends nothing and returns SendOk, the enum's zero value.
    ''' </summary>
    Public Async Function SyncFile1http(n As Integer, fn As String) As Task(Of SyncFileResult)

        Dim resWk As SyncFileResult
        Dim resSendResult As SyncFileResult

        SyncFile1http_FilePath = BackupDataPath & "\" & fn
        Dim finfo As New System.IO.FileInfo(SyncFile1http_FilePath)    'ファイルデータ

        ' CInt throws OverflowException for files longer than 2147483647 bytes.
        SyncFile1http_FileSize = CInt(finfo.Length)
        SyncFile1http_FileDate = File.GetLastWriteTime(SyncFile1http_FilePath).ToString("yyyy/MM/dd HH:mm:ss")
        SyncFile1http_FilePointS = 0
        SyncFile1http_FilePointE = 0
        Do
            If SyncFile1http_FileSize <= SyncFile1http_FilePointS Then
                Exit Do
            End If
            resWk = Await SyncFile1httpDiv(n, fn, SyncFile1http_FilePath, SyncFile1http_FileDate, SyncFile1http_FileSize, SyncFile1http_FilePointS)
            Select Case resWk
                Case SyncFileResult.SendOk
                    SyncFile1http_FilePointS = SyncFile1http_FilePointE
                    resSendResult = SyncFileResult.SendOk
                Case SyncFileResult.SendDv
                    SyncFile1http_FilePointS = SyncFile1http_FilePointE
                    resSendResult = SyncFileResult.SendDv
                Case SyncFileResult.SendNg
                    '送信時区切り
                    make_SyncGuid()

                    SyncFile1http_SendSizeTmp = SyncFile1http_SendSizeTmp \ 2
                    SyncFile1http_FilePointS = 0
                    If SyncFile1http_SendSizeTmp < SendSizeMin Then
                        resSendResult = SyncFileResult.SendNg
                        Exit Do
                    End If
            End Select
        Loop
        ' Resets the chunk size so that the next file starts again at SendSizeMax.
        SyncFile1http_SendSizeTmp = SendSizeMax
        Return resSendResult
    End Function

    ''' <summary>
    ''' Posts one chunk at FilePoint. Mode is "ALL" (result SendOk) only when the whole file fits in
    ''' one chunk starting at 0; otherwise it is "DIV" (SendDv). In Sys mode the handler keeps its
    ''' default proxy behaviour.
    ''' </summary>
    Public Async Function SyncFile1httpDiv(n As Integer, fn As String, fnp As String, fd As String, FileSize As Integer, FilePoint As Integer) As Task(Of SyncFileResult)

        Dim handler As New System.Net.Http.HttpClientHandler
        Select Case HttpProxyActiveMode
            Case HttpProxyMode.HttpsProxyCnf, HttpProxyMode.HttpsProxyJDb
                handler.Proxy = New System.Net.WebProxy(HttpProxy_proxy_url)
                handler.Proxy.Credentials = New System.Net.NetworkCredential(HttpProxy_proxy_id, HttpProxy_proxy_pw)
            Case HttpProxyMode.HttpProxyNocheck, HttpProxyMode.HttpsProxyNon
                handler.UseProxy = False
        End Select
        Dim client2 As New System.Net.Http.HttpClient(handler)
        Dim contents As New System.Net.Http.MultipartFormDataContent()
        Dim res As String = ""
        Dim Mode As String = "DIV"

        Dim resSendResult As SyncFileResult = SyncFileResult.SendDv

        Try
            '分割ファイル取得
            Dim _SendSizeTmp As Integer

            Using backupFile As New FileStream(fnp, FileMode.Open, FileAccess.Read)
                _SendSizeTmp = SyncFile1http_SendSizeTmp
                ' Shrinks the final chunk to the bytes that remain. For example, FileSize 150 with
                ' FilePoint 100 and a chunk size of 100 sends 50.
                If FileSize <= FilePoint + _SendSizeTmp Then
                    If FilePoint = 0 Then
                        '全量(分割終)
                        Mode = "ALL"
                        resSendResult = SyncFileResult.SendOk
                    End If
                    _SendSizeTmp = FileSize - FilePoint
                End If

                '送信データ設定
                contents.Add(New System.Net.Http.StringContent(Db_license_key), "sid")
                contents.Add(New System.Net.Http.StringContent(Db_passwd), "spw")
                contents.Add(New System.Net.Http.StringContent("CB"), "ConType")
                contents.Add(New System.Net.Http.StringContent(SyncGuid), "SyncGuid")
                contents.Add(New System.Net.Http.StringContent(fd), "FileDate")
                contents.Add(New System.Net.Http.StringContent(FileSize.ToString), "FileSize")
                contents.Add(New System.Net.Http.StringContent(FilePoint.ToString), "FilePos")
                contents.Add(New System.Net.Http.StringContent(_SendSizeTmp.ToString), "SizeDiv")
                contents.Add(New System.Net.Http.StringContent(Mode), "Mode")

                ' The chunk is copied into the shared buffer, and ByteArrayContent sends only its
                ' first _SendSizeTmp bytes.
                backupFile.Seek(FilePoint, System.IO.SeekOrigin.Begin)
                backupFile.Read(SyncFile1http_Buffer, 0, _SendSizeTmp)

                Dim content As New System.Net.Http.ByteArrayContent(SyncFile1http_Buffer, 0, _SendSizeTmp)
                content.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue("application/octet-stream")

                ' The data part is posted under the form field "FileName", with fn as its file
                ' name.
                contents.Add(content, "FileName", fn)
            End Using

            client2.Timeout = TimeSpan.FromSeconds(30)
            Try
                Dim result2 As System.Net.Http.HttpResponseMessage = Await client2.PostAsync(SyncUri, contents)
                '結果を取り出し
                res = Await result2.Content.ReadAsStringAsync()
                ' A non-success status or an exception returns SendNg without advancing
                ' FilePointE.
                If Not result2.IsSuccessStatusCode Then Return SyncFileResult.SendNg
            Catch ex As Exception
                Return SyncFileResult.SendNg
            End Try

            ' Recorded only after a successful post; SyncFile1http moves its start offset here.
            SyncFile1http_FilePointE = FilePoint + _SendSizeTmp

            Return resSendResult
        Catch ex As Exception
        Finally
            client2.Dispose()
        End Try

        ' Reached when opening or reading the file throws, which the outer Catch swallows.
        Return SyncFileResult.SendNg
    End Function

End Module
