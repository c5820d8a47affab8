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

End Class
