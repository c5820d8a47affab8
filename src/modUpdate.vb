' Programs four targets from Intel HEX images fetched by ReadResource: an FPGA configuration
' flash, a remote CPU flash, a channel-plan EEPROM and the main CPU flash. Each public Update_
' function follows the same path: load the records, pack them into T_DATA pages (an address plus a
' byte buffer), erase where the target needs it, program page by page, read every page back into a
' parallel array with the same addresses, and compare the two with verifyData. Every step returns
' a Boolean, and the caller stops at the first False. A run-time error inside a step becomes False
' through that step's own On Error handler. The steps share only the page arrays passed between
' them and the progress bar, which each step resets to 0, restyles and relabels before driving it.
Option Strict Off
Option Explicit On
Module modUpdate

    ''' <summary>
    ''' Updates the FPGA configuration flash chosen by Target. Order: select the flash, parse the
    ''' hex resource into 256-byte pages, swap bit order, erase, write, read back, verify. It
    ''' returns False at the first failing step, and any run-time error also ends in False through
    ''' Catch_Err. msg_str prefixes every progress message.
    ''' </summary>
    Public Function Update_FPGA(ByRef Target As Byte, ByRef type As Short, ByRef msg_str As String) As Boolean

        Dim strFile() As String = Nothing
        Dim ptWriteData(0) As modDefine.T_DATA
        Dim ptVerifyData(0) As modDefine.T_DATA

        Dim dataSize As Integer
        Dim i As Integer
        Dim j As Integer



        ' 255 is an upper bound, so every page buffer holds 256 bytes, matching the 256-byte pages
        ' the parser cuts.
        dataSize = 255

        On Error GoTo Catch_Err


        ' Flash selection runs before anything else, so a failure here stops the update before the
        ' resource is read or the device is touched.
        If Select_Config_Flash(Target) = False Then
            Return False
        End If

        '0.read HEX file
        If ReadResource(type, strFile) <> True Then
            Return False
        End If

        '1.make FPGAConfig data
        ReDim ptWriteData(0).data(dataSize)

        ' makeFpgaCfgData takes the size of every new page from the last element's buffer bound,
        ' so the ReDim above must come first. It appends a new element after each full page, and
        ' the end-of-file record fills whichever element is last.
        If makeFpgaCfgData(strFile, ptWriteData) <> True Then
            Return False
        End If

        ' The verify array is sized only after parsing has fixed the page count, so it has one
        ' slot per write page; verifyData pairs the two arrays by index.
        ReDim ptVerifyData(UBound(ptWriteData))
        '2.read Config flash type
        If getCfgFlashType() <> True Then
            Return False
        End If

        'レボースト状態のMSBとLSBの入れ替え
        For i = 0 To UBound(ptWriteData)
            ' Every byte of every page is converted, padding included. verifyData later compares
            ' read-back bytes against these converted values, so the device is expected to return
            ' the converted form.
            For j = 0 To UBound(ptWriteData(i).data)
                ptWriteData(i).data(j) = FncChangeMsbLsb(ptWriteData(i).data(j))
            Next
        Next

        '3.erase FPGAConfig
        For j = 0 To UBound(ptVerifyData)
            ' Each verify page gets an empty buffer and the address of its write twin. The read
            ' step fills the buffer, and verifyData rejects any pair whose addresses differ.
            ReDim ptVerifyData(j).data(dataSize)
            ptVerifyData(j).address = ptWriteData(j).address
        Next

        ' eraseFpgaCfg queries the flash type again before it runs the bulk erase.
        If eraseFpgaCfg(msg_str) <> True Then
            Return False
        End If

        '4.write FPGAConfig
        If writeFpgaCfg(ptWriteData, msg_str) <> True Then
            Return False
        End If

        '5.read FPGAConfig
        If readFpgaCfg(ptVerifyData, msg_str) <> True Then
            Return False
        End If

        '6.verify FPGAConfig
        If verifyData(VERIFY_FPGA, ptWriteData, ptVerifyData, msg_str) <> True Then
            Return False
        End If

        Return True

