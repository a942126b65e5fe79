''' <summary>
''' Tests uploads against the cloud server: a full CloudBackupUploadGo run, one file sent in pieces
''' by SyncFile1http, giving up on an unreachable server, and the cap on how many files
''' GetBackupFileList takes.
''' </summary>
Public Class UploadTests
    Private Shared Function Stored(fileName As String) As String
        Return Path.Combine(CloudStore, Path.GetFileName(fileName))
    End Function

    <Fact>
    Public Async Function CloudBackupUploadGo_LeavesTheBackupFilesOnTheServer_ThenUploadsNothing() As Task
        Dim dir = NewConfigPath()
        Dim id = Guid.NewGuid().ToString("N")
        ' These three backup extensions must be sent. The .txt file written beside them must stay
        ' behind.
        Dim files = {BackupFile(dir, id & ".jzp7", 2000), BackupFile(dir, id & ".jzp75", 10), BackupFile(dir, id & ".img", 300)}
        BackupFile(dir, id & ".txt", 5)
        Assert.True(Await StartIn(dir))

        Await CloudBackupUploadGo()
        For Each f In files
            Assert.Equal(File.ReadAllBytes(f), File.ReadAllBytes(Stored(f)))
            ' The server sets each stored file's write time from the sent date, so the times are
            ' compared to the second in the format both sides use.
            Assert.Equal(File.GetLastWriteTime(f).ToString("yyyy/MM/dd HH:mm:ss"), File.GetLastWriteTime(Stored(f)).ToString("yyyy/MM/dd HH:mm:ss"))
        Next
        Assert.False(File.Exists(Stored(id & ".txt")))

        ' same name and date on the server: new bytes under the old date are not sent
        Dim uploaded = File.ReadAllBytes(files(0))
        Dim written = File.GetLastWriteTime(files(0))
        ' Overwrites files(0) with new random bytes, then puts its old write time back, so only
        ' the content differs from the server's copy.
        BackupFile(dir, id & ".jzp7", 2000)
        File.SetLastWriteTime(files(0), written)
        Await CloudBackupUploadGo()
        Assert.Equal(uploaded, File.ReadAllBytes(Stored(files(0))))
    End Function

    <Fact>
    Public Async Function SyncFile1http_LargerThanThePiece_ArrivesWholeInPieces() As Task
        Dim dir = NewConfigPath()
        Dim name = Guid.NewGuid().ToString("N") & ".jzp75"
        Dim f = BackupFile(dir, name, SendSizeMin * 2 + 12345)
        Assert.True(Await StartIn(dir))
        ' With pieces of SendSizeMin, a file of 2 × SendSizeMin + 12345 bytes needs three pieces.
        SyncFile1http_SendSizeTmp = SendSizeMin
        Try
            Assert.Equal(SyncFileResult.SendDv, Await SyncFile1http(1, name))
        Finally
            ' The piece size is shared state that other tests start from, so it is restored in
            ' Finally.
            SyncFile1http_SendSizeTmp = SendSizeMax
        End Try
        Assert.Equal(File.ReadAllBytes(f), File.ReadAllBytes(Stored(f)))
    End Function

    <Fact>
    Public Async Function SyncFile1http_ServerUnreachable_HalvesThePieceThenGivesUp() As Task
        Dim dir = NewConfigPath()
        BackupFile(dir, "unsent.img", 100)
        Assert.True(Await StartIn(dir))
        ' No server answers at this address, so every piece fails whatever its size.
        SyncUri = "http://127.0.0.1:9/Sync/"
        SyncFile1http_SendSizeTmp = SendSizeMax
        Try
            Assert.Equal(SyncFileResult.SendNg, Await SyncFile1http(1, "unsent.img"))
            ' given up below the smallest piece; the next file starts again from the whole piece
            Assert.Equal(SendSizeMax, SyncFile1http_SendSizeTmp)
        Finally
            SyncFile1http_SendSizeTmp = SendSizeMax
        End Try
    End Function

    <Fact>
    Public Sub GetBackupFileList_ListsAtMostTheLimit()
        Dim dir = NewConfigPath()
        ' Set by hand from ConfigPath, since no start runs in this test.
        BackupDataPath = ConfigPath & "\" & BackupPathSub
        BackupFile(dir, "a.jzp7", 1)
        BackupFile(dir, "b.jzp7", 1)
        BackupFile(dir, "c.img", 1)
        BackupSendLimitCount = 2
        Try
            ' Of the three matching files, only two are counted and listed.
            Assert.Equal(2, GetBackupFileList())
            Assert.Equal(2, BackupFileList.Count)
        Finally
            ' Puts the limit back to 200 for later tests.
            BackupSendLimitCount = 200
        End Try
    End Sub
End Class
