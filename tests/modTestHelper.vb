<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives FrmMain as a user does. The device stand-ins must run as .ci/run starts them: the
''' default one at 127.0.0.1 and one with --no-rx at 127.0.0.3.
''' </summary>
Module modTestHelper

    Public Const IP_STAND_IN = "127.000.000.001"
    Public Const IP_STAND_IN_NO_RX = "127.000.000.003"
    Public Const IP_NO_DEVICE = "127.000.000.002"

    Delegate Function PageRead(ByRef page As modDefine.T_DATA) As Boolean

    ''' <summary>
    ''' A new FrmMain default instance, shown as the program starts it (its Load runs the Init...
    ''' routines).
    ''' </summary>
    Function ShowMain(Optional ByVal ip As String = Nothing) As FrmMain
        JalriVia.My.MyProject.Forms.FrmMain = Nothing
        Dim form As FrmMain = JalriVia.My.MyProject.Forms.FrmMain
        form.Show()
        Application.DoEvents()
        If ip IsNot Nothing Then form.MaskedTxtIp.Text = ip
        Return form
    End Function

    ''' <summary>
    ''' Runs a job and returns the text of the message boxes that it shows, closing each.
    ''' </summary>
    Function RunToMessage(ByVal job As Action) As String
        Dim text As String = ""
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                For Each box As Form In Application.OpenForms
                    If box.GetType().Name = "MessageBoxForm" Then
                        text &= box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)
                        box.Close()
                        Exit For
                    End If
                Next
            End Sub
        timer.Start()
        job()
        timer.Stop()
        Return text
    End Function

    ''' <summary>
    ''' An embedded image's data bytes by address (records 00, 02 and 04).
    ''' </summary>
    Function ImageBytes(ByVal type As Integer) As Dictionary(Of Long, Byte)
        Dim lines() As String = Nothing
        Dim bytes As New Dictionary(Of Long, Byte)
        Dim base As Long = 0
        Assert.True(ReadResource(type, lines))
        For Each line As String In lines
            Select Case line.Substring(7, 2)
                Case "04" : base = Convert.ToInt64(line.Substring(9, 4), 16) << 16
                Case "02" : base = Convert.ToInt64(line.Substring(9, 4), 16) << 4
                Case "00"
                    For i As Integer = 0 To Convert.ToInt32(line.Substring(1, 2), 16) - 1
                        bytes(base + Convert.ToInt32(line.Substring(3, 4), 16) + i) = Convert.ToByte(line.Substring(9 + 2 * i, 2), 16)
                    Next
            End Select
        Next
        Return bytes
    End Function

    ''' <summary>
    ''' Reads back from the device every page that holds the image: its bytes (bit-swapped when
    ''' swap), &amp;HFF elsewhere.
    ''' </summary>
    Sub AssertImage(ByVal read As PageRead, ByVal pageSize As Integer, ByVal image As Dictionary(Of Long, Byte), Optional ByVal swap As Boolean = False)
        Dim page As modDefine.T_DATA
        For address As Long = image.Keys.Min() \ pageSize * pageSize To image.Keys.Max() Step pageSize
            page.address = address
            ReDim page.data(pageSize - 1)
            Assert.True(read(page))
            For i As Integer = 0 To pageSize - 1
                Dim expected As Byte = If(image.ContainsKey(address + i), image(address + i), &HFF)
                Assert.Equal(If(swap, FncChangeMsbLsb(expected), expected), page.data(i))
            Next
        Next
    End Sub

End Module
