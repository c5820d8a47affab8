Module modToolStrip

    Sub InitToolStrip()
        FrmMain.GUIVersionToolStripMenuItem.Enabled = True
    End Sub

    Sub Tl_Gui_Version_Job()
        SubMsg(0)
    End Sub

End Module
