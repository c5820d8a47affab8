' Keeps one TCP connection to the device and exchanges request and reply packets over it.
' ConnectTarget reads the address from FrmMain, pings it and connects to port 50005, storing the
' client in module state. SendEthernetPacket and DisconnectTarget then work on that same client,
' so ConnectTarget has to succeed first. A reply is framed as a 4-byte header whose last two bytes
' give the payload length, and it is read in two phases until both parts are complete. IsConnect
' reports the client's state.
Imports System.Net
Imports System.Net.Sockets

Module modEthernet

    Dim objNetStream As System.Net.Sockets.NetworkStream
    Dim objTcpClient As System.Net.Sockets.TcpClient

    Const GET_RCV_SIZE = 4

    ''' <summary>
    ''' Connection Target via Ethernet
    ''' </summary>
    ''' <returns>Boolean(False=failure  True=success)</returns>
    ''' <remarks></remarks>
    Public Function ConnectTarget() As Boolean

        Dim i As Integer
        Dim strIpAddress As String
        Dim objPing As New System.Net.NetworkInformation.Ping
        Dim objPingReply As System.Net.NetworkInformation.PingReply
        Dim objIpAdress As System.Net.IPAddress
        Dim intPort As Integer

        ' IPAddress.Parse sits outside the Try below, so text that is not a valid address throws
        ' out of this function.
        strIpAddress = TrimStrIp(FrmMain.MaskedTxtIp.Text)
        objIpAdress = System.Net.IPAddress.Parse(strIpAddress)
        intPort = 50005
        ' A new client is made on every call and replaces the stored one.
        objTcpClient = New System.Net.Sockets.TcpClient

        Do
            ' DoEvents keeps the form responsive while pings and two-second waits repeat.
            My.Application.DoEvents()

            With objTcpClient
                Try
                    ' Connect is tried only after a ping answers within 1000 ms.
                    objPingReply = objPing.Send(objIpAdress, 1000)
                    If (objPingReply.Status = System.Net.NetworkInformation.IPStatus.Success) Then
                        .Connect(objIpAdress, intPort)
                        Exit Do
                    Else
                        If (MAX_CONNECT_CNT <= i) Then
                            GoTo [CATCH]
                        Else
                            i = i + 1
                            Call SoftWait(WAIT_2SEC)   ' wait
                        End If
                    End If
                Catch ex As Exception
                    ' Any exception, including a refused Connect, ends the attempt at once without
                    ' further retries.
                    GoTo [CATCH]
                End Try
            End With
        Loop

        Return (True)                                           ' Normal End
[CATCH]:
        Return (False)                                          ' Exceptional End
    End Function

    ''' <summary>
    ''' Disconnection Target 
    ''' </summary>
    ''' <returns>Boolean(False=failure  True=success)</returns>
    ''' <remarks></remarks>
    Public Function DisconnectTarget() As Boolean

        With objTcpClient
            Try
                .Close()
            Catch ex As Exception
                MsgBox(ex.Message)
                GoTo [CATCH]
            End Try
        End With

        Return (True)                                           ' Normal End
[CATCH]:
        Return (False)                                          ' Exceptional End
    End Function

    ''' <summary>
    ''' Is Connect
    ''' </summary>
    ''' <returns>Boolean(False=No connection   True=connection)</returns>
    ''' <remarks></remarks>
    Public Function IsConnect() As Boolean
        ' The handler turns a missing client (Nothing before the first ConnectTarget) into False.
        On Error GoTo [CATCH]

        Return (objTcpClient.Connected)                         ' Normal End
[CATCH]:
        Return (False)                                          ' Exceptional End
    End Function

    ''' <summary>
    ''' Receive Ethernet Packet
    ''' </summary>
    ''' <param name="sndData">Send Data(Byte)</param>
    ''' <param name="sndSize">Send Data Size</param>
    ''' <param name="pRcvData">Receive Data(Byte)</param>
    ''' <param name="pRcvSize">Receive Data Size</param>
    ''' <returns>Boolean(False=failure  True=success)</returns>
    ''' <remarks></remarks>
    Public Function SendEthernetPacket(ByVal sndData() As Byte, ByVal sndSize As Integer, ByRef pRcvData() As Byte, ByRef pRcvSize As Integer) As Boolean

        Dim rcvSize As Integer
        Dim dataSize As Integer
        Dim dmyData(2048) As Byte
        Dim phase As Integer = 0
        Dim rcvCounter As Integer = 0

        objTcpClient.SendTimeout = TCP_SEND_TIMEOUT           ' Tic [ms]
        objTcpClient.ReceiveTimeout = TCP_RCV_TIMEOUT         ' Tic [ms]

        With objTcpClient
            Try
                ' GetStream throws when the client is not connected; that exception lands in the
                ' Catch and the call returns False.
                objNetStream = .GetStream()

                With objNetStream
                    .Write(sndData, 0, sndSize)         ' Send

                    Do
                        My.Application.DoEvents()

                        Select Case phase
                            Case 0
                                ' Receive ---------------------------------------------
                                ' The header too can arrive in pieces: each read goes on
                                ' where the last one stopped.
                                rcvSize = .Read(pRcvData, rcvCounter, GET_RCV_SIZE - rcvCounter)
                                rcvCounter = rcvCounter + rcvSize
                                If (rcvCounter = GET_RCV_SIZE) Then
                                    ' Bytes 2 and 3 hold the payload length, high byte first. For
                                    ' example, &H01 and &H04 give 260, so the full reply is 264
                                    ' bytes and pRcvData must hold at least that many. A buffer
                                    ' that is too small makes Read throw, and the call returns
                                    ' False.
                                    dataSize = pRcvData(2) * 256 + pRcvData(3)
                                    ' The counter restarts so that phase 1 counts payload bytes
                                    ' only, which are stored from offset GET_RCV_SIZE onward.
                                    rcvCounter = 0
                                    phase = 1
                                End If

                            Case 1
                                ' Receive (data) --------------------------------------
                                rcvSize = .Read(pRcvData, GET_RCV_SIZE + rcvCounter, dataSize - rcvCounter)
                                rcvCounter = rcvCounter + rcvSize
                                If (rcvCounter = dataSize) Then
                                    '-----------------------------------------------------
                                    pRcvSize = GET_RCV_SIZE + dataSize
                                    Exit Do
                                End If

                        End Select
                        ' A read of nothing before the reply is whole: the target closed the
                        ' connection.
                        If (rcvSize = 0) Then GoTo [CATCH]
                    Loop
                End With
            Catch ex As Exception
                GoTo [CATCH]
            End Try
        End With

        Return (True)                                                       ' Normal End
[CATCH]:
        Return (False)                                                      ' Exceptional End
    End Function

End Module
