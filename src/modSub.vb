Module modSub

    ''' <summary>
    ''' Shared path state, written only by SetReadFilePath and read only by GetReadFilePath.
    ''' </summary>
    Private tReadFilePath As modDefine.T_FILE_PATH
    Dim chPlanFilePath(0) As String

    Function CheckIPAddress(ByVal strIP As String) As Boolean

        On Error GoTo ErrorExit

        Dim ret As Boolean
        Dim SubIP1 As Integer
        Dim SubIP2 As Integer
        Dim SubIP3 As Integer
        Dim SubIP4 As Integer

        SubIP1 = Mid(strIP, 1, 3)
        SubIP2 = Mid(strIP, 5, 3)
        SubIP3 = Mid(strIP, 9, 3)
        SubIP4 = Mid(strIP, 13, 3)

        If (SubIP1 <= &HFF) And (SubIP2 <= &HFF) And (SubIP3 <= &HFF) And (SubIP4 <= &HFF) Then
            ret = True
        Else
            GoTo ErrorExit
        End If

        Return ret

ErrorExit:
        Return False

    End Function

    ''' <summary>
    ''' Dir returns the first name matching the path or pattern, or "" when none match, so any match
    ''' gives True. A path Dir rejects raises and returns False.
    ''' </summary>
    Function CheckFilePath(ByVal strFilePath As String) As Boolean

        On Error GoTo ErrorExit

        Dim ret As Boolean
        Dim strPath As String
        Dim FileType As VariantType
        ret = False
        strPath = ""
        strPath = Dir(strFilePath)
        If strPath = "" Then
            GoTo ErrorExit
        Else
            ret = True
        End If

        Return ret

ErrorExit:
        Return False
    End Function

    ''' <summary>
    ''' Scans every file in the folder. A name containing the main CPU text, case-insensitively,
    ''' goes to mainCpu; otherwise one containing the remote CPU text goes to rmCpu. Each match adds
    ''' to the count even when it replaces an earlier path, and the count must equal
    ''' TargetInfo.intFileNum. ptFileName is filled in even when the result is False.
    ''' </summary>
    Function CheckPackage(ByVal strFilePath As String, _
                            ByRef ptFileName As modDefine.T_FILE_PATH) As Boolean

        Dim strPath As String
        Dim intFaileLen As Integer = 0
        Dim intCount As Integer
        intCount = 0
        Dim strBuf As String
        strBuf = ""
        Dim tmpMainCpu As Boolean
        Dim tmpRmCpu As Boolean
        Dim tmpBBP As Boolean
        tmpMainCpu = False
        tmpRmCpu = False
        tmpBBP = False

        On Error GoTo ErrorExit

        ' Dir with a pattern starts the listing, and the argument-less Dir() below continues it
        ' until it returns "".
        strPath = Dir(strFilePath & "\*.*")
        Do While strPath <> ""
            If InStr(1, strPath, TargetInfo.strMainCpu, CompareMethod.Text) Then
                ptFileName.mainCpu = strFilePath & "\" & strPath
                intFaileLen += 1
            ElseIf InStr(1, strPath, TargetInfo.strRmCpu, CompareMethod.Text) Then
                ptFileName.rmCpu = strFilePath & "\" & strPath
                intFaileLen += 1
            End If
            strPath = Dir()
        Loop

        If intFaileLen = TargetInfo.intFileNum Then
            Return True
        Else
            GoTo ErrorExit
        End If


ErrorExit:

        Return False

    End Function

    Function GetReadFilePath() As modDefine.T_FILE_PATH
        ' 関数仕様 :ファイルパスの取得する
        ' 戻り値   :T_FILE_PATH

        GetReadFilePath = tReadFilePath
    End Function

    Sub SetReadFilePath(ByVal tFilePath As modDefine.T_FILE_PATH)
        ' 関数名   :Sub SetReadFilePath(ByVal tFilePath As T_FILE_PATH)
        ' 戻り値   :なし
        tReadFilePath = tFilePath
    End Sub

    Public Function TrimStrIp(ByVal strIP As String) As String

        Dim TrimIp As String
        TrimIp = ""
        Dim strIP01 As String
        Dim strIP02 As String
        Dim strIP03 As String
        Dim strIP04 As String

        strIP01 = Mid(strIP, 1, 3)
        strIP02 = Mid(strIP, 5, 3)
        strIP03 = Mid(strIP, 9, 3)
        strIP04 = Mid(strIP, 13, 3)

        strIP01 = CInt(strIP01)
        strIP02 = CInt(strIP02)
        strIP03 = CInt(strIP03)
        strIP04 = CInt(strIP04)

        TrimIp = strIP01 & "." & strIP02 & "." & strIP03 & "." & strIP04

        Return TrimIp
    End Function

    Public Function ZeroFillStrIp(ByVal strIP As String) As String

        Dim ZeroFillIp As String
        ZeroFillIp = ""
        Dim strIP01 As String
        Dim strIP02 As String
        Dim strIP03 As String
        Dim strIP04 As String
        Dim IntIP01 As Integer
        Dim IntIP02 As Integer
        Dim IntIP03 As Integer
        Dim IntIP04 As Integer

        strIP01 = Mid(strIP, 1, 3)
        strIP02 = Mid(strIP, 5, 3)
        strIP03 = Mid(strIP, 9, 3)
        strIP04 = Mid(strIP, 13, 3)

        IntIP01 = CInt(strIP01)
        IntIP02 = CInt(strIP02)
        IntIP03 = CInt(strIP03)
        IntIP04 = CInt(strIP04)

        ZeroFillIp = IntIP01.ToString("D3") & "." & IntIP02.ToString("D3") & "." & IntIP03.ToString("D3") & "." & IntIP04.ToString("D3")

        Dim RetZeroFillIp As String
        RetZeroFillIp = ZeroFillIp
        Return RetZeroFillIp
    End Function

    Sub InitForm()

        FrmMain.Text = TargetInfo.strTarget & " Updater(Version.1.30)"

    End Sub

    ''' <summary>
    ''' Compares the first len bytes of both arrays. If either array is shorter than len, the index
    ''' error is routed to ErrorExit and returns False. A len of zero or less skips the loop and
    ''' returns True.
    ''' </summary>
    Function VbMemCmp(ByVal data1() As Byte, ByVal data2() As Byte, ByVal len As Integer) As Boolean

        Dim i As Integer
        Dim ret As Boolean
        ret = False

        On Error GoTo ErrorExit
        For i = 0 To len - 1
            If data1(i) <> data2(i) Then GoTo ErrorExit
        Next i

        ret = True
        Return ret

