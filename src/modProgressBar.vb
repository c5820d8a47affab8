''' <summary>
''' Wraps the PrgBarUpdate progress bar on FrmMain: InitProgressBar hides it, and the other routines
''' set its visibility, value and style.
''' </summary>
Module modProgressBar

    ''''''''''''''''''''''''''''''
    '
    ' Initialization
    '
    ''''''''''''''''''''''''''''''
    Public Sub InitProgressBar()

        With FrmMain
            .PrgBarUpdate.Visible = False
        End With
    End Sub

    ''''''''''''''''''''''''''''''
    '
    ' Control Progress bar Vsible
    '
    ''''''''''''''''''''''''''''''
    Public Sub ControlVisibleProgressBar(ByVal bVisible As Boolean)

        With FrmMain
            .PrgBarUpdate.Visible = bVisible
        End With
    End Sub

    ''''''''''''''''''''''''''''''
    '
    ' Set Value of ProgressBar
    '
    ''''''''''''''''''''''''''''''
    Public Sub SetProgressBarValue(ByVal val As Integer)

        With FrmMain
            ' The ProgressBar rejects a value outside Minimum to Maximum with an exception, and
            ' that exception is not caught here.
            .PrgBarUpdate.Value = val
        End With
    End Sub

    ''''''''''''''''''''''''''''''
    '
    '  ProgressBar Style Control
    '
    ''''''''''''''''''''''''''''''
    Public Sub ControlBarStyleProgressBar(ByVal style As Integer)

        ' Codes other than the three STYLE_ constants leave the style unchanged. In Marquee style
        ' the bar animates and does not display the value set by SetProgressBarValue.
        Select Case (style)

            Case STYLE_BLOCKS
                FrmMain.PrgBarUpdate.Style = ProgressBarStyle.Blocks

            Case STYLE_CONTINUOUTS
                FrmMain.PrgBarUpdate.Style = ProgressBarStyle.Continuous

            Case STYLE_MARQUEE
                FrmMain.PrgBarUpdate.Style = ProgressBarStyle.Marquee

        End Select

    End Sub

End Module
