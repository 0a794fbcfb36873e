''' <summary>004's partner ID parsing and MemAccess against the simulated NCVs of stubs/SimECU.</summary>
Public Class MemAccessTests

    <Fact>
    Public Sub SimulatedNCV_IsPartnerWithIDs_MemAccessWritesAndReadsBackByTransport()
        NetworkMgt.SendECUInfoRequests = True
        Using bus As New J1939TestBus("MA")
            Dim bench As SimECU.Bench = SimECU.Bench.Attach(Sub(f) bus.Receive(f.m_dwID, f.m_bData.Take(f.m_bDLC).ToArray), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "stubs", "SimECU", "ncvs.txt"))
            Dim toECUs As NetworkMgt.TransmitCANMessageEventHandler = Sub(m, key) bench.OnFrame(m)
            AddHandler NetworkMgt.TransmitCANMessage, toECUs
            Try
                bus.ClaimOwnAddress()
                Assert.True(J1939TestBus.WaitUntil(Function() bus.Net.MyAddressToECUPartnerTable.ContainsKey(CByte(&H30))))
                Dim ncv As ECUPartner = bus.Net.MyAddressToECUPartnerTable(CByte(&H30))
                Assert.True(J1939TestBus.WaitUntil(Function() ncv.SoftwareID <> "" AndAlso ncv.ECUID <> "", 15000))
                Assert.Equal("1.0.0", ncv.GetAppVersionFromSftID())
                Assert.Equal("NCV100", ncv.GetECUPN())
                Assert.Equal("1001", ncv.GetECUSN())

                ' 20 bytes go by RTS/CTS both ways: the DM16 write and the read's answer.
                Dim done As New Concurrent.BlockingCollection(Of Byte())
                Dim handler As MemAccess.MemAccessOPCompleteEventHandler =
                    Sub(ByRef info As MemAccess.MARequestStruct, ByRef data() As Byte, id As Integer, status As MemAccess.MAOpStatus)
                        If status = MemAccess.MAOpStatus.SESSION_SUCCESS Then done.Add(data.Take(info.lengthRequested).ToArray)
                    End Sub
                AddHandler ncv.ma.MemAccessOPComplete, handler
                Dim image() As Byte = Enumerable.Range(100, 20).Select(Function(i) CByte(i)).ToArray
                Dim request As New MemAccess.MARequestStruct With {.command = MemAccess.MACommandByteEnum.MA_COMM_WRITE, .pointer = &H1000, .lengthRequested = 20, .address = &H30}
                ncv.ma.InitializeMAReqSession(request, 2000, image, bus.Key)
                Dim result() As Byte = Nothing
                Assert.True(done.TryTake(result, 8000))
                request.command = MemAccess.MACommandByteEnum.MA_COMM_READ
                ncv.ma.InitializeMAReqSession(request, 2000, Nothing, bus.Key)
                Assert.True(done.TryTake(result, 8000))
                Assert.Equal(image, result)
                RemoveHandler ncv.ma.MemAccessOPComplete, handler
            Finally
                RemoveHandler NetworkMgt.TransmitCANMessage, toECUs
                bench.Stop()
            End Try
        End Using
    End Sub
End Class