Catch_Err:
        Return False
    End Function

    ''' <summary>
    ''' Packs Intel HEX lines into 256-byte pages. Type 4 records set the upper 16 address bits;
    ''' type 0 records copy their bytes into TempData at the low-8-bit offset, and a full page is
    ''' flushed into the last element. Type 1 flushes the open partial page, and other types are
    ''' ignored. It returns a Boolean boxed as Object. A malformed field, such as a blank line,
    ''' makes a conversion fail, and the function returns False.
    ''' </summary>
    Private Function makeFpgaCfgData(ByVal strFile() As String, ByRef ptData() As modDefine.T_DATA) As Object

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer

        Dim RecordLength As Short
        Dim Address As Integer
        Dim SegmentBaseAddress As Integer
        Dim AddressPointer As Integer
        Dim RecordType As Short
        ' TempData starts as zeros, so unfilled bytes of the first page stay 0; after each flush
        ' the buffer is refilled with 255.
        Dim TempData(255) As Short
        Dim dataSize As Integer
        Dim command As String

        On Error GoTo Catch_Err

        ' The bound of the caller's single element sets the buffer size of every page appended
        ' later.
        dataSize = UBound(ptData(UBound(ptData)).data)
        ptData(0).size = CFG_PAGE_SIZE

        For i = 0 To UBound(strFile)
            My.Application.DoEvents()
            command = strFile(i)
            ' Mid is 1-based: after the leading colon, characters 2–3 hold the byte count, 4–7 the
            ' 16-bit address and 8–9 the record type, and data starts at 10.
            RecordType = CShort("&H" & Mid(command, 8, 2))
            Select Case RecordType
                Case 4
                    SegmentBaseAddress = CInt("&H" & Mid(command, 10, 4))
                    AddressPointer = 0
                    Address = 0
                Case 0
                    RecordLength = CShort("&H" & Mid(command, 2, 2))
                    Address = CInt("&H" & Mid(command, 4, 4))

                    ' The low 8 bits give a byte's slot within its page; for example, a record at
                    ' &H01F0 starts at slot &HF0.
                    AddressPointer = CInt("&H" & Mid(command, 4, 4)) And &HFF

                    For k = 0 To RecordLength - 1
                        TempData(AddressPointer) = CShort("&H" & Mid(command, (10 + k * 2), 2))
                        AddressPointer = AddressPointer + 1

                        'Fill File Data Buffer for every 256 bytes
                        If AddressPointer = CFG_PAGE_SIZE Then
                            AddressPointer = 0
                            ' Address still points at the byte that completed the page, so
                            ' subtracting 255 gives the page start. A 16-byte record at &H01F0
                            ' with segment 1 fills the page at &H01FF, which gives &H10000 +
                            ' &H01FF - 255 = &H10100.
                            l = (SegmentBaseAddress * 65536) + Address - 255
                            ptData(UBound(ptData)).address = l

                            For j = 0 To UBound(TempData)
                                ptData(UBound(ptData)).data(j) = CByte(TempData(j))
                                TempData(j) = 255
                            Next

                            ' Appending here leaves an element waiting for the next page; its
                            ' address and data stay unset until a later flush or the end record
                            ' fills them.
                            ReDim Preserve ptData(UBound(ptData) + 1)
                            ReDim Preserve ptData(UBound(ptData)).data(dataSize)
                            ptData(UBound(ptData)).size = CFG_PAGE_SIZE
                        End If

                        Address = Address + 1

                    Next

                Case 1
                    ' Address is one past the last byte stored, and AddressPointer counts the
                    ' bytes in the open page, so their difference is the page start. For example,
                    ' data ending at &H0230 leaves the pointer at &H30 and gives &H0200 plus the
                    ' segment base.
                    l = (SegmentBaseAddress * 65536) + Address - AddressPointer
                    ptData(UBound(ptData)).address = l

                    For j = 0 To UBound(TempData)
                        ptData(UBound(ptData)).data(j) = CByte(TempData(j))
                        TempData(j) = 255
                    Next

                    AddressPointer = 0
            End Select
        Next

        Return True

Catch_Err:
        Return False
    End Function

    ''' <summary>
    ''' Reports only whether the flash-type read command succeeded; nothing it reads is kept here.
    ''' </summary>
    Private Function getCfgFlashType() As Boolean

        On Error GoTo Catch_Err

        If CmdCfgFlashTypeRead() <> True Then
            Return False
        End If

        Return True

