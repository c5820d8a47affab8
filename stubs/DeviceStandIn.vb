''' <summary>
''' STAND-IN for the ZALMENEX-R03D device, which can't be had here. It is not the device's firmware:
''' it answers the frame stated at the top of src/modCommand.vb on TCP port 50005 and keeps the
''' device's memories (main CPU flash, CFG flash A and B, remote CPU flash, RX EEPROM) in memory,
''' all &amp;HFF at start.
''' Options: --plan HH (channel plan code at EEPROM &amp;H620, default 76), --boot (start in boot
''' mode), --no-rx (boot version text without "RX"), --ip A.B.C.D (listen address, default
''' 127.0.0.1).
''' </summary>
Module modDeviceStandIn

    ''' <summary>
    ''' Main reads the options, listens on the given address and gives each accepted connection its
    ''' own background thread running Serve, so several clients can be connected at once. Serve
    ''' reads the 4-byte head, then as many bytes as the head's length gives, and drops the command
    ''' byte and the trailing CHECK_SUM_SIZE bytes before passing the data to Execute. Execute runs
    ''' under lockDevice, so every connection shares the same memories, cfgSelect and bootMode, one
    ''' command at a time. Any exception inside Execute, such as a short request or an out-of-range
    ''' address, becomes E_NG, and every reply other than E_ACK is sent with no data. bootMode ties
    ''' the commands together: main CPU sector erase and page write answer E_NAK outside boot mode,
    ''' the two version reads answer E_NAK inside it, and only CMD_MAIN_CPU_ENTER_SELF_PROGRAM and
    ''' CMD_MAIN_CPU_REBOOT_REQUEST change it.
    ''' </summary>
    Const PORT = 50005
    Const ADDRESS_SIZE = 4
    Const SECTOR_SIZE = &H1000                          ' main CPU sector [Byte]
    Const TYPE_ID As Byte = &H18                        ' answer of the type reads
    Const BOOT_VERSION_RX = "BOOT V1.00 RX100"          ' "RX" at characters 12-13
    Const BOOT_VERSION_NO_RX = "BOOT V1.00 SH100"
    ReadOnly PACKAGE_VERSION() As Byte = {1, 30}
    ReadOnly MAIN_CPU_VERSION() As Byte = {1, 30}
    ReadOnly RM_CPU_VERSION() As Byte = {1, 10}

    Dim mainFlash() As Byte = Erased(&H100000)
    Dim cfgFlash()() As Byte = {Erased(&H100000), Erased(&H100000)}
    Dim rmFlash() As Byte = Erased(&H10000)
    Dim rxEeprom() As Byte = Erased(&H8000)
    Dim cfgSelect As Integer = 0
    Dim bootMode As Boolean = False
    Dim bootVersion As String = BOOT_VERSION_RX
    ReadOnly lockDevice As New Object

    Sub Main(ByVal args() As String)

        Dim ip As String = "127.0.0.1"
        Dim i As Integer
        Dim listener As TcpListener

        rxEeprom(&H620) = CH_PLAN_WL_WM_WH_2
        For i = 0 To args.Length - 1
            Select Case args(i)
                Case "--plan"
                    i += 1
                    rxEeprom(&H620) = Convert.ToByte(args(i), 16)
                Case "--boot"
                    bootMode = True
                Case "--no-rx"
                    bootVersion = BOOT_VERSION_NO_RX
                Case "--ip"
                    i += 1
                    ip = args(i)
                Case Else
                    Console.WriteLine("usage: DeviceStandIn [--plan HH] [--boot] [--no-rx] [--ip A.B.C.D]")
                    Return
            End Select
        Next

        listener = New TcpListener(IPAddress.Parse(ip), PORT)
        listener.Start()
        Console.WriteLine("ZALMENEX-R03D stand-in on {0}:{1}, plan {2:X2}, {3} mode, boot version ""{4}""", ip, PORT, rxEeprom(&H620), If(bootMode, "boot", "application"), bootVersion)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New System.Threading.Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Private Function Erased(ByVal size As Integer) As Byte()

        Dim data(size - 1) As Byte

        For i As Integer = 0 To size - 1
            data(i) = &HFF
        Next
        Return data
    End Function

    ''' <summary>
    ''' Answers the requests of one connection until it closes.
    ''' </summary>
    Private Sub Serve(ByVal client As TcpClient)

        Dim stream As NetworkStream = client.GetStream()
        Dim head(3) As Byte
        Dim rest() As Byte
        Dim data() As Byte
        Dim reply() As Byte = Nothing
        Dim status As E_CMD_RET
        Dim packet() As Byte

        Try
            Do While ReadAll(stream, head)
                ReDim rest(head(2) * 256 + head(3) - 1)
                If Not ReadAll(stream, rest) Then Exit Do
                data = New Byte(rest.Length - 1 - 1 - CHECK_SUM_SIZE) {}
                Array.Copy(rest, 1, data, 0, data.Length)

                SyncLock lockDevice
                    status = Execute(head(1), rest(0), data, reply)
                End SyncLock
                Console.WriteLine("target {0:X2} cmd {1:X2}{2}: {3}", head(1), rest(0), If(data.Length >= ADDRESS_SIZE, " address " & GetAddress(data).ToString("X8"), ""), status)

                If status <> E_CMD_RET.E_ACK Then reply = New Byte() {}
                ReDim packet(4 + 2 + reply.Length - 1)
                packet(0) = PACKET_KIND
                packet(1) = head(1)
                packet(2) = (2 + reply.Length) \ 256
                packet(3) = (2 + reply.Length) Mod 256
                packet(4) = rest(0)
                packet(5) = status
                Array.Copy(reply, 0, packet, 6, reply.Length)
                stream.Write(packet, 0, packet.Length)
            Loop
        Catch ex As Exception
            Console.WriteLine("connection ended: " & ex.Message)
        End Try
        client.Close()
    End Sub

    Private Function ReadAll(ByVal stream As NetworkStream, ByVal buffer() As Byte) As Boolean

        Dim got As Integer = 0
        Dim n As Integer

        Do While got < buffer.Length
            n = stream.Read(buffer, got, buffer.Length - got)
            If n = 0 Then Return False
            got += n
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Does one command on the device's memories.
    ''' </summary>
    Private Function Execute(ByVal target As Byte, ByVal cmd As Byte, ByVal data() As Byte, ByRef reply() As Byte) As E_CMD_RET

        reply = New Byte() {}
        Try
            Select Case target
                Case TARGET_MAIN_CPU
                    Select Case cmd
                        Case CMD_MAIN_CPU_FLASH_SECTOR_ERASE
                            If Not bootMode Then Return E_CMD_RET.E_NAK
                            Array.Copy(Erased(SECTOR_SIZE), 0, mainFlash, data(0) * SECTOR_SIZE, SECTOR_SIZE)
                        Case CMD_MAIN_CPU_FLASH_PAGE_WRITE
                            If Not bootMode Then Return E_CMD_RET.E_NAK
                            WritePage(mainFlash, data, MAIN_CPU_PAGE_SIZE)
                        Case CMD_MAIN_CPU_FLASH_PAGE_READ
                            reply = ReadPage(mainFlash, data, MAIN_CPU_PAGE_SIZE)
                        Case CMD_MAIN_CPU_REBOOT_REQUEST
                            bootMode = False
                        Case CMD_MAIN_CPU_ENTER_SELF_PROGRAM
                            bootMode = True
                        Case CMD_MAIN_CPU_BOOT_VERSION_INFO
                            reply = System.Text.Encoding.ASCII.GetBytes(bootVersion)
                        Case CMD_MAIN_CPU_CFG_FLASH_SELECT
                            If data(0) <> CFG_FLASH_A And data(0) <> CFG_FLASH_B Then Return E_CMD_RET.E_NG
                            cfgSelect = data(0) - CFG_FLASH_A
                        Case Else
                            Return E_CMD_RET.E_NG
                    End Select

                Case TARGET_FPGA_CFG
                    Select Case cmd
                        Case CMD_CFG_FLASH_TYPE_READ
                            reply = New Byte() {TYPE_ID}
                        Case CMD_CFG_FLASH_BULK_ERASE
                            cfgFlash(cfgSelect) = Erased(cfgFlash(cfgSelect).Length)
                        Case CMD_CFG_FLASH_PAGE_PROGRAM
                            WritePage(cfgFlash(cfgSelect), data, CFG_PAGE_SIZE)
                        Case CMD_CFG_FLASH_PAGE_READ
                            reply = ReadPage(cfgFlash(cfgSelect), data, CFG_PAGE_SIZE)
                        Case Else
                            Return E_CMD_RET.E_NG
                    End Select

                Case TARGET_RM_FLASH
                    Select Case cmd
                        Case CMD_RM_CPU_TYPE_READ
                            reply = New Byte() {TYPE_ID}
                        Case CMD_RM_FLASH_BULK_ERASE
                            rmFlash = Erased(rmFlash.Length)
                        Case CMD_RM_FLASH_PAGE_PROGRAM
                            WritePage(rmFlash, data, RM_CPU_PAGE_SIZE)
                        Case CMD_RM_FLASH_PAGE_READ
                            reply = ReadPage(rmFlash, data, RM_CPU_PAGE_SIZE)
                        Case Else
                            Return E_CMD_RET.E_NG
                    End Select

                Case TARGET_TEST
                    Select Case cmd
                        Case CMD_TEST_READ_MAIN_CPU_VERSION
                            If bootMode Then Return E_CMD_RET.E_NAK
                            reply = New Byte() {PACKAGE_VERSION(0), PACKAGE_VERSION(1), MAIN_CPU_VERSION(0), MAIN_CPU_VERSION(1)}
                        Case CMD_TEST_READ_RM_CPU_VERSION
                            If bootMode Then Return E_CMD_RET.E_NAK
                            reply = RM_CPU_VERSION
                        Case CMD_TEST_READ_RX_EEPROM_PAGE
                            reply = ReadPage(rxEeprom, data, RX_EEPROM_PAGE_SIZE)
                        Case CMD_TEST_WRITE_RX_EEPROM_PAGE
                            WritePage(rxEeprom, data, RX_EEPROM_PAGE_SIZE)
                        Case Else
                            Return E_CMD_RET.E_NG
                    End Select

                Case Else
                    Return E_CMD_RET.E_NG
            End Select
        Catch ex As Exception
            ' A short request or an address outside the memory.
            Return E_CMD_RET.E_NG
        End Try

        Return E_CMD_RET.E_ACK
    End Function

    Private Function GetAddress(ByVal data() As Byte) As Integer
        Return (CInt(data(0)) << 24) Or (CInt(data(1)) << 16) Or (CInt(data(2)) << 8) Or data(3)
    End Function

    Private Sub WritePage(ByVal memory() As Byte, ByVal data() As Byte, ByVal pageSize As Integer)

        If data.Length <> ADDRESS_SIZE + pageSize Then Throw New ArgumentException("page size")
        Array.Copy(data, ADDRESS_SIZE, memory, GetAddress(data), pageSize)
    End Sub

    Private Function ReadPage(ByVal memory() As Byte, ByVal data() As Byte, ByVal pageSize As Integer) As Byte()

        Dim page(pageSize - 1) As Byte

        Array.Copy(memory, GetAddress(data), page, 0, pageSize)
        Return page
    End Function

End Module
