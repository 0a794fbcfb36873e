''' <summary>
''' Maps an address byte on the proprietary CAN bus to a display name for the device at that
''' address. Lookups find nothing until at least one instance has been constructed.
''' </summary>
Public Class ElriLorDef

    ''' <summary>
    ''' Shared across all instances, so constructing any instance rebuilds the one table that every
    ''' instance reads. Keys are boxed Int32 values and values are strings.
    ''' </summary>
    Shared AddressDefTable As New Hashtable


    Public Sub New()

        ' Clearing first lets a second New run without error. Hashtable.Add throws
        ' ArgumentException on a key already present, so refilling without this would fail at
        ' address 1.
        AddressDefTable.Clear()
        ' Main display with built in receiver ECU
        AddressDefTable.Add(Int32.Parse("1"), "Rav Product Control")
        ' Many addresses repeat one name because a device type can take a run of consecutive
        ' addresses. Each address itself may appear only once in this list.
        AddressDefTable.Add(Int32.Parse("2"), "Rav Product Control")
        AddressDefTable.Add(Int32.Parse("3"), "Rav Product Control")
        AddressDefTable.Add(Int32.Parse("4"), "Rav Product Control")
        AddressDefTable.Add(Int32.Parse("5"), "Rav Product Control")
        AddressDefTable.Add(Int32.Parse("6"), "Rav Product Control")
        AddressDefTable.Add(Int32.Parse("7"), "Rav Product Control")
        AddressDefTable.Add(Int32.Parse("8"), "Rav Product Control")
        AddressDefTable.Add(Int32.Parse("9"), "Rav Product Control")
        AddressDefTable.Add(Int32.Parse("10"), "Rav Product Control")
        AddressDefTable.Add(Int32.Parse("11"), "Rav Product Control")
        AddressDefTable.Add(Int32.Parse("12"), "Rav Product Control")
        AddressDefTable.Add(Int32.Parse("13"), "Rav Product Control")
        AddressDefTable.Add(Int32.Parse("14"), "Rav Product Control")
        AddressDefTable.Add(Int32.Parse("15"), "Rav Product Control")
        AddressDefTable.Add(Int32.Parse("16"), "Raven Field Computer")
        AddressDefTable.Add(Int32.Parse("17"), "FC Daughter Board (ST10)")
        ' Addresses not listed, such as 18, 20 to 31 or anything above 196, have no entry and look
        ' up as Nothing.
        AddressDefTable.Add(Int32.Parse("19"), "SmarTrax MD")

        ' switch box
        AddressDefTable.Add(Int32.Parse("32"), "Boom Sense/SwitchBox")
        AddressDefTable.Add(Int32.Parse("33"), "AccuBoom Combo")
        AddressDefTable.Add(Int32.Parse("34"), "Hydraulic Switch Sense")
        AddressDefTable.Add(Int32.Parse("35"), "Integrated Speed Sense")

        AddressDefTable.Add(Int32.Parse("38"), "SmartYield")
        AddressDefTable.Add(Int32.Parse("48"), "AccuBoom/AccuRow and SCT")
        AddressDefTable.Add(Int32.Parse("49"), "RTI and SCT")
        AddressDefTable.Add(Int32.Parse("53"), "Drill Cart")
        AddressDefTable.Add(Int32.Parse("54"), "Air Cart")
        AddressDefTable.Add(Int32.Parse("55"), "Air Cart")
        AddressDefTable.Add(Int32.Parse("56"), "Air Cart")
        ' Planters
        AddressDefTable.Add(Int32.Parse("57"), "Planter AccuRow")
        AddressDefTable.Add(Int32.Parse("58"), "Planter AccuRow")
        AddressDefTable.Add(Int32.Parse("59"), "Planter AccuRow")
        AddressDefTable.Add(Int32.Parse("60"), "Planter AccuRow")
        AddressDefTable.Add(Int32.Parse("61"), "Planter AccuRow")
        AddressDefTable.Add(Int32.Parse("62"), "Planter AccuRow")
        AddressDefTable.Add(Int32.Parse("63"), "Planter AccuRow")
        ' Planters
        AddressDefTable.Add(Int32.Parse("64"), "Row Sense")
        AddressDefTable.Add(Int32.Parse("65"), "AutoFarm")
        AddressDefTable.Add(Int32.Parse("66"), "AutoFarm")
        AddressDefTable.Add(Int32.Parse("67"), "AutoFarm")
        AddressDefTable.Add(Int32.Parse("68"), "AutoFarm")
        AddressDefTable.Add(Int32.Parse("69"), "AutoFarm")
        AddressDefTable.Add(Int32.Parse("73"), "Air Cart")
        AddressDefTable.Add(Int32.Parse("74"), "Air Cart")
        AddressDefTable.Add(Int32.Parse("75"), "Air Cart")
        AddressDefTable.Add(Int32.Parse("76"), "Air Cart")
        AddressDefTable.Add(Int32.Parse("77"), "Air Cart")
        AddressDefTable.Add(Int32.Parse("78"), "Air Cart")
        AddressDefTable.Add(Int32.Parse("79"), "Air Cart")
        AddressDefTable.Add(Int32.Parse("80"), "GreenSeeker")

        ' WELBEBEX
        AddressDefTable.Add(Int32.Parse("81"), "Welbebex LightBar")
        AddressDefTable.Add(Int32.Parse("82"), "Welbebex Node")
        AddressDefTable.Add(Int32.Parse("83"), "Welbebex Node")
        AddressDefTable.Add(Int32.Parse("84"), "Welbebex Node")
        AddressDefTable.Add(Int32.Parse("85"), "Welbebex Node")
        AddressDefTable.Add(Int32.Parse("86"), "Welbebex Node")
        AddressDefTable.Add(Int32.Parse("87"), "Welbebex Node")
        AddressDefTable.Add(Int32.Parse("88"), "Welbebex Node")
        AddressDefTable.Add(Int32.Parse("89"), "Welbebex Node")
        AddressDefTable.Add(Int32.Parse("90"), "Welbebex Node")
        AddressDefTable.Add(Int32.Parse("91"), "Welbebex Node")
        AddressDefTable.Add(Int32.Parse("92"), "Welbebex Node")
        AddressDefTable.Add(Int32.Parse("93"), "Welbebex Node")
        AddressDefTable.Add(Int32.Parse("94"), "Welbebex Node")
        AddressDefTable.Add(Int32.Parse("95"), "Welbebex Node")

        ' planters
        AddressDefTable.Add(Int32.Parse("96"), "AutoFold")
        AddressDefTable.Add(Int32.Parse("97"), "Planter Sectional Controls")
        AddressDefTable.Add(Int32.Parse("98"), "Planter Sectional Controls")
        AddressDefTable.Add(Int32.Parse("99"), "Planter Sectional Controls")
        AddressDefTable.Add(Int32.Parse("100"), "Planter Sectional Controls")
        AddressDefTable.Add(Int32.Parse("101"), "Down Pressure Control")
        AddressDefTable.Add(Int32.Parse("102"), "Down Pressure Control")
        AddressDefTable.Add(Int32.Parse("103"), "Down Pressure Control")
        AddressDefTable.Add(Int32.Parse("104"), "Down Pressure Control")
        AddressDefTable.Add(Int32.Parse("105"), "Planter Control")
        AddressDefTable.Add(Int32.Parse("106"), "Planter Control")
        AddressDefTable.Add(Int32.Parse("107"), "Planter Control")
        AddressDefTable.Add(Int32.Parse("108"), "Planter Control")
        AddressDefTable.Add(Int32.Parse("109"), "Planter Control")
        AddressDefTable.Add(Int32.Parse("110"), "Planter Control")
        AddressDefTable.Add(Int32.Parse("111"), "Planter Control")
        AddressDefTable.Add(Int32.Parse("112"), "AutoBoom")
        AddressDefTable.Add(Int32.Parse("114"), "Steerable Hitch")

        ' planters
        AddressDefTable.Add(Int32.Parse("115"), "Vacuum Controls")
        AddressDefTable.Add(Int32.Parse("116"), "Vacuum Controls")
        AddressDefTable.Add(Int32.Parse("117"), "Vacuum Controls")
        AddressDefTable.Add(Int32.Parse("118"), "Vacuum Controls")
        AddressDefTable.Add(Int32.Parse("119"), "Vacuum Controls")
        AddressDefTable.Add(Int32.Parse("120"), "Vacuum Controls")
        AddressDefTable.Add(Int32.Parse("121"), "Vacuum Controls")
        AddressDefTable.Add(Int32.Parse("122"), "Vacuum Controls")
        AddressDefTable.Add(Int32.Parse("129"), "Down Pressure Control")
        AddressDefTable.Add(Int32.Parse("130"), "Down Pressure Control")
        AddressDefTable.Add(Int32.Parse("131"), "Down Pressure Control")
        AddressDefTable.Add(Int32.Parse("132"), "Down Pressure Control")

        AddressDefTable.Add(Int32.Parse("143"), "Agtron")
        AddressDefTable.Add(Int32.Parse("144"), "SmarTrax")
        AddressDefTable.Add(Int32.Parse("145"), "Digistar Node")
        AddressDefTable.Add(Int32.Parse("160"), "SmartBoom")
        AddressDefTable.Add(Int32.Parse("161"), "SmartBoom")
        AddressDefTable.Add(Int32.Parse("162"), "SmartBoom")
        AddressDefTable.Add(Int32.Parse("163"), "SmartBoom")
        AddressDefTable.Add(Int32.Parse("164"), "SmartBoom")
        AddressDefTable.Add(Int32.Parse("165"), "SmartBoom")
        AddressDefTable.Add(Int32.Parse("166"), "SmartBoom")
        AddressDefTable.Add(Int32.Parse("167"), "SmartBoom")
        AddressDefTable.Add(Int32.Parse("168"), "SmartBoom")
        AddressDefTable.Add(Int32.Parse("169"), "SmartBoom")
        AddressDefTable.Add(Int32.Parse("170"), "SmartBoom")
        AddressDefTable.Add(Int32.Parse("171"), "SmartBoom")
        AddressDefTable.Add(Int32.Parse("172"), "SmartBoom")
        AddressDefTable.Add(Int32.Parse("173"), "SmartBoom")
        AddressDefTable.Add(Int32.Parse("174"), "SmartBoom")
        AddressDefTable.Add(Int32.Parse("175"), "SmartBoom")

        ' planters
        AddressDefTable.Add(Int32.Parse("193"), "Vacuum Controls")
        AddressDefTable.Add(Int32.Parse("194"), "Vacuum Controls")
        AddressDefTable.Add(Int32.Parse("195"), "Vacuum Controls")
        AddressDefTable.Add(Int32.Parse("196"), "Vacuum Controls")
    End Sub

    ''' <summary>
    ''' The address is a Byte, so inputs run from 0 to 255. Returns Nothing for any address without
    ''' an entry, so callers must handle a missing name.
    ''' </summary>
    Public Function GetDescriptionFromElriLor(ByVal address As Byte) As String

        Dim description As String = Nothing
        ' The byte is turned into an Int32 through its decimal text because the keys were stored
        ' as boxed Int32. A boxed Byte never equals a boxed Int32 in a Hashtable, so passing
        ' address directly would always miss. For example, address 32 becomes "32", then Int32 32,
        ' which gives "Boom Sense/SwitchBox".
        If (AddressDefTable.ContainsKey(Int32.Parse(address.ToString))) Then
            description = CStr(AddressDefTable.Item(Int32.Parse(address.ToString)))
        End If
        Return description

    End Function
End Class
