''' <summary>
''' Tests which route the sync requests take. Each test writes proxy settings into CloudBackup.conf,
''' starts the program in that folder, runs a check and reads what the local proxy logged meanwhile.
''' A proxy named in the conf is used, a wrong conf password leads to the proxy stored in the
''' database, and an unanswering proxy still lets the check reach the server.
''' </summary>
Public Class ProxyTests
    Private Const ProxyConf As String = "ProxyHttp=127.0.0.1" & vbLf & "proxyPort=8888" & vbLf & "ProxyHttpsId=jboxproxy" & vbLf
    Private Shared ReadOnly ProxyLog As String = StubRun & "/tinyproxy.log"
    Private Const CloudHost As String = "jbox-cloud" ' 127.0.0.1 in /etc/hosts (stubs/start.sh)

    ''' <summary>What tinyproxy logged since its log was the given length.</summary>
    Private Shared Function LogSince(before As Long) As String
        ' FileShare.ReadWrite lets the log be read while the proxy keeps writing it. Seeking to
        ' the old length keeps only the newer lines.
        Using log As New FileStream(ProxyLog, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            log.Seek(before, SeekOrigin.Begin)
            Return New StreamReader(log).ReadToEnd()
        End Using
    End Function

    ''' <summary>Runs the check and returns what tinyproxy logged meanwhile.</summary>
    Private Shared Async Function CheckThroughLog() As Task(Of String)
        ' The length is taken before the check so that LogSince returns only that check's lines.
        Dim before = New FileInfo(ProxyLog).Length
        Dim answer = Await CheckBackupFileHttp()
        Assert.Contains("<BR>", answer)
        Return LogSince(before)
    End Function

    Private Shared Sub SetJboxProxy(addr As String, port As String, basic As String, user As String, password As String)
        JboxSql("UPDATE m_network SET proxy_addr = ?, proxy_port = ?, proxy_basic = ?, proxy_user = ?, proxy_password = ?", addr, port, basic, user, password)
    End Sub

    <Fact>
    Public Async Function ConfiguredProxy_IsTheRouteOfTheCheckAndTheUpload() As Task
        Dim dir = NewConfigPath(CloudHost, ProxyConf & "ProxyHttpsPw=proxy-pass-1" & vbLf)
        Assert.True(Await StartIn(dir))
        Assert.Contains("POST http://" & CloudHost & ":5080/Sync/", Await CheckThroughLog())

        Dim name = Guid.NewGuid().ToString("N") & ".img"
        Dim f = BackupFile(dir, name, 300)
        Dim before = New FileInfo(ProxyLog).Length
        Await CloudBackupUploadGo()
        ' The stored copy must match byte for byte, so the upload went through the proxy whole.
        Assert.Equal(File.ReadAllBytes(f), File.ReadAllBytes(Path.Combine(CloudStore, name)))
        ' forwarded: the check, the upload, and the check that finds nothing more to send
        Assert.Equal(3, Text.RegularExpressions.Regex.Matches(LogSince(before), "Established connection").Count)
    End Function

    <Fact>
    Public Async Function WrongConfiguredPassword_JboxProxyIsTheRoute() As Task
        ' proxy-pass-1 as JBOX stores it: each character raised by its position (1, 2, 3, 4, 1, ...)
        SetJboxProxy("127.0.0.1", "8888", "1", "jboxproxy", "qtr|z/setu05")
        Try
            Dim dir = NewConfigPath(CloudHost, ProxyConf & "ProxyHttpsPw=wrong" & vbLf)
            Assert.True(Await StartIn(dir))
            Assert.Contains("POST http://" & CloudHost & ":5080/Sync/", Await CheckThroughLog())
        Finally
            ' Clears the stored proxy again in Finally, so later tests see no database proxy even
            ' if an assertion failed.
            SetJboxProxy("", "", "0", "", "")
        End Try
    End Function

    <Fact>
    Public Async Function NoProxyAnswers_TheCheckStillReachesTheServer() As Task
        ' Nothing answers as a proxy here. The log must show no POST, while CheckThroughLog still
        ' requires an answer containing <BR>.
        Dim dir = NewConfigPath(CloudHost, "ProxyHttp=127.0.0.1" & vbLf & "proxyPort=9" & vbLf)
        Assert.True(Await StartIn(dir))
        Assert.DoesNotContain("POST", Await CheckThroughLog())
    End Function
End Class
