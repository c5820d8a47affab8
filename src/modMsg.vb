''' <summary>
''' Shows one message box chosen by an MSG_ code, titled with FrmMain's caption. Its text is built
''' from fixed strings, the version constants, the version globals and GetDestination. It returns
''' True once the box is closed, and False if building the text or showing the box throws.
''' </summary>
Module modMsg

    ''''''''''''''''''''''''''''''
    '
    ' Sub Msg
    '
    ''''''''''''''''''''''''''''''
    Public Function SubMsg(ByVal intMsg As Integer) As Boolean

        Dim strMsg As String
        Dim strTitle As String
        Dim msgtype As MsgBoxStyle

        strMsg = ""
        On Error GoTo [CATCH]
        strTitle = FrmMain.Text             ' Title

        ' A code with no Case leaves the text empty and the style at 0 (OkOnly), so an empty box
        ' appears and the result is still True.
        Select Case (intMsg)

            Case MSG_GUI_VERSION                          ' GUI Version

                strMsg = "ZALMENEX-R03D_Version 1.30 Updater"
                msgtype = MsgBoxStyle.OkOnly

            Case MSG_APL_VERSION

                ' The text begins with a line break because strMsg starts empty here.
                strMsg += vbCrLf
                strMsg += "Package Version:  " + PackageVersion

                strMsg += vbCrLf + vbCrLf
                strMsg += "MainCpu:  " + MainCpuVersion

                strMsg += vbCrLf + vbCrLf
                strMsg += "RemoteCpu:  " + RemoteCpuVersion

                msgtype = MsgBoxStyle.OkOnly

            Case MSG_COMPLETE                       ' Complete

                strMsg = "Firmware of ZALMENEX-R03D was updated to 1.30. "
                strMsg += vbCrLf + "Please confirm a version of ZALMENEX-R03D from VERSION of the UTILITY menu."
                msgtype = MsgBoxStyle.Information

            Case MSG_ERR_IPADDRESS                 ' IP Address Error

                strMsg = "Please confirm ZALMENEX-R03D which you input."
                msgtype = MsgBoxStyle.Critical

            Case MSG_ERR_TARGET

                strMsg = "Please identify connection between ZALMENEX-R03D and PC."
                strMsg += vbCrLf + "Or please confirm whether IP address of ZALMENEX-R03D accords with IP address which you input."
                strMsg += vbCrLf + "Or after rebooting ZALMENEX-R03D, please update it again."
                msgtype = MsgBoxStyle.Critical

            Case MSG_ERR_UPDATE

                strMsg = "An error occurred during update. After rebooting ZALMENEX-R03D, please update it again."
                msgtype = MsgBoxStyle.Critical

            Case MSG_ERR_BOOT

                strMsg = "ZALMENEX-R03D may work in Boot Mode. "
                strMsg += vbCrLf + "Please try it again after update was completed."
                msgtype = MsgBoxStyle.Critical

            Case MSG_GUI_DETAIL_VERSION                      ' GUI Detail Version

                strMsg = STR_TARGET + " Version " + STR_EMBEDDED_PACKAGE_VERSION + " " + STR_UPDATER + vbCrLf + vbCrLf
                strMsg += "GUI Version: " + STR_GUI_VERSION + vbCrLf + vbCrLf
                strMsg += "Date: " + STR_DATE + vbCrLf + vbCrLf
                strMsg += "Destination: "
                ' If GetDestination throws, the handler returns False and no box is shown.
                strMsg += GetDestination()
                msgtype = MsgBoxStyle.OkOnly

        End Select

        MsgBox(strMsg, msgtype, strTitle)
        Return (True)                           ' Normal Return 

[CATCH]:
        Return (False)                          ' Exceptional Return
    End Function

End Module