Catch_Err:
        Return False
    End Function

    Private Function eraseFpgaCfg(ByRef msg_str As String) As Boolean

        On Error GoTo Catch_Err


        ' The bar goes straight from 0 to 100 around the bulk erase, with no values in between.
        Call SetProgressBarValue(0)
        Call ControlBarStyleProgressBar(STYLE_BLOCKS)
        Call PutProgressBarMsg(msg_str & vbCrLf & UPDATE_MSG_ERASE)

        If CmdCfgFlashTypeRead() <> True Then
            Return False
        End If

        ' DoEvents lets pending UI messages, such as repainting the new label, run before the
        ' erase command is issued.
        My.Application.DoEvents()
        If CmdCfgFlashBulkErase() <> True Then
            Return False
        End If

        Call SetProgressBarValue(100)

        Return True

Catch_Err:
        Return False
    End Function

    Private Function writeFpgaCfg(ByVal tWriteData() As modDefine.T_DATA, ByRef msg_str As String) As Boolean

        Dim i As Integer

        On Error GoTo Catch_Err


        Call SetProgressBarValue(0)
        Call ControlBarStyleProgressBar(STYLE_BLOCKS)
        Call PutProgressBarMsg(msg_str & vbCrLf & UPDATE_MSG_WRITE)

        ' Pages go out in array order, one program call each, including the last element the
        ' parser filled at end of file.
        For i = 0 To UBound(tWriteData)
            My.Application.DoEvents()

            If CmdCfgFlashPageProgram(tWriteData(i)) <> True Then
                Return False
            End If
            ' The / operator divides as floating point: with 10 pages (UBound 9), index 4 reports
            ' about 44.4 and the last index reports 100.
            Call SetProgressBarValue((i / UBound(tWriteData)) * 100)
        Next

        Return True

Catch_Err:
        Return False
    End Function

    ''' <summary>
    ''' Each page passed to the read call already holds its address and an empty buffer; the buffers
    ''' filled here are what verifyData compares.
    ''' </summary>
    Private Function readFpgaCfg(ByRef ptReadData() As modDefine.T_DATA, ByRef msg_str As String) As Boolean
        Dim i As Integer


        On Error GoTo Catch_Err


        Call SetProgressBarValue(0)
        Call ControlBarStyleProgressBar(STYLE_BLOCKS)
        Call PutProgressBarMsg(msg_str & vbCrLf & UPDATE_MSG_READ)

        For i = 0 To UBound(ptReadData)
            My.Application.DoEvents()
            If CmdCfgFlashPageRead(ptReadData(i)) <> True Then
                Return False
            End If
            Call SetProgressBarValue((i / UBound(ptReadData)) * 100)
        Next

        Return True

Catch_Err:
        Return False
    End Function

    ''' <summary>
    ''' Public wrapper that Update_FPGA calls first; it turns the result of selctCfgFlash, or any
    ''' run-time error, into a Boolean.
    ''' </summary>
    Public Function Select_Config_Flash(ByVal Target As Byte) As Boolean

        On Error GoTo Catch_Err


        If selctCfgFlash(Target) <> True Then
            Return False
        End If

        Return True

Catch_Err:

        Return False
    End Function

    Private Function selctCfgFlash(ByRef Target As Byte) As Boolean

        On Error GoTo Catch_Err


        ' Target is passed unchanged to the select command; no range check is done here.
        If CmdMainCpuSelectCfgFlash(Target) <> True Then
            Return False
        End If

        Return True

Catch_Err:
        Return False
    End Function

    ''' <summary>
    ''' Updates the remote CPU flash from the TYPE_RM_CPU image: parse, erase, write, read back,
    ''' verify.
    ''' </summary>
    Public Function Update_Rm_CPU() As Boolean

        Dim strFile() As String = Nothing
        Dim ptWriteData(0) As modDefine.T_DATA
        Dim ptVerifyData(0) As modDefine.T_DATA
        Dim j As Integer
        Dim dataSize As Integer

        ' 255 gives 256-byte buffers, matching the &H100 page arithmetic in makeRmCpuData.
        dataSize = 255
        On Error GoTo Catch_Err


        '0.read ROM file
        If ReadResource(TYPE_RM_CPU, strFile) <> True Then
            Return False
        End If

        '1.make Remote CPU data
        ReDim ptWriteData(0).data(dataSize)

        ' The ReDim above gives element 0 a zero-filled buffer, while pages the parser adds are
        ' prefilled with 255. Gaps in page 0 therefore read 0, and gaps elsewhere read 255. The
        ' array runs contiguously from address 0 to the highest page used.
        If makeRmCpuData(strFile, ptWriteData) <> True Then
            Return False
        End If
        ReDim ptVerifyData(UBound(ptWriteData))

        For j = 0 To UBound(ptVerifyData)
            ReDim ptVerifyData(j).data(dataSize)
            ptVerifyData(j).address = ptWriteData(j).address
        Next

        '2.erase Remote CPU ROM
        If eraseRmCpu() <> True Then
            Return False
        End If

        '3.write Remote CPU ROM
        If writeRmCpu(ptWriteData) <> True Then
            Return False
        End If

        '4.read Remote CPU ROM
        If readRmCpu(ptVerifyData) <> True Then
            Return False
        End If

        '5.verify Remote CPU ROM
        If verifyData(VERIFY_RM_CPU, ptWriteData, ptVerifyData, UPDATE_MSG_TYPE_RM_CPU) <> True Then
            Return False
        End If
        Return True

