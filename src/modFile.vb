''' <summary>
''' Loads text as an array of lines, either from a file path (ReadFile) or from an embedded resource
''' picked by a TYPE_ code (ReadResource). Both use On Error, so a failed load returns False instead
''' of raising.
''' </summary>
Module modFile

    ''''''''''''''''''''''''''''''
    '
    ' Read File
    '
    ''''''''''''''''''''''''''''''
    Public Function ReadFile(ByVal type As Integer, ByVal strFilePath As String, ByRef pStrFile() As String) As Boolean

        On Error GoTo [CATCH]

        pStrFile = System.IO.File.ReadAllLines(strFilePath)         ' Read File
        Return (True)
[CATCH]:
        Return (False)
    End Function

    ''''''''''''''''''''''''''''''
    '
    ' Read Resouce
    '
    ''''''''''''''''''''''''''''''
    Public Function ReadResource(ByVal type As Integer, ByRef pStrResource() As String)

        Dim ret As Boolean
        Dim strResource As String
        Dim length As Long
        strResource = ""
        ret = False

        On Error GoTo [CATCH]

        ' A code with no Case here returns False and leaves pStrResource untouched.
        Select Case (type)

            Case TYPE_MAIN_CPU
                strResource = My.Resources.Resource1.ZALMENEX_R03D_CPU_V1_30_200917A
                ret = True

            Case TYPE_FPGA
                strResource = My.Resources.Resource1.ZALMENEX_R03D_FPGA1_190218A
                ret = True

            Case TYPE_FPGA_2
                strResource = My.Resources.Resource1.ZALMENEX_R03D_FPGA2_190218A
                ret = True

            Case TYPE_RM_CPU
                strResource = My.Resources.Resource1.ZALMENEX_R01D_RM_180329A
                ret = True

            Case TYPE_CH_PLAN_J_WL_WM_WH
                strResource = My.Resources.Resource1.Channel_Plan_WL_WM_WH_V3_180123A
                ret = True

            Case TYPE_CH_PLAN_J_WH_B_1_2G
                strResource = My.Resources.Resource1.Channel_Plan_WH_B_1_2G_V3_180113A
                ret = True

            Case TYPE_CH_PLAN_U1450
                strResource = My.Resources.Resource1.Channel_Plan_U1438_V3_180131A
                ret = True

            Case TYPE_CH_PLAN_CE2148
                strResource = My.Resources.Resource1.Channel_Plan_CE2151_V3_180113A
                ret = True

            Case TYPE_CH_PLAN_CN2935_W
                strResource = My.Resources.Resource1.Channel_Plan_CN2935_V3_190326A
                ret = True

            Case Else
                ret = False

        End Select

        If (ret = True) Then

            Application.DoEvents()
            ' Turning CRLF into LF first lets one Split on LF handle both line endings without
            ' leaving a CR at the end of each line.
            strResource = Replace(strResource, vbCrLf, vbLf)
            pStrResource = Split(strResource, vbLf)
            Application.DoEvents()
            ' The last element is always dropped. Text that ends in a line break splits into a
            ' trailing empty string: "A" LF "B" LF gives {A, B, ""} with UBound 2, which is kept
            ' as {A, B}.
            length = UBound(pStrResource)
            Application.DoEvents()
            ReDim Preserve pStrResource(length - 1)
            Application.DoEvents()

        End If

        Return (ret)
[CATCH]:
        Return (False)
    End Function

End Module
