<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.UTILITYToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.VERSIONToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GUIVersionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GUIDetailVersionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LblIp = New System.Windows.Forms.Label()
        Me.MaskedTxtIp = New System.Windows.Forms.MaskedTextBox()
        Me.BtnUpdate = New System.Windows.Forms.Button()
        Me.PrgBarUpdate = New System.Windows.Forms.ProgressBar()
        Me.LblProgress = New System.Windows.Forms.Label()
        Me.TimWait = New System.Windows.Forms.Timer(Me.components)
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.UTILITYToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(384, 24)
        Me.MenuStrip1.TabIndex = 0
        '
        'UTILITYToolStripMenuItem
        '
        Me.UTILITYToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.VERSIONToolStripMenuItem, Me.GUIVersionToolStripMenuItem, Me.GUIDetailVersionToolStripMenuItem})
        Me.UTILITYToolStripMenuItem.Name = "UTILITYToolStripMenuItem"
        Me.UTILITYToolStripMenuItem.Text = "UTILITY"
        '
        'VERSIONToolStripMenuItem
        '
        Me.VERSIONToolStripMenuItem.Name = "VERSIONToolStripMenuItem"
        Me.VERSIONToolStripMenuItem.Text = "VERSION"
        '
        'GUIVersionToolStripMenuItem
        '
        Me.GUIVersionToolStripMenuItem.Name = "GUIVersionToolStripMenuItem"
        Me.GUIVersionToolStripMenuItem.Text = "GUI Version"
        '
        'GUIDetailVersionToolStripMenuItem
        '
        Me.GUIDetailVersionToolStripMenuItem.Name = "GUIDetailVersionToolStripMenuItem"
        Me.GUIDetailVersionToolStripMenuItem.Text = "GUI Detail Version"
        '
        'LblIp
        '
        Me.LblIp.AutoSize = True
        Me.LblIp.Location = New System.Drawing.Point(12, 43)
        Me.LblIp.Name = "LblIp"
        Me.LblIp.TabIndex = 1
        Me.LblIp.Text = "IP Address"
        '
        'MaskedTxtIp
        '
        Me.MaskedTxtIp.Location = New System.Drawing.Point(100, 40)
        Me.MaskedTxtIp.Mask = "000\.000\.000\.000"
        Me.MaskedTxtIp.Name = "MaskedTxtIp"
        Me.MaskedTxtIp.Size = New System.Drawing.Size(150, 20)
        Me.MaskedTxtIp.TabIndex = 2
        '
        'BtnUpdate
        '
        Me.BtnUpdate.Location = New System.Drawing.Point(270, 38)
        Me.BtnUpdate.Name = "BtnUpdate"
        Me.BtnUpdate.Size = New System.Drawing.Size(100, 24)
        Me.BtnUpdate.TabIndex = 3
        Me.BtnUpdate.Text = "UPDATE"
        '
        'PrgBarUpdate
        '
        Me.PrgBarUpdate.Location = New System.Drawing.Point(12, 75)
        Me.PrgBarUpdate.Name = "PrgBarUpdate"
        Me.PrgBarUpdate.Size = New System.Drawing.Size(358, 20)
        Me.PrgBarUpdate.TabIndex = 4
        '
        'LblProgress
        '
        Me.LblProgress.Location = New System.Drawing.Point(12, 100)
        Me.LblProgress.Name = "LblProgress"
        Me.LblProgress.Size = New System.Drawing.Size(358, 40)
        Me.LblProgress.TabIndex = 5
        '
        'TimWait
        '
        '
        'FrmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(384, 150)
        Me.Controls.Add(Me.LblProgress)
        Me.Controls.Add(Me.PrgBarUpdate)
        Me.Controls.Add(Me.BtnUpdate)
        Me.Controls.Add(Me.MaskedTxtIp)
        Me.Controls.Add(Me.LblIp)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "FrmMain"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents UTILITYToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents VERSIONToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GUIVersionToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GUIDetailVersionToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LblIp As System.Windows.Forms.Label
    Friend WithEvents MaskedTxtIp As System.Windows.Forms.MaskedTextBox
    Friend WithEvents BtnUpdate As System.Windows.Forms.Button
    Friend WithEvents PrgBarUpdate As System.Windows.Forms.ProgressBar
    Friend WithEvents LblProgress As System.Windows.Forms.Label
    Friend WithEvents TimWait As System.Windows.Forms.Timer

End Class
