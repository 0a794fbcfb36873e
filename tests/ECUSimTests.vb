''' <summary>Job 6: an ECUSim added with Network.AddSimulatedECU claims its address and answers requests for it.</summary>
Public Class ECUSimTests
    <Fact>
    Public Sub SimulatedECU_ClaimsItsAddress_AndAnswersARequestForIt()
        NetworkMgt.SendECUInfoRequests = False
        Using bus As New J1939TestBus("SIM")
            ' Another ECU already on the bus (its claim also readies the claim handling before the race below).
            bus.Claim(&H31, 1000UL)
            Assert.True(J1939TestBus.WaitUntil(Function() bus.Net.GetNameFromAddress(&H31) = 1000UL))
            Dim name As ULong = (151UL << 21) Or 77UL
            Dim sim As New ECUSim(name, &H30, bus.Net, , , 100) With {.mActive = True}
            Assert.True(bus.Net.AddSimulatedECU(sim))

            ' It asks every node for its claim from the null address, then claims its preferred address.
            Assert.NotNull(bus.WaitForID(&H18EAFFFE))
            Dim claim As LongCANMsg = bus.WaitForID(&H18EEFF30)
            Assert.NotNull(claim)
            Assert.Equal(name, BitConverter.ToUInt64(claim.m_bData, 0))
            Assert.True(J1939TestBus.WaitUntil(Function() sim.addressClaimed))

            ' A probe that echoes its own frames hands the claim back: the partner at 0x30 is the simulation.
            bus.Receive(claim.m_dwID, claim.m_bData.Take(8).ToArray())
            Assert.True(J1939TestBus.WaitUntil(Function() bus.Net.MyAddressToECUPartnerTable.ContainsKey(CByte(&H30)) AndAlso
                                                   bus.Net.MyAddressToECUPartnerTable(CByte(&H30)).ECUSimReference Is sim AndAlso sim.addressClaimed))

            ' A request for the address claim sent to it is answered with its claim.
            bus.Receive(&H18EA30F9, 0, &HEE, 0)
            claim = bus.WaitForID(&H18EEFF30)
            Assert.NotNull(claim)
            Assert.Equal(name, BitConverter.ToUInt64(claim.m_bData, 0))
            Assert.Equal(CByte(&H30), sim.address)

            ' A request for the claim that comes before a simulation's first update: it still claims its preferred address.
            Dim early As New ECUSim(name + 1UL, &H32, bus.Net, , , 100) With {.mActive = True}
            early.ProcessRxMsg(New LongCANMsg(3) With {.m_dwID = &H18EAFFF9, .m_bData = New Byte() {0, &HEE, 0}})
            Assert.True(bus.Net.AddSimulatedECU(early))
            Assert.NotNull(bus.WaitForID(&H18EEFF32))
        End Using
    End Sub
End Class