Catch_Err:
        Return False
    End Function

    ''' <summary>
    ''' Places each data byte directly at its absolute address instead of buffering a page, so it
    ''' needs no flush step. Type 2 records set a segment base (the value times 16), type 0 records
    ''' supply data, and all other types, including end of file, are ignored.
    ''' </summary>
    Private Function makeRmCpuData(ByVal strFile() As String, ByRef ptData() As modDefine.T_DATA) As Object

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer

        Dim RecordLength As Short
        Dim SegmentBaseAddress As Integer
        Dim WriteAddress As Integer
        Dim TempData(255) As Short
        Dim RecordType As Short
        Dim dataSize As Integer
        Dim Command As String

        On Error GoTo Catch_Err

        dataSize = UBound(ptData(UBound(ptData)).data)
        ptData(0).size = RM_CPU_PAGE_SIZE

        For i = 0 To UBound(strFile)
            Command = strFile(i)
            RecordType = CShort("&H" & Mid(Command, 8, 2))

            Select Case RecordType
                Case 2
                    ' For example, a segment value of &H1000 gives base &H10000, so a data record
                    ' at offset &H0120 writes to &H10120, which is page &H101, byte &H20.
                    SegmentBaseAddress = CInt("&H" & Mid(Command, 10, 4)) * 16

                Case 0
                    RecordLength = CShort("&H" & Mid(Command, 2, 2))
                    WriteAddress = CInt("&H" & Mid(Command, 4, 4)) + SegmentBaseAddress

                    For k = 0 To RecordLength - 1
                        ' Pages are added until index WriteAddress \ 256 exists. Element n
                        ' therefore always covers n*256 to n*256+255, the array is contiguous from
                        ' address 0, and records may arrive in any address order. Pages created
                        ' here start as all 255; element 0 keeps the buffer the caller passed in.
                        Do While UBound(ptData) < WriteAddress \ &H100
                            ReDim Preserve ptData(UBound(ptData) + 1)
                            ReDim Preserve ptData(UBound(ptData)).data(dataSize)
                            ptData(UBound(ptData)).size = RM_CPU_PAGE_SIZE

                            For j = 0 To &HFF
                                ptData(UBound(ptData)).data(j) = 255
                            Next

                            ptData(UBound(ptData)).address = UBound(ptData) * &H100
                        Loop
                        ' Each two-digit hex value, 0 to 255, is stored into the page's byte
                        ' buffer.
                        ptData(WriteAddress \ &H100).data(WriteAddress Mod &H100) = CShort("&H" & Mid(Command, (10 + k * 2), 2))
                        WriteAddress = WriteAddress + 1
                    Next
            End Select

        Next
        Return True

Catch_Err:
        Return False
    End Function

    Private Function eraseRmCpu() As Boolean

        On Error GoTo Catch_Err


        Call SetProgressBarValue(0)
        Call ControlBarStyleProgressBar(STYLE_BLOCKS)
        Call PutProgressBarMsg(UPDATE_MSG_TYPE_RM_CPU & vbCrLf & UPDATE_MSG_ERASE)

        ' The remote CPU type is read first, and the bar is set to 50 between that check and the
        ' bulk erase.
        If CmdRmCpuTypeRead() <> True Then
            Return False
        End If

        My.Application.DoEvents()

        Call SetProgressBarValue(50)

        If CmdRmFlashBulkErase() <> True Then
            Return False
        End If

        Call SetProgressBarValue(100)

        Return True

Catch_Err:
        Return False
    End Function

    Private Function writeRmCpu(ByVal tWriteData() As modDefine.T_DATA) As Boolean

        Dim i As Integer

        On Error GoTo Catch_Err


        Call SetProgressBarValue(0)
        Call ControlBarStyleProgressBar(STYLE_BLOCKS)
        Call PutProgressBarMsg(UPDATE_MSG_TYPE_RM_CPU & vbCrLf & UPDATE_MSG_WRITE)

        For i = 0 To UBound(tWriteData)
            My.Application.DoEvents()
            If CmdRmFlashPageProgram(tWriteData(i)) <> True Then
                Return False
            End If
            Call SetProgressBarValue((i / UBound(tWriteData)) * 100)
        Next

        Return True

Catch_Err:
        Return False
    End Function

    Private Function readRmCpu(ByRef ptReadData() As modDefine.T_DATA) As Boolean
        Dim i As Integer


        On Error GoTo Catch_Err


        Call SetProgressBarValue(0)
        Call ControlBarStyleProgressBar(STYLE_BLOCKS)
        Call PutProgressBarMsg(UPDATE_MSG_TYPE_RM_CPU & vbCrLf & UPDATE_MSG_READ)

        For i = 0 To UBound(ptReadData)
            My.Application.DoEvents()
            If CmdRmFlashPageRead(ptReadData(i)) <> True Then
                Return False
            End If
            Call SetProgressBarValue((i / UBound(ptReadData)) * 100)
        Next

        Return True

Catch_Err:
        Return False
    End Function

    ''' <summary>
    ''' Writes the channel plan to the EEPROM in 32-byte pages, then reads back and verifies; unlike
    ''' the other targets, it has no erase step. The image is chosen by
    ''' modDefine.WriteDestinationType, so that value must be set before the call.
    ''' </summary>
    Public Function Update_Ch_Plan() As Boolean

        Dim strFile() As String = Nothing
        Dim ptWriteData(0) As modDefine.T_DATA
        Dim ptVerifyData(0) As modDefine.T_DATA
        Dim j As Integer
        Dim dataSize As Integer

        ' 31 gives 32-byte buffers, the page size that makeChPlanData cuts.
        dataSize = 31

        On Error GoTo Catch_Err


        '0.read Channel plan file
        If ReadResource(modDefine.WriteDestinationType, strFile) <> True Then
            Return False
        End If

        '1.make Channel plan data

        ReDim ptWriteData(0).data(dataSize)

        If makeChPlanData(strFile, ptWriteData) <> True Then
            Return False
        End If

        ReDim ptVerifyData(UBound(ptWriteData))
        For j = 0 To UBound(ptVerifyData)
            ReDim ptVerifyData(j).data(dataSize)
            ptVerifyData(j).address = ptWriteData(j).address
        Next

        '2.write Channel plan ROM
        If writeChPlan(ptWriteData) <> True Then
            Return False
        End If


        '3.read Channel plan ROM
        If readChPlan(ptVerifyData) <> True Then
            Return False
        End If

        '4.verify Channel plan ROM
        If verifyData(VERIFY_CH_PLAN, ptWriteData, ptVerifyData, UPDATE_MSG_TYPE_CH_PLAN) <> True Then
            Return False
        End If

        Return True

