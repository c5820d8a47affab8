''' <summary>
''' Sets the text and visibility of the LblProgress label on FrmMain; InitLbl clears its text.
''' </summary>
Module modLbl

    ''''''''''''''''''''''''''''''
    '
    ' Initialization
    '
    ''''''''''''''''''''''''''''''
    Public Sub InitLbl()

        With FrmMain
            .LblProgress.Text = ""
        End With

    End Sub

    ''''''''''''''''''''''''''''''
    '
    ' Put Progress Bar Message 
    '
    ''''''''''''''''''''''''''''''
    Public Sub PutProgressBarMsg(ByVal strMsg As String)

        With FrmMain
            .LblProgress.Text = strMsg
        End With
    End Sub

    ''''''''''''''''''''''''''''''
    '
    ' Control Progress bar Label Vsible
    '
    ''''''''''''''''''''''''''''''
    Public Sub ControlVisibleProgressBarLabel(ByVal bVisible As Integer)

        With FrmMain
            ' bVisible is an Integer converted to Boolean: 0 hides the label and any other value
            ' shows it.
            .LblProgress.Visible = bVisible
        End With
    End Sub

End Module
