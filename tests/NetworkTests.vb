''' <summary>The J1939 stack's own jobs through NetworkMgt, as the programs join it.</summary>
Public Class NetworkTests

    <Fact>
    Public Sub AddressClaim_ClaimsPreferred_ListsPartner_YieldsToLowerName()
        ' Checks the J1939 address claim on network key AC: the opening request and claim, a
        ' partner listed under its own address, keeping F9 against higher NAMEs, moving when a
        ' lower NAME takes F9, and ending unclaimed once the arbitrary range 128–132 (80–84 hex)
        ' is used up.
        NetworkMgt.SendECUInfoRequests = False
        Using bus As New J1939TestBus("AC")
            bus.Net.StartAddressClaim()
            ' First the request for every claim, from the null address.
            Dim request = bus.WaitForID(&H18EAFFFE)
            ' ID 18EAFFFE is a J1939 request (PGN EA00) to global from the null address FE; its
            ' first three data bytes 00 EE 00 name PGN EE00, the address claim, low byte first.
            Assert.NotNull(request)
            Assert.Equal(New Byte() {0, &HEE, 0}, request.m_bData.Take(3).ToArray())
            ' PGN EE00 to global from F9, the preferred address given to SetMyName in the test bus
            ' constructor.
            Dim claim = bus.WaitForID(&H18EEFFF9)
            Assert.NotNull(claim)
            ' The claim's eight data bytes carry the network's 64-bit NAME, read back here with
            ' BitConverter.
            Assert.Equal(bus.Net.MyName, BitConverter.ToUInt64(claim.m_bData, 0))
            Assert.Equal(CByte(&HF9), bus.Net.MyAddress)

            ' A partner claiming another address is listed under it with its NAME.
            bus.Claim(&H30, &H12345UL)
            ' Received claims are handled by the stack, not on the test thread, so the partner
            ' table is polled until address 30 appears.
            Assert.True(J1939TestBus.WaitUntil(Function() bus.Net.MyAddressToECUPartnerTable.ContainsKey(CByte(&H30))))
            Dim partner As ECUPartner = bus.Net.MyAddressToECUPartnerTable.Item(CByte(&H30))
            Assert.Equal(&H12345UL, partner.name)
            Assert.True(partner.addressClaimed)

            ' A higher NAME claiming F9 loses to ours; its claim again (as on a request) is handled too.
            AddHandler NetworkMgt.CanMsgRxEvent, AddressOf CountHigherClaims
            Try
                bus.Claim(&HF9, UInt64.MaxValue)
                bus.Claim(&HF9, UInt64.MaxValue)
                ' A count of 2 shows both all-ones claims, the first and the repeat, passed
                ' through the receive path.
                Assert.True(J1939TestBus.WaitUntil(Function() higherClaims = 2))
            Finally
                RemoveHandler NetworkMgt.CanMsgRxEvent, AddressOf CountHigherClaims
            End Try

            ' A lower NAME claiming F9 wins it: the network moves to the first free arbitrary address.
            bus.Claim(&HF9, 1UL)
            ' NAME 1 takes F9 from us, so the stack claims the first free address of its range
            ' 80–84, here 80, with a new claim frame from 80.
            Assert.NotNull(bus.WaitForID(&H18EEFF80))
            Assert.Equal(CByte(&H80), bus.Net.MyAddress)

            ' With 81-84 held by lower NAMEs too, losing 80 leaves no address: the network is no longer claimed.
            For a As Integer = &H81 To &H84
                ' Each address 81–84 is claimed with a NAME equal to its address, 0x81 to 0x84,
                ' which the test expects to beat ours.
                bus.Claim(CByte(a), CULng(a))
            Next
            ' NAME 2 now takes 80; with 81–84 held, no address in the range is left, so MyAddress
            ' goes to 0 and MyAddressClaimed to false.
            bus.Claim(&H80, 2UL)
            Assert.True(J1939TestBus.WaitUntil(Function() bus.Net.MyAddress = 0 AndAlso Not bus.Net.MyAddressClaimed))
        End Using
    End Sub

    ''' <summary>
    ''' Number of F9 claims with the all-ones NAME seen by CountHigherClaims; increased with
    ''' Interlocked because the receive handler and the polling lambda may be on different threads.
    ''' </summary>
    Private Shared higherClaims As Integer

    Private Shared Sub CountHigherClaims(ByRef lMsg As LongCANMsg)
        If lMsg.m_dwID = &H18EEFFF9 AndAlso BitConverter.ToUInt64(lMsg.m_bData, 0) = UInt64.MaxValue Then Threading.Interlocked.Increment(higherClaims)
    End Sub

    ''' <summary>
    ''' Checks that, once a partner has claimed, the stack itself requests its ECU ID (FDC5) and
    ''' software ID (FEDA), and that answers by BAM and by RTS/CTS end up as strings on the partner.
    ''' </summary>
    <Fact>
    Public Sub PartnerIDs_RequestedByStack_AnsweredByBAMAndRTSCTS_EndUpInPartner()
        ' Requests are on for this test only; the Finally turns them off again for the tests after
        ' it.
        NetworkMgt.SendECUInfoRequests = True
        Try
            Using bus As New J1939TestBus("ID")
                ' Our claim of F9 must be seen first, because the requests are expected from F9,
                ' ID 18EA30F9.
                bus.ClaimOwnAddress()
                bus.Claim(&H30, &H12345UL)
                ' Once the partner's claim has settled, the stack asks it for both IDs.
                Assert.NotNull(bus.WaitFor(Function(m) m.m_dwID = &H18EA30F9 AndAlso m.m_bData(0) = &HC5 AndAlso m.m_bData(1) = &HFD, 10000))
                ' 15 ASCII bytes go by BAM in (15 + 6) \ 7 = 3 packets.
                SendBAM(bus, &H30, &HFDC5, Text.Encoding.ASCII.GetBytes("P1234,A*5678,B*"))
                Assert.NotNull(bus.WaitFor(Function(m) m.m_dwID = &H18EA30F9 AndAlso m.m_bData(0) = &HDA AndAlso m.m_bData(1) = &HFE))
                ' Byte 0 of a software ID is its field count.
                SendRTSCTS(bus, &H30, &HFEDA, {CByte(2)}.Concat(Text.Encoding.ASCII.GetBytes("APP,X,1.2*BLD,X,1.0*")).ToArray())

                Dim partner As ECUPartner = bus.Net.MyAddressToECUPartnerTable.Item(CByte(&H30))
                ' Reassembly and parsing run in the stack, so both strings are polled before they
                ' are compared.
                Assert.True(J1939TestBus.WaitUntil(Function() partner.SoftwareID IsNot Nothing AndAlso partner.ECUID IsNot Nothing))
                Assert.Equal("APP,X,1.2*BLD,X,1.0*", partner.SoftwareID)
                Assert.Equal("P1234,A*5678,B*", partner.ECUID)
                ' From "P1234,A*5678,B*" the part number is expected as 1234 and the serial number
                ' as 5678.
                Assert.Equal("1234", partner.GetECUPN())
                Assert.Equal("5678", partner.GetECUSN())
            End Using
        Finally
            ' Runs even when an assertion fails, so the shared flag never stays on.
            NetworkMgt.SendECUInfoRequests = False
        End Try
    End Sub

    ''' <summary>
    ''' Checks transport protocol: a 20-byte message sent by BAM to global and by RTS/CTS to 30,
    ''' then receiving from 30 with a skipped packet, a CTS timeout, and an abort followed at once
    ''' by a new session.
    ''' </summary>
    <Fact>
    Public Sub TransportProtocol_LongMessageGoesOutAsBAMToGlobal_AndRTSCTSToOneAddress()
        NetworkMgt.SendECUInfoRequests = False
        ' Bytes 1 to 20 need (20 + 6) \ 7 = 3 packets, the last holding 15–20 and one padding
        ' byte.
        Dim payload = Enumerable.Range(1, 20).Select(Function(i) CByte(i)).ToArray()
        Using bus As New J1939TestBus("TP")
            bus.ClaimOwnAddress()
            bus.Claim(&H30, &H12345UL)

            ' PGN FFAF is PDU2, so the message goes to global by BAM.
            Dim bam As New LongCANMsg(payload.Length) With {.m_dwID = &H18FFAF00}
            payload.CopyTo(bam.m_bData, 0)
            ' TxMsgHandler returns True once it accepts the message; its length over 8 sends it
            ' through transport protocol.
            Assert.True(NetworkMgt.TxMsgHandler(bam, Nothing, bus.Net))
            Dim announce = bus.WaitForID(&H18ECFFF9)
            ' BAM announce: control 20, size 20 as 14 00, 3 packets, FF reserved, PGN FFAF as AF
            ' FF 00.
            Assert.Equal(New Byte() {&H20, 20, 0, 3, &HFF, &HAF, &HFF, 0}, announce.m_bData.Take(8).ToArray())
            Assert.Equal(payload, ReadDataPackets(bus, &H18EBFFF9, 3, payload.Length))

            ' PGN EF00 to address 30 goes by RTS/CTS; this test answers as the receiver.
            Dim cmdt As New LongCANMsg(payload.Length) With {.m_dwID = &H18EF3000}
            payload.CopyTo(cmdt.m_bData, 0)
            Assert.True(NetworkMgt.TxMsgHandler(cmdt, Nothing, bus.Net))
            Dim rts = bus.WaitForID(&H18EC30F9)
            ' RTS: control 10, size 20, 3 packets, at most 3 packets per CTS, PGN EF00 with its
            ' destination byte zeroed.
            Assert.Equal(New Byte() {&H10, 20, 0, 3, 3, 0, &HEF, 0}, rts.m_bData.Take(8).ToArray())
            ' CTS from 30: control 11, 3 packets allowed, starting at packet 1.
            bus.Receive(&H18ECF930, &H11, 3, 1, &HFF, &HFF, 0, &HEF, 0)
            Assert.Equal(payload, ReadDataPackets(bus, &H18EB30F9, 3, payload.Length))
            ' End-of-message ack (13) with size and count; after it the sending session must
            ' close.
            bus.Receive(&H18ECF930, &H13, 20, 0, 3, &HFF, 0, &HEF, 0)
            Assert.True(J1939TestBus.WaitUntil(Function() Not bus.Net.tp.TxInSession))

            ' 30 sends to us and skips a sequence number: we abort to 30.
            bus.Receive(&H18ECF930, &H10, 20, 0, 3, &HFF, 0, &HEF, 0)
            ' The stack answers 30's RTS with a CTS (11).
            Assert.Equal(&H11, bus.WaitForID(&H18EC30F9).m_bData(0))
            bus.Receive(&H18EBF930, 1, 1, 2, 3, 4, 5, 6, 7)
            ' Packet 2 never arrives, so packet 3 is out of sequence.
            bus.Receive(&H18EBF930, 3, 15, 16, 17, 18, 19, 20, &HFF)
            ' FF is the connection abort control byte.
            Assert.Equal(&HFF, bus.WaitForID(&H18EC30F9).m_bData(0))
            ' No data after our CTS: after 1.25 s we abort to 30 with reason timeout.
            bus.Receive(&H18ECF930, &H10, 20, 0, 3, &HFF, 0, &HEF, 0)
            Assert.Equal(&H11, bus.WaitForID(&H18EC30F9).m_bData(0))
            ' The abort follows the CTS; reason 3 is the timeout, well within WaitForID's 8 s
            ' default.
            Assert.Equal(New Byte() {&HFF, 3}, bus.WaitForID(&H18EC30F9).m_bData.Take(2).ToArray())

            ' 30 aborts and at once starts again: the aborted session's timer does not end the new one.
            bus.Receive(&H18ECF930, &H10, 20, 0, 3, &HFF, 0, &HEF, 0)
            Assert.Equal(&H11, bus.WaitForID(&H18EC30F9).m_bData(0))
            ' 30's own abort (FF) for the session just opened.
            bus.Receive(&H18ECF930, &HFF, &HFF, &HFF, &HFF, &HFF, 0, &HEF, 0)
            ' A new RTS straight away, answered by a fresh CTS.
            bus.Receive(&H18ECF930, &H10, 20, 0, 3, &HFF, 0, &HEF, 0)
            Assert.Equal(&H11, bus.WaitForID(&H18EC30F9).m_bData(0))
            ' Sleeps of 0.6 s and 0.9 s each stay under 1.25 s, yet 1.5 s pass after the aborted
            ' session's CTS, so a timer left from that session would fire before packet 2.
            Threading.Thread.Sleep(600)
            bus.Receive(&H18EBF930, 1, 1, 2, 3, 4, 5, 6, 7)
            Threading.Thread.Sleep(900)
            bus.Receive(&H18EBF930, 2, 8, 9, 10, 11, 12, 13, 14)
            bus.Receive(&H18EBF930, 3, 15, 16, 17, 18, 19, 20, &HFF)
            ' The ack (13) shows all three packets were taken as one session.
            Assert.Equal(&H13, bus.WaitForID(&H18EC30F9).m_bData(0))
        End Using
    End Sub

    <Fact>
    Public Sub PropProgramming_RetriesTheBootloaderStart_WhenTheDeviceMissesIt()
        NetworkMgt.SendECUInfoRequests = False
        Using bus As New J1939TestBus("PP")
            ' Proprietary programming of address F1 is started with a file holding only the
            ' end-of-file record.
            bus.Net.propProgramming.InitiatePropProgramming(&HF1, New List(Of String) From {":00000001FF"})
            Dim start As Func(Of LongCANMsg, Boolean) = Function(m) m.m_dwID = &H18EFF110 AndAlso m.m_bData(0) = &H3C AndAlso m.m_bData(1) = &H53
            Assert.NotNull(bus.WaitFor(start))
            ' No reply: the start goes out again a second later, then the erase; 20 s later the session ends.
            Assert.NotNull(bus.WaitFor(start, 3000))
            Assert.NotNull(bus.WaitFor(Function(m) m.m_dwID = &H18EFF110 AndAlso m.m_bData(1) = &H45, 3000))
            ' The 25 s wait covers the 20 s after which the session is expected to end.
            Assert.True(J1939TestBus.WaitUntil(Function() Not bus.Net.propProgramming.IsProgramming, 25000))
        End Using
    End Sub

    <Fact>
    Public Sub MemAccess_AbortsOnlyARunningRequest_KeepsSharedTablesForTheOthers()
        NetworkMgt.SendECUInfoRequests = False
        Using bus As New J1939TestBus("MA")
            bus.ClaimOwnAddress()
            bus.Claim(&H30, &H12345UL)
            bus.Claim(&H31, &H12346UL)
            Assert.True(J1939TestBus.WaitUntil(Function() bus.Net.MyAddressToECUPartnerTable.ContainsKey(CByte(&H31))))
            Dim partner As ECUPartner = bus.Net.MyAddressToECUPartnerTable.Item(CByte(&H30))
            ' Nothing is running, so an abort does nothing.
            partner.ma.AbortTPMASession(1)

            ' One partner's memory access disposed: the shared descriptions stay for the others.
            bus.Net.MyAddressToECUPartnerTable.Item(CByte(&H31)).ma.Dispose()
            ' GetEDCParamString is shared, so it still returning the text after one instance's
            ' Dispose shows the description table is kept for the other partners.
            Assert.Equal("Security Error - Invalid Password", MemAccess.GetEDCParamString(&H1001))
        End Using
    End Sub

    ''' <summary>
    ''' Order in which SlowOnFirst finished frames, across both networks of the closing test.
    ''' </summary>
    Private Shared ReadOnly handledInOrder As New Concurrent.ConcurrentQueue(Of Byte)

    Private Shared Sub SlowOnFirst(ByRef lMsg As LongCANMsg)
        If lMsg.m_dwID <> &H18FF5A30 Then Return
        ' A frame with data byte 1 holds the handler for 1 s, long enough for the first network to
        ' be closed while the frame is still being handled.
        If lMsg.m_bData(0) = 1 Then Threading.Thread.Sleep(1000)
        handledInOrder.Enqueue(lMsg.m_bData(0))
    End Sub

    <Fact>
    Public Sub CloseObj_WhileAFrameIsHandled_TheNextNetworkHandlesFramesInOrder()
        NetworkMgt.SendECUInfoRequests = False
        AddHandler NetworkMgt.CanMsgRxEvent, AddressOf SlowOnFirst
        Try
            Using first As New J1939TestBus("C1")
                first.Receive(&H18FF5A30, 1)
                ' 100 ms gives the handler time to enter its sleep before Dispose calls CloseObj.
                Threading.Thread.Sleep(100)
            End Using
            Using bus As New J1939TestBus("C2")
                bus.Receive(&H18FF5A30, 1)
                bus.Receive(&H18FF5A30, 2)
                Assert.True(J1939TestBus.WaitUntil(Function() handledInOrder.Count = 3))
                ' 1, 1, 2 means C1's frame finished before C2's, and C2's two frames kept their
                ' order.
                Assert.Equal(New Byte() {1, 1, 2}, handledInOrder.ToArray())
            End Using
        Finally
            RemoveHandler NetworkMgt.CanMsgRxEvent, AddressOf SlowOnFirst
        End Try
    End Sub

    <Fact>
    Public Sub BusLoad_IsTheShareOfTheWindowThatFramesOccupy()
        NetworkMgt.SendECUInfoRequests = False
        Using bus As New J1939TestBus("BL")
            ' 100 extended 8-byte frames (131 bits each) in 0.5 s at 250 kbit/s: 13100 / 125000.
            For i = 0 To 99
                ' Frames 5 ms apart, 0 to 0.495 s, queued straight to AddReceiveMessage so the
                ' stack sees these m_dblTime values rather than the clock.
                NetworkMgt.AddReceiveMessage(New LongCANMsg(8) With {.m_dwID = &H18FEF140, .m_Network = bus.Key, .m_dblTime = i * 0.005})
            Next
            Assert.True(J1939TestBus.WaitUntil(Function() bus.Net.MyMsgCount = 100UL))
            ' 100 × 131 = 13100 bits over a 0.5 s window of 125000 bits at 250 kbit/s gives 10.48
            ' %.
            Assert.Equal(10.48, bus.Net.InstantaneousBusLoad, 6)
            ' A frame a second later leaves the earlier ones outside the window.
            NetworkMgt.AddReceiveMessage(New LongCANMsg(8) With {.m_dwID = &H18FEF140, .m_Network = bus.Key, .m_dblTime = 1.5})
            Assert.True(J1939TestBus.WaitUntil(Function() bus.Net.MyMsgCount = 101UL))
            ' Only the frame at 1.5 s is still in the window: 131 / 125000 = 0.1048 %.
            Assert.Equal(0.1048, bus.Net.InstantaneousBusLoad, 6)
        End Using
    End Sub

    Private Shared Sub SendBAM(bus As J1939TestBus, source As Byte, pgn As Integer, data As Byte())
        ' Packet count is length / 7 rounded up, e.g. 15 bytes give 3.
        Dim packets = CByte((data.Length + 6) \ 7)
        ' BAM announce to global from source: size low and high bytes, packet count, FF, then the
        ' 16-bit PGN low byte first with 0 as the third PGN byte.
        bus.Receive(&H18ECFF00 Or source, &H20, CByte(data.Length And &HFF), CByte(data.Length >> 8), packets, &HFF, CByte(pgn And &HFF), CByte(pgn >> 8), 0)
        SendDataPackets(bus, &H18EBFF00 Or source, data)
    End Sub

    Private Shared Sub SendRTSCTS(bus As J1939TestBus, source As Byte, pgn As Integer, data As Byte())
        Dim packets = CByte((data.Length + 6) \ 7)
        bus.Receive(&H18ECF900 Or source, &H10, CByte(data.Length And &HFF), CByte(data.Length >> 8), packets, &HFF, CByte(pgn And &HFF), CByte(pgn >> 8), 0)
        ' The CTS comes from F9 to source, so source is shifted into the destination byte of ID
        ' 18EC..F9.
        Dim cts = bus.WaitForID(&H18EC00F9 Or (CInt(source) << 8))
        Assert.Equal(&H11, cts.m_bData(0))
        SendDataPackets(bus, &H18EBF900 Or source, data)
        ' The sender waits for the ack (13) so the transfer is finished before the test goes on.
        Assert.Equal(&H13, bus.WaitForID(&H18EC00F9 Or (CInt(source) << 8)).m_bData(0))
    End Sub

    ''' <summary>
    ''' Builds each data packet as its sequence number plus 7 bytes, filling unused bytes with FF;
    ''' 20 bytes leave packet 3 with 15–20 and one FF.
    ''' </summary>
    Private Shared Sub SendDataPackets(bus As J1939TestBus, id As Integer, data As Byte())
        For seq = 1 To (data.Length + 6) \ 7
            Dim frame = Enumerable.Repeat(CByte(&HFF), 8).ToArray()
            frame(0) = CByte(seq)
            For i = 0 To 6
                If (seq - 1) * 7 + i < data.Length Then frame(1 + i) = data((seq - 1) * 7 + i)
            Next
            bus.Receive(id, frame)
        Next
    End Sub

    ''' <summary>
    ''' Takes count packets from the sent queue in order, failing on a wrong sequence number, and
    ''' drops the padding with Take(length).
    ''' </summary>
    Private Shared Function ReadDataPackets(bus As J1939TestBus, id As Integer, count As Integer, length As Integer) As Byte()
        Dim data As New List(Of Byte)
        For seq = 1 To count
            Dim dt = bus.WaitForID(id)
            Assert.Equal(CByte(seq), dt.m_bData(0))
            data.AddRange(dt.m_bData.Skip(1).Take(7))
        Next
        Return data.Take(length).ToArray()
    End Function
End Class
