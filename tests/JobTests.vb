''' <summary>
''' One test for each job, run from FrmMain as a user runs it.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' Only the start of the completion message is compared, with Assert.StartsWith, so any text
    ''' SubMsg adds after it does not affect the test.
    ''' </summary>
    Const MSG_COMPLETE_TEXT = "Firmware of ZALMENEX-R03D was updated to 1.30. "

    <Fact>
    Public Sub Start_OpensTheUpdaterWindow()
        Dim form As FrmMain = ShowMain()

        ' These values are what FrmMain_Load's Init routines leave behind: a title with the
        ' version, the IP box as four three-digit octets, a hidden progress bar, an empty progress
        ' label and a running TimWait.
        Assert.Equal("ZALMENEX-R03D Updater(Version.1.30)", form.Text)
        Assert.Equal("192.168.000.001", form.MaskedTxtIp.Text)
        Assert.False(form.PrgBarUpdate.Visible)
        Assert.Equal("", form.LblProgress.Text)
        Assert.True(form.TimWait.Enabled)
    End Sub

    <Fact>
    Public Sub GuiVersion_ShowsTheUpdaterVersion()
        Dim form As FrmMain = ShowMain()

        Assert.Equal("ZALMENEX-R03D_Version 1.30 Updater", RunToMessage(AddressOf form.GUIVersionToolStripMenuItem.PerformClick))
    End Sub

    <Fact>
    Public Sub Version_ShowsTheVersionsThatTheDeviceHolds()
        Dim form As FrmMain = ShowMain(IP_STAND_IN)

        Assert.Equal(vbCrLf & "Package Version:  1.30" & vbCrLf & vbCrLf & "MainCpu:  1.30" & vbCrLf & vbCrLf & "RemoteCpu:  1.10",
                     RunToMessage(AddressOf form.VERSIONToolStripMenuItem.PerformClick))
    End Sub

    <Fact>
    Public Sub DetailVersion_ShowsTheDestinationThatVersionRead()
        Dim form As FrmMain = ShowMain(IP_STAND_IN)
        ' VERSION is clicked first so that the detail view has a destination read from the device;
        ' W(WL/WM/WH) belongs to plan code &H76, which RuleTests maps to TYPE_CH_PLAN_J_WL_WM_WH.
        RunToMessage(AddressOf form.VERSIONToolStripMenuItem.PerformClick)

        Assert.Equal("ZALMENEX-R03D Version 1.30 Updater" & vbCrLf & vbCrLf & "GUI Version: 1.00" & vbCrLf & vbCrLf & "Date: 200917A" & vbCrLf & vbCrLf & "Destination: W(WL/WM/WH)",
                     RunToMessage(AddressOf form.GUIDetailVersionToolStripMenuItem.PerformClick))
    End Sub

    <Fact>
    Public Sub Update_WritesEveryImageIntoTheDevice()
        Dim form As FrmMain = ShowMain(IP_STAND_IN)

        Assert.StartsWith(MSG_COMPLETE_TEXT, RunToMessage(AddressOf form.BtnUpdate.PerformClick))
        ' BtnUpdate_Click's closing steps run after UpdateTarget on every path, so the bar is
        ' hidden, the IP box is writable and the button is enabled again.
        Assert.False(form.PrgBarUpdate.Visible)
        Assert.False(form.MaskedTxtIp.ReadOnly)
        Assert.True(form.BtnUpdate.Enabled)

        ' BtnUpdate_Click has already disconnected, so the test connects again and reads each
        ' memory back, page by page, against its image.
        Assert.True(ConnectTarget())
        Try
            AssertImage(AddressOf CmdMainCpuFlashPageRead, MAIN_CPU_PAGE_SIZE, ImageBytes(TYPE_MAIN_CPU))
            Assert.True(CmdMainCpuSelectCfgFlash(CFG_FLASH_A))
            ' CmdCfgFlashPageRead takes no flash argument, so the select just before it decides
            ' whether flash A or flash B is read.
            AssertImage(AddressOf CmdCfgFlashPageRead, CFG_PAGE_SIZE, ImageBytes(TYPE_FPGA), True)
            Assert.True(CmdMainCpuSelectCfgFlash(CFG_FLASH_B))
            AssertImage(AddressOf CmdCfgFlashPageRead, CFG_PAGE_SIZE, ImageBytes(TYPE_FPGA_2), True)
            AssertImage(AddressOf CmdRmFlashPageRead, RM_CPU_PAGE_SIZE, ImageBytes(TYPE_RM_CPU))
            AssertImage(AddressOf CmdTestReadRxEepromPage, RX_EEPROM_PAGE_SIZE, ImageBytes(TYPE_CH_PLAN_J_WL_WM_WH))
            ' Rebooted: back in application mode.
            Assert.True(CmdTestReadRmCpuVersion(RemoteCpuVersion))
        Finally
            ' The connection is closed in Finally, so a failed assertion does not leave it open
            ' for the next test.
            DisconnectTarget()
        End Try
    End Sub

End Class
