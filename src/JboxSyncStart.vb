''' <summary>
''' Starts the program with no main window: Main sets the folder and GUID, installs a Windows Forms
''' synchronization context and runs the message loop. JboxSync_Start runs once at the first idle,
''' then exits if JboxSync_Init fails.
''' </summary>
Module JboxSyncStart
    '起動処理（メインウィンドウなし）
    Public Sub Main()
        ConfigPath = Application.StartupPath
        make_SyncGuid()
        'フォームなしの Application.Run() では Await の戻り先がUIスレッドにならないため設定
        System.Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext)
        AddHandler Application.Idle, AddressOf JboxSync_Start
        Application.Run()
    End Sub

    Private Async Sub JboxSync_Start(ByVal sender As Object, ByVal e As EventArgs)
        RemoveHandler Application.Idle, AddressOf JboxSync_Start
        If Not Await JboxSync_Init() Then Application.Exit()
    End Sub
End Module