Catch_Err:
        Return False
    End Function

    ''' <summary>
    ''' Uses the same page packing as makeFpgaCfgData, but with 32-byte pages, whose offset is the
    ''' low 5 address bits. A single data record outside &amp;H600 to &amp;H7FFF rejects the whole
    ''' image with False.
    ''' </summary>
    Private Function makeChPlanData(ByVal strFile() As String, ByRef ptData() As modDefine.T_DATA) As Object

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        Dim RecordLength As Short
        Dim Address As Integer
        Dim SegmentBaseAddress As Integer
        Dim AddressPointer As Integer
        Dim RecordType As Short
        Dim TempData(31) As Short
        Dim dataSize As Integer
        Dim command As String

        On Error GoTo Catch_Err

        dataSize = UBound(ptData(UBound(ptData)).data)
        ptData(0).size = RX_EEPROM_PAGE_SIZE

        For i = 0 To UBound(strFile)
            command = strFile(i)
            RecordType = CShort("&H" & Mid(command, 8, 2))

            Select Case RecordType
                Case 4
                    SegmentBaseAddress = CInt("&H" & Mid(command, 10, 4))
                    AddressPointer = 0
                    Address = 0
                Case 0
                    RecordLength = CShort("&H" & Mid(command, 2, 2))
                    Address = CInt("&H" & Mid(command, 4, 4))
                    ' Only the record's 16-bit start offset is checked; the segment base and the
                    ' record length are not.
                    If Address < &H600 Or Address > &H7FFF Then
                        Return False
                    End If
                    AddressPointer = CInt("&H" & Mid(command, 4, 4)) And &H1F

                    For k = 0 To RecordLength - 1
                        TempData(AddressPointer) = CShort("&H" & Mid(command, (10 + k * 2), 2))
                        AddressPointer = AddressPointer + 1
                        'Fill File Data Buffer for every 32 bytes
                        If AddressPointer = RX_EEPROM_PAGE_SIZE Then

                            AddressPointer = 0
                            ' Address is at the byte that completed the page. An 8-byte record at
                            ' &H0618 starts at slot &H18, fills the page at &H061F and gives
                            ' &H061F - 31 = &H0600.
                            l = (SegmentBaseAddress * 65536) + Address - 31
                            ptData(UBound(ptData)).address = l

                            For j = 0 To UBound(TempData)
                                ptData(UBound(ptData)).data(j) = CByte(TempData(j))
                                TempData(j) = 255
                            Next

                            ReDim Preserve ptData(UBound(ptData) + 1)
                            ReDim Preserve ptData(UBound(ptData)).data(dataSize)
                            ptData(UBound(ptData)).size = RX_EEPROM_PAGE_SIZE

                        End If

                        Address = Address + 1

                    Next
                Case 1
                    l = (SegmentBaseAddress * 65536) + Address - AddressPointer
                    ptData(UBound(ptData)).address = l
                    For j = 0 To UBound(TempData)
                        ptData(UBound(ptData)).data(j) = CByte(TempData(j))
                        TempData(j) = 255
                    Next
                    ' When the last data address is above &HFFF, the element just filled by the
                    ' end record is removed. The new last element's buffer is re-dimensioned with
                    ' its contents kept, so the removed page is neither written nor read back.
                    If Address > &HFFF Then
                        ReDim Preserve ptData(UBound(ptData) - 1)
                        ReDim Preserve ptData(UBound(ptData)).data(dataSize)

                    End If

                    AddressPointer = 0

            End Select


        Next

        Return True

Catch_Err:

        Return False
    End Function

    Private Function writeChPlan(ByVal tWriteData() As modDefine.T_DATA) As Boolean

        Dim i As Integer

        On Error GoTo Catch_Err

        Call SetProgressBarValue(0)
        Call ControlBarStyleProgressBar(STYLE_BLOCKS)
        Call PutProgressBarMsg(UPDATE_MSG_TYPE_CH_PLAN & vbCrLf & UPDATE_MSG_WRITE)

        For i = 0 To UBound(tWriteData)
            My.Application.DoEvents()

            ' Each page is written with one call, into an EEPROM that was not erased first.
            If CmdTestWriteRxEepromPage(tWriteData(i)) <> True Then
                Return False
            End If
            Call SetProgressBarValue((i / UBound(tWriteData)) * 100)
        Next

        Return True

Catch_Err:
        Return False
    End Function

    Private Function readChPlan(ByRef ptReadData() As modDefine.T_DATA) As Boolean
        Dim i As Integer


        On Error GoTo Catch_Err


        Call SetProgressBarValue(0)
        Call ControlBarStyleProgressBar(STYLE_BLOCKS)
        Call PutProgressBarMsg(UPDATE_MSG_TYPE_CH_PLAN & vbCrLf & UPDATE_MSG_READ)

        For i = 0 To UBound(ptReadData)
            My.Application.DoEvents()
            If CmdTestReadRxEepromPage(ptReadData(i)) <> True Then
                Return False
            End If
            Call SetProgressBarValue((i / UBound(ptReadData)) * 100)
        Next

        Return True

Catch_Err:
        Return False
    End Function

    ''' <summary>
    ''' Updates the main CPU flash from the TYPE_MAIN_CPU image using 1024-byte pages: parse, sector
    ''' erase, write, read back, verify.
    ''' </summary>
    Public Function Update_MainCPU() As Boolean

        Dim strFile() As String = Nothing
        Dim ptWriteData(0) As modDefine.T_DATA
        Dim ptVerifyData() As modDefine.T_DATA

        On Error GoTo Catch_Err


        '0.read main cpu file
        If ReadResource(TYPE_MAIN_CPU, strFile) <> True Then
            Return False
        End If
        '1.make MAIN CPU data
        ReDim ptWriteData(0).data(1023)

        ' The 1024-byte buffer allocated above must match TempData in makeMainCpuData_Hex, which
        ' copies all 1024 slots into each page.
        If makeMainCpuData_Hex(strFile, ptWriteData) <> True Then
            Return False
        End If

        ReDim ptVerifyData(UBound(ptWriteData))
        For i As Integer = 0 To UBound(ptVerifyData)
            ReDim ptVerifyData(i).data(1023)
            ptVerifyData(i).address = ptWriteData(i).address
        Next

        For i As Integer = 0 To UBound(ptWriteData)
            ptVerifyData(i).address = ptWriteData(i).address
        Next

        '2.erase MAIN CPU Flash
        If eraseMainCpuAplArea() <> True Then
            Return False
        End If

        '3.write MAIN CPU Flash
        If writeMainCpuAplArea(ptWriteData) <> True Then
            Return False
        End If

        '4.read MAIN CPU Flash
        If readMainCpuAplArea(ptVerifyData) <> True Then
            Return False
        End If

        '5.verify MAIN CPU Flash
        If verifyData(VERIFY_MAIN_CPU, ptWriteData, ptVerifyData, UPDATE_MSG_TYPE_MAIN_CPU) <> True Then
            Return False
        End If


        Return True

Catch_Err:
        Return False
    End Function

    ''' <summary>
    ''' Packs 1024-byte pages, with the offset taken from the low 10 address bits. Data records
    ''' whose absolute start lies outside APL_START_ADDRESS to APL_END_ADDRESS are skipped, not
    ''' rejected. Type 4 sets the upper address bits. Type 1 copies the open page into the last
    ''' element without refilling TempData.
    ''' </summary>
    Private Function makeMainCpuData_Hex(ByVal strFile() As String, ByRef ptData() As modDefine.T_DATA) As Object
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        Dim RecordLength As Short
        Dim SegmentBaseAddress As Integer
        Dim AddressPointer As Integer
        Dim RecordType As Short
        Dim TempData(1023) As Short
        Dim dataSize As Integer
        Dim command As String
        Dim setaddress As ULong
        On Error GoTo Catch_Err

        dataSize = UBound(ptData(UBound(ptData)).data)
        ptData(0).size = MAIN_CPU_PAGE_SIZE

        For i = 0 To UBound(strFile)
            command = strFile(i)
            RecordType = CShort("&H" & Mid(command, 8, 2))

            Select Case RecordType
                Case 4
                    SegmentBaseAddress = CInt("&H" & Mid(command, 10, 4))
                    AddressPointer = 0
                    setaddress = 0
                Case 0
                    RecordLength = CShort("&H" & Mid(command, 2, 2))
                    setaddress = CUInt("&H" & Mid(command, 4, 4))
                    ' Only the record's first byte address is tested, so a record that starts
                    ' inside the range is copied in full.
                    If ((SegmentBaseAddress * 65536) + setaddress) < APL_START_ADDRESS Or ((SegmentBaseAddress * 65536) + setaddress) > APL_END_ADDRESS Then
                        Continue For
                    End If
                    AddressPointer = CInt("&H" & Mid(command, 4, 4)) And &H3FF
                    For k = 0 To RecordLength - 1
                        TempData(AddressPointer) = CShort("&H" & Mid(command, (10 + k * 2), 2))
                        AddressPointer = AddressPointer + 1
                        'Fill File Data Buffer for every 1024 bytes
                        If AddressPointer = MAIN_CPU_PAGE_SIZE Then
                            AddressPointer = 0
                            ' For example, 16 bytes at &H03F0 with segment 1 fill the page at
                            ' &H03FF, which gives &H10000 + &H03FF - 1023 = &H10000.
                            l = CInt(((SegmentBaseAddress * 65536) + setaddress - 1023))
                            ptData(UBound(ptData)).address = l
                            For j = 0 To UBound(TempData)
                                ptData(UBound(ptData)).data(j) = CByte(TempData(j))
                                TempData(j) = 255
                            Next
                            ReDim Preserve ptData(UBound(ptData) + 1)
                            ReDim Preserve ptData(UBound(ptData)).data(dataSize)
                            ptData(UBound(ptData)).size = MAIN_CPU_PAGE_SIZE
                        End If
                        setaddress = setaddress + 1
                    Next
                Case 1
                    ' setaddress is one past the last byte stored, so subtracting the open page's
                    ' byte count gives that page's start address.
                    l = CInt(((SegmentBaseAddress * 65536) + setaddress - AddressPointer))
                    ptData(UBound(ptData)).address = l
                    For j = 0 To UBound(TempData)
                        ptData(UBound(ptData)).data(j) = CByte(TempData(j))
                    Next
                    AddressPointer = 0
            End Select

        Next

        Return True

Catch_Err:
        Return False
    End Function
    Private Function eraseMainCpuAplArea() As Boolean
        Dim i As Integer
        On Error GoTo Catch_Err

        Call SetProgressBarValue(0)
        Call ControlBarStyleProgressBar(STYLE_BLOCKS)
        Call PutProgressBarMsg(UPDATE_MSG_TYPE_MAIN_CPU & vbCrLf & UPDATE_MSG_ERASE)

        For i = START_SECTOR_AREA To END_SECTOR_AREA
            My.Application.DoEvents()
            ' One erase command is sent per sector number, and the first failing sector stops the
            ' loop with False.
            If CmdMainCpuFlashSectorErase(i) <> True Then
                Return False
            End If
            ' Progress runs from 0 at sector &H20 to 100 at &HFF.
            Call SetProgressBarValue(((i - START_SECTOR_AREA) / 223) * 100)
        Next

        Return True

Catch_Err:
        Return False
    End Function

    Private Function writeMainCpuAplArea(ByVal tWriteData() As modDefine.T_DATA) As Boolean

        Dim i As Integer

        On Error GoTo Catch_Err


        Call SetProgressBarValue(0)
        Call ControlBarStyleProgressBar(STYLE_BLOCKS)
        Call PutProgressBarMsg(UPDATE_MSG_TYPE_MAIN_CPU & vbCrLf & UPDATE_MSG_WRITE)

        For i = 0 To UBound(tWriteData)
            My.Application.DoEvents()
            If CmdMainCpuFlashPageWrite(tWriteData(i)) <> True Then
                Return False
            End If
            Call SetProgressBarValue((i / UBound(tWriteData)) * 100)
        Next

        Return True

Catch_Err:
        Return False
    End Function

    Private Function readMainCpuAplArea(ByRef ptReadData() As modDefine.T_DATA) As Boolean

        Dim i As Integer


        On Error GoTo Catch_Err


        Call SetProgressBarValue(0)
        Call ControlBarStyleProgressBar(STYLE_BLOCKS)
        Call PutProgressBarMsg(UPDATE_MSG_TYPE_MAIN_CPU & vbCrLf & UPDATE_MSG_READ)

        For i = 0 To UBound(ptReadData)
            My.Application.DoEvents()
            If CmdMainCpuFlashPageRead(ptReadData(i)) <> True Then
                Return False
            End If
            Call SetProgressBarValue((i / UBound(ptReadData)) * 100)
        Next

        Return True

Catch_Err:
        Return False
    End Function
    ''' <summary>
    ''' Compares the pages pairwise by index, so tReadData needs at least as many elements as
    ''' tWriteData. An address mismatch or any differing byte returns False at once. The number of
    ''' bytes compared for each page comes from the read-back page's size field, not from the
    ''' written page.
    ''' </summary>
    Private Function verifyData(ByVal type As Short, _
                   ByVal tWriteData() As modDefine.T_DATA, _
                    ByVal tReadData() As modDefine.T_DATA, _
                ByRef msg_str As String) As Boolean

        Dim i As Integer
        Dim j As Integer
        On Error GoTo Catch_Err

        Call SetProgressBarValue(0)
        Call ControlBarStyleProgressBar(STYLE_BLOCKS)
        Call PutProgressBarMsg(msg_str & vbCrLf & UPDATE_MSG_VERIFY)

        For i = 0 To UBound(tWriteData)
            If (tWriteData(i).address <> tReadData(i).address) Then
                Return False
            End If
            For j = 0 To tReadData(i).size - 1
                My.Application.DoEvents()
                If (tWriteData(i).data(j) <> tReadData(i).data(j)) Then
                    Return False
                End If
                ' The bar shows only page progress; it is set to the same value for every byte of
                ' a page.
                Call SetProgressBarValue((i / UBound(tWriteData)) * 100)
            Next
        Next

        Return True

Catch_Err:

        Return False
    End Function
End Module
