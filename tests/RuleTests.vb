''' <summary>
''' The rules, branches and error paths that the jobs rest on.
''' </summary>
Public Class RuleTests

    Const MSG_IP_TEXT = "Please confirm ZALMENEX-R03D which you input."
    Const MSG_TARGET_TEXT = "Please identify connection between ZALMENEX-R03D and PC."
    Const MSG_BOOT_TEXT = "ZALMENEX-R03D may work in Boot Mode. "

    <Fact>
    Public Sub IpAddress_IsReadAsFourThreeDigitOctets()
        Assert.True(CheckIPAddress("127.000.000.001"))
        Assert.Equal("127.0.0.1", TrimStrIp("127.000.000.001"))
        Assert.False(CheckIPAddress("127.000.256.001"))
        Assert.False(CheckIPAddress("127.000.   .001"))
    End Sub

    ''' <summary>
    ''' An empty IP fails CheckIPAddress before anything connects, which gives the IP message;
    ''' IP_NO_DEVICE gets past that check but fails ConnectTarget, which gives the target message.
    ''' </summary>
    <Theory>
    <InlineData("UPDATE", "", MSG_IP_TEXT)>
    <InlineData("VERSION", "", MSG_IP_TEXT)>
    <InlineData("UPDATE", IP_NO_DEVICE, MSG_TARGET_TEXT)>
    <InlineData("VERSION", IP_NO_DEVICE, MSG_TARGET_TEXT)>
    Public Sub Jobs_ShowTheirErrorMessage(ByVal job As String, ByVal ip As String, ByVal message As String)
        Dim form As FrmMain = ShowMain(ip)
        ' The first branch is typed as Action, so the AddressOf in the second branch converts to
        ' that type as well.
        Dim click As Action = If(job = "UPDATE", New Action(AddressOf form.BtnUpdate.PerformClick), AddressOf form.VERSIONToolStripMenuItem.PerformClick)

        Assert.StartsWith(message, RunToMessage(click))
        ' The button is enabled after both failures: after the IP error it was never disabled, and
        ' after the target error BtnUpdate_Click gives the form back once UpdateTarget returns.
        Assert.True(form.BtnUpdate.Enabled)
    End Sub

    <Fact>
    Public Sub Jobs_OfADeviceThatClosesBeforeItsReplyIsWhole_EndWithTheirMessage()
        Dim form As FrmMain = ShowMain("127.000.000.004")
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Parse("127.0.0.4"), 50005)
        Dim stuck As Boolean = False
        ' A job that does not see the close would never end: well before a read could time out,
        ' the watchdog marks it stuck and closes the connection.
        Dim watchdog As New Timer With {.Interval = TCP_RCV_TIMEOUT \ 2}
        AddHandler watchdog.Tick, Sub()
                                      stuck = True
                                      DisconnectTarget()
                                  End Sub
        ' VERSION's request gets a header that announces 6 bytes and 2 of them, UPDATE's nothing;
        ' then the device closes.
        Dim device As New Threading.Thread(
            Sub()
                Try
                    For Each sent As Integer In {6, 0}
                        Using client As Net.Sockets.TcpClient = listener.AcceptTcpClient()
                            ' The request is 4 + (1 + 0 + CHECK_SUM_SIZE) bytes, so these 7 bytes
                            ' are one whole request only when CHECK_SUM_SIZE is 2.
                            Dim request(6) As Byte          ' head, CMD_ and check sum: no data
                            Dim got As Integer = 0
                            ' The whole request is read before anything is written, so the short
                            ' answer comes only after the job has sent its request.
                            Do While got < request.Length
                                got += client.GetStream().Read(request, got, request.Length - got)
                            Loop
                            ' The header is written one `sent` bytes at a time per connection: all
                            ' 6 bytes (CMD_ and E_ACK after the 4-byte head, no data) go to the
                            ' first connection, none to the second, and then Using closes the
                            ' client.
                            client.GetStream().Write(New Byte() {PACKET_KIND, request(1), 0, 6, request(4), E_CMD_RET.E_ACK}, 0, sent)
                        End Using
                    Next
                Catch ex As Exception
                End Try
            End Sub) With {.IsBackground = True}
        listener.Start()
        device.Start()
        watchdog.Start()
        Try
            ' The order matters because the first connection accepted gets the 6 bytes; if the two
            ' clicks were swapped, each job would get the other's answer.
            Assert.StartsWith(MSG_BOOT_TEXT, RunToMessage(AddressOf form.VERSIONToolStripMenuItem.PerformClick))
            Assert.StartsWith(MSG_TARGET_TEXT, RunToMessage(AddressOf form.BtnUpdate.PerformClick))
            ' stuck stays False only if both jobs ended before the watchdog's first tick, that is,
            ' within TCP_RCV_TIMEOUT \ 2.
            Assert.False(stuck)
        Finally
            watchdog.Stop()
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub Update_OfADeviceWithoutRx_WritesNothing()
        Dim form As FrmMain = ShowMain(IP_STAND_IN_NO_RX)
        Dim page As modDefine.T_DATA

        ' The device at IP_STAND_IN_NO_RX has a boot version text without RX, and CheckTarget
        ' refuses it, so UpdateTarget returns MSG_ERR_TARGET before entering boot mode.
        Assert.StartsWith(MSG_TARGET_TEXT, RunToMessage(AddressOf form.BtnUpdate.PerformClick))

        Assert.True(ConnectTarget())
        Try
            Assert.False(CheckTarget())
            ' ReadPage copies into .data, so the array must already hold a full page; an untouched
            ' page reads as all &HFF.
            ReDim page.data(MAIN_CPU_PAGE_SIZE - 1)
            page.address = APL_START_ADDRESS
            Assert.True(CmdMainCpuFlashPageRead(page))
            Assert.All(page.data, Sub(b) Assert.Equal(&HFF, b))
        Finally
            DisconnectTarget()
        End Try
    End Sub

    <Fact>
    Public Sub Version_OfADeviceInBootMode_ShowsTheBootMessage()
        Dim form As FrmMain = ShowMain(IP_STAND_IN)
        Assert.True(ConnectTarget())
        ' The device enters boot mode on a connection of the test's own, which is then closed, so
        ' VERSION meets a device already in boot mode.
        Assert.True(CmdMainCpuEnterSelfProgram())
        DisconnectTarget()
        Try
            Assert.StartsWith(MSG_BOOT_TEXT, RunToMessage(AddressOf form.VERSIONToolStripMenuItem.PerformClick))
        Finally
            ' The reboot in Finally returns the shared device to application mode, so the tests
            ' that run after this one find it as they expect.
            Assert.True(ConnectTarget())
            CmdMainCpuRebootRequest()
            DisconnectTarget()
        End Try
    End Sub

    <Fact>
    Public Sub UpdateStep_RefusedByTheDevice_ReturnsFalse()
        ShowMain(IP_STAND_IN)
        Assert.True(ConnectTarget())
        Try
            ' In application mode the device refuses the main CPU sector erase.
            Assert.False(Update_MainCPU())
        Finally
            DisconnectTarget()
        End Try
    End Sub

    <Fact>
    Public Sub Destination_IsReadFromTheChannelPlanCode()
        Dim page As modDefine.T_DATA
        Dim type As Integer
        ShowMain(IP_STAND_IN)
        Assert.True(ConnectTarget())
        ReDim page.data(RX_EEPROM_PAGE_SIZE - 1)
        page.address = &H620
        Assert.True(CmdTestReadRxEepromPage(page))
        ' The device's own plan code is kept here and written back in Finally, so the other tests
        ' still see the default destination.
        Dim code As Byte = page.data(0)
        Try
            For Each plan As Integer() In {New Integer() {&H76, TYPE_CH_PLAN_J_WL_WM_WH}, New Integer() {&H74, TYPE_CH_PLAN_J_WH_B_1_2G}, New Integer() {&H91, TYPE_CH_PLAN_U1450}, New Integer() {&H3A, TYPE_CH_PLAN_CE2148}}
                page.data(0) = plan(0)
                Assert.True(CmdTestWriteRxEepromPage(page))
                ' CheckDestination reads the code at &H620, which this loop has just written, and
                ' maps it to a TYPE_CH_PLAN_ value; each pass checks one code and its type.
                Assert.True(CheckDestination(type))
                Assert.Equal(plan(1), type)
                ' The image that Update_Ch_Plan writes for it holds the same code.
                Assert.Equal(CByte(plan(0)), ImageBytes(type)(&H620))
            Next
            page.data(0) = CH_PLAN_CN2935_W
            Assert.True(CmdTestWriteRxEepromPage(page))
            ' A code outside the four known ones makes CheckDestination return False, and type
            ' still holds TYPE_CH_PLAN_CE2148, the value from the loop's last pass.
            Assert.False(CheckDestination(type))
            Assert.Equal(CInt(TYPE_CH_PLAN_CE2148), type)
        Finally
            page.data(0) = code
            CmdTestWriteRxEepromPage(page)
            DisconnectTarget()
        End Try
    End Sub

    <Fact>
    Public Sub HexPages_SkipMainCpuRecordsOutsideTheApplication_AndRefuseChannelPlanRecordsOutsideItsArea()
        Dim pages(0) As modDefine.T_DATA
        ReDim pages(0).data(MAIN_CPU_PAGE_SIZE - 1)
        ' These are Intel HEX records: a base of &H10000 with 4 bytes at &H10010, then a base of
        ' &H20000 with bytes 1, 2, 3, 4 at &H20000, then end of file.
        Dim args() As Object = {New String() {":020000040001F9", ":04001000DEADBEEFB4", ":020000040002F8", ":0400000001020304F2", ":00000001FF"}, pages}
        Assert.True(Builder("makeMainCpuData_Hex").Invoke(Nothing, args))
        ' Invoke writes ByRef arguments back into the args array, so the array that
        ' makeMainCpuData_Hex resized is read from args(1).
        pages = args(1)
        Assert.Equal(0, UBound(pages))
        Assert.Equal(APL_START_ADDRESS, pages(0).address)
        Assert.Equal(New Byte() {1, 2, 3, 4}, pages(0).data.Take(4))
        ' Exactly one page is made, holding the &H20000 record at offset 0; the &H10010 record is
        ' skipped, so offset &H10 is still 0 and does not hold its first byte.
        Assert.Equal(0, pages(0).data(&H10))

        ReDim pages(0).data(RX_EEPROM_PAGE_SIZE - 1)
        ' The only data record, 4 bytes at &H05F0, lies outside the channel plan's area, so
        ' makeChPlanData returns False.
        Assert.False(Builder("makeChPlanData").Invoke(Nothing, {New String() {":020000040000FA", ":0405F00001020304FD", ":00000001FF"}, pages}))
    End Sub

    Private Function Builder(ByVal name As String) As Reflection.MethodInfo
        ' Builder reaches the private static builders of modUpdate by their name string, so
        ' renaming one of them breaks these tests only when they run, not when they compile.
        Return GetType(FrmMain).Assembly.GetType("JalriVia.modUpdate").GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
    End Function

End Class
