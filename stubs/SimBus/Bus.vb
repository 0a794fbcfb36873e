' Stand-in for the CAN bus itself (a device, not rebuilt): a simulated bus on loopback. Every frame
' that reaches it from one attached party goes to all the others: the UDP interface class (UDP,
' layout ID(4) DLC data spacer time(4)), TCP interface clients (12-byte header of
' TCPClientCANClass), the driver stand-ins' channels (ProbeLink) and, in the same process, whoever
' calls Put and handles FrameOnBus.

''' <summary>The simulated CAN bus.</summary>
Public Class Bus
    ''' <summary>Raised for every frame that reaches the bus, on the thread that brought it.</summary>
    Public Event FrameOnBus(ByVal frame As LongCANMsg, ByVal origin As Object)

    Private ReadOnly udpListenPort As Integer
    Private ReadOnly udpSendPort As Integer
    Private ReadOnly tcpPort As Integer
    Private ReadOnly probePort As Integer
    Private udpIn As UdpClient
    Private udpOut As UdpClient
    Private probeSocket As UdpClient
    Private tcpServer As TcpListener
    Private ReadOnly tcpClients As New List(Of TcpClient)
    Private ReadOnly probes As New List(Of IPEndPoint)
    Private ReadOnly threads As New List(Of Thread)
    Private ReadOnly clock As New Stopwatch
    Private running As Boolean

    Public Sub New(Optional ByVal udpListenPort As Integer = 34201, Optional ByVal udpSendPort As Integer = 34200,
                   Optional ByVal tcpPort As Integer = 34200, Optional ByVal probePort As Integer = 34202)
        Me.udpListenPort = udpListenPort
        Me.udpSendPort = udpSendPort
        Me.tcpPort = tcpPort
        Me.probePort = probePort
    End Sub

    Public Sub Start()
        clock.Restart()
        udpIn = New UdpClient(New IPEndPoint(IPAddress.Loopback, udpListenPort))
        udpOut = New UdpClient()
        probeSocket = New UdpClient(New IPEndPoint(IPAddress.Loopback, probePort))
        tcpServer = New TcpListener(IPAddress.Loopback, tcpPort)
        tcpServer.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        tcpServer.Start()
        running = True
        Run(AddressOf UdpLoop)
        Run(AddressOf ProbeLoop)
        Run(AddressOf AcceptLoop)
    End Sub

    ''' <summary>Closes the sockets and waits for the bus's threads to end.</summary>
    Public Sub [Stop]()
        running = False
        udpIn.Close()
        udpOut.Close()
        probeSocket.Close()
        tcpServer.Stop()
        SyncLock threads
            For Each client As TcpClient In tcpClients
                client.Close()
            Next
        End SyncLock
        For Each t As Thread In threads.ToArray()
            t.Join(1000)
        Next
    End Sub

    ''' <summary>Puts a frame on the bus: to every attached party but origin, then FrameOnBus.</summary>
    Public Sub Put(ByVal frame As LongCANMsg, ByVal origin As Object)
        frame.m_dblTime = clock.Elapsed.TotalSeconds
        Dim wire As New BusFrame
        wire.Id = frame.m_dwID
        wire.Extended = frame.m_idType = LongCANMsg.IDTypeEnum.Extended
        wire.Data = New Byte(frame.m_bDLC - 1) {}
        Array.Copy(frame.m_bData, wire.Data, frame.m_bDLC)
        wire.TimeMs = CInt(clock.ElapsedMilliseconds)
        Dim header As Byte() = ProbeLink.Encode(wire)
        ' UDP layout: the header's ID, DLC and data, a spacer, then the time.
        Dim udp(9 + wire.Data.Length) As Byte
        Array.Copy(header, 8, udp, 0, 4)
        udp(4) = CByte(wire.Data.Length)
        wire.Data.CopyTo(udp, 5)
        Array.Copy(header, 4, udp, 6 + wire.Data.Length, 4)
        SyncLock threads
            If Not running Then Return
            If origin IsNot udpIn Then udpOut.Send(udp, udp.Length, New IPEndPoint(IPAddress.Loopback, udpSendPort))
            For Each probe As IPEndPoint In probes
                If Not probe.Equals(origin) Then probeSocket.Send(header, header.Length, probe)
            Next
            For Each client As TcpClient In tcpClients
                Try
                    If client IsNot origin Then client.GetStream().Write(header, 0, header.Length)
                Catch ex As Exception
                    ' Gone: its reader removes it.
                End Try
            Next
        End SyncLock
        RaiseEvent FrameOnBus(frame, origin)
    End Sub

    Private Sub Run(ByVal loopSub As ThreadStart)
        Dim t As New Thread(loopSub)
        t.IsBackground = True
        SyncLock threads
            threads.Add(t)
        End SyncLock
        t.Start()
    End Sub

    ''' <summary>Frames from the UDP interface class, all with 29-bit IDs as that class reads them.</summary>
    Private Sub UdpLoop()
        Dim from As IPEndPoint = Nothing
        Dim bytes As Byte()
        Do While running
            Try
                bytes = udpIn.Receive(from)
                If bytes.Length >= 10 AndAlso bytes.Length >= 10 + bytes(4) Then
                    Dim frame As New LongCANMsg(bytes(4))
                    frame.m_dwID = BitConverter.ToInt32(bytes, 0)
                    Array.Copy(bytes, 5, frame.m_bData, 0, bytes(4))
                    Put(frame, udpIn)
                End If
            Catch ex As Exception
                ' Closed by Stop, or an error datagram: the loop test decides.
            End Try
        Loop
    End Sub

    Private Sub ProbeLoop()
        Dim from As IPEndPoint = Nothing
        Dim bytes As Byte()
        Do While running
            Try
                bytes = probeSocket.Receive(from)
                SyncLock threads
                    probes.Remove(from)
                    If bytes.Length <> 1 Then probes.Add(from)
                End SyncLock
                Dim frame As BusFrame = ProbeLink.Decode(bytes, 0, bytes.Length, Nothing)
                If frame IsNot Nothing Then Put(ToLongCANMsg(frame), from)
            Catch ex As Exception
            End Try
        Loop
    End Sub

    Private Sub AcceptLoop()
        Do While running
            Try
                Dim client As TcpClient = tcpServer.AcceptTcpClient()
                SyncLock threads
                    tcpClients.Add(client)
                End SyncLock
                Run(Sub() TcpLoop(client))
            Catch ex As Exception
            End Try
        Loop
    End Sub

    ''' <summary>Reads one TCP client's frames, which may arrive split or run together.</summary>
    Private Sub TcpLoop(ByVal client As TcpClient)
        Dim buffer(65535) As Byte
        Dim filled, used, length As Integer
        Try
            Dim stream As NetworkStream = client.GetStream()
            Do
                Dim count As Integer = stream.Read(buffer, filled, buffer.Length - filled)
                If count = 0 Then Exit Do
                filled += count
                used = 0
                Do
                    Dim frame As BusFrame = ProbeLink.Decode(buffer, used, filled - used, length)
                    If frame Is Nothing Then Exit Do
                    Put(ToLongCANMsg(frame), client)
                    used += length
                Loop
                Array.Copy(buffer, used, buffer, 0, filled - used)
                filled -= used
            Loop
        Catch ex As Exception
        End Try
        SyncLock threads
            tcpClients.Remove(client)
        End SyncLock
        client.Close()
    End Sub

    Private Shared Function ToLongCANMsg(ByVal wire As BusFrame) As LongCANMsg
        Dim frame As New LongCANMsg(wire.Data.Length, Nothing, If(wire.Extended, LongCANMsg.IDTypeEnum.Extended, LongCANMsg.IDTypeEnum.Standard))
        frame.m_dwID = wire.Id
        wire.Data.CopyTo(frame.m_bData, 0)
        Return frame
    End Function
End Class
