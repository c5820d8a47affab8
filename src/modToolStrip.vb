Module modToolStrip

    Sub InitToolStrip()
        FrmMain.GUIVersionToolStripMenuItem.Enabled = True
    End Sub

    Sub Tl_Gui_Version_Job()
        SubMsg(MSG_GUI_VERSION)
    End Sub

    Sub Tl_Gui_Detail_Version_Job()
        SubMsg(MSG_GUI_DETAIL_VERSION)
    End Sub

    ''''''''''''''''''''''''''''''
    '
    ' UTILITY > VERSION
    '
    ''''''''''''''''''''''''''''''
    Sub Tl_Version_Job()

        Dim intMsg As Integer

        If CheckIPAddress(FrmMain.MaskedTxtIp.Text) = False Then
            SubMsg(MSG_ERR_IPADDRESS)
            Exit Sub
        End If

        intMsg = ReadTargetVersion()
        DisconnectTarget()
        SubMsg(intMsg)
    End Sub

    ''' <summary>
    ''' Reads the package, main CPU and remote CPU versions, then the destination for the detail
    ''' version box. A target in boot mode refuses the version reads.
    ''' </summary>
    Private Function ReadTargetVersion() As Integer

        If ConnectTarget() = False Then Return (MSG_ERR_TARGET)
        If CmdTestReadMainCpuVersion(PackageVersion, MainCpuVersion) = False Then Return (MSG_ERR_BOOT)
        If CmdTestReadRmCpuVersion(RemoteCpuVersion) = False Then Return (MSG_ERR_BOOT)
        CheckDestination(WriteDestinationType)

        Return (MSG_APL_VERSION)
    End Function

End Module
