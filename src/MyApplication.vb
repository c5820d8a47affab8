Namespace My

    ''' <summary>
    ''' The start: FrmMain is the application's main form.
    ''' </summary>
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.JalriVia.FrmMain
        End Sub

    End Class

End Namespace
