''' <summary>
''' Counts ticks for waits. JobTimer adds one per call, ClrTimWait resets, and InitTimer sets the
''' form timer to 1000 ms.
''' </summary>
Module modTimer

    Private timWait As Integer
    ' 実験用タイマー作成
    ' ユーザー向けUpdaterで何の目的(ターゲット)で使うかは決まっていないと思うので
    ' 別にカウンターでもなんでもいい

    Sub InitTimer()

        ' 1000 = 1秒
        With FrmMain.TimWait
            .Interval = 1000
            .Enabled = True
        End With

    End Sub

    Sub JobTimer()
        ' The counter wraps to 0 after reaching 60000.
        If timWait = 60000 Then
            timWait = 0
        Else
            timWait = timWait + 1
        End If
    End Sub

    Sub ClrTimWait()
        timWait = 0
    End Sub

    Function GetTimWait() As Integer
        GetTimWait = timWait
    End Function


End Module
