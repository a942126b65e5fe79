''' <summary>
''' デバッグウィンドウ（CloudBackupDebugOn.txt / CloudBackupDebugOff.txt / CloudBackupStop.txt）
''' </summary>
Public Class FormDebug
    Inherits Form

    ''' <summary>
    ''' Read-only multiline box that fills the form. DispDebugMessage only ever appends to it, and
    ''' the tests read its Text.
    ''' </summary>
    Friend TextDebug As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .ReadOnly = True}

    Public Sub New()
        Text = "JboxSync Debug"
        Controls.Add(TextDebug)
    End Sub

    ''' <summary>
    ''' Writes only when the global DebugOn and the caller's own switch are both true, so turning
    ''' DebugOn off silences every switch at once.
    ''' </summary>
    Public Sub DispDebugMessage(ByVal DebugSwitch As Boolean, ByVal Message As String)
        If DebugOn AndAlso DebugSwitch Then TextDebug.AppendText(Message & vbCrLf)
    End Sub

    Public Sub Check_StopFile()
        ' The timer is stopped first so that no further tick runs before the program exits on the
        ' next idle.
        If IO.File.Exists(ConfigPath & "\" & CloudBackupStop_file) Then
            JboxSync_TimerStop()
            'TimerSync_Tick の Application.DoEvents() が終了要求を消すため、メッセージループが空いてから終了
            AddHandler Application.Idle, Sub(sender, e) Application.Exit()
        End If
    End Sub

    Public Sub Check_DebubFile()
        ' The On file wins when both files exist. With neither file, the switches and the window
        ' stay as they were.
        If IO.File.Exists(ConfigPath & "\" & CloudBackupDebugOn_file) Then
            SetDebugSwitch(True)
            Show()
        ElseIf IO.File.Exists(ConfigPath & "\" & CloudBackupDebugOff_file) Then
            SetDebugSwitch(False)
            Hide()
        End If
    End Sub

    ''' <summary>
    ''' DebugOn and every DebugF_ flag are always set together to the same value.
    ''' </summary>
    Private Sub SetDebugSwitch(ByVal SwitchOn As Boolean)
        DebugOn = SwitchOn
        DebugF_SendFileList = SwitchOn
        DebugF_SendFileFlag = SwitchOn
        DebugF_SystemFlag = SwitchOn
        DebugF_ProxyMode = SwitchOn
        DebugF_ProxyTest = SwitchOn
        DebugF_SyncGoFlag = SwitchOn
        DebugF_JboxConfig = SwitchOn
    End Sub
End Class
