''' <summary>
''' Tests the program as a whole and its start-up steps. Whole-program tests copy the test assembly
''' under the program's exe name into a fresh folder and run it as a separate process. The other
''' tests check reading of the login and conf files, the sync URL and the debug files.
''' </summary>
Public Class StartTests
    Private Shared Function StartProgram(dir As String) As Process
        Dim exe = Path.Combine(dir, "JboxSyncV31.exe")
        File.Copy(GetType(FormDebug).Assembly.Location, exe)
        ' Shell execution is off so that the test can wait on and kill the started process.
        Return Process.Start(New ProcessStartInfo("mono", """" & exe & """") With {.UseShellExecute = False})
    End Function

    <Fact>
    Public Sub Start_EndsAtOnceWithoutJboxLogin()
        Dim dir = NewConfigPath()
        ' Without the login file the start fails and Application.Exit is called, so the process
        ' must end within 20 seconds.
        File.Delete(Path.Combine(dir, "JBOXLogin.ini"))
        Using program = StartProgram(dir)
            Assert.True(program.WaitForExit(20000))
        End Using
    End Sub

    <Fact>
    Public Sub Program_UploadsAtATick_ThenEndsOnTheStopFileAtALaterTick()
        Dim dir = NewConfigPath()
        Dim name = Guid.NewGuid().ToString("N") & ".img"
        BackupFile(dir, name, 100)
        Using program = StartProgram(dir)
            Try
                ' Staying alive past one timer interval plus 10 seconds means the first tick ran
                ' the upload without ending the program.
                Assert.False(program.WaitForExit(JboxSyncTimerInerval + 10000))
                Assert.True(File.Exists(Path.Combine(CloudStore, name)))
                ' The stop file is only seen at a later tick, which stops the timer and exits once
                ' the message loop is idle.
                File.WriteAllText(Path.Combine(dir, CloudBackupStop_file), "")
                Assert.True(program.WaitForExit(JboxSyncTimerInerval + 10000))
            Finally
                ' Kills the process only when an assertion failed before it exited, so no process
                ' outlives the test.
                If Not program.HasExited Then program.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub LoadJboxConf_ReadsDbServer()
        Dim dir = NewConfigPath()
        Assert.True(LoadJboxConf())
        Assert.Equal("localhost", DbServer)

        ' DbServer is cleared so that a False result cannot come from the value left by the first
        ' load.
        DbServer = ""
        ' A login file without a dbServer line is refused, just as a missing file is.
        File.WriteAllText(Path.Combine(dir, "JBOXLogin.ini"), "dbUser=jboxuser" & vbLf)
        Assert.False(LoadJboxConf())
        File.Delete(Path.Combine(dir, "JBOXLogin.ini"))
        Assert.False(LoadJboxConf())
    End Sub

    <Fact>
    Public Sub ReadConfig_Conf0WinsOverConf()
        Dim dir = NewConfigPath(confLines:="BackupKey=conf" & vbLf & "OnlyInConf=yes" & vbLf)
        ' The key differs in case and has spaces around the equals sign. Read first, conf0's value
        ' stays, while keys only in conf are still added.
        File.WriteAllText(Path.Combine(dir, "CloudBackup.conf0"), "BackupKey = conf0" & vbLf)
        ReadConfig(ConfigName0)
        ReadConfig(ConfigName1)
        Assert.Equal("conf0", ConfigReadEnv("backupkey"))
        Assert.Equal("yes", ConfigReadEnv("OnlyInConf"))
    End Sub

    <Fact>
    Public Sub MakeSyncUrl_FollowsJboxSyncUrlAndHttps()
        NewConfigPath()
        Db_license_key = "LIB1"
        ConfigWriteEnv("JboxSyncURL", "backup.example:8080/Sync/")
        ConfigWriteEnv("JboxSyncHttps", "On")
        ' The scheme follows JboxSyncHttps and the license key is appended as ID. Without
        ' JboxSyncURL, CloudUriDef is used.
        Assert.Equal("https://backup.example:8080/Sync/?ID=LIB1", MakeSyncUrl())
        ConfigWriteEnv("JboxSyncHttps", "Off")
        Assert.Equal("http://backup.example:8080/Sync/?ID=LIB1", MakeSyncUrl())
        ConfigDeleteEnv("JboxSyncURL")
        Assert.Equal(CloudUriDef & "?ID=LIB1", MakeSyncUrl())
    End Sub

    <Fact>
    Public Sub DebugFiles_SwitchTheWindowAndItsMessages()
        Dim dir = NewConfigPath()
        Dim window = JboxSync_V3._1.My.MyProject.Forms.FormDebug
        File.WriteAllText(Path.Combine(dir, CloudBackupDebugOn_file), "")
        window.Check_DebubFile()
        Assert.True(window.Visible)
        GetBackupFileList()
        Assert.Contains("送信ファイル候補", window.TextDebug.Text)

        File.Delete(Path.Combine(dir, CloudBackupDebugOn_file))
        File.WriteAllText(Path.Combine(dir, CloudBackupDebugOff_file), "")
        window.Check_DebubFile()
        ' Cleared only after switching off, so an empty text shows that GetBackupFileList wrote
        ' nothing.
        window.TextDebug.Clear()
        GetBackupFileList()
        Assert.Equal("", window.TextDebug.Text)
        Assert.False(window.Visible)
    End Sub
End Class
