''' <summary>
''' Checks how settings are loaded: LoadJboxConf reads the database login, and LoadConf fills the
''' Db_ values and ConfigRady. A refused login or an empty m_network table leaves ConfigRady false
''' until a reload succeeds.
''' </summary>
Public Class DatabaseTests
    <Fact>
    Public Sub LoadConf_ReadsTheLibrarySettingsThenTheConfFiles()
        NewConfigPath()
        LoadJboxConf()
        LoadConf()
        Assert.True(ConfigRady)
        Assert.Equal("SAMPLE-LIB-0001", Db_license_key)
        Assert.Equal("sample-pass", Db_passwd)
        Assert.Equal("Sample Library", Db_libname)
        Assert.Equal("", Db_proxy_addr)
        Assert.Equal("http", Db_protocol)
        Assert.Equal("0", Db_proxy_basic)
        ' JboxSyncHttps comes from the CloudBackup.conf written by NewConfigPath, not from the
        ' database.
        Assert.Equal("Off", ConfigReadEnv("JboxSyncHttps"))
    End Sub

    <Fact>
    Public Sub LoadConf_RefusedOrWithoutARow_LeavesSettingsUnreadUntilTheNextReload()
        NewConfigPath()
        LoadJboxConf()
        Dim password70 = DbPassword70
        DbPassword70 = "wrong"
        Try
            Assert.False(ReadConfigDatabase())
            LoadConf()
            Assert.False(ConfigRady)
            Assert.Equal("", ConfigReadEnv("JboxSyncURL"))
            Assert.Equal(ReloadConfCountLimit, ReloadConfCount)
        Finally
            DbPassword70 = password70
        End Try

        ' a table without its row reads as unread too, and the connection is closed
        JboxSql("DELETE FROM m_network")
        Try
            Assert.False(ReadConfigDatabase())
            ' Even on a False result, the connection must have been closed again.
            Assert.Equal(Data.ConnectionState.Closed, odbcCon.State)
        Finally
            ' Puts the row back with protocol http and no basic proxy, so the LoadConf below and
            ' later tests read a full setting again.
            JboxSql("INSERT INTO m_network VALUES (?, ?, ?, ?, ?, ?)", "", "", "http", "0", "", "")
        End Try
        LoadConf()
        Assert.True(ConfigRady)
    End Sub
End Class
