''' <summary>The J1939 stack's own jobs through NetworkMgt, as the programs join it.</summary>
Public Class NetworkTests

    <Fact>
    Public Sub AddressClaim_ClaimsPreferred_ListsPartner_YieldsToLowerName()
        NetworkMgt.SendECUInfoRequests = False
        Using bus As New J1939TestBus("AC")
            bus.Net.StartAddressClaim()
            ' First the request for every claim, from the null address.
            Dim request = bus.WaitForID(&H18EAFFFE)
            Assert.NotNull(request)
            Assert.Equal(New Byte() {0, &HEE, 0}, request.m_bData.Take(3).ToArray())
            Dim claim = bus.WaitForID(&H18EEFFF9)
            Assert.NotNull(claim)
            Assert.Equal(bus.Net.MyName, BitConverter.ToUInt64(claim.m_bData, 0))
            Assert.Equal(CByte(&HF9), bus.Net.MyAddress)

            ' A partner claiming another address is listed under it with its NAME.
            bus.Claim(&H30, &H12345UL)
            Assert.True(J1939TestBus.WaitUntil(Function() bus.Net.MyAddressToECUPartnerTable.ContainsKey(CByte(&H30))))
            Dim partner As ECUPartner = bus.Net.MyAddressToECUPartnerTable.Item(CByte(&H30))
            Assert.Equal(&H12345UL, partner.name)
            Assert.True(partner.addressClaimed)

            ' A lower NAME claiming F9 wins it: the network moves to the first free arbitrary address.
            bus.Claim(&HF9, 1UL)
            Assert.NotNull(bus.WaitForID(&H18EEFF80))
            Assert.Equal(CByte(&H80), bus.Net.MyAddress)
        End Using
    End Sub
End Class
