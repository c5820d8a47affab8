''' <summary>
''' Device commands. Each one builds one request from modDefine's constants, sends it with
''' SendEthernetPacket and checks the reply.
''' </summary>
''' <remarks>
''' Frame (the device stand-in in stubs/ answers the same):
''' request: PACKET_KIND, the TARGET_ byte of the command, the length of the rest (2 bytes, high
'''          first), the CMD_ byte, the command's data, then CHECK_SUM_SIZE bytes of CHECK_SUM_DUMMY.
''' reply:   PACKET_KIND, the TARGET_ byte, the length of the rest (2 bytes, high first), the CMD_
'''          byte, an E_CMD_RET status, then the reply's data. A command succeeds only on E_ACK.
''' An address travels as 4 bytes, high first. A page write sends address and page; a page read
''' sends the address and gets the page back. A main CPU sector erase sends the sector number
''' (1 byte, the address shifted right by 12 bits: a sector is 4 KB).
''' Boot version info answers BOOT_VERSION_INFO_SIZE bytes of text. A version travels as 2 bytes,
''' major then minor, and reads "major.minor"; the main CPU version reply holds the package version
''' first, then the main CPU version.
''' </remarks>
Module modCommand

    Const CMD_HEAD_SIZE = 5                 ' PACKET_KIND, TARGET, Length(2), CMD
    Const ADDRESS_SIZE = 4                  ' [Byte]
    Const BOOT_VERSION_INFO_SIZE = 16       ' [Byte]

    ''''''''''''''''''''''''''''''
    '
    ' Send Command
    '
    ''''''''''''''''''''''''''''''
    Private Function SendCommand(ByVal target As Byte, ByVal cmd As Byte, ByVal sndData() As Byte, ByRef pRcvData() As Byte) As Boolean

        Dim sndPacket() As Byte
        Dim rcvPacket(2047) As Byte
        Dim rcvSize As Integer
        Dim length As Integer
        Dim i As Integer

        On Error GoTo [CATCH]

        length = 1 + sndData.Length + CHECK_SUM_SIZE
        ReDim sndPacket(4 + length - 1)
        sndPacket(0) = PACKET_KIND
        sndPacket(1) = target
        sndPacket(2) = length \ 256
        sndPacket(3) = length Mod 256
        sndPacket(4) = cmd
        Array.Copy(sndData, 0, sndPacket, CMD_HEAD_SIZE, sndData.Length)
        For i = 0 To CHECK_SUM_SIZE - 1
            sndPacket(CMD_HEAD_SIZE + sndData.Length + i) = CHECK_SUM_DUMMY
        Next

        If SendEthernetPacket(sndPacket, sndPacket.Length, rcvPacket, rcvSize) = False Then GoTo [CATCH]

        ' The reply must answer this command, with E_ACK.
        If rcvSize < CMD_HEAD_SIZE + 1 Then GoTo [CATCH]
        If (rcvPacket(1) <> target) Or (rcvPacket(4) <> cmd) Then GoTo [CATCH]
        If rcvPacket(5) <> E_CMD_RET.E_ACK Then GoTo [CATCH]

        ReDim pRcvData(rcvSize - CMD_HEAD_SIZE - 2)
        Array.Copy(rcvPacket, CMD_HEAD_SIZE + 1, pRcvData, 0, pRcvData.Length)

        Return (True)                                           ' Normal End
[CATCH]:
        Return (False)                                          ' Exceptional End
    End Function

    Private Function SendCommand(ByVal target As Byte, ByVal cmd As Byte, ByVal sndData() As Byte) As Boolean

        Dim rcvData() As Byte = Nothing

        Return (SendCommand(target, cmd, sndData, rcvData))
    End Function

    ''''''''''''''''''''''''''''''
    '
    ' Write Page (address and page)
    '
    ''''''''''''''''''''''''''''''
    Private Function WritePage(ByVal target As Byte, ByVal cmd As Byte, ByVal tData As modDefine.T_DATA, ByVal pageSize As Integer) As Boolean

        Dim sndData(ADDRESS_SIZE + pageSize - 1) As Byte

        On Error GoTo [CATCH]

        PutAddress(sndData, tData.address)
        Array.Copy(tData.data, 0, sndData, ADDRESS_SIZE, pageSize)

        Return (SendCommand(target, cmd, sndData))
[CATCH]:
        Return (False)                                          ' Exceptional End
    End Function

    ''''''''''''''''''''''''''''''
    '
    ' Read Page (.data must hold the page; .size is set to the bytes read)
    '
    ''''''''''''''''''''''''''''''
    Private Function ReadPage(ByVal target As Byte, ByVal cmd As Byte, ByRef ptData As modDefine.T_DATA) As Boolean

        Dim sndData(ADDRESS_SIZE - 1) As Byte
        Dim rcvData() As Byte = Nothing

        On Error GoTo [CATCH]

        PutAddress(sndData, ptData.address)
        If SendCommand(target, cmd, sndData, rcvData) = False Then GoTo [CATCH]

        Array.Copy(rcvData, ptData.data, rcvData.Length)
        ptData.size = rcvData.Length

        Return (True)                                           ' Normal End
[CATCH]:
        Return (False)                                          ' Exceptional End
    End Function

    Private Sub PutAddress(ByVal pData() As Byte, ByVal address As Long)

        Dim i As Integer

        For i = 0 To ADDRESS_SIZE - 1
            pData(i) = (address >> (8 * (ADDRESS_SIZE - 1 - i))) And &HFF
        Next
    End Sub

    Private Function GetVersion(ByVal data() As Byte, ByVal index As Integer) As String

        GetVersion = data(index) & "." & data(index + 1)
    End Function

    '-----< ZALMENEX-R03D MAIN CPU >----------------------------------------------------
    Public Function CmdMainCpuBootVersionInfo(ByVal pData() As Byte) As Boolean

        Dim rcvData() As Byte = Nothing

        On Error GoTo [CATCH]

        If SendCommand(TARGET_MAIN_CPU, CMD_MAIN_CPU_BOOT_VERSION_INFO, New Byte() {}, rcvData) = False Then GoTo [CATCH]
        Array.Copy(rcvData, pData, BOOT_VERSION_INFO_SIZE)

        Return (True)                                           ' Normal End
[CATCH]:
        Return (False)                                          ' Exceptional End
    End Function

    Public Function CmdMainCpuEnterSelfProgram() As Boolean
        Return (SendCommand(TARGET_MAIN_CPU, CMD_MAIN_CPU_ENTER_SELF_PROGRAM, New Byte() {}))
    End Function

    Public Function CmdMainCpuRebootRequest() As Boolean
        Return (SendCommand(TARGET_MAIN_CPU, CMD_MAIN_CPU_REBOOT_REQUEST, New Byte() {}))
    End Function

    Public Function CmdMainCpuSelectCfgFlash(ByVal target As Byte) As Boolean
        Return (SendCommand(TARGET_MAIN_CPU, CMD_MAIN_CPU_CFG_FLASH_SELECT, New Byte() {target}))
    End Function

    Public Function CmdMainCpuFlashSectorErase(ByVal sector As Integer) As Boolean
        Return (SendCommand(TARGET_MAIN_CPU, CMD_MAIN_CPU_FLASH_SECTOR_ERASE, New Byte() {sector}))
    End Function

    Public Function CmdMainCpuFlashPageWrite(ByVal tData As modDefine.T_DATA) As Boolean
        Return (WritePage(TARGET_MAIN_CPU, CMD_MAIN_CPU_FLASH_PAGE_WRITE, tData, MAIN_CPU_PAGE_SIZE))
    End Function

    Public Function CmdMainCpuFlashPageRead(ByRef ptData As modDefine.T_DATA) As Boolean
        Return (ReadPage(TARGET_MAIN_CPU, CMD_MAIN_CPU_FLASH_PAGE_READ, ptData))
    End Function

    '-----< ZALMENEX-R03D FPGA CFG Flash >---------------------------------------------
    Public Function CmdCfgFlashTypeRead() As Boolean
        Return (SendCommand(TARGET_FPGA_CFG, CMD_CFG_FLASH_TYPE_READ, New Byte() {}))
    End Function

    Public Function CmdCfgFlashBulkErase() As Boolean
        Return (SendCommand(TARGET_FPGA_CFG, CMD_CFG_FLASH_BULK_ERASE, New Byte() {}))
    End Function

    Public Function CmdCfgFlashPageProgram(ByVal tData As modDefine.T_DATA) As Boolean
        Return (WritePage(TARGET_FPGA_CFG, CMD_CFG_FLASH_PAGE_PROGRAM, tData, CFG_PAGE_SIZE))
    End Function

    Public Function CmdCfgFlashPageRead(ByRef ptData As modDefine.T_DATA) As Boolean
        Return (ReadPage(TARGET_FPGA_CFG, CMD_CFG_FLASH_PAGE_READ, ptData))
    End Function

    '-----< ZALMENEX-R01D RM CPU Flash >-----------------------------------------------
    Public Function CmdRmCpuTypeRead() As Boolean
        Return (SendCommand(TARGET_RM_FLASH, CMD_RM_CPU_TYPE_READ, New Byte() {}))
    End Function

    Public Function CmdRmFlashBulkErase() As Boolean
        Return (SendCommand(TARGET_RM_FLASH, CMD_RM_FLASH_BULK_ERASE, New Byte() {}))
    End Function

    Public Function CmdRmFlashPageProgram(ByVal tData As modDefine.T_DATA) As Boolean
        Return (WritePage(TARGET_RM_FLASH, CMD_RM_FLASH_PAGE_PROGRAM, tData, RM_CPU_PAGE_SIZE))
    End Function

    Public Function CmdRmFlashPageRead(ByRef ptData As modDefine.T_DATA) As Boolean
        Return (ReadPage(TARGET_RM_FLASH, CMD_RM_FLASH_PAGE_READ, ptData))
    End Function

    '-----< Test Command >--------------------------------------------------------
    Public Function CmdTestReadMainCpuVersion(ByRef pStrPackage As String, ByRef pStrMainCpu As String) As Boolean

        Dim rcvData() As Byte = Nothing

        On Error GoTo [CATCH]

        If SendCommand(TARGET_TEST, CMD_TEST_READ_MAIN_CPU_VERSION, New Byte() {}, rcvData) = False Then GoTo [CATCH]
        pStrPackage = GetVersion(rcvData, 0)
        pStrMainCpu = GetVersion(rcvData, 2)

        Return (True)                                           ' Normal End
[CATCH]:
        Return (False)                                          ' Exceptional End
    End Function

    Public Function CmdTestReadRmCpuVersion(ByRef pStrRmCpu As String) As Boolean

        Dim rcvData() As Byte = Nothing

        On Error GoTo [CATCH]

        If SendCommand(TARGET_TEST, CMD_TEST_READ_RM_CPU_VERSION, New Byte() {}, rcvData) = False Then GoTo [CATCH]
        pStrRmCpu = GetVersion(rcvData, 0)

        Return (True)                                           ' Normal End
[CATCH]:
        Return (False)                                          ' Exceptional End
    End Function

    Public Function CmdTestReadRxEepromPage(ByRef ptData As modDefine.T_DATA) As Boolean
        Return (ReadPage(TARGET_TEST, CMD_TEST_READ_RX_EEPROM_PAGE, ptData))
    End Function

    Public Function CmdTestWriteRxEepromPage(ByVal tData As modDefine.T_DATA) As Boolean
        Return (WritePage(TARGET_TEST, CMD_TEST_WRITE_RX_EEPROM_PAGE, tData, RX_EEPROM_PAGE_SIZE))
    End Function

End Module
