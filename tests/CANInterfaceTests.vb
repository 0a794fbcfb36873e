Imports InterfaceType = CANInterfaceLib.CANInterfaceClass.InterfaceTypeEnum
Imports Status = CANInterfaceLib.CANInterfaceClass.ChannelConnectionStatusEnum

''' <summary>CANInterfaceClass on the simulated bus, created and joined as 002 and 003 do it.</summary>
Public Class CANInterfaceTests

    ''' <summary>A program's CANInterfaceClass after its probe scan, with the key found for one type.</summary>
    Private Class Probe
        Implements IDisposable
        Public ReadOnly Can As New CANInterfaceClass()
        Public ReadOnly Received As New BlockingCollection(Of LongCANMsg)
        Public Table As Hashtable
        Public ReadOnly Key As String

        Public Sub New(ByVal type As InterfaceType)
            AddHandler Can.RxCANMsg, Sub(ByRef msg As LongCANMsg, info As CANInterfaceClass.InterfaceInfoStruct)
                                         If Not msg.m_TxMsg Then Received.Add(msg)
                                     End Sub
            AddHandler Can.CANConnectionStatusChange, Sub(ByRef t As Hashtable, s As CANInterfaceClass.HWConnectionStatusEnum) Table = t
            Can.CheckForCANProbes()
            Key = Table.Keys.Cast(Of String).FirstOrDefault(Function(k) k.StartsWith(CInt(type) & ":"))
            Assert.NotNull(Key)
        End Sub

        ''' <summary>Connects as the programs do; the UDP and TCP classes' address prompts get their defaults.</summary>
        Public Function Connect() As Status
            Dim done As Boolean
            Dim answerer As New Thread(Sub()
                                           Do Until done
                                               Thread.Sleep(100)
                                               Try
                                                   For Each dialog As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                                       dialog.BeginInvoke(Sub() dialog.AcceptButton.PerformClick())
                                                   Next
                                               Catch ex As Exception
                                               End Try
                                           Loop
                                       End Sub)
            answerer.IsBackground = True
            answerer.Start()
            Try
                Return Can.ConnectToCANProbe(Key, Nothing, CANInterfaceClass.BaudRateEnum._250kbps)
            Finally
                done = True
            End Try
        End Function

        Public Sub Send(ByVal id As Integer, ByVal ParamArray data As Byte())
            Dim msg As New LongCANMsg(data.Length)
            msg.m_dwID = id
            data.CopyTo(msg.m_bData, 0)
            msg.m_Network = Key
            Assert.True(Can.AddTxMsgToHwdQueue(msg))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Can.Dispose()
        End Sub
    End Class

    Private Shared Function WaitFor(ByVal frames As BlockingCollection(Of LongCANMsg), ByVal id As Integer) As LongCANMsg
        Dim msg As LongCANMsg = Nothing
        Do While frames.TryTake(msg, 3000)
            If msg.m_dwID = id Then Return msg
        Loop
        Return Nothing
    End Function

    Private Shared Function StartBus(ByVal onBus As BlockingCollection(Of LongCANMsg)) As SimBus.Bus
        Dim bus As New SimBus.Bus()
        AddHandler bus.FrameOnBus, Sub(frame As LongCANMsg, origin As Object) onBus.Add(frame)
        bus.Start()
        Return bus
    End Function

    ''' <summary>
    ''' The scan registers the probe's key and the key connects; a frame queued for it reaches the
    ''' bus and a TCP client on it, and a frame put on the bus comes back carrying the key.
    ''' </summary>
    <Theory>
    <InlineData(InterfaceType.SYSWORXX_CAN_PROBE)>
    <InlineData(InterfaceType.VECTOR_CAN_PROBE)>
    <InlineData(InterfaceType.IXXAT_CAN_PROBE)>
    <InlineData(InterfaceType.DPA5_RP1210_CAN_INTERFACE)>
    <InlineData(InterfaceType.STLINK_VSET_CAN_INTERFACE)>
    <InlineData(InterfaceType.UDP_CAN_INTERFACE)>
    <InlineData(InterfaceType.TCP_CAN_INTERFACE)>
    Public Sub Probe_FindsConnects_CarriesFramesBothWays(ByVal type As InterfaceType)
        Dim onBus As New BlockingCollection(Of LongCANMsg)
        Dim bus As SimBus.Bus = StartBus(onBus)
        Try
            Using probe As New Probe(type), other As New Probe(InterfaceType.TCP_CAN_INTERFACE)
                Assert.Equal(Status.CH_CONNECTED, probe.Connect())
                Assert.Equal(Status.CH_CONNECTED, other.Can.ConnectToVirtualProbe(other.Key, Nothing, IPAddress.Loopback, 34200))
                ' Once its first frame is on the bus, the bus has the TCP client attached.
                other.Send(&H18FEF2F8, 9)
                Assert.NotNull(WaitFor(onBus, &H18FEF2F8))

                probe.Send(&H18FEF1F9, 1, 2, 3)
                Dim seen As LongCANMsg = WaitFor(onBus, &H18FEF1F9)
                Assert.NotNull(seen)
                Assert.Equal(New Byte() {1, 2, 3}, seen.m_bData.Take(seen.m_bDLC))
                Dim there As LongCANMsg = WaitFor(other.Received, &H18FEF1F9)
                Assert.NotNull(there)
                Assert.Equal(other.Key, there.m_Network)

                Dim put As New LongCANMsg(8)
                put.m_dwID = &H18EAF900
                put.m_bData = New Byte() {0, &HEE, 0, 4, 5, 6, 7, 8}
                bus.Put(put, Me)
                Dim got As LongCANMsg = WaitFor(probe.Received, &H18EAF900)
                Assert.NotNull(got)
                Assert.Equal(probe.Key, got.m_Network)
                Assert.Equal(put.m_bData, got.m_bData.Take(8))
            End Using
        Finally
            bus.Stop()
        End Try
    End Sub

    ''' <summary>An 11-bit frame keeps its ID type on the way out and on the way in.</summary>
    <Theory>
    <InlineData(InterfaceType.VECTOR_CAN_PROBE)>
    <InlineData(InterfaceType.IXXAT_CAN_PROBE)>
    Public Sub Probe_StandardFrames_KeepTheirIdType(ByVal type As InterfaceType)
        Dim onBus As New BlockingCollection(Of LongCANMsg)
        Dim bus As SimBus.Bus = StartBus(onBus)
        Try
            Using probe As New Probe(type)
                Assert.Equal(Status.CH_CONNECTED, probe.Connect())
                Dim sent As New LongCANMsg(1, Nothing, LongCANMsg.IDTypeEnum.Standard)
                sent.m_dwID = &H321
                sent.m_Network = probe.Key
                Assert.True(probe.Can.AddTxMsgToHwdQueue(sent))
                Assert.Equal(LongCANMsg.IDTypeEnum.Standard, WaitFor(onBus, &H321).m_idType)

                Dim put As New LongCANMsg(1, Nothing, LongCANMsg.IDTypeEnum.Standard)
                put.m_dwID = &H123
                bus.Put(put, Me)
                Assert.Equal(LongCANMsg.IDTypeEnum.Standard, WaitFor(probe.Received, &H123).m_idType)
            End Using
        Finally
            bus.Stop()
        End Try
    End Sub

    ''' <summary>A probe disconnected and connected again still connects and receives.</summary>
    <Theory>
    <InlineData(InterfaceType.SYSWORXX_CAN_PROBE)>
    <InlineData(InterfaceType.IXXAT_CAN_PROBE)>
    Public Sub Probe_Reconnected_ReceivesFrames(ByVal type As InterfaceType)
        Dim onBus As New BlockingCollection(Of LongCANMsg)
        Dim bus As SimBus.Bus = StartBus(onBus)
        Try
            Using probe As New Probe(type)
                Assert.Equal(Status.CH_CONNECTED, probe.Connect())
                probe.Can.DisconnectFromCANProbe(probe.Key)
                Assert.Equal(Status.CH_CONNECTED, probe.Connect())
                ' Once its first frame is on the bus, the bus has the probe attached again.
                probe.Send(&H18FEF1F9, 1)
                Assert.NotNull(WaitFor(onBus, &H18FEF1F9))
                Dim put As New LongCANMsg(1)
                put.m_dwID = &H18FEF100
                bus.Put(put, Me)
                Assert.NotNull(WaitFor(probe.Received, &H18FEF100))
            End Using
        Finally
            bus.Stop()
        End Try
    End Sub

    ''' <summary>When the first hardware probe tried cannot connect, the next one is tried.</summary>
    <Fact>
    Public Sub FirstAvailable_FirstFails_NextConnects()
        Using probe As New Probe(InterfaceType.TCP_CAN_INTERFACE)
            Dim key As Object = Nothing
            Assert.Equal(Status.CH_CONNECTED, probe.Can.ConnectToFirstAvailableHardwareProbe(key))
            ' The Vector probe, first in the table's order, connects again only after a rescan.
            probe.Can.DisconnectFromCANProbe(key)
            Assert.Equal(Status.CH_CONNECTED, probe.Can.ConnectToFirstAvailableHardwareProbe(key))
        End Using
    End Sub

    ''' <summary>
    ''' A disconnected TCP probe sends no more frames; a UDP key does not connect through the TCP
    ''' class.
    ''' </summary>
    <Fact>
    Public Sub Virtual_Disconnected_SendsNothing_UdpKeyNotByTcp()
        Dim onBus As New BlockingCollection(Of LongCANMsg)
        Dim bus As SimBus.Bus = StartBus(onBus)
        Try
            Using probe As New Probe(InterfaceType.TCP_CAN_INTERFACE)
                Assert.Equal(Status.CH_NOT_CONNECTED, probe.Can.ConnectToVirtualProbe("6:0.0", Nothing, IPAddress.Loopback, 34200))
                Assert.Equal(Status.CH_CONNECTED, probe.Can.ConnectToVirtualProbe(probe.Key, Nothing, IPAddress.Loopback, 34200))
                probe.Can.DisconnectFromCANProbe(probe.Key)
                probe.Send(&H18FEF1F9, 1)
                Assert.Null(WaitFor(onBus, &H18FEF1F9))
            End Using
        Finally
            bus.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' A rescan's registration of a known probe leaves its entry, connected state included; an
    ''' unknown key cannot connect.
    ''' </summary>
    <Fact>
    Public Sub Registration_DuplicateIgnored_UnknownKeyNotAvailable()
        Dim bus As SimBus.Bus = StartBus(New BlockingCollection(Of LongCANMsg))
        Try
            Using probe As New Probe(InterfaceType.TCP_CAN_INTERFACE)
                Assert.Equal(Status.CH_CONNECTED, probe.Can.ConnectToVirtualProbe(probe.Key, Nothing, IPAddress.Loopback, 34200))
                Dim count As Integer = probe.Table.Count
                probe.Can.CheckForCANProbes()
                Assert.Equal(count, probe.Table.Count)
                Assert.Equal(Status.CH_CONNECTED, probe.Can.GetProbeConnectionStatus(probe.Key))
                Assert.Equal(Status.CH_HANDLE_NOT_AVAILABLE, probe.Can.ConnectToCANProbe("7:9.0"))
            End Using
        Finally
            bus.Stop()
        End Try
    End Sub

    ''' <summary>With no STLINK bridge plugged in, a scan lets its driver go and a rescan still runs.</summary>
    <Fact>
    Public Sub STLINK_NoBridge_RescanStillFindsTheOthers()
        Environment.SetEnvironmentVariable("SIMBUS_STLINK_DEVICES", "0")
        Try
            Using probe As New Probe(InterfaceType.TCP_CAN_INTERFACE)
                probe.Can.CheckForCANProbes()
                Assert.DoesNotContain(probe.Table.Keys.Cast(Of String), Function(k) k.StartsWith(CInt(InterfaceType.STLINK_VSET_CAN_INTERFACE) & ":"))
                ' SysWORXX, Vector, IXXAT, DPA5, UDP and TCP.
                Assert.Equal({"0:0.0", "1:0.0", "3:1.0", "4:1.1", "6:0.0", "7:0.0"}, probe.Table.Keys.Cast(Of String).OrderBy(Function(k) k))
            End Using
        Finally
            Environment.SetEnvironmentVariable("SIMBUS_STLINK_DEVICES", Nothing)
        End Try
    End Sub

    Private Shared Function Stlink(ByVal can As CANInterfaceClass) As STLINKCanProbeHWInterface
        Return CType(GetType(CANInterfaceClass).GetProperty("canProbe", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(can), List(Of HDInterfaceClass)).OfType(Of STLINKCanProbeHWInterface)().Single()
    End Function

    ''' <summary>
    ''' On a bus at 125 kbit/s a frame the bridge sends at 250 kbit/s is reported as not sent; after a
    ''' disconnect in mid-poll, a connect at 125 kbit/s carries frames both ways.
    ''' </summary>
    <Fact>
    Public Sub STLINK_BitRateAskedFor_WriteFailureReported_Reconnects()
        Environment.SetEnvironmentVariable("SIMBUS_STLINK_BITRATE", "125000")
        Dim onBus As New BlockingCollection(Of LongCANMsg)
        Dim bus As SimBus.Bus = StartBus(onBus)
        Try
            Using probe As New Probe(InterfaceType.STLINK_VSET_CAN_INTERFACE)
                Assert.Equal(Status.CH_CONNECTED, probe.Connect())
                Dim msg As New LongCANMsg(1)
                msg.m_dwID = &H18FEF1F9
                Assert.StartsWith("FAIL", Stlink(probe.Can).TransmitMsg(msg, probe.Key))
                Thread.Sleep(200)
                probe.Can.DisconnectFromCANProbe(probe.Key)
                Assert.Equal(Status.CH_CONNECTED, probe.Can.ConnectToCANProbe(probe.Key, Nothing, CANInterfaceClass.BaudRateEnum._125kbps))
                probe.Send(&H18FEF1F9, 1, 2, 3)
                Assert.NotNull(WaitFor(onBus, &H18FEF1F9))
                Dim put As New LongCANMsg(2)
                put.m_dwID = &H18EAF900
                bus.Put(put, Me)
                Assert.NotNull(WaitFor(probe.Received, &H18EAF900))
            End Using
        Finally
            bus.Stop()
            Environment.SetEnvironmentVariable("SIMBUS_STLINK_BITRATE", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' A CAN init the bridge refuses is reported; 500 kbit/s, which the bridge's 36 MHz clock cannot
    ''' make exactly with its bit timing, does not connect, and 250 kbit/s then does.
    ''' </summary>
    <Fact>
    Public Sub STLINK_CanInitFailure_Reported_NotConnected()
        Using probe As New Probe(InterfaceType.STLINK_VSET_CAN_INTERFACE)
            Assert.Equal(Status.CH_CONNECTED, probe.Connect())
            Environment.SetEnvironmentVariable("SIMBUS_STLINK_CAN_ERROR", "1")
            Try
                Assert.Equal(STLINKCanProbeHWInterface.Brg_StatusT.BRG_CAN_ERR, Stlink(probe.Can).InitializeBridgeCANBaud(0, 250000))
            Finally
                Environment.SetEnvironmentVariable("SIMBUS_STLINK_CAN_ERROR", Nothing)
            End Try
            probe.Can.DisconnectFromCANProbe(probe.Key)
            Assert.Equal(Status.CH_NOT_CONNECTED, probe.Can.ConnectToCANProbe(probe.Key, Nothing, CANInterfaceClass.BaudRateEnum._500kbps))
            Assert.Equal(Status.CH_CONNECTED, probe.Connect())
        End Using
    End Sub

    ''' <summary>A reconnect refused while another CANInterfaceClass holds the bridge fails, also when tried again, and the probe still closes.</summary>
    <Fact>
    Public Sub STLINK_ReopenRefused_NotConnected_Closes()
        Using other As New Probe(InterfaceType.STLINK_VSET_CAN_INTERFACE), probe As New Probe(InterfaceType.STLINK_VSET_CAN_INTERFACE)
            Assert.Equal(Status.CH_CONNECTED, probe.Connect())
            probe.Can.DisconnectFromCANProbe(probe.Key)
            Assert.Equal(Status.CH_CONNECTED, other.Connect())
            Assert.Equal(Status.CH_NOT_CONNECTED, probe.Connect())
            Assert.Equal(Status.CH_NOT_CONNECTED, probe.Connect())
        End Using
    End Sub

    <Fact>
    Public Sub Dispose_StopsQueueThreads()
        Dim probe As New Probe(InterfaceType.UDP_CAN_INTERFACE)
        Assert.Equal(Status.CH_CONNECTED, probe.Connect())
        Dim threads As Thread() = {"MsgRxThread", "MsgTxThread", "StatusThread"}.Select(
            Function(name) CType(GetType(CANInterfaceClass).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(probe.Can), Thread)).ToArray()
        Assert.All(threads, Sub(t) Assert.True(t.IsAlive))
        probe.Dispose()
        Assert.All(threads, Sub(t) Assert.False(t.IsAlive))
        Assert.False(probe.Can.AddTxMsgToHwdQueue(New LongCANMsg(8)))
    End Sub
End Class
