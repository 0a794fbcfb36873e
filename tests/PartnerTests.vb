''' <summary>Jobs 3, 4 and 7 of each ECU partner: fault lists, PGN watch and message statistics.</summary>
Public Class PartnerTests
    ''' <summary>
    ''' Counts DTCListUpdated events with Interlocked, since the event may come from a thread other
    ''' than the polling one.
    ''' </summary>
    Private dtcUpdates As Integer
    Private ReadOnly watched As New Concurrent.ConcurrentQueue(Of LongCANMsg)

    Private Sub OnDTCListUpdated()
        Threading.Interlocked.Increment(dtcUpdates)
    End Sub

    Private Sub OnPGNRx(ByVal lMsg As LongCANMsg)
        watched.Enqueue(lMsg)
    End Sub

    ''' <summary>
    ''' A partner first appears in the table when a frame from its address is handled, so this polls
    ''' for the entry before returning it.
    ''' </summary>
    Private Shared Function Partner(ByVal bus As J1939TestBus, ByVal address As Byte) As ECUPartner
        Assert.True(J1939TestBus.WaitUntil(Function() bus.Net.MyAddressToECUPartnerTable.ContainsKey(address)))
        Return bus.Net.MyAddressToECUPartnerTable(address)
    End Function

    ''' <summary>
    ''' Checks DM1 active and DM2 inactive fault lists of partner 30, and that the update event is
    ''' raised only when the active list changes.
    ''' </summary>
    <Fact>
    Public Sub DM1DM2_ListEachPartnersFaults_NoFaultsListsNone()
        NetworkMgt.SendECUInfoRequests = False
        AddHandler DTCClass.DTCListUpdated, AddressOf OnDTCListUpdated
        Try
            Using bus As New J1939TestBus("DTC")
                ' A DM1 whose first DTC is all zero reports no faults.
                bus.Receive(&H18FECA30, 0, &HFF, 0, 0, 0, 0, &HFF, &HFF)
                Dim engine As ECUPartner = Partner(bus, &H30)
                ' A raw count of 1 shows the DM1 was handled before the empty list and zero
                ' updates are checked.
                Assert.True(J1939TestBus.WaitUntil(Function() engine.MyRawMsgCount = 1))
                Assert.Empty(engine.dtc.ActiveDTCs.dtc)
                Assert.Equal(0, dtcUpdates)

                ' Two faults by BAM: SPN 100 FMI 3 seen twice, SPN 463412 FMI 5 seen once.
                bus.Receive(&H18ECFF30, &H20, 10, 0, 2, &HFF, &HCA, &HFE, 0)
                ' Lamps 04 FF; first DTC 64 00 03 02 gives SPN 100, FMI 3, count 2; second DTC 34
                ' 12 E5 01 gives SPN 0x1234 + (E5 >> 5) << 16 = 463412, FMI E5 and 1F = 5, count
                ' 1.
                bus.Receive(&H18EBFF30, 1, 4, &HFF, &H64, 0, 3, 2, &H34)
                bus.Receive(&H18EBFF30, 2, &H12, &HE5, 1, &HFF, &HFF, &HFF, &HFF)
                Assert.True(J1939TestBus.WaitUntil(Function() dtcUpdates = 1))
                Dim active As Hashtable = engine.dtc.ActiveDTCs.dtc
                Assert.Equal(2, active.Count)
                ' Keys are the SPN and FMI joined by a dot.
                Assert.Equal(CByte(2), CType(active("100.3"), DTCClass.DTCStruct).count)
                Assert.Equal(CByte(1), CType(active("463412.5"), DTCClass.DTCStruct).count)

                ' Faults that clear leave an empty list; DM2 fills the inactive list.
                bus.Receive(&H18FECA30, 0, &HFF, 0, 0, 0, 0, &HFF, &HFF)
                ' The empty DM1 now clears a non-empty list, which raises the second update.
                Assert.True(J1939TestBus.WaitUntil(Function() dtcUpdates = 2))
                Assert.Empty(engine.dtc.ActiveDTCs.dtc)
                ' DM2 (PGN FECB) with DTC 64 00 03 07: SPN 100, FMI 3, count 7, placed in the
                ' inactive list.
                bus.Receive(&H18FECB30, 0, &HFF, &H64, 0, 3, 7, &HFF, &HFF)
                Assert.True(J1939TestBus.WaitUntil(Function() engine.dtc.InactiveDTCs.dtc.ContainsKey("100.3")))
            End Using
        Finally
            RemoveHandler DTCClass.DTCListUpdated, AddressOf OnDTCListUpdated
        End Try
    End Sub

    <Fact>
    Public Sub PGNWatch_CallsBackOnlyForTheWatchedPGN()
        NetworkMgt.SendECUInfoRequests = False
        AddHandler PGNRequests.PGNRxCallback, AddressOf OnPGNRx
        Try
            Using bus As New J1939TestBus("PGN")
                ' This frame creates partner 30 before any watch is added, so it must not reach
                ' the callback.
                bus.Receive(&H18FEF230, 1, 2, 3, 4, 5, 6, 7, 8)
                Dim engine As ECUPartner = Partner(bus, &H30)
                ' Watches PGN FEF1 from this partner only.
                engine.pgnReq.Add_PGN_Request_To_Table(New PGNRequests.PGNReqStruct With {.pgn = &HFEF1, .sourceECU = engine})
                bus.Receive(&H18FEF230, 1, 2, 3, 4, 5, 6, 7, 8)
                bus.Receive(&H18FEF130, 9, 8, 7, 6, 5, 4, 3, 2)
                ' Waiting for all three frames ensures the unwatched FEF2 frames were handled
                ' before exactly one callback is checked.
                Assert.True(J1939TestBus.WaitUntil(Function() engine.MyRawMsgCount = 3))
                Dim msg As LongCANMsg = watched.Single()
                Assert.Equal(&H18FEF130, msg.m_dwID)
                Assert.Same(engine, msg.Parent)
            End Using
        Finally
            RemoveHandler PGNRequests.PGNRxCallback, AddressOf OnPGNRx
        End Try
    End Sub

    <Fact>
    Public Sub Reprogram_AStartThatFails_LeavesThePartnerFreeToRetry()
        NetworkMgt.SendECUInfoRequests = False
        Using bus As New J1939TestBus("PROG")
            bus.Receive(&H18FEF230, 1, 2, 3, 4, 5, 6, 7, 8)
            Dim engine As ECUPartner = Partner(bus, &H30)
            ' A file without flash regions is refused with a message box, which the test closes.
            Dim start = Task.Run(Function() engine.ReprogramECU(New HexFileInfoClass))
            Assert.True(J1939TestBus.WaitUntil(Function() Application.OpenForms.Count > 0))
            For Each box As Form In Application.OpenForms.Cast(Of Form).ToArray()
                ' BeginInvoke closes each form on the thread that owns it.
                box.BeginInvoke(Sub() box.Close())
            Next
            Assert.False(start.Result)
            ' After the failed start the partner is not left marked as programming, so a new
            ' attempt can begin.
            Assert.False(engine.Programming)
        End Using
    End Sub

    <Fact>
    Public Sub MessageStatistics_TimingAndCountsPerPartner()
        NetworkMgt.SendECUInfoRequests = False
        Using bus As New J1939TestBus("STAT")
            ' Three FEF1 frames and one FEF2 frame, all from address 40, at times 10.0, 10.1, 10.4
            ' and 10.9.
            For Each frame In {(10.0, &H18FEF140), (10.1, &H18FEF140), (10.4, &H18FEF140), (10.9, &H18FEF240)}
                Dim msg As New LongCANMsg(8) With {.m_dwID = frame.Item2, .m_dblTime = frame.Item1, .m_Network = bus.Key}
                NetworkMgt.AddReceiveMessage(msg)
            Next
            Dim ecu As ECUPartner = Partner(bus, &H40)
            Assert.True(J1939TestBus.WaitUntil(Function() ecu.MyRawMsgCount = 4))
            ' Gaps of 0.1, 0.3 and 0.5 s.
            Dim stats = ecu.messageTimingStats
            ' Gaps are taken over all of the partner's frames regardless of PGN: (0.1 + 0.3 + 0.5)
            ' / 3 = 0.3.
            Assert.Equal(0.3, stats.avgDeltaTime.value, 9)
            Assert.Equal(0.5, stats.maxDeltaTime.value, 9)
            ' Each extreme gap keeps the time of the frame that ends it: 10.9 for the largest,
            ' 10.1 for the smallest.
            Assert.Equal(10.9, stats.maxDeltaTime.time)
            Assert.Equal(0.1, stats.minDeltaTime.value, 9)
            Assert.Equal(10.1, stats.minDeltaTime.time)
            ' Activity entries are checked in first-seen order: FEF1 three times, then FEF2 once.
            Assert.Equal({3, 1}, ecu.pgnActivity.Select(Function(p) p.count).ToArray())
            Assert.Equal(&HFEF2, ecu.pgnActivity(1).msg.GetPGN())
            Assert.Equal(4UL, bus.Net.MyMsgCount)
        End Using
    End Sub
End Class
