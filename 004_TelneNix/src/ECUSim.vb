Imports LongCanMsgLib

''' <summary>
''' Simulated node that claims a bus address. It only makes progress through UpdateLoop and
''' ProcessRxMsg; nothing here runs on its own timer.
''' </summary>
Public Class ECUSim
    Protected myName As ULong
    Protected myAddress As Byte         ' Node ID  
    Dim myPreferredAddress As Byte      ' Preferred Node ID
    Dim myAddressArbLow As Byte         ' Low limit of address arbitration  
    Dim myAddressArbHi As Byte          ' hi limit of address arbitration
    Protected myParentNet As Network  ' pointer to network object

    Dim addrClaimState As AddressClaimStateEnum
    Dim addrClaimRunAgainTicks As Integer
    Dim addrClaimDelayMs As Integer     ' number of milliseconds to do address claim after computer boots up

    Public mActive As Boolean

    Public ReadOnly Property name As ULong
        Get
            Return myName
        End Get
    End Property
    Public ReadOnly Property address As Byte
        Get
            Return myAddress
        End Get
    End Property
    ''' <summary>
    ''' True only in COMPLETE. It turns False again while a recheck or re-claim is in progress.
    ''' </summary>
    Public ReadOnly Property addressClaimed As Boolean
        Get
            If addrClaimState = AddressClaimStateEnum.ADDR_CLAIM_COMPLETE Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    ''' <summary>
    ''' name is the NAME sent in the address claim. The address stays 254 until the claim state
    ''' machine assigns one. The first request goes out addrClaimDelayMs (default 5000) after the
    ''' first UpdateLoop call.
    ''' </summary>
    Sub New(ByVal name As ULong, _
            ByVal prefAddr As Byte, _
            Optional ByRef parent As Network = Nothing, _
            Optional ByVal addrArbLow As Byte = 128, _
            Optional ByVal addrArbHi As Byte = 143, _
            Optional ByVal addrClaimDelayMs As Integer = 5000)
        myName = name
        ' 254 is the placeholder until a claim runs. GetAvailableSourceAddress also returns 254
        ' when it finds no address.
        myAddress = Network.InvalidAddress
        myPreferredAddress = prefAddr
        myAddressArbLow = addrArbLow
        myAddressArbHi = addrArbHi
        myParentNet = parent
        addrClaimState = AddressClaimStateEnum.ADDR_CLAIM_NOT_STARTED
        ' Tick values are masked to non-negative so they compare directly with the deadlines
        ' below, which are masked the same way.
        addrClaimRunAgainTicks = Environment.TickCount And Integer.MaxValue
        Me.addrClaimDelayMs = addrClaimDelayMs

    End Sub

    Public Overridable Sub ProcessRxMsg(ByRef lMsg As LongCANMsg)
        Dim PGN As Integer
        PGN = lMsg.GetPGN
        ' 60928 (0xEE00) is the address-claim PGN. Any claim seen after ours was sent forces a
        ' recheck of our address on the next UpdateLoop.
        If PGN = CANDef.ADDRESS_CLAIM_ID Then
            If (addrClaimState = AddressClaimStateEnum.ADDR_CLAIM_SENT) Or _
               (addrClaimState = AddressClaimStateEnum.ADDR_CLAIM_COMPLETE) Then
                addrClaimState = AddressClaimStateEnum.ADDR_CLAIM_CHECK
            End If
        ElseIf PGN = CANDef.PGN_REQUEST_ID Then
            Dim pgnRequested As Integer
            ' The requested PGN is 3 bytes, low byte first; e.g. 00 EE 00 gives 0xEE00 = 60928.
            pgnRequested = lMsg.m_bData(0) + (CInt(lMsg.m_bData(1)) << 8) + (CInt(lMsg.m_bData(2)) << 16)
            If pgnRequested = CANDef.ADDRESS_CLAIM_ID Then
                ' A request that arrives before startup skips the start delay and our own request,
                ' and goes straight to address selection.
                If (addrClaimState = AddressClaimStateEnum.ADDR_CLAIM_NOT_STARTED) Or _
                   (addrClaimState = AddressClaimStateEnum.ADDR_CLAIM_WAITING_TO_START) Then
                    ' DO NOT PROCESS THE REQUEST BECAUSE WE ARE NOT READY
                    Console.WriteLine("Skip Req for Add Claim for ECU: " & Hex(myAddress))

                    ' THIS SEEMS KINDA RUDE THOUGH. THE OTHER NODE IS KNOCKING ON OUR DOOR.


                    myAddress = myPreferredAddress
                    addrClaimState = AddressClaimStateEnum.ADDR_CLAIM_SELECTING_ADDRESS
                ElseIf (addrClaimState = AddressClaimStateEnum.ADDR_CLAIM_SENT) Or _
                       (addrClaimState = AddressClaimStateEnum.ADDR_CLAIM_COMPLETE) Then
                    ' This is answered from UpdateLoop: the claim is re-sent about 100 ms after
                    ' the current deadline passes.
                    addrClaimState = AddressClaimStateEnum.ADDR_CLAIM_REQUESTED
                    Console.WriteLine("Perform Req for Add Claim for ECU: " & Hex(myAddress))
                End If
            End If
        End If

    End Sub

    Public Overridable Sub UpdateLoop()
        AddressClaim()
    End Sub

    ' THIS CODE PATTERN IS CALLED WHEN THE ECU IS FIRST CREATED BUT ALSO WHEN
    ' THE ECU NEEDS TO DO A MANUAL ADDRESS RE-CLAIMING
    Private Sub AddressClaim()
        Dim origState As AddressClaimStateEnum
        Dim newAddress As Byte

        ' The loop repeats until a pass leaves the state unchanged. Transitions that need no
        ' waiting all run in one call, and a state still waiting on its deadline ends the call.
        Do
            origState = addrClaimState  ' original state

            Select Case addrClaimState
                Case AddressClaimStateEnum.ADDR_CLAIM_NOT_STARTED
                    myAddress = myPreferredAddress
                    addrClaimState = AddressClaimStateEnum.ADDR_CLAIM_WAITING_TO_START
                    addrClaimRunAgainTicks = (Environment.TickCount + addrClaimDelayMs) And Integer.MaxValue
                Case AddressClaimStateEnum.ADDR_CLAIM_WAITING_TO_START
                    If (Environment.TickCount And Integer.MaxValue) > addrClaimRunAgainTicks Then
                        '----------------------v
                        ' Send Request For Address Claim Msg
                        Dim msg As New LongCANMsg(3)                ' Create Msg to hold the Data bytes
                        ' Request PGN to the global destination 0xFF, sent from source 0xFE. Bytes
                        ' 0..2 ask for PGN 0xEE00 (238 = 0xEE).
                        msg.m_dwID = &H18EAFFFE                     ' this is the extended CANid to get back Address Claim
                        msg.m_bData(0) = 0                          ' PGN - B0=0,B1=ee,B2=0
                        msg.m_bData(1) = 238                        'ee
                        msg.m_bData(2) = 0
                        ' The state is set before sending so a failed send can revert it. The
                        ' reverted state equals the state at the start of the pass, so the loop
                        ' ends and the request is retried on the next UpdateLoop. SendMsg also
                        ' fails while mActive is False.
                        addrClaimState = AddressClaimStateEnum.ADDR_CLAIM_REQ_SENT
                        If SendMsg(msg, Nothing, myParentNet) Then
                            ' 750 ms here plus 250 ms in REQ_SENT gives other nodes about one
                            ' second to answer before an address is picked.
                            addrClaimRunAgainTicks = (Environment.TickCount + 750) And Integer.MaxValue
                        Else
                            addrClaimState = AddressClaimStateEnum.ADDR_CLAIM_WAITING_TO_START
                        End If
                        '----------------------^
                    End If
                Case AddressClaimStateEnum.ADDR_CLAIM_REQ_SENT
                    If (Environment.TickCount And Integer.MaxValue) > addrClaimRunAgainTicks Then
                        ' Delay to allow time for other nodes to Send their Address Claim
                        addrClaimRunAgainTicks = (Environment.TickCount + 250) And Integer.MaxValue
                        addrClaimState = AddressClaimStateEnum.ADDR_CLAIM_SELECTING_ADDRESS
                    End If

                Case AddressClaimStateEnum.ADDR_CLAIM_SELECTING_ADDRESS
                    If (Environment.TickCount And Integer.MaxValue) > addrClaimRunAgainTicks Then
                        ' Relies on myAddress already holding the preferred address, set in
                        ' NOT_STARTED or by a request that came before it. The deadline has
                        ' already passed, so WAITING_TO_SEND sends the claim in this same call.
                        myAddress = GetAvailableSourceAddress(False)
                        addrClaimState = AddressClaimStateEnum.ADDR_CLAIM_WAITING_TO_SEND
                    End If

                Case AddressClaimStateEnum.ADDR_CLAIM_REQUESTED
                    If (Environment.TickCount And Integer.MaxValue) > addrClaimRunAgainTicks Then
                        addrClaimRunAgainTicks = (Environment.TickCount + 100) And Integer.MaxValue
                        addrClaimState = AddressClaimStateEnum.ADDR_CLAIM_WAITING_TO_SEND
                    End If

                Case AddressClaimStateEnum.ADDR_CLAIM_WAITING_TO_SEND
                    If (Environment.TickCount And Integer.MaxValue) > addrClaimRunAgainTicks Then
                        ' A failed send stays in WAITING_TO_SEND and is retried on later calls.
                        If SendAddressClaim() Then
                            addrClaimState = AddressClaimStateEnum.ADDR_CLAIM_SENT
                        End If
                    End If

                Case AddressClaimStateEnum.ADDR_CLAIM_SENT
                    ' No new deadline is set after the claim goes out, so this compares against
                    ' the same past deadline and normally completes in the same call as the send.
                    If (Environment.TickCount And Integer.MaxValue) > addrClaimRunAgainTicks Then
                        ' some amount of time has gone by with A.C. being sent
                        addrClaimState = AddressClaimStateEnum.ADDR_CLAIM_COMPLETE
                    End If

                Case AddressClaimStateEnum.ADDR_CLAIM_CHECK
                    ' Keeps the current address if it is free or held under our own NAME.
                    ' Otherwise it moves to the first free address in the arbitration range and
                    ' re-claims after 250 ms, plus another 100 ms in REQUESTED.
                    newAddress = GetAvailableSourceAddress(False)
                    If myAddress = newAddress Then
                        addrClaimState = AddressClaimStateEnum.ADDR_CLAIM_COMPLETE
                    Else
                        myAddress = newAddress
                        addrClaimState = AddressClaimStateEnum.ADDR_CLAIM_REQUESTED
                        addrClaimRunAgainTicks = (Environment.TickCount + 250) And Integer.MaxValue
                    End If

            End Select
        Loop While origState <> addrClaimState
    End Sub

    ''' <summary>
    ''' NAME goes into 8 bytes, low byte first: byte 0 holds bits 0..7 and byte 7 holds bits 56..63.
    ''' </summary>
    Public Function SendAddressClaim() As Boolean
        Dim msg As New LongCANMsg(8)                             ' Create Msg to hold the Data bytes

        msg.m_bData(0) = CByte(myName And &HFFUL)
        msg.m_bData(1) = CByte((myName >> 8) And &HFFUL)
        msg.m_bData(2) = CByte((myName >> 16) And &HFFUL)
        msg.m_bData(3) = CByte((myName >> 24) And &HFFUL)
        msg.m_bData(4) = CByte((myName >> 32) And &HFFUL)
        msg.m_bData(5) = CByte((myName >> 40) And &HFFUL)
        msg.m_bData(6) = CByte((myName >> 48) And &HFFUL)
        msg.m_bData(7) = CByte((myName >> 56) And &HFFUL)

        ' Address-claim PGN to the global destination 0xFF, with our address in the low byte; e.g.
        ' address 0x80 gives 0x18EEFF80.
        msg.m_dwID = &H18EEFF00 Or myAddress

        Return SendMsg(msg, Nothing, myParentNet)

    End Function

    ''' <summary>
    ''' Returns myAddress if it is free or held under our NAME; otherwise the first free address in
    ''' [low, hi] (defaults 128..143, 16 addresses); otherwise 254. The forced path also takes an
    ''' address whose holder has a numerically higher NAME. myParentNet must be set, because its
    ''' table is read without a check.
    ''' </summary>
    Private Function GetAvailableSourceAddress(ByVal forceAddressStealing As Boolean) As Byte
        ' Go to the preferred address if it is not taken
        Dim availAddr As Byte
        Dim i As Byte
        availAddr = Network.InvalidAddress
        If forceAddressStealing = False Then
            If myParentNet.addressToECUPartnerTable.ContainsKey(myAddress) = False Then
                availAddr = myAddress
            Else
                ' try to take the preferred address if I is higher priority
                ' Note Lower value of Name = Higher priority
                Dim tECU As ECUPartner
                tECU = myParentNet.addressToECUPartnerTable(myAddress)
                If tECU.name = Me.myName Then
                    availAddr = myAddress
                Else
                    ' The scan is ascending, so the lowest free address in the range wins.
                    For i = myAddressArbLow To myAddressArbHi
                        If myParentNet.addressToECUPartnerTable.ContainsKey(i) = False Then
                            availAddr = i
                            Exit For
                        End If
                    Next
                End If
            End If
        Else
            ' Path used to forcibly take another node's address
            ' This is used for node's demanding a particular CAN address

            If myParentNet.addressToECUPartnerTable.ContainsKey(myAddress) = False Then
                availAddr = myAddress
            Else
                ' try to take the preferred address if I is higher priority
                ' Note Lower value of Name = Higher priority
                Dim tECU As ECUPartner
                tECU = CType(myParentNet.addressToECUPartnerTable(myAddress), ECUPartner)
                ' Case 1: Node is owned by the same ECU, therefore,
                '         still use preferred address
                If tECU.name = Me.myName Then
                    availAddr = myAddress
                    ' Case 2: Node is owned by a different ECU whose name is higher,
                    '         therefore, this node takes the preferred address from it
                ElseIf Me.myName < tECU.name Then
                    availAddr = myAddress
                    ' Case 3: The preferred address is taken by another ECU whose
                    '         name is lower, therefore, in this case,
                    '         we look for a different address to take
                Else
                    For i = myAddressArbLow To myAddressArbHi
                        ' First try to see if another proper address is available
                        If myParentNet.addressToECUPartnerTable.ContainsKey(i) = False Then
                            availAddr = i
                            Exit For
                        Else
                            ' No other address was available
                            ' Now see if we can take it from another ECU based on the name
                            If Me.myName < myParentNet.addressToECUPartnerTable(i).name Then
                                availAddr = i
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If
            ' End Case 3
        End If
        Return availAddr
    End Function

    Protected Function SendMsg(ByRef lMsg As LongCANMsg, _
                      Optional ByRef tECU As ECUPartner = Nothing, _
                      Optional ByRef networkID As Network = Nothing, _
                      Optional ByRef status As MessageStatus = Nothing _
                     ) As Boolean
        ' An inactive node sends nothing and reports failure, which keeps the claim state machine
        ' waiting and retrying.
        If mActive Then
            ' Source address 0 counts as unset and is filled with our address.
            If lMsg.GetSourceAddress() = 0 Then lMsg.SetSourceAddress(myAddress)
            Return NetworkMgt.TxMsgHandler(lMsg, tECU, networkID, status)
        End If
        Return False
    End Function

    Enum AddressClaimStateEnum
        ADDR_CLAIM_NOT_STARTED = 0
        ADDR_CLAIM_WAITING_TO_START
        ADDR_CLAIM_REQ_SENT
        ADDR_CLAIM_SELECTING_ADDRESS
        ADDR_CLAIM_REQUESTED
        ADDR_CLAIM_WAITING_TO_SEND
        ADDR_CLAIM_SENT
        ADDR_CLAIM_SAVING_ADDRESS
        ADDR_CLAIM_COMPLETE
        ADDR_CLAIM_CHECK
    End Enum

    Public Enum CanConnectionStateEnum
        HW_NOT_AVAILABLE = 0
        HW_AVAILABLE
        HW_CH_CONNECTED
    End Enum

    Enum UpdaterStateEnum
        US_INITIALIZED   ' no hardware set
        US_SEARCHING_FOR_HARDWARE  ' looking for one or more canbus/i2c connections
        US_HDW_FOUND   ' one or more canbus/i2c connections have been found
        US_IMPORTING_HEX_FILE
        US_CONNECTED_TO_HDW      ' connected to the hardware
        US_CONNECTION_FAILURE   ' should we try to reconnect? flakey hardware?
        US_TARGET_ECU_FOUND      ' connected to the selected ECU
        US_TARGET_ECU_PROGRAMMING   ' performing automatic updating... dont let user mess with things
        US_TARGET_ECU_UPDATE_COMPLETE ' finished programming
        US_DISCONNECTING_HDW          ' disconnecting... (detecting when the link fails)
        US_SHUTDOWN                   ' Obj is about to self-destruct
    End Enum

End Class
