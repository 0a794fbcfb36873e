Imports System.Threading
Imports System.IO
Imports LongCanMsgLib

<CLSCompliant(False)> _
Public Class Network
    Implements IDisposable


    Public Structure BusLoadStruct
        Dim timer As Integer
        Dim numOfBits As Long
        Dim maxLoad As Double
        Dim timeoutTimer As Timer
    End Structure
    Friend addressToECUPartnerTable As New Hashtable()
    Private nameToECUPartnerTable As New Hashtable() 'key = ECU Name and ECU Partner for value
    Private ecuList As New List(Of ECUPartner) 'key=index value = ecu partner
    Private simECUTable As New Hashtable() 'key = name, CSimulatedECU
    Private ecuSimMutex As Mutex
    ''' <summary>
    ''' Index 0 is the preferred address, 1 the low arbitration bound, and 2 the high bound.
    ''' </summary>
    Private preferredAddresses As Byte() = {249, 128, 132}

    Private addressClaimed As Boolean
    Private l_StopACThread As Boolean
    Private mySourceAddress As Byte = Network.InvalidAddress
    Private useJ1939Addressing As Boolean = True
    Private j1939Name As ULong
    Private ECUSimulationThread As Thread
    Private lStopSimulationThread As Boolean
    Private ACThread As Thread
    Private handle As String
    Private instanceNum As Integer
    Private description As String
    Private myKey As Object
    Private busload As Busload
    Private shortTermBusLoad As Double
    Public baudRate As Integer

    Public Const InvalidAddress As Byte = 254
    Public Const InvalidName As ULong = 0
    Public Const RAVEN_MC As Byte = &H97

    Private lastCANMsg As LongCANMsg
    Public tp As TransportProtocol
    Public globalECUProgrammer As GlobalECUProgramming
    Public propProgramming As PropProgClass
    Public nmea2000 As Nmea2000Class
    Private msgCount As ULong = 0

    Public Shared Event AddressTableUpdate()

    Public ReadOnly Property MyMsgCount() As ULong
        Get
            Return msgCount
        End Get

    End Property

    ''' <summary>
    ''' The live table is returned, not a copy.
    ''' </summary>
    Public ReadOnly Property MyAddressToECUPartnerTable() As Hashtable
        Get
            Return addressToECUPartnerTable
        End Get
    End Property

    Public ReadOnly Property MyNameToECUPartnerTable() As Hashtable
        Get
            Return nameToECUPartnerTable
        End Get
    End Property

    Public ReadOnly Property MyECUList() As List(Of ECUPartner)
        Get
            Return ecuList
        End Get
    End Property

    Public Property MyHandle() As String
        Get
            Return handle
        End Get
        Set(value As String)
            handle = value
        End Set
    End Property

    Public Property MyInstanceNumber() As Integer
        Get
            Return instanceNum
        End Get
        Set(value As Integer)
            instanceNum = value
        End Set
    End Property

    Public Property MyDescription() As String
        Get
            Return description
        End Get
        Set(value As String)
            description = value
        End Set
    End Property

    Public Property PreferredAddress() As Byte
        Get
            Return preferredAddresses(0)
        End Get
        Set(value As Byte)
            preferredAddresses(0) = value
        End Set
    End Property

    Public Property ArbAddressLow() As Byte
        Get
            Return preferredAddresses(1)
        End Get
        Set(value As Byte)
            preferredAddresses(1) = value
        End Set
    End Property

    Public Property ArbAddressHigh() As Byte
        Get
            Return preferredAddresses(2)
        End Get
        Set(value As Byte)
            preferredAddresses(2) = value
        End Set
    End Property

    Public ReadOnly Property MyAddress() As Byte
        Get
            Return mySourceAddress
        End Get
    End Property

    Public ReadOnly Property MyAddressClaimed() As Boolean
        Get
            Return addressClaimed
        End Get
    End Property

    Public ReadOnly Property MyName() As ULong
        Get
            Return j1939Name
        End Get
    End Property

    Public ReadOnly Property Key() As Object
        Get
            Return myKey
        End Get
    End Property

    Public ReadOnly Property InstantaneousBusLoad() As Double
        Get
            ' Returns 0 when there is no bus load tracker.
            If Not IsNothing(busload) Then
                Return busload.GetBusLoad
            End If
            Return 0
        End Get
    End Property

    Public Property UseJ1939AddressClaim() As Byte
        Get
            If True = useJ1939Addressing Then
                Return 1
            End If
            Return 0
        End Get
        Set(value As Byte)
            ' Any value other than 1 disables address claiming.
            If value = 1 Then
                useJ1939Addressing = True
            Else
                useJ1939Addressing = False
            End If
        End Set
    End Property

    Public Sub New(ByVal key As Object, Optional ByVal description As String = Nothing, Optional ByVal handle As String = Nothing, Optional ByVal baudBPS As Integer = 250000)
        Me.handle = handle
        Me.description = description
        myKey = key
        tp = New TransportProtocol(Me)
        globalECUProgrammer = New GlobalECUProgramming(Me)
        propProgramming = New PropProgClass(Me)
        nmea2000 = New Nmea2000Class()
        msgCount = 0
        baudRate = baudBPS 'default to 250k
        busload = New Busload(baudRate, 0.5)
        nameToECUPartnerTable.Clear()
        addressToECUPartnerTable.Clear()
        AddHandler CANDef.NewDBLoaded, AddressOf NewDatabaseLoadedEvent
        ACThread = Nothing

        ecuSimMutex = New Mutex()

        'setup simulation thread
        lStopSimulationThread = False
        ' The simulation thread starts with the object and runs until Dispose sets
        ' lStopSimulationThread.
        ECUSimulationThread = New Thread(AddressOf Thread_ECUSimulationThread)
        ECUSimulationThread.Name = "ECU Simulation Thread"
        ECUSimulationThread.Start()
    End Sub


    Public Function ProcessNewMsg(ByRef lMsg As LongCANMsg, Optional ByRef status As MessageStatus = Nothing) As LongCANMsg
        Dim rxMsg As LongCANMsg = Nothing
        Dim sourceAddress As Byte
        Dim destAddress As Byte
        Dim lECU As ECUPartner
        'logic has to be added here to determine if the given message is an address claim or part of the
        'address claim procedures
        sourceAddress = CANDef.GetSourceAddress(lMsg)
        destAddress = CANDef.GetDestAddress(lMsg)

        ' Frames longer than 8 bytes are reassembled messages. Only raw frames count toward bus
        ' load and msgCount.
        If lMsg.m_bDLC <= 8 Then 'only bus load if msg less than 9 bytes
            msgCount += 1
            busload.ProcessMsg(lMsg)
        End If
        If addressToECUPartnerTable.ContainsKey(destAddress) Then 'if the rx msg the ecu's. address
            lECU = addressToECUPartnerTable.Item(destAddress)
            If Not IsNothing(lECU.ECUSimReference) Then 'if valid simulation ECU at this address send msg to ecu
                lECU.ECUSimReference.ProcessRxMsg(lMsg)
            End If
        Else
            ' A broadcast reaches every simulated ECU. This branch runs only when 255 is not a key
            ' in the address table.
            If destAddress = 255 Then 'rx msg to direct to a broadcast address
                If IsNothing(simECUTable) = False Then
                    If simECUTable.Count > 0 Then
                        Dim ecuSimEnumerator As IDictionaryEnumerator = simECUTable.GetEnumerator()

                        While ecuSimEnumerator.MoveNext()
                            Dim dataSet As DictionaryEntry = CType(ecuSimEnumerator.Current, DictionaryEntry)
                            Dim simECU As ECUSim = CType(dataSet.Value, ECUSim)
                            simECU.ProcessRxMsg(lMsg)
                        End While
                    End If
                End If

            End If
            'use the CSR to push the data to the target ECU simulators
        End If


        If sourceAddress = Network.InvalidAddress Then
            'message not a j1939 address claim check for other messages here

            'check for other J1939 managed messages here
            If CANDef.GetPGN(lMsg) = CANDef.PGN_REQUEST_ID Then 'time to send an address claim due to a request PGN EA00 for the address claim PGN EE00
                ' A request for PGN EE00 from the null address makes every known partner re-claim
                ' on its next periodic, and we send our own claim.
                If PGNRequests.GetRequestedPGN(lMsg) = CANDef.ADDRESS_CLAIM_ID Then
                    Dim indexedECUEnumerator As IDictionaryEnumerator = addressToECUPartnerTable.GetEnumerator()
                    While indexedECUEnumerator.MoveNext()
                        Dim data As DictionaryEntry = CType(indexedECUEnumerator.Current, DictionaryEntry)
                        Dim partner As ECUPartner = CType(data.Value, ECUPartner)
                        partner.ResetAddrClaim = True 'force address claim on next periodic
                    End While
                    SendMyAddressClaim()
                End If

            End If
        Else
            Dim messageHandled As Boolean = False
            'addd the message  to the ecu partner object at the source address
            Dim pgn As Integer = CANDef.GetPGN(lMsg)

            If addressToECUPartnerTable.ContainsKey(sourceAddress) Then
                lECU = addressToECUPartnerTable.Item(sourceAddress)
                lMsg.Parent = lECU
                messageHandled = lECU.AddCanMsg(lMsg)
            Else
                ' An unknown source gets a partner before AddrClaimHandler runs, so the handler
                ' finds the address in the table when called from here.
                lECU = New ECUPartner(sourceAddress, Me)
                ecuList.Add(lECU)
                lECU.IsAddressConflicting = False
                lECU.MyHandle = CANDef.GetECUHandleFromDatabase(lECU)
                lECU.MyDescription = CANDef.GetECUDescriptionFromDatabase(lECU)
                lMsg.Parent = lECU
                messageHandled = lECU.AddCanMsg(lMsg)
                addressToECUPartnerTable.Add(sourceAddress, lECU)
                ' Address claims raise the update from the claim handler instead.
                If ((pgn And 65535) <> CANDef.ADDRESS_CLAIM_ID) Then 'ignore address claim during pre-arbitration as the ECU will be placed in the address table

                    RaiseEvent AddressTableUpdate()
                End If
            End If

            'handle Address Claim here
            If (pgn And 65535) = CANDef.ADDRESS_CLAIM_ID Then
                AddrClaimHandler(lMsg, status)
            End If
            If messageHandled = True Then
                RaiseEvent AddressTableUpdate()
            End If

            If lECU.addressClaimed = False And lMsg.m_bDLC > 5 Then
                If lMsg.m_bData(0) = &HC0 Then
                    ' The two bytes are read least significant first. Example: byte 3 = &H34 and
                    ' byte 4 = &H12 give &H1234. DLC > 5 guarantees byte 4 exists.
                    lECU.PID = (CInt(lMsg.m_bData(4)) << 8) Or CInt(lMsg.m_bData(3))
                End If
            End If

            ' The transport protocol is checked first. Fast packet is tried only when it returns
            ' Nothing, so one frame yields at most one reassembled message.
            rxMsg = tp.TPMsgHandler(lMsg)
            nmea2000.RxMsgHandler(lMsg)
            'check each of the protocol objects to determine if the message applies
            lECU.pgnReq.PGNReqMsgHandler(lMsg, status)
            lECU.ma.MARxMsgHandler(lMsg)
            lECU.dtc.DTCRxMsgHandler(lMsg)

            If rxMsg Is Nothing Then
                'check with the ECU partner if this message is part of a fast packet fragment
                rxMsg = lECU.fp.FPMsgHandler(lMsg)
            End If
            propProgramming.RxMsgHandler(lMsg)
            globalECUProgrammer.RxMsgHandler(lMsg)
        End If

        ' Returns Nothing unless this frame completed a multi-frame message.
        Return rxMsg
    End Function

    Public Function AddrClaimHandler(ByVal lMsg As LongCANMsg, Optional ByRef status As MessageStatus = Nothing) As LongCANMsg
        Dim ua As New LongCANMsg(8)
        Dim lECU As ECUPartner
        Dim sourceAddress As Byte
        Dim name As ULong
        Dim nameByte As Byte
        Dim i As Integer
        Dim newECU As ECUPartner

        ua.m_dwID = 0
        If CANDef.GetPGN(lMsg) = CANDef.ADDRESS_CLAIM_ID Then
            name = 0
            sourceAddress = CANDef.GetSourceAddress(lMsg)
            ' The NAME is assembled least significant byte first. A shorter DLC leaves the high
            ' bytes 0. Example: data 01 02 with DLC 2 gives 0x0201.
            For i = 0 To lMsg.m_bDLC - 1
                nameByte = lMsg.m_bData(i)
                name = name + (CULng(nameByte) << (i * 8))
            Next
            'handle special cases for Address Claim logic
            If sourceAddress = MyAddress And (Not (name = Me.MyName)) Then  'there is an address conflict. If this ECU's name is lower power, change address must control or lowers address(else defend)
                'security risk!!!
                If name < Me.MyName Then
                    'change addresses and try again
                    mySourceAddress = GetAvailableAddress()
                    ' A claim for our address with a lower name beats ours, so we move.
                    ' GetAvailableAddress returns 0 when nothing fits. Then no claim is sent, our
                    ' address is left at 0 and no longer counts as claimed.
                    If mySourceAddress <> 0 Then
                        addressClaimed = True
                        SendMyAddressClaim()
                    Else
                        addressClaimed = False
                    End If

                Else 'let the ecu sending this claim have the current unclaimed address
                    ' Our name is lower, so we keep the address. The claimant is recorded as
                    ' conflicting in ecuList and the name table only.
                    newECU = New ECUPartner(sourceAddress, Me)
                    ecuList.Add(newECU)
                    newECU.IsAddressConflicting = True
                    newECU.name = name
                    newECU.addressClaimed = True
                    newECU.MyHandle = CANDef.GetECUHandleFromDatabase(newECU)
                    newECU.MyDescription = CANDef.GetECUDescriptionFromDatabase(newECU)
                    lMsg.Parent = newECU
                    newECU.AddCanMsg(lMsg)
                    If simECUTable.ContainsKey(name) Then
                        newECU.ECUSimReference = simECUTable.Item(name)
                    End If

                    ' The same claimant may claim again (e.g. on a request), so its entry is replaced.
                    nameToECUPartnerTable.Item(name) = newECU
                    RaiseEvent AddressTableUpdate()
                End If

            ElseIf nameToECUPartnerTable.ContainsKey(name) Then
                'on error double check the logic here with the address in the EcuP
                lECU = nameToECUPartnerTable.Item(name)
                If lECU.address = sourceAddress Then

                    ' A different, unclaimed partner still holding this address is dropped, and
                    ' the named partner takes the slot.
                    If addressToECUPartnerTable.Item(sourceAddress).Equals(lECU) = False Then
                        If addressToECUPartnerTable.Item(sourceAddress).addressClaimed = False Then
                            'address conflict resolution is over so remove old entry that is not address claimed in the address table
                            Dim x As ECUPartner = addressToECUPartnerTable.Item(sourceAddress)
                            If ecuList.Contains(x) Then
                                ecuList.Remove(x)
                            End If
                            x.Dispose()
                            x = Nothing
                            lMsg.Parent = lECU
                            lECU.AddCanMsg(lMsg)
                            addressToECUPartnerTable.Item(lECU.address) = lECU
                            lECU.IsAddressConflicting = False
                        End If
                    End If

                Else 'changed addresses since last address claim
                    Dim oldAddress As Byte = lECU.address
                    Dim delOldECU As ECUPartner
                    lECU.address = sourceAddress
                    If addressToECUPartnerTable.ContainsKey(oldAddress) Then
                        'address conflict being resolved at log on so delete old item. May want this as a security event. Address change while online could happen on a saboteur 
                        If addressToECUPartnerTable.ContainsKey(lECU.address) Then
                            If addressToECUPartnerTable.Item(lECU.address).addressClaimed = False Then
                                'address conflict resolution completed on a prior ecu so delete the non address claimed partner
                                delOldECU = addressToECUPartnerTable.Item(lECU.address)
                                If ecuList.Contains(delOldECU) Then
                                    ecuList.Remove(delOldECU)
                                End If
                                delOldECU.Dispose()
                                delOldECU = Nothing
                                lMsg.Parent = lECU
                                lECU.AddCanMsg(lMsg)
                                addressToECUPartnerTable.Item(lECU.address) = lECU
                                lECU.IsAddressConflicting = False
                            Else
                                'address conflict still occurring so keep address owner on network and move the new ECU to the unclaimed address
                                addressToECUPartnerTable.Item(lECU.address).IsAddressConflicting = True
                                addressToECUPartnerTable.Item(lECU.address) = lECU
                                If lMsg.Parent.Name = 0 And MyECUList.Contains(lMsg.Parent) Then
                                    MyECUList.Remove(lMsg.Parent)
                                End If

                                lMsg.Parent = lECU
                                lECU.AddCanMsg(lMsg)
                                lECU.IsAddressConflicting = False
                            End If
                        End If

                        ' The entry at the old address is removed only if it never claimed or it
                        ' is this same partner (same name). A different claimed ECU there stays.
                        lECU = addressToECUPartnerTable.Item(oldAddress)
                        If (lECU.addressClaimed = False) Or (lECU.name = name) Then
                            addressToECUPartnerTable.Remove(oldAddress)
                        End If
                    End If

                    RaiseEvent AddressTableUpdate()
                End If

            Else 'the name of the ECU sending the name message does not match the name in the name table
                Dim ECUseeingHimself As ECUPartner

                If addressToECUPartnerTable.ContainsKey(sourceAddress) Then 'address to ecu table (new or changed name)
                    lECU = addressToECUPartnerTable.Item(sourceAddress) 'get the address from the table for seeing if the name has changed

                    ' The lower NAME wins. The claimant takes the address when the holder never
                    ' claimed it, or when the holder's name is greater than or equal to the new
                    ' one. Example: holder 0x200 and claimant 0x100, so the claimant gets the
                    ' address.
                    If lECU.addressClaimed = False Or (lECU.addressClaimed = True AndAlso name <= lECU.name) Then 'for some reason at startup a name of 0 (completely invalid. Not initialized) is being rx'd which is stored in the table.
                        'could be a changed name for capability address arbitration

                        If lECU.addressClaimed = True And (name <> lECU.name) Then 'change in name from last address claim
                            ' The old holder stays in ecuList and the name table, flagged as
                            ' conflicting. The fresh partner takes the address slot.
                            lECU.IsAddressConflicting = True
                            'move the name being seen to a new EcuPartner that will be deleted when the original ECU comes back on line
                            lECU = New ECUPartner(sourceAddress, Me)
                            ecuList.Add(lECU)
                            lECU.AddCanMsg(lMsg)
                            addressToECUPartnerTable.Item(sourceAddress) = lECU
                            lECU.MyHandle = CANDef.GetECUHandleFromDatabase(lECU)
                            lECU.MyDescription = CANDef.GetECUDescriptionFromDatabase(lECU)
                        End If
                        lECU.name = name
                        lECU.addressClaimed = True
                        lECU.MyHandle = CANDef.GetECUHandleFromDatabase(lECU)
                        lECU.MyDescription = CANDef.GetECUDescriptionFromDatabase(lECU)

                        If simECUTable.ContainsKey(name) Then
                            lECU.ECUSimReference = simECUTable.Item(name)
                        End If
                        ' The name cannot already be a key here, because the branch above caught
                        ' known names. So Add does not throw.
                        nameToECUPartnerTable.Add(name, lECU)

                    Else 'lower ECU says this address belongs to someone else
                        'create a special ECUPartner with a name of 0 and leave it as a single object at his address until resolution has occurred for the address
                        'then delete if this ECU starts seeing the correct address again
                        ECUseeingHimself = New ECUPartner(sourceAddress, Me)
                        ecuList.Add(ECUseeingHimself)
                        ECUseeingHimself.IsAddressConflicting = True
                        ECUseeingHimself.name = name
                        ECUseeingHimself.addressClaimed = True
                        ECUseeingHimself.MyHandle = CANDef.GetECUHandleFromDatabase(ECUseeingHimself)
                        ECUseeingHimself.MyDescription = CANDef.GetECUDescriptionFromDatabase(ECUseeingHimself)
                        lMsg.Parent = ECUseeingHimself
                        ECUseeingHimself.AddCanMsg(lMsg)
                        nameToECUPartnerTable.Add(name, ECUseeingHimself)
                        ' status is ByRef, so the caller sees ADDRESS_CLAIMED_NOT_ALLOWED. This
                        ' partner goes into ecuList and the name table, but not the address table.
                        status = New MessageStatus
                        status.errorState = MessageStatus.ERROR_STATE_ENUM.ADDRESS_CLAIMED_NOT_ALLOWED
                    End If

                Else
                    ' Through ProcessNewMsg the source address is always in the table by now, so
                    ' this branch serves direct callers.
                    If NetworkMgt.DisplayDiagnosticMsgBox Then
                        MsgBox("Address does not exist in ECU table!", vbOKOnly, "Parsing Error!")
                    End If
                    'Address table and name table should have identical data so if we recieve an address claim address in the name table and
                    'not in the address table, there is some issue on memory corruption or a threading bug
                    'handle more gracefully than throwing an exception
                End If
                RaiseEvent AddressTableUpdate()
            End If

            If addressClaimed Then

            End If
        End If

        ' ua is always returned with ID 0 and no data set.
        Return ua
    End Function

    <CLSCompliant(False)> _
    Public Function GetNameFromAddress(ByVal address As Byte) As ULong
        Dim lECU As ECUPartner

        If addressToECUPartnerTable.ContainsKey(address) Then
            lECU = addressToECUPartnerTable.Item(address)
            If lECU.addressClaimed Then
                Return lECU.name
            Else
                ' Returns 254 when the address is known but unclaimed, and 0 (InvalidName) when
                ' unknown.
                Return Network.InvalidAddress
            End If
        Else
            Return Network.InvalidName
        End If
    End Function

    <CLSCompliant(False)> _
    Public Function GetAddressFromNameTable(ByVal name As ULong) As Byte
        If nameToECUPartnerTable.ContainsKey(name) Then
            Return nameToECUPartnerTable.Item(name).address
        Else
            ' Returns 254 when the name is unknown.
            Return Network.InvalidAddress
        End If
    End Function

    Public Function GetSoftwareIDFromName(ByVal name As ULong) As String
        If nameToECUPartnerTable.ContainsKey(name) Then
            Dim lecu As ECUPartner = nameToECUPartnerTable.Item(name)
            ' Returns "N/A" when the ECU is known but has no ID. Unknown names return Nothing.
            If IsNothing(lecu.SoftwareID) Or lecu.SoftwareID = vbNullString Then
                Return "N/A"
            Else
                Return lecu.SoftwareID
            End If
        Else
            'did not find the ECU in the name list so returning nothing as a failure.
            Return Nothing
        End If
    End Function

    Public Function GetECUIDFromName(ByVal name As ULong) As String
        If nameToECUPartnerTable.ContainsKey(name) Then
            Dim lecu As ECUPartner = nameToECUPartnerTable.Item(name)
            If IsNothing(lecu.ECUID) Or lecu.ECUID = vbNullString Then
                Return "N/A"
            Else
                Return lecu.ECUID
            End If
        Else
            'ecu name not found in table
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Byte-array overloads take the NAME least significant byte first, the same order as the claim
    ''' frame data. Example: name(2) = &amp;H3A, name(1) = &amp;H02, name(0) = &amp;HFF gives
    ''' "0x1A02FF". The top three bits of name(2) belong to the manufacturer code.
    ''' </summary>
    Public Shared Function jGetSerialNo(ByVal name() As Byte) As String
        Dim sn As String = "0x"
        sn += Hex(name(2) And &H1F).PadLeft(2, "0")
        sn += Hex(name(1)).PadLeft(2, "0")
        sn += Hex(name(0)).PadLeft(2, "0")
        Return sn
    End Function
    Public Shared Function jGetSerialNo(ByVal name As ULong) As Integer
        ' The serial number is NAME bits 0-20.
        Return CInt(name And &H1FFFFF)
    End Function

    Public Shared Function jGetProdFam(ByVal name As ULong) As Integer
        ' Bits 16-20 of the serial number, which are also bits 16-20 of the NAME.
        Return CInt((jGetSerialNo(name) >> 16) And &H1F)
    End Function

    Public Shared Function jGetManfCode(ByVal name As Byte()) As String
        Dim mc As String = "0x"
        mc += Hex(((name(3) And &H7F) << 3) Or ((name(2) And &HE0) >> 5)).PadLeft(2, "0")
        Return mc
    End Function
    Public Shared Function jGetManfCode(ByVal name As ULong) As Integer
        ' Bits 21-31. Example: &H24600000 gives &H123.
        Return CInt((name >> 21) And &H7FF) '11 bits
    End Function

    Public Shared Function jGetECUInst(ByVal name As Byte()) As String
        Dim eci As String = "0x"
        eci += Hex(name(4) And &H7).PadLeft(2, "0")
        Return eci
    End Function

    Public Shared Function jGetECUInst(ByVal name As ULong) As Byte
        ' Bits 32-34.
        Return CByte((name >> 32) And &H7)
    End Function


    Public Shared Function jGetFuncInst(ByVal name As Byte()) As String
        Dim fci As String = "0x"
        fci += Hex((name(4) And &HF8) >> 3).PadLeft(2, "0")
        Return fci
    End Function

    Public Shared Function jGetFuncInst(ByVal name As ULong) As Byte
        ' Bits 35-39.
        Return CByte((name >> 35) And &H1F)
    End Function

    Public Shared Function jGetFuncCode(ByVal name As Byte()) As String
        Dim fc As String = "0x"
        fc += Hex(name(5)).PadLeft(2, "0")
        Return fc
    End Function

    Public Shared Function jGetFuncCode(ByVal name As ULong) As Byte
        ' Bits 40-47.
        Return CByte((name >> 40) And &HFF)
    End Function
    Public Shared Function jGetVehSyst(ByVal name As Byte()) As String
        Dim vs As String = "0x"
        vs += Hex((name(6) And &HFE) >> 1).PadLeft(2, "0")
        Return vs
    End Function

    Public Shared Function jGetVehSyst(ByVal name As ULong) As Byte
        ' Bits 49-55. Bit 48 belongs to no field here.
        Return CByte((name >> 49) And &H7F)
    End Function

    Public Shared Function jGetVehSystInst(ByVal name As Byte()) As String
        Dim vsi As String = "0x"
        vsi += Hex((name(7) And &HF)).PadLeft(2, "0")
        Return vsi
    End Function
    Public Shared Function jGetVehSystInst(ByVal name As ULong) As Byte
        ' Bits 56-59.
        Return CByte((name >> 56) And &HF)
    End Function
    Public Shared Function jGetIndGrp(ByVal name As Byte()) As String
        Dim igrp As String = "0x"
        igrp += Hex((name(7) And &H70) >> 4).PadLeft(2, "0")
        Return igrp
    End Function

    Public Shared Function jGetIndGrp(ByVal name As ULong) As Byte
        ' Bits 60-62.
        Return CByte((name >> 60) And &H7)
    End Function

    Public Shared Function jGetArbCapBit(ByVal name As Byte()) As String
        ' Unlike the other getters, there is no "0x" prefix. The result is "00" or "01".
        Dim arbCap As String = Hex((name(7) And &H80) >> 7).PadLeft(2, "0")
        Return arbCap
    End Function

    Public Shared Function jGetArbCapBit(ByVal name As ULong) As Byte
        ' Bit 63.
        Return CByte((name >> 63) And &H1)
    End Function


    ''' <summary>
    ''' Arrays are reference types, so writes reach the caller's array even ByVal. Every jSet
    ''' function returns an empty string. Bits of id above 20 are dropped.
    ''' </summary>
    Public Shared Function jSetSerialNo(ByVal name As Byte(), ByVal id As Integer) As String
        Dim result As String = ""
        name(0) = CByte(id And &HFF)
        name(1) = CByte((id >> 8) And &HFF)
        name(2) = CByte(name(2) And Not &H1F) 'clear out the serial number byte
        name(2) = CByte(name(2) Or ((id >> 16) And &H1F))
        Return result
    End Function
    Public Shared Function jSetSerialNo(ByRef name As ULong, ByVal id As Integer) As String
        Dim result As String = ""
        name = name And &HFFFFFFFFFFE00000UL
        name = name Or CULng(id And &H1FFFFF)
        Return result
    End Function
    Public Sub jSetSerialNo(ByVal id As Integer)
        j1939Name = j1939Name And &HFFFFFFFFFFE00000UL
        j1939Name = j1939Name Or CULng(id And &H1FFFFF)
    End Sub
    Public Shared Function jSetManfCode(ByVal name As Byte(), ByVal mc As Integer) As String
        Dim result As String = ""
        name(2) = CByte(name(2) And &H1F) 'strip manf
        name(2) = CByte(name(2) Or CByte((mc And &H7) << 5)) 'low 3 bits
        ' mc must stay within &H7FF or CByte overflows. Example: &H123 puts 3 in the top bits of
        ' name(2) (&H60) and &H24 in name(3), the same bytes as the ULong form &H24600000.
        name(3) = CByte(mc >> 3) 'high 8 bits
        Return result
    End Function
    Public Shared Function jSetManfCode(ByRef name As ULong, ByVal mc As Integer) As String
        Dim result As String = ""
        name = name And &HFFFFFFFF001FFFFFUL
        name = name Or (CULng(mc And &H7FF) << 21)
        Return result
    End Function
    Public Sub jSetManfCode(ByVal mc As Integer)
        j1939Name = j1939Name And &HFFFFFFFF001FFFFFUL
        j1939Name = j1939Name Or (CULng(mc And &H7FF) << 21)
    End Sub

    Public Shared Function jSetECUInst(ByVal name As Byte(), ByVal eci As Byte) As String
        Dim result As String = ""
        name(4) = CByte(name(4) And &HF8) 'strip eci bits
        name(4) = CByte(name(4) Or CByte(eci And &H7))
        Return result
    End Function
    Public Sub jSetECUInst(ByVal eci As Byte)
        ' Callers keep eci in 0-7. This overload does not mask it, so larger values reach the
        ' function instance bits.
        j1939Name = j1939Name And &HFFFFFFF8FFFFFFFFUL
        j1939Name = j1939Name Or (CULng(eci) << 32)
    End Sub

    Public Shared Function jSetECUInst(ByRef name As ULong, ByVal eci As Byte) As String
        Dim result As String = ""
        name = name And &HFFFFFFF8FFFFFFFFUL
        name = name Or (CULng(eci And &H7) << 32)
        Return result
    End Function

    Public Shared Function jSetFuncInst(ByVal name As Byte(), ByVal fci As Byte) As String
        Dim result As String = ""
        name(4) = CByte(name(4) And &H7) 'strip func inst bits
        name(4) = CByte((name(4) Or (CByte(fci And &H1F) << 3)))
        Return result
    End Function

    Public Sub jSetFuncInst(ByVal fci As Byte)
        j1939Name = j1939Name And &HFFFFFF07FFFFFFFFUL
        j1939Name = j1939Name Or (CULng(fci And &H1F) << 35)
    End Sub

    Public Shared Sub jSetFuncInst(ByRef name As ULong, ByVal fci As Byte)
        name = name And &HFFFFFF07FFFFFFFFUL
        name = name Or (CULng(fci And &H1F) << 35)

    End Sub

    Public Shared Function jSetFuncCode(ByVal name As Byte(), ByVal fc As Byte) As String
        Dim result As String = ""
        name(5) = fc
        Return result
    End Function

    Public Sub jSetFuncCode(ByVal fc As Byte)
        j1939Name = j1939Name And &HFFFF00FFFFFFFFFFUL
        j1939Name = j1939Name Or (CULng(fc) << 40)
    End Sub

    Public Shared Sub jSetFuncCode(ByRef name As ULong, ByVal fc As Byte)
        name = name And &HFFFF00FFFFFFFFFFUL
        name = name Or (CULng(fc) << 40)
    End Sub

    Public Shared Function jSetVehSys(ByVal name As Byte(), ByVal vs As Byte) As String
        Dim result As String = ""
        ' The whole byte is overwritten, so bit 0 of name(6) (NAME bit 48) ends up 0. The ULong
        ' overloads keep bit 48.
        name(6) = CByte(((vs And &H7F) << 1))
        Return result
    End Function
    Public Sub jSetVehSys(ByVal vs As Byte)
        j1939Name = j1939Name And &HFF01FFFFFFFFFFFFUL
        j1939Name = j1939Name Or (CULng(vs And &H7F) << 49)
    End Sub
    Public Shared Sub jSetVehSys(ByRef name As ULong, ByVal vs As Byte)
        name = name And &HFF01FFFFFFFFFFFFUL
        name = name Or (CULng(vs And &H7F) << 49)
    End Sub

    Public Shared Function jSetVehSysInst(ByVal name As Byte(), ByVal vsi As Byte) As String
        Dim result As String = ""
        name(7) = CByte(name(7) And &HF0) 'clear vsi bits
        name(7) = CByte(name(7) Or (vsi And &HF))
        Return result
    End Function


    Public Sub jSetVehSysInst(ByVal vsi As Byte)
        j1939Name = j1939Name And &HF0FFFFFFFFFFFFFFUL
        j1939Name = j1939Name Or (CULng(vsi And &HF) << 56)
    End Sub

    Public Shared Sub jSetVehSysInst(ByRef name As ULong, ByVal vsi As Byte)
        name = name And &HF0FFFFFFFFFFFFFFUL
        name = name Or (CULng(vsi And &HF) << 56)
    End Sub

    Public Shared Function jSetIndGroup(ByVal name As Byte(), ByVal igrp As Byte) As String
        Dim result As String = ""
        name(7) = CByte(name(7) And &H8F) 'clear intig bits
        name(7) = CByte(name(7) Or (CByte(igrp And &H7) << 4))
        Return result
    End Function

    Public Sub jSetIndGroup(ByVal igrp As Byte)
        j1939Name = j1939Name And &H8FFFFFFFFFFFFFFFUL
        j1939Name = j1939Name Or (CULng(igrp And &H7) << 60)
    End Sub

    Public Shared Sub jSetIndGroup(ByRef name As ULong, ByVal igrp As Byte)
        name = name And &H8FFFFFFFFFFFFFFFUL
        name = name Or (CULng(igrp And &H7) << 60)
    End Sub

    Public Shared Function jSetArbCap(ByVal name As Byte(), ByVal arbcp As Byte) As String
        Dim result As String = ""
        name(7) = CByte(name(7) And &H7F) 'clear arb cap bit
        name(7) = CByte(name(7) Or (CByte(arbcp And &H1) << 7))
        Return result
    End Function

    Public Sub jSetArbCap(ByVal arbcp As Byte)
        j1939Name = j1939Name And &H7FFFFFFFFFFFFFFFUL
        ' Only the low bit survives the shift to bit 63. &HFF and 1 set the bit, and 0 clears it.
        j1939Name = j1939Name Or (CULng(arbcp) << 63)
    End Sub

    Public Shared Sub jSetArbCap(ByRef name As ULong, ByVal arbcp As Byte)
        name = name And &H7FFFFFFFFFFFFFFFUL
        name = name Or (CULng(arbcp) << 63)

    End Sub
    Public Sub SendMyAddressClaim()
        Dim cANMsg As LongCANMsg

        ' Nothing is sent until an address has been claimed.
        If addressClaimed Then
            cANMsg = New LongCANMsg(8)
            cANMsg.m_bDLC = 8
            ' Example: source &HF9 gives &H18EEFFF9, which is priority 6, PGN EE00, destination
            ' 255. The NAME goes out least significant byte first, matching the parse in
            ' AddrClaimHandler.
            cANMsg.m_dwID = &H18EEFF00 Or mySourceAddress
            'parse the name into the message
            For i As Integer = 0 To 7
                If i = 0 Then
                    cANMsg.m_bData(i) = CByte(j1939Name And &HFF)
                Else
                    cANMsg.m_bData(i) = CByte((j1939Name >> (i * 8)) And &HFF)
                End If
            Next

            NetworkMgt.TxMsgHandler(cANMsg, Nothing, Me, Nothing)

        End If
    End Sub

    Public Sub SendSoftwareIDRequest()
        If MyAddressClaimed Then
            'send a broadcast request
            Dim reqMsg As LongCANMsg = New LongCANMsg(8)
            ' The requested PGN is sent in three bytes, least significant first: DA FE 00 =
            ' &H00FEDA. The low byte of the ID is left 0 here.
            reqMsg.m_dwID = &H18EAFF00 'request pgn, dest=0xff, source address
            reqMsg.m_bDLC = 3
            reqMsg.m_bData(0) = &HDA 'rx on pgn PGN_SOFTWARE_IDENTIFICATION_ADDRESS, pgn byte 0
            reqMsg.m_bData(1) = &HFE 'pgn byte 1
            reqMsg.m_bData(2) = &H0 'pgn byte 2
            NetworkMgt.TxMsgHandler(reqMsg, Nothing, Me, Nothing)
        End If
    End Sub

    Public Sub SendECUIDRequest()
        If MyAddressClaimed Then
            'send a broadcast request
            Dim reqMsg As LongCANMsg = New LongCANMsg(8)
            reqMsg.m_dwID = &H18EAFF00 'request pgn, dest=0xff, source address
            reqMsg.m_bDLC = 3
            ' The bytes C5 FD 00 form &H00FDC5.
            reqMsg.m_bData(0) = &HC5 'rx on  PGN_ECU_IDENTIFICATION_INFO_ADDRESS pgn 0xFDC5, pgn byte 0
            reqMsg.m_bData(1) = &HFD 'pgn byte 1
            reqMsg.m_bData(2) = &H0 'pgn byte 2
            NetworkMgt.TxMsgHandler(reqMsg, Nothing, Me, Nothing)
        End If
    End Sub

    Public Sub SendAddressClaimRequest()
        If MyAddressClaimed Then
            'send a broadcast request of an address claim
            Dim reqMsg As LongCANMsg = New LongCANMsg(3)
            reqMsg.m_dwID = &H18EAFF00 'request pgn, dest=0xff, source address
            reqMsg.m_bDLC = 3
            reqMsg.m_bData(0) = &H0 'address claim pgn 0xEE00, pgn byte 0
            reqMsg.m_bData(1) = &HEE 'pgn byte 1
            reqMsg.m_bData(2) = &H0 'pgn byte 2
            NetworkMgt.TxMsgHandler(reqMsg, Nothing, Me, Nothing)
        End If
    End Sub


    'add a simulated CAN object to the network
    Public Function AddSimulatedECU(ByRef lECU As ECUSim) As Boolean
        Dim simKey As ULong
        Dim result As Boolean = False
        'see if we can get the mutex to control access to the eqpsimulation hash table
        'the mutex is also used by the threading loop that will invoke the update method
        'for each simulated equipment object
        If ecuSimMutex.WaitOne(1000) Then
            simKey = lECU.name
            If IsNothing(simECUTable) = False Then
                If simECUTable.Contains(simKey) = False Then
                    'see if the simulated equipment already exists in the hash table
                    simECUTable.Add(simKey, lECU) 'if not add it
                    result = True
                End If
            End If
            'now release the mutex
            ecuSimMutex.ReleaseMutex()
        End If
        Return result
    End Function

    Private Sub Thread_ECUSimulationThread()
        Do
            ' WaitOne with no timeout blocks until AddSimulatedECU releases. A Mutex must be
            ' released by the thread that acquired it.
            If ecuSimMutex.WaitOne() Then
                If IsNothing(simECUTable) = False And simECUTable.Count > 0 Then
                    Dim ecuSimEnumerator As IDictionaryEnumerator = simECUTable.GetEnumerator()
                    While ecuSimEnumerator.MoveNext()
                        Dim data As DictionaryEntry = CType(ecuSimEnumerator.Current, DictionaryEntry)
                        Dim simECU As ECUSim = CType(data.Value, ECUSim)
                        simECU.UpdateLoop()
                    End While
                End If
                ecuSimMutex.ReleaseMutex()
            End If
            ' Update rounds are about 80 ms apart, plus the time the updates take.
            Thread.Sleep(80) 'release control and let other threads use the CPU

        Loop While Not lStopSimulationThread
    End Sub


    ''' <summary>
    ''' Runs once per StartAddressClaim in this order: wait about 1 s, broadcast a request for
    ''' address claims, allow about 1 s for replies, pick and claim an address, pause about 1 s, run
    ''' the optional sweep, then loop on ID requests.
    ''' </summary>
    Private Sub Thread_ACThread()
        Dim networkICApp As New LongCANMsg(8)
        Dim loopCount As Integer
        Dim i As Byte
        Thread.Sleep(1000) 'delay to allow the application to set the address claim timeout to 0

        loopCount = 0
        networkICApp.m_dwID = &H18EAFF00 'request address claim, dest=0xff, source = 0. Source will be inserted during a get address attempt
        networkICApp.m_bDLC = 3

        networkICApp.m_bData(0) = &H0
        networkICApp.m_bData(1) = &HEE
        networkICApp.m_bData(2) = &H0
        ' This request makes nodes already on the bus announce themselves, so the next second
        ' fills the address table before an address is chosen.
        NetworkMgt.TxMsgHandler(networkICApp, Nothing, Me, Nothing)

        'wait specified time before assigning an address and claiming the address
        Thread.Sleep(1000)


        'try to aquire an address starting at the pref, arb low and arb high addresses until
        'half matrix size has been received or an address claimed is less than the request

        If addressClaimed = False Then
            ' If an address is already claimed (ResetNetwork leaves addressClaimed set), the
            ' current address is kept and claimed again.
            mySourceAddress = GetAvailableAddress()
        End If

        ' Both 0 (nothing found) and 254 are rejected.
        If mySourceAddress <> 0 And mySourceAddress <> Network.InvalidAddress Then
            addressClaimed = True
            SendMyAddressClaim()
            loopCount = 255 'force exit of loop
        Else
            addressClaimed = False
        End If


        'claim address that can be obtained with a PID request
        Thread.Sleep(1000) 'delay so that traffic from this app does not prevent installed hardware from receiving a response
        If NetworkMgt.SendPropECUCalRequests Then
            If IsNothing(addressToECUPartnerTable) Then

            Else
                ' Addresses 1 to 253 are covered. Those with a claimed partner get nothing.
                For i = 1 To &HFD
                    If addressToECUPartnerTable.ContainsKey(i) AndAlso addressToECUPartnerTable.Item(i).addressClaimed = True Then

                    Else
                        If i = &HF1 Then
                            Continue For
                        End If
                        ' Sends PGN EF00 to destination i. Example: i = &H80 gives &H18EF8010.
                        networkICApp.m_dwID = &H18EF0010 Or (CInt(i) << 8)
                        networkICApp.m_bDLC = 1
                        networkICApp.m_bData(0) = &HBF
                        NetworkMgt.TxMsgHandler(networkICApp, Nothing, Me, Nothing)
                        ' Three of every four sends are followed by a 10 ms pause. Multiples of 4
                        ' go out without one.
                        If ((i Mod 4) <> 0) Then
                            Thread.Sleep(10) 'slow down 
                        End If
                    End If
                Next
            End If

        End If

        If NetworkMgt.SendECUInfoRequests Then
            Dim searchCount As Integer
            searchCount = 0
            While (Not l_StopACThread And NetworkMgt.SendECUInfoRequests)
                Dim sentAReq As Boolean
                Dim scanAddress As Byte
                ' Each pass sends requests to at most one ECU and then waits 100 ms. This loop is
                ' the only place l_StopACThread is read.
                For scanAddress = CByte(searchCount) To &HFD
                    sentAReq = False
                    If (addressToECUPartnerTable.ContainsKey(scanAddress)) Then
                        Dim hECU As ECUPartner = addressToECUPartnerTable.Item(scanAddress)
                        If (hECU.IsECUReadyForIDRequests = True) Then
                            'send out ECU ID and software ID requests. Request only one item at a time as were address requesting ECU's on the bus
                            If (hECU.ecuIDRequested = False) Then
                                hECU.SendECUIDRequest()
                                searchCount = scanAddress
                                sentAReq = True
                            End If
                            If hECU.softwareIDRequested = False Then
                                hECU.SendSoftwareIDRequest()
                                searchCount = scanAddress
                                sentAReq = True
                            End If
                        End If

                    Else
                        searchCount = scanAddress
                    End If
                    If sentAReq = True Then
                        Exit For
                    End If
                Next
                ' After a full pass, scanAddress ends at 254, one past the limit of 253, so the scan
                ' wraps to 0. An Exit For leaves scanAddress at the address just served, so the next
                ' pass starts there again.
                If (scanAddress = &HFE) Then
                    searchCount = 0
                End If
                Thread.Sleep(100) 'release control and let other threads use the CPU
            End While
        End If
    End Sub

    'set the name to the program settings or default. If filename is nothing us
    'the name from the registry table - not the default name
    Public Function LoadMyNAME(Optional ByVal fileName As String = Nothing, Optional serialNum As Integer = 123) As Boolean
        Dim result As Boolean = True
        Dim fileData, srch As String
        Dim ver As Integer
        Dim reader As StreamReader
        Dim tokens As String()
        Dim numVal As Integer

        'the user has not yet set in data so set our initial name so we can see some action on the bus


        UseJ1939AddressClaim = 0 'some systems require us to look like non-J1939 ECUs

        ' Defaults are written first, so any field missing from the file keeps them.
        jSetArbCap(&HFF)
        jSetECUInst(0)
        jSetFuncCode(&H81)
        jSetFuncInst(0)
        jSetIndGroup(0)
        jSetManfCode(RAVEN_MC)
        jSetSerialNo(serialNum)
        jSetVehSys(0)
        jSetVehSysInst(0)

        PreferredAddress = 249
        ArbAddressLow = 128
        ArbAddressHigh = 132


        If IsNothing(fileName) = False Then
            fileData = vbNullString
            srch = "<Version>"
            ' File.OpenText throws if the file does not exist.
            reader = File.OpenText(fileName)

            'skip past any leading junk in file until the <Version> header is reached


            Do While Not reader.EndOfStream
                fileData = reader.ReadLine
                While ((reader.EndOfStream = False) And (fileData.Contains(srch) = False))
                    fileData = reader.ReadLine()
                End While

                ' The tag must not be on the last line. At end of stream the version is taken as 0
                ' and the settings are ignored.
                If reader.EndOfStream Then
                    ver = 0 'end of file reached and <Version> tag not found
                    Exit Do
                End If
                ' The tag must start the line: "<Version>1" gives 1. Text after the tag that is not
                ' a number gives 0, and the settings are ignored.
                ver = CInt(Val(fileData.Remove(0, srch.Length))) 'extract the version from the data

                Exit Do

            Loop

            'using the file to setup default settings would allow for centralized settings among several applications
            If ver = 1 Then 'name file is version 1

                'there appears to either be a new or updated address claim name in the file
                'better check to see if there are errors and default gracefully if needed
                fileData = ""
                ' The remaining lines are joined with no separator, so entries must be separated
                ' by ';' rather than by line breaks.
                Do While reader.EndOfStream = False
                    fileData += reader.ReadLine()
                Loop
                reader.Close()
                tokens = fileData.Split(";"c)
                For i As Integer = 0 To tokens.Length - 1
                    If tokens(i).Contains("Address Arbitration") Then
                        ' The value is the text after the last space. Example: "Serial Number
                        ' 0x1F4" gives 500. Val returns 0 for unreadable text.
                        fileData = tokens(i).Substring(tokens(i).LastIndexOf(" ") + 1)
                        If fileData.Contains("0x") = True Then
                            fileData = fileData.Remove(0, 2)
                            numVal = CInt(Val("&h" + fileData))
                        Else
                            numVal = CInt(Val(fileData))
                        End If
                        ' CByte throws OverflowException for values outside 0-255. The same
                        ' applies to every CByte below.
                        jSetArbCap(CByte(numVal))
                    ElseIf tokens(i).Contains("Manufacturer") Then
                        fileData = tokens(i).Substring(tokens(i).LastIndexOf(" ") + 1)
                        If fileData.Contains("0x") = True Then
                            fileData = fileData.Remove(0, 2)
                            numVal = CInt(Val("&h" + fileData))
                        Else
                            numVal = CInt(Val(fileData))
                        End If
                        jSetManfCode(numVal)
                    ElseIf tokens(i).Contains("Function Instance") Then
                        fileData = tokens(i).Substring(tokens(i).LastIndexOf(" ") + 1)
                        If fileData.Contains("0x") = True Then
                            fileData = fileData.Remove(0, 2)
                            numVal = CInt(Val("&h" + fileData))
                        Else
                            numVal = CInt(Val(fileData))
                        End If
                        jSetFuncInst(CByte(numVal))
                    ElseIf tokens(i).Contains("Function") Then
                        fileData = tokens(i).Substring(tokens(i).LastIndexOf(" ") + 1)
                        If fileData.Contains("0x") = True Then
                            fileData = fileData.Remove(0, 2)
                            numVal = CInt(Val("&h" + fileData))
                        Else
                            numVal = CInt(Val(fileData))
                        End If
                        jSetFuncCode(CByte(numVal))
                    ElseIf tokens(i).Contains("Vehicle System Instance") Then
                        fileData = tokens(i).Substring(tokens(i).LastIndexOf(" ") + 1)
                        If fileData.Contains("0x") = True Then
                            fileData = fileData.Remove(0, 2)
                            numVal = CInt(Val("&h" + fileData))
                        Else
                            numVal = CInt(Val(fileData))
                        End If
                        jSetVehSysInst(CByte(numVal))
                    ElseIf tokens(i).Contains("Vehicle System") Then
                        fileData = tokens(i).Substring(tokens(i).LastIndexOf(" ") + 1)
                        If fileData.Contains("0x") = True Then
                            fileData = fileData.Remove(0, 2)
                            numVal = CInt(Val("&h" + fileData))
                        Else
                            numVal = CInt(Val(fileData))
                        End If
                        jSetVehSys(CByte(numVal))
                    ElseIf tokens(i).Contains("Industry Group") Then
                        fileData = tokens(i).Substring(tokens(i).LastIndexOf(" ") + 1)
                        If fileData.Contains("0x") = True Then
                            fileData = fileData.Remove(0, 2)
                            numVal = CInt(Val("&h" + fileData))
                        Else
                            numVal = CInt(Val(fileData))
                        End If
                        jSetIndGroup(CByte(numVal))
                    ElseIf tokens(i).Contains("ECU Instance") Then
                        fileData = tokens(i).Substring(tokens(i).LastIndexOf(" ") + 1)
                        If fileData.Contains("0x") = True Then
                            fileData = fileData.Remove(0, 2)
                            numVal = CInt(Val("&h" + fileData))
                        Else
                            numVal = CInt(Val(fileData))
                        End If
                        jSetECUInst(CByte(numVal))
                    ElseIf tokens(i).Contains("Serial Number") Then
                        fileData = tokens(i).Substring(tokens(i).LastIndexOf(" ") + 1)
                        If fileData.Contains("0x") = True Then
                            fileData = fileData.Remove(0, 2)
                            numVal = CInt(Val("&h" + fileData))
                        Else
                            numVal = CInt(Val(fileData))
                        End If
                        jSetSerialNo(numVal)
                    ElseIf tokens(i).Contains("Preferred Address") Then
                        fileData = tokens(i).Substring(tokens(i).LastIndexOf(" ") + 1)
                        If fileData.Contains("0x") = True Then
                            numVal = CInt(Val("&h" + fileData.Remove(0, 2)))
                        Else
                            numVal = CInt(Val(fileData))
                        End If
                        PreferredAddress = CByte(numVal)
                    ElseIf tokens(i).Contains("Arb Address Low") Then
                        fileData = tokens(i).Substring(tokens(i).LastIndexOf(" ") + 1)
                        If fileData.Contains("0x") = True Then
                            numVal = CInt(Val("&h" + fileData.Remove(0, 2)))
                        Else
                            numVal = CInt(Val(fileData))
                        End If
                        ArbAddressLow = CByte(numVal)
                    ElseIf tokens(i).Contains("Arb Address High") Then
                        fileData = tokens(i).Substring(tokens(i).LastIndexOf(" ") + 1)
                        If fileData.Contains("0x") = True Then
                            numVal = CInt(Val("&h" + fileData.Remove(0, 2)))
                        Else
                            numVal = CInt(Val(fileData))
                        End If
                        ArbAddressHigh = CByte(numVal)
                    End If
                Next
            Else
                reader.Close()
            End If
        End If

        ' Always returns True. Failures surface as exceptions.
        Return result

    End Function

    'allow adapters to be created with different info rather than assuming all the information  has been saved to the registry
    'return true if the waspSource ECU is created otherwise false
    Public Function CreateSourceECU(ByVal sn As Integer, ByVal mc As Integer, _
                                    ByVal func As Byte, ByVal funcInst As Byte, _
                                    ByVal vs As Byte, ByVal vsi As Byte, _
                                    ByVal ig As Byte, ByVal ecuInst As Byte, _
                                    ByVal addressArb As Boolean, ByVal prefAddr As Byte, _
                                    ByVal addrArbLow As Byte, ByVal addrArbHi As Byte) As Boolean
        CreateSourceECU = True

        'limited to one source ECU defined by the registry for this stack. Override capability
        'exists using the API


    End Function


    'used to set a programs name to non-default values and set a non NAC registry instance
    'returns false of Address arbitration for this application is being attempted without a NAC registry instance
    'can set a NAC value of 0 for addressArb to require all of the settings in the NAC to be set

    Public Function SetMyName(ByVal sn As Integer, ByVal mc As Integer, _
                                    ByVal func As Byte, ByVal funcInst As Byte, _
                                    ByVal vs As Byte, ByVal vsi As Byte, _
                                    ByVal ig As Byte, ByVal ecuInst As Byte, _
                                    ByVal addressArb As Boolean, ByVal prefAddr As Byte, _
                                    ByVal addrArbLow As Byte, ByVal addrArbHi As Byte) As Boolean


        ' The setter enables claiming only for exactly 1, so 255 turns J1939 address claim off.
        UseJ1939AddressClaim = 255

        ' CByte(True) is 255 and CByte(False) is 0. jSetArbCap keeps only the low bit.
        jSetArbCap(CByte(addressArb)) 'move inside init function since name is set with
        jSetECUInst(ecuInst)
        jSetFuncCode(func)
        jSetFuncInst(funcInst)
        jSetIndGroup(ig)
        jSetManfCode(mc)
        jSetSerialNo(sn)
        jSetVehSys(vs)
        jSetVehSysInst(vsi)
        PreferredAddress = prefAddr
        ArbAddressLow = addrArbLow
        ArbAddressHigh = addrArbHi

        Return True

    End Function

    Public Function SetMyName(ByVal setName As ULong, ByVal prefAddr As Byte, _
                              ByVal addrArbLow As Byte, ByVal addrArbHi As Byte) As Boolean

        j1939Name = setName
        PreferredAddress = prefAddr
        ArbAddressLow = addrArbLow
        ArbAddressHigh = addrArbHi

        Return True

    End Function
    'the network is created and this method allows the program to be instantiated on the network
    Public Sub StartAddressClaim()
        ACThread = New Thread(AddressOf Thread_ACThread)
        ' With Key Nothing, the name is just "Address Claim ".
        ACThread.Name = "Address Claim " & Key
        ACThread.Start()

    End Sub

    'returns the first available address if on unassigned. The request to lower ecu
    'with the perferred address options does not count because the address may not be assigned here yet
    Public Function GetAvailableAddress() As Byte
        ' 0 means no address was found, and callers test for it.
        Dim aval As Byte = 0

        If addressToECUPartnerTable.ContainsKey(PreferredAddress) = False Then
            'check perferred address first to keep an assigned programming address fixed
            aval = PreferredAddress
        ElseIf (addressClaimed = False AndAlso j1939Name <= addressToECUPartnerTable.Item(PreferredAddress).name) Then
            ' Even when the preferred address is taken, we still aim for it before our first claim
            ' if our name is less than or equal to the holder's, because the lower name wins
            ' arbitration.
            aval = PreferredAddress

        Else
            'check for available address within low and high arb addresses. Address 0 is reserved for bootloaders and is 
            'not programmed with an address.
            For i As Byte = ArbAddressLow To ArbAddressHigh
                ' The scan runs from ArbAddressLow to ArbAddressHigh inclusive. It takes a free
                ' address, or one whose holder's name is not lower than ours. If Low is greater
                ' than High, the loop does not run and 0 comes back. The Byte counter steps past
                ' High, so High must stay below 255 or the step overflows.
                If addressToECUPartnerTable.ContainsKey(i) = False Then
                    aval = i
                    Exit For
                ElseIf (j1939Name <= addressToECUPartnerTable.Item(i).name) Then 'go through the table
                    aval = i
                    Exit For
                End If
            Next
        End If

        Return aval
    End Function

    'UI notification recieved that an address has changed. If the address change is mine than update the and reset the MyAddress data elements
    Public Function GetECUHandleFromAddress(ByVal address As Byte, Optional ByRef status As ECUPartner.ECUStatus = ECUPartner.ECUStatus.INACTIVE) As String
        Dim handle As String = Nothing

        If addressToECUPartnerTable.ContainsKey(address) = True Then
            handle = addressToECUPartnerTable.Item(address).MyHandle
            ' ONLINE means only that the address is in the table, whether claimed or not.
            status = ECUPartner.ECUStatus.ONLINE
        Else
            status = ECUPartner.ECUStatus.NOT_PRESENT
        End If
        Return handle
    End Function

    'check if the passed in software ID matches our app. Use any non zero value passed to check
    'against the given NAC value
    Public Shared Function CheckNAMEMatch(ByVal myName As UInt64, Optional ByVal sn As Integer = 0, Optional ByVal mc As Integer = 0, _
                                          Optional ByVal func As Byte = 0, Optional ByVal funcInst As Byte = 0, Optional ByVal vs As Byte = 0, _
                                          Optional ByVal vsi As Byte = 0, Optional ByVal ig As Byte = 0, Optional ByVal ecuInst As Byte = 0, _
                                          Optional ByVal addressArb As Byte = 0) As Boolean


        ' A zero argument means don't care, so no field can be required to equal 0. Example:
        ' passing only mc = &H123 compares just the manufacturer code.
        If sn <> 0 Then
            If jGetSerialNo(myName) <> sn Then
                Return False
            End If
        End If
        If mc <> 0 Then
            If jGetManfCode(myName) <> mc Then
                Return False
            End If
        End If
        If func <> 0 Then
            If jGetFuncCode(myName) <> func Then
                Return False
            End If
        End If
        If funcInst <> 0 Then
            If jGetFuncInst(myName) <> funcInst Then
                Return False
            End If
        End If
        If vs <> 0 Then
            If jGetVehSyst(myName) <> vs Then
                Return False
            End If
        End If
        If vsi <> 0 Then
            If jGetVehSystInst(myName) <> vsi Then
                Return False
            End If
        End If
        If ig <> 0 Then
            If jGetIndGrp(myName) <> ig Then
                Return False
            End If
        End If
        If ecuInst <> 0 Then
            If jGetECUInst(myName) <> ecuInst Then
                Return False
            End If
        End If
        If addressArb <> 0 Then
            If jGetArbCapBit(myName) <> addressArb Then
                Return False
            End If
        End If
        Return True
    End Function
    Public Sub NewDatabaseLoadedEvent()
        'Database has been changed to update all of the ECU's with new database information due to the log file having a new version
        If IsNothing(ecuList) = False Then
            For Each lECU As ECUPartner In ecuList
                lECU.MyHandle = CANDef.GetECUHandleFromDatabase(lECU)
                lECU.MyDescription = CANDef.GetECUDescriptionFromDatabase(lECU)
            Next
        End If


    End Sub

    Public Sub ResetNetwork()
        DisposeAllECUsInTable()
        'stop the address claim thread if running
        l_StopACThread = True

        ' Join waits until the thread reaches its ID request loop and sees the flag, or finishes.
        ' Abort then meets a thread that has already ended.
        If IsNothing(ACThread) = False Then
            ACThread.Join()
        End If
        If IsNothing(ACThread) = False Then
            ACThread.Abort()
        End If
        nameToECUPartnerTable.Clear()
        addressToECUPartnerTable.Clear()
        ecuList.Clear()
        ACThread = Nothing
        l_StopACThread = False
        ' addressClaimed is not cleared, so the new thread keeps the current address and sends its
        ' claim again.
        StartAddressClaim()
    End Sub

    Private Sub DisposeAllECUsInTable()
        Dim ent As IDictionaryEnumerator = addressToECUPartnerTable.GetEnumerator
        Dim data As DictionaryEntry
        While ent.MoveNext()
            data = CType(ent.Current, DictionaryEntry)
            Try
                ' Value is typed Object, so these calls are late-bound. A failure is reported for
                ' that ECU and the loop moves on. Only the partners' protocol objects are closed
                ' here.
                data.Value.ma.Dispose()
                data.Value.fp.CloseObj()
                data.Value.dtc.CloseObj()
                data.Value.pgnReq.CloseObj()
            Catch eh As Exception
                MsgBox("Error disposing of ECU at address: " + Hex(data.Value.address))
            End Try
        End While
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                DisposeAllECUsInTable()
                RemoveHandler CANDef.NewDBLoaded, AddressOf NewDatabaseLoadedEvent

                tp.Dispose()
                nmea2000.CloseObj()
            End If
            ' The threads are stopped on both paths, with or without disposing.
            l_StopACThread = True
            If IsNothing(ACThread) = False Then
                ACThread.Join()
            End If
            If IsNothing(ACThread) = False Then
                ACThread.Abort()
            End If

            lStopSimulationThread = True

            If IsNothing(ECUSimulationThread) = False Then
                ' Waits up to one update round of the simulation thread.
                ECUSimulationThread.Join()
            End If
            If IsNothing(ECUSimulationThread) = False Then
                ECUSimulationThread.Abort()
            End If
            nameToECUPartnerTable.Clear()
            addressToECUPartnerTable.Clear()
        End If
        ' Later calls do nothing.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