ErrorExit:
        Return False
    End Function

    ''' <summary>
    ''' Clears the tick counter and then pumps window messages until the counter reaches waitSec.
    ''' DoEvents lets the form's timer events run on this UI thread while it waits. A waitSec of
    ''' zero or less exits after one pass.
    ''' </summary>
    Sub SoftWait(ByVal waitSec As Integer)

        ClrTimWait()
        Do
            My.Application.DoEvents()
        Loop Until waitSec <= GetTimWait()
    End Sub

    Public Function CheckTarget() As Boolean

        ' The bounds 0 to 16 give 17 bytes, and only the first 16 are turned into characters.
        Dim getData(16) As Byte
        Dim chkData As Boolean
        chkData = False

        If CmdMainCpuBootVersionInfo(getData) = False Then GoTo ErrorExit
        Dim str As String
        str = ""
        For intCount As Integer = 0 To 15 Step 1
            str = str & Chr(getData(intCount))
        Next
        Dim strVer As String
        ' Characters 12 and 13 of the version text come from getData(11) and getData(12). They
        ' must equal strTargetKind for the target to be accepted.
        strVer = Mid(str, 12, 2)
        If strVer = strTargetKind Then
            chkData = True
        Else
            chkData = False
        End If
        Return chkData
ErrorExit:
        Return False
    End Function

    ''' <summary>
    ''' Reads one EEPROM page at &amp;H620 and maps its first byte to one of four destination IDs
    ''' through pIntType. A failed read or an unrecognised byte returns False and leaves pIntType
    ''' unchanged.
    ''' </summary>
    Function CheckDestination(ByRef pIntType As Integer) As Boolean
        Dim ret As Boolean
        Dim getData As Byte
        Dim dataArray(0) As modDefine.T_DATA
        ret = False
        ' The data buffer must be sized to 32 bytes (0 to 31) before the page read fills it.
        ReDim dataArray(0).data(31)
        dataArray(0).address = &H620
        If Not CmdTestReadRxEepromPage(dataArray(0)) Then
            Return False
        End If

        getData = dataArray(0).data(0)

        If (getData = CH_PLAN_WL_WM_WH_2) Then
            pIntType = modDefine.Destination_ID._DEST_WH
            ret = True
        ElseIf (getData = CH_PLAN_WH_B_1_2G) Then
            pIntType = modDefine.Destination_ID._DEST_WHG
            ret = True
        ElseIf (getData = CH_PLAN_U1438) Then
            pIntType = modDefine.Destination_ID._DEST_W_1450
            ret = True
        ElseIf (getData = CH_PLAN_CE2151) Then
            pIntType = modDefine.Destination_ID._DEST_W_2148
            ret = True
        Else
            ret = False
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Turns modDefine.WriteDestinationType into a display label, and returns "Nothing" for any
    ''' unlisted value. CheckDestination only produces the _DEST_WH, _DEST_WHG, _DEST_W_1450 and
    ''' _DEST_W_2148 IDs.
    ''' </summary>
    Public Function GetDestination() As String
        Dim DstStr As String
        DstStr = ""

        Select Case modDefine.WriteDestinationType
            Case modDefine.Destination_ID._DEST_3338
                DstStr = "CE3338"
            Case modDefine.Destination_ID._DEST_4248
                DstStr = "CE4248"
            Case modDefine.Destination_ID._DEST_5157
                DstStr = "CE5157"
            Case modDefine.Destination_ID._DEST_6267
                DstStr = "CE6267"
            Case modDefine.Destination_ID._DEST_W_2148
                DstStr = "W(CE2148)"
            Case modDefine.Destination_ID._DEST_1424
                DstStr = "U1424"
            Case modDefine.Destination_ID._DEST_3040
                DstStr = "U3040"
            Case modDefine.Destination_ID._DEST_4250
                DstStr = "U4250"
            Case modDefine.Destination_ID._DEST_W_1450
                DstStr = "W(U1450)"
            Case modDefine.Destination_ID._DEST_1234
                DstStr = "J1234B"
            Case modDefine.Destination_ID._DEST_2935
                DstStr = "CN2935"
            Case modDefine.Destination_ID._DEST_WH
                DstStr = "W(WL/WM/WH)"
            Case modDefine.Destination_ID._DEST_WHG
                DstStr = "G(WH/B/1.2G)"
            Case Else
                DstStr = "Nothing"
        End Select

        Return DstStr
    End Function

    ''' <summary>
    ''' Reverses the bit order, so input bit i sets output bit 7 - i. For example, &amp;H01 becomes
    ''' &amp;H80, and &amp;HA0 (bits 7 and 5) becomes &amp;H05 (bits 0 and 2).
    ''' </summary>
    Function FncChangeMsbLsb(ByVal in_data As Byte) As Byte
        Dim i As Integer
        Dim ret_data As Byte
        Dim bit_table(7) As Byte

        bit_table(0) = &H1
        bit_table(1) = &H2
        bit_table(2) = &H4
        bit_table(3) = &H8
        bit_table(4) = &H10
        bit_table(5) = &H20
        bit_table(6) = &H40
        bit_table(7) = &H80

        ret_data = 0

        For i = 0 To UBound(bit_table)
            If ((bit_table(i) And in_data) <> 0) Then
                ret_data = ret_data Or bit_table(UBound(bit_table) - i)
            End If
        Next
        FncChangeMsbLsb = ret_data
    End Function

    ''' <summary>
    ''' The count includes this process, so more than one means another process with the same name
    ''' is running. Matching is by process name only.
    ''' </summary>
    Function PrevInstance() As Boolean
        Dim strAppName As String    ' Store all application name

        ' Initialize strAppName.
        strAppName = Diagnostics.Process.GetCurrentProcess.ProcessName
        ' Initialize PrevInstance.

        PrevInstance = False
        ' Check whether there's another instance of this process running. 
        If Diagnostics.Process.GetProcessesByName(strAppName).Length > 1 Then
            PrevInstance = True
        End If
    End Function

End Module
