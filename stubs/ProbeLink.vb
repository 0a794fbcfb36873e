' Stand-in helper, not part of any driver: the wire between a driver stand-in's device channel
' (UcanDotNET, vxlapi_NET, Ixxat.Vci3 in stubs/) and the simulated bus (stubs/SimBus). Each
' stand-in project compiles this file in; SimBus uses its frame layout too. A channel sends UDP
' datagrams to the bus's probe port on loopback (environment variable SIMBUS_PROBE_PORT, default
' 34202); any datagram attaches it, a one-byte datagram detaches it.

''' <summary>A CAN frame as the stand-ins carry it. Data holds exactly DLC bytes.</summary>
Friend Class BusFrame
    Public Id As Integer
    Public Extended As Boolean
    Public Data As Byte()
    Public TimeMs As Integer
End Class

Friend Class ProbeLink
    Private ReadOnly bus As IPEndPoint
    Private ReadOnly sock As UdpClient
    Private ReadOnly receiver As Thread
    Private ReadOnly onFrame As Action(Of BusFrame)
    Private closing As Boolean

    ''' <summary>Attaches to the bus; onFrame is called on a background thread for each frame.</summary>
    Public Sub New(ByVal onFrame As Action(Of BusFrame))
        Dim port As String = Environment.GetEnvironmentVariable("SIMBUS_PROBE_PORT")
        bus = New IPEndPoint(IPAddress.Loopback, If(String.IsNullOrEmpty(port), 34202, CInt(port)))
        sock = New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
        Me.onFrame = onFrame
        receiver = New Thread(AddressOf ReceiveLoop)
        receiver.IsBackground = True
        receiver.Start()
        sock.Send(New Byte() {}, 0, bus)
    End Sub

    Public Sub Send(ByVal frame As BusFrame)
        Dim bytes As Byte() = Encode(frame)
        sock.Send(bytes, bytes.Length, bus)
    End Sub

    Public Sub Close()
        closing = True
        Try
            sock.Send(New Byte() {0}, 1, bus)
        Catch ex As SocketException
        End Try
        sock.Close()
        receiver.Join(1000)
    End Sub

    Private Sub ReceiveLoop()
        Dim from As IPEndPoint = Nothing
        Dim bytes As Byte()
        Do Until closing
            Try
                bytes = sock.Receive(from)
                Dim frame As BusFrame = Decode(bytes, 0, bytes.Length, Nothing)
                If frame IsNot Nothing Then onFrame(frame)
            Catch ex As Exception
                ' Closed by Close, or an error datagram: the loop test decides.
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' The 12-byte header of TCPClientCANClass, then the data: 0x14, 0x00, channel, DLC with bit 7
    ''' set for a 29-bit ID, time in ms (4 bytes), ID (4 bytes), both least significant byte first.
    ''' </summary>
    Public Shared Function Encode(ByVal frame As BusFrame) As Byte()
        Dim bytes(11 + frame.Data.Length) As Byte
        bytes(0) = &H14
        bytes(3) = CByte(frame.Data.Length Or If(frame.Extended, &H80, 0))
        BitConverter.GetBytes(frame.TimeMs).CopyTo(bytes, 4)
        BitConverter.GetBytes(frame.Id).CopyTo(bytes, 8)
        frame.Data.CopyTo(bytes, 12)
        Return bytes
    End Function

    ''' <summary>
    ''' Reads one frame at offset; Nothing while fewer than count bytes hold a whole one. length is
    ''' what the frame takes.
    ''' </summary>
    Public Shared Function Decode(ByVal bytes As Byte(), ByVal offset As Integer, ByVal count As Integer, ByRef length As Integer) As BusFrame
        If count < 12 OrElse bytes(offset) <> &H14 Then Return Nothing
        Dim dlc As Integer = bytes(offset + 3) And &HF
        If count < 12 + dlc Then Return Nothing
        length = 12 + dlc
        Dim frame As New BusFrame
        frame.Extended = (bytes(offset + 3) And &H80) <> 0
        frame.TimeMs = BitConverter.ToInt32(bytes, offset + 4)
        frame.Id = BitConverter.ToInt32(bytes, offset + 8)
        frame.Data = New Byte(dlc - 1) {}
        Array.Copy(bytes, offset + 12, frame.Data, 0, dlc)
        Return frame
    End Function
End Class
