''' <summary>Job 2: NMEA 2000 fast-packet reassembly and the GNSS PGNs 129026-129029 decoded into a GPSSolution.</summary>
Public Class Nmea2000Tests
    Private ReadOnly reassembled As New Concurrent.ConcurrentQueue(Of LongCANMsg)

    Private Sub OnRx(ByRef lMsg As LongCANMsg)
        If lMsg.m_bDLC > 8 Then reassembled.Enqueue(lMsg)
    End Sub

    ''' <summary>GNSS Position Data, 47 bytes: sequence 5, day 19000 at 12:00:00.75, 45.5 N, 93.25 W, 250.5 m.</summary>
    Private Shared Function PositionData() As Byte()
        Dim p(46) As Byte
        p(0) = 5
        BitConverter.GetBytes(CUShort(19000)).CopyTo(p, 1)
        BitConverter.GetBytes(432007500UI).CopyTo(p, 3)
        BitConverter.GetBytes(455000000000000000L).CopyTo(p, 7)
        BitConverter.GetBytes(-932500000000000000L).CopyTo(p, 15)
        BitConverter.GetBytes(250500000L).CopyTo(p, 23)
        p(43) = &H51 ' reference station type 1, ID 0x125 in the next 12 bits
        p(44) = &H12
        Return p
    End Function

    <Fact>
    Public Sub GnssFrames_ReassembleAndUpdateTheGPSSolution()
        NetworkMgt.SendECUInfoRequests = False
        AddHandler NetworkMgt.CanMsgRxEvent, AddressOf OnRx
        Try
            Using bus As New J1939TestBus("N2K")
                Dim gps As GPSSolution = Nothing
                Dim solutions As Integer = 0
                AddHandler bus.Net.nmea2000.NewGPSSolutionAvailable, Sub(s)
                                                                        gps = s
                                                                        Threading.Interlocked.Increment(solutions)
                                                                    End Sub
                ' 129029 as fast packet, sequence 2: frame 0 carries the length and 6 bytes, the others 7 each.
                Dim payload As Byte() = PositionData()
                bus.Receive(&HDF80510, New Byte() {&H40, 47}.Concat(payload.Take(6)).ToArray())
                For frame As Integer = 1 To 6
                    Dim part = payload.Skip(6 + 7 * (frame - 1)).Take(7).ToList()
                    While part.Count < 7 : part.Add(&HFF) : End While
                    bus.Receive(&HDF80510, New Byte() {CByte(&H40 Or frame)}.Concat(part).ToArray())
                Next
                ' 129026: COG 31416e-4 rad, SOG 12.34 m/s.
                bus.Receive(&H9F80210, 1, &HFC, &HB8, &H7A, &HD2, 4, &HFF, &HFF)
                ' 129027 on sequence 5, +1000 ms: latitude -0x800000 e-5 arc s, longitude +360000 e-5 arc s.
                bus.Receive(&H9F80310, 5, 200, 0, 0, &H80, &H40, &H7E, 5)
                ' 129028 on sequence 5, +500 ms: RTK fixed, COG 15708e-4 rad, altitude -1500 mm.
                bus.Receive(&H9F80410, 5, 100, 4, &H5C, &H3D, &H24, &HFA, &HFF)
                Assert.True(J1939TestBus.WaitUntil(Function() solutions = 4))

                Assert.Equal(45.5 - 83.88608 / 3600, gps.latDeg, 9)
                Assert.Equal(-93.25 + 0.001, gps.lonDeg, 9)
                Assert.Equal(249.0, gps.altitude, 6)
                Assert.Equal(1.5708 * 180 / Math.PI, gps.cog, 6)
                Assert.Equal(12.34, gps.sog, 6)
                Assert.Equal(GPSSolution.GNSS_METHOD_ENUM.RTK_FIXED, gps.method)
                Assert.Equal(New Date(1970, 1, 1).AddDays(19000).AddHours(12).AddMilliseconds(750 + 500), gps.time)

                ' The reassembled message is also offered for display.
                Dim whole As LongCANMsg = reassembled.Single()
                Assert.Equal(payload, whole.m_bData.Take(47).ToArray())
                Dim signals As New List(Of CANParse.ParsedSignalStruct)
                Assert.True(Nmea2000Class.GetParsedDataFromPGN(signals, whole))
                Assert.Equal(45.5, signals.First(Function(s) s.signalName = "Latitude").value, 9)
                Assert.Equal(&H125, signals.First(Function(s) s.signalName = "Reference Station ID").value)
                Assert.Equal("GNSS Position Data", Nmea2000Class.GetPGNName(129029))

                ' 129027's deltas are shown in arc seconds: raw 360000 is 3.6.
                Dim delta As New LongCANMsg(8) With {.m_dwID = &H9F80310}
                Array.Copy(New Byte() {5, 200, 0, 0, &H80, &H40, &H7E, 5}, delta.m_bData, 8)
                signals.Clear()
                Assert.True(Nmea2000Class.GetParsedDataFromPGN(signals, delta))
                Assert.Equal(3.6, signals.First(Function(s) s.signalName = "Delta Longitude").value, 9)
            End Using
        Finally
            RemoveHandler NetworkMgt.CanMsgRxEvent, AddressOf OnRx
        End Try
    End Sub
End Class
