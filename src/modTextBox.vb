Module modTextBox

    ''' <summary>
    ''' The default uses the three-digit octet form the IP parsers expect.
    ''' </summary>
    Sub InitTextBox()
        ' 既存提供の　TextBox　部品にて仮で作成する
        ' ここは修正して使うことを目的としている

        ' IPアドレス
        FrmMain.MaskedTxtIp.Text = "192.168.000.001"
    End Sub

    Sub ControlReadOnlyTextBox(ByVal bIp As Boolean)
        ' IPアドレス入力欄
        FrmMain.MaskedTxtIp.ReadOnly = bIp
    End Sub

End Module
