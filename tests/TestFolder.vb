''' <summary>
''' The program's folder for one test: JBOXLogin.ini, CloudBackup.conf and UserData/AutoBackup, as the README's start lays them.
''' </summary>
Module TestFolder
    Public Const StubRun As String = "/tmp/jbox-stubs"
    Public Const CloudStore As String = StubRun & "/store"

    Public Function NewConfigPath(Optional cloudHost As String = "127.0.0.1", Optional confLines As String = "") As String
        Dim dir = Path.Combine(Path.GetTempPath(), "jboxsync-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(dir, "UserData", "AutoBackup"))
        File.WriteAllText(Path.Combine(dir, "JBOXLogin.ini"), "dbServer=(local)" & vbLf)
        File.WriteAllText(Path.Combine(dir, "CloudBackup.conf"), "JboxSyncURL=" & cloudHost & ":5080/Sync/" & vbLf & "JboxSyncHttps=Off" & vbLf & confLines)
        ConfigPath = dir
        ConfVal.Clear()
        ' the debug window made on a test's thread must not take the awaits of the tests to a thread with no message loop
        System.Windows.Forms.WindowsFormsSynchronizationContext.AutoInstall = False
        DebugOn = False
        Return dir
    End Function

    ''' <summary>The program's start: JboxSync_Init in the folder, the timer left to the test.</summary>
    Public Async Function StartIn(dir As String) As Task(Of Boolean)
        ConfigPath = dir
        Dim started = Await JboxSync_Init()
        JboxSync_TimerStop()
        Return started
    End Function

    ''' <summary>One statement on JBOX's database, over the program's own connection.</summary>
    Public Sub JboxSql(sql As String, ParamArray values() As String)
        Assert.True(DsnOpen70())
        Using command = odbcCon.CreateCommand()
            command.CommandText = sql
            For Each value In values
                command.Parameters.AddWithValue("", value)
            Next
            command.ExecuteNonQuery()
        End Using
        DsnClose70()
    End Sub

    Public Function BackupFile(dir As String, name As String, size As Integer) As String
        Dim bytes(size - 1) As Byte
        Call New Random().NextBytes(bytes)
        Dim fullName = Path.Combine(dir, "UserData", "AutoBackup", name)
        File.WriteAllBytes(fullName, bytes)
        Return fullName
    End Function
End Module
