''' <summary>
''' The main window: its Load runs the Init... routines, and its timer, menu items and UPDATE
''' button run the modules' jobs.
''' </summary>
Public Class FrmMain

    Private Sub FrmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' A second copy ends at once.
        If PrevInstance() = True Then End

        InitDefine()                ' before TargetInfo is read
        InitForm()
        InitTextBox()
        InitLbl()
        InitProgressBar()
        InitTimer()
        InitToolStrip()
    End Sub

    Private Sub TimWait_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimWait.Tick
        JobTimer()
    End Sub

    Private Sub GUIVersionToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles GUIVersionToolStripMenuItem.Click
        Tl_Gui_Version_Job()
    End Sub

    Private Sub GUIDetailVersionToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles GUIDetailVersionToolStripMenuItem.Click
        Tl_Gui_Detail_Version_Job()
    End Sub

    Private Sub VERSIONToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles VERSIONToolStripMenuItem.Click
        Tl_Version_Job()
    End Sub

    ''''''''''''''''''''''''''''''
    '
    ' UPDATE
    '
    ''''''''''''''''''''''''''''''
    Private Sub BtnUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnUpdate.Click

        Dim intMsg As Integer

        If CheckIPAddress(MaskedTxtIp.Text) = False Then
            SubMsg(MSG_ERR_IPADDRESS)
            Exit Sub
        End If

        ControlReadOnlyTextBox(True)
        BtnUpdate.Enabled = False
        ControlVisibleProgressBar(True)
        ControlVisibleProgressBarLabel(True)

        intMsg = UpdateTarget()

        ' Whichever way it ended, the connection is closed and the form is given back.
        DisconnectTarget()
        ControlVisibleProgressBar(False)
        ControlVisibleProgressBarLabel(False)
        BtnUpdate.Enabled = True
        ControlReadOnlyTextBox(False)

        SubMsg(intMsg)
    End Sub

    ''' <summary>
    ''' Connects, checks the target, enters boot mode, updates every part and reboots the target.
    ''' </summary>
    ''' <returns>the message to show (MSG_COMPLETE or an MSG_ERR_)</returns>
    Private Function UpdateTarget() As Integer

        ControlBarStyleProgressBar(STYLE_MARQUEE)
        PutProgressBarMsg(UPDATE_MSG_TCP_CONECT)
        If ConnectTarget() = False Then Return (MSG_ERR_TARGET)
        If CheckTarget() = False Then Return (MSG_ERR_TARGET)
        If CheckDestination(WriteDestinationType) = False Then Return (MSG_ERR_TARGET)

        PutProgressBarMsg(UPDATE_MSG_ENTER_BOOT)
        If CmdMainCpuEnterSelfProgram() = False Then Return (MSG_ERR_UPDATE)
        SoftWait(WAIT_3SEC)

        If Update_MainCPU() = False Then Return (MSG_ERR_UPDATE)
        ControlBarStyleProgressBar(STYLE_MARQUEE)
        PutProgressBarMsg(UPDATE_MSG_PREPARE_FPGA)
        If Update_FPGA(CFG_FLASH_A, TYPE_FPGA, UPDATE_MSG_TYPE_FPGA_1) = False Then Return (MSG_ERR_UPDATE)
        If Update_FPGA(CFG_FLASH_B, TYPE_FPGA_2, UPDATE_MSG_TYPE_FPGA_2) = False Then Return (MSG_ERR_UPDATE)
        If Update_Rm_CPU() = False Then Return (MSG_ERR_UPDATE)
        If Update_Ch_Plan() = False Then Return (MSG_ERR_UPDATE)

        ControlBarStyleProgressBar(STYLE_MARQUEE)
        PutProgressBarMsg(UPDATE_MSG_RESET)
        CmdMainCpuRebootRequest()

        Return (MSG_COMPLETE)
    End Function

End Class
