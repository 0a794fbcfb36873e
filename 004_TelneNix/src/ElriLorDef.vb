''' <summary>
''' Translates a one-byte device address into a readable device name. The constructor clears and
''' refills a Shared Hashtable with integer keys from 1 to 196, leaving gaps, and often maps several
''' keys to one name. GetDescriptionFromElriLor looks up that table. Because the table is Shared,
''' every instance reads the same data, and lookups return Nothing until at least one instance has
''' been constructed.
''' </summary>
Public Class ElriLorDef

    ''' <summary>
    ''' Keys are boxed Int32 values and values are Strings. Since the table is Shared, building any
    ''' new instance rebuilds it for every existing instance.
    ''' </summary>
    Shared AddressDefTable As New Hashtable


    Public Sub New()

        ' Clearing first is needed because the table outlives each instance. Without it, a second
        ' New would call Add with keys that are already present, and Hashtable.Add throws
        ' ArgumentException on a duplicate key.
        AddressDefTable.Clear()
        ' Main display with built in receiver ECU
        AddressDefTable.Add(1, "Rav Product Control")
        ' Many addresses share one name. For example, keys 1 through 15 all give the same text, so
        ' a name cannot be turned back into a single address.
        AddressDefTable.Add(2, "Rav Product Control")
        AddressDefTable.Add(3, "Rav Product Control")
        AddressDefTable.Add(4, "Rav Product Control")
        AddressDefTable.Add(5, "Rav Product Control")
        AddressDefTable.Add(6, "Rav Product Control")
        AddressDefTable.Add(7, "Rav Product Control")
        AddressDefTable.Add(8, "Rav Product Control")
        AddressDefTable.Add(9, "Rav Product Control")
        AddressDefTable.Add(10, "Rav Product Control")
        AddressDefTable.Add(11, "Rav Product Control")
        AddressDefTable.Add(12, "Rav Product Control")
        AddressDefTable.Add(13, "Rav Product Control")
        AddressDefTable.Add(14, "Rav Product Control")
        AddressDefTable.Add(15, "Rav Product Control")
        AddressDefTable.Add(16, "Raven Field Computer")
        AddressDefTable.Add(17, "FC Daughter Board (ST10)")
        ' Key 18 is skipped, and so are keys 20 to 31. An address such as 18 therefore returns
        ' Nothing from the lookup.
        AddressDefTable.Add(19, "SmarTrax MD")

        ' switch box
        AddressDefTable.Add(32, "Boom Sense/SwitchBox")
        AddressDefTable.Add(33, "AccuBoom Combo")
        AddressDefTable.Add(34, "Hydraulic Switch Sense")
        AddressDefTable.Add(35, "Integrated Speed Sense")

        ' Keys 36, 37 and 39 through 47 are not added, so those addresses also return Nothing.
        AddressDefTable.Add(38, "SmartYield")
        AddressDefTable.Add(48, "AccuBoom/AccuRow and SCT")
        AddressDefTable.Add(49, "RTI and SCT")
        AddressDefTable.Add(53, "Drill Cart")
        AddressDefTable.Add(54, "Air Cart")
        AddressDefTable.Add(55, "Air Cart")
        AddressDefTable.Add(56, "Air Cart")
        ' Planters
        AddressDefTable.Add(57, "Planter AccuRow")
        AddressDefTable.Add(58, "Planter AccuRow")
        AddressDefTable.Add(59, "Planter AccuRow")
        AddressDefTable.Add(60, "Planter AccuRow")
        AddressDefTable.Add(61, "Planter AccuRow")
        AddressDefTable.Add(62, "Planter AccuRow")
        AddressDefTable.Add(63, "Planter AccuRow")
        ' Planters
        AddressDefTable.Add(64, "Row Sense")
        AddressDefTable.Add(65, "AutoFarm")
        AddressDefTable.Add(66, "AutoFarm")
        AddressDefTable.Add(67, "AutoFarm")
        AddressDefTable.Add(68, "AutoFarm")
        AddressDefTable.Add(69, "AutoFarm")
        AddressDefTable.Add(73, "Air Cart")
        AddressDefTable.Add(74, "Air Cart")
        AddressDefTable.Add(75, "Air Cart")
        AddressDefTable.Add(76, "Air Cart")
        AddressDefTable.Add(77, "Air Cart")
        AddressDefTable.Add(78, "Air Cart")
        AddressDefTable.Add(79, "Air Cart")
        AddressDefTable.Add(80, "GreenSeeker")

        ' WELBEBEX
        AddressDefTable.Add(81, "Welbebex LightBar")
        AddressDefTable.Add(82, "Welbebex Node")
        AddressDefTable.Add(83, "Welbebex Node")
        AddressDefTable.Add(84, "Welbebex Node")
        AddressDefTable.Add(85, "Welbebex Node")
        AddressDefTable.Add(86, "Welbebex Node")
        AddressDefTable.Add(87, "Welbebex Node")
        AddressDefTable.Add(88, "Welbebex Node")
        AddressDefTable.Add(89, "Welbebex Node")
        AddressDefTable.Add(90, "Welbebex Node")
        AddressDefTable.Add(91, "Welbebex Node")
        AddressDefTable.Add(92, "Welbebex Node")
        AddressDefTable.Add(93, "Welbebex Node")
        AddressDefTable.Add(94, "Welbebex Node")
        AddressDefTable.Add(95, "Welbebex Node")

        ' planters
        AddressDefTable.Add(96, "AutoFold")
        AddressDefTable.Add(97, "Planter Sectional Controls")
        AddressDefTable.Add(98, "Planter Sectional Controls")
        AddressDefTable.Add(99, "Planter Sectional Controls")
        AddressDefTable.Add(100, "Planter Sectional Controls")
        AddressDefTable.Add(101, "Down Pressure Control")
        AddressDefTable.Add(102, "Down Pressure Control")
        AddressDefTable.Add(103, "Down Pressure Control")
        AddressDefTable.Add(104, "Down Pressure Control")
        AddressDefTable.Add(105, "Planter Control")
        AddressDefTable.Add(106, "Planter Control")
        AddressDefTable.Add(107, "Planter Control")
        AddressDefTable.Add(108, "Planter Control")
        AddressDefTable.Add(109, "Planter Control")
        AddressDefTable.Add(110, "Planter Control")
        AddressDefTable.Add(111, "Planter Control")
        AddressDefTable.Add(112, "AutoBoom")
        ' Key 113 is not added between 112 and 114, so that address returns Nothing.
        AddressDefTable.Add(114, "Steerable Hitch")

        ' planters
        AddressDefTable.Add(115, "Vacuum Controls")
        AddressDefTable.Add(116, "Vacuum Controls")
        AddressDefTable.Add(117, "Vacuum Controls")
        AddressDefTable.Add(118, "Vacuum Controls")
        AddressDefTable.Add(119, "Vacuum Controls")
        AddressDefTable.Add(120, "Vacuum Controls")
        AddressDefTable.Add(121, "Vacuum Controls")
        AddressDefTable.Add(122, "Vacuum Controls")
        ' The same name was already used for keys 101 to 104. Names repeat across separate blocks,
        ' not just within one run.
        AddressDefTable.Add(129, "Down Pressure Control")
        AddressDefTable.Add(130, "Down Pressure Control")
        AddressDefTable.Add(131, "Down Pressure Control")
        AddressDefTable.Add(132, "Down Pressure Control")

        AddressDefTable.Add(143, "Agtron")
        AddressDefTable.Add(144, "SmarTrax")
        AddressDefTable.Add(145, "Digistar Node")
        ' This is a run of sixteen consecutive keys, 160 through 175, that all share one name.
        AddressDefTable.Add(160, "SmartBoom")
        AddressDefTable.Add(161, "SmartBoom")
        AddressDefTable.Add(162, "SmartBoom")
        AddressDefTable.Add(163, "SmartBoom")
        AddressDefTable.Add(164, "SmartBoom")
        AddressDefTable.Add(165, "SmartBoom")
        AddressDefTable.Add(166, "SmartBoom")
        AddressDefTable.Add(167, "SmartBoom")
        AddressDefTable.Add(168, "SmartBoom")
        AddressDefTable.Add(169, "SmartBoom")
        AddressDefTable.Add(170, "SmartBoom")
        AddressDefTable.Add(171, "SmartBoom")
        AddressDefTable.Add(172, "SmartBoom")
        AddressDefTable.Add(173, "SmartBoom")
        AddressDefTable.Add(174, "SmartBoom")
        AddressDefTable.Add(175, "SmartBoom")

        ' planters
        AddressDefTable.Add(193, "Vacuum Controls")
        AddressDefTable.Add(194, "Vacuum Controls")
        AddressDefTable.Add(195, "Vacuum Controls")
        AddressDefTable.Add(196, "Vacuum Controls")
    End Sub

    ''' <summary>
    ''' Returns the name for a Byte address, or Nothing when the table has no entry. For example,
    ''' address 5 gives "Rav Product Control" and address 113 gives Nothing. The Byte parameter
    ''' keeps input within 0 to 255, so callers cannot pass a larger integer, but they must handle a
    ''' Nothing result.
    ''' </summary>
    Public Function GetDescriptionFromElriLor(ByVal address As Byte) As String

        ' Starting at Nothing means a missed key returns Nothing rather than an empty string.
        Dim description As String = Nothing
        ' The byte is widened to an Int32 because the keys were stored as boxed Int32. A boxed
        ' Byte never equals a boxed Int32 in a Hashtable, so passing address directly would
        ' always miss. For example, address 32 becomes Int32 32, which gives "Boom Sense/SwitchBox".
        If (AddressDefTable.ContainsKey(CInt(address))) Then
            ' Every stored value is a String, so CStr only converts the Object back to String. The
            ' key is widened to Int32 again here for the same reason as in the ContainsKey check.
            description = CStr(AddressDefTable.Item(CInt(address)))
        End If
        Return description

    End Function
End Class
