' Tracks one CAN/J1939 node seen on a Network: it takes in each received message, keeps per-PGN
' counts and timing statistics, and derives the node's software ID, ECU ID, description and
' status. Four System.Timers.Timer instances drive the state. The communication watchdog is
' restarted by every AddCanMsg call and marks the node inactive or non-responsive when it expires.
' An address-claim window holds off ID requests. Two retry timers resend software-ID and ECU-ID
' requests until a reply arrives. Reprogramming, script runs and PCB production-info reads through
' MemAccess change the status and raise the shared UpdateECUStatus event that observers use to
' refresh.
Imports System.IO
Imports System.Text
Imports System.Runtime.Serialization.Formatters.Binary
Imports LongCanMsgLib


''' <summary>
''' One instance per remote node address; the helper objects created in the constructor each receive
''' this instance as their owner.
''' </summary>
Public Class ECUPartner
    Implements IDisposable
#Region "Variable Declarations"
    ''' <summary>
    ''' Pointer extension of the memory space that holds the PCB production objects read by
    ''' SendNextRequest.
    ''' </summary>
    Private Const PRODUCTION_INFO_SPACE As Int32 = 208
    ''' <summary>
    ''' Object IDs used as the MemAccess pointer; MemAccessOPComplete tells the two replies apart by
    ''' these values.
    ''' </summary>
    Private Const PCB_ASSEMBLY_NUM_OBJ_ID As Integer = 2
    Private Const PCB_ASSEMBLY_REV_OBJ_ID As Integer = 3
    Public ma As MemAccess
    Public WithEvents pgnReq As PGNRequests
    Public dtc As DTCClass
    Public fp As FastPacketProtocol
    Public ECUProgramming As ECUProgrammingClass

    <CLSCompliant(False)>
    Public name As UInt64
    Public address As Byte
    ''' <summary>
    ''' Starts at 255 so the first address claim seen for any other address opens the 3.5 s claim
    ''' window in AddCanMsg.
    ''' </summary>
    Public previousAddress As Byte = 255
    Private MySoftwareID As String
    Public softwareIDRequested As Boolean
    Private MyECUID As String
    Public ecuIDRequested As Boolean

    ''' <summary>
    ''' Keeps, per PGN, how many messages arrived and the most recent one; one entry per distinct
    ''' PGN in pgnActivity.
    ''' </summary>
    Public Class PGNCounterStruct
        Public msg As LongCANMsg
        Public count As Int32
    End Class

    Public messageTimingStats As MsgTimingStatsClass
    Private handle As String
    Private description As String
    Public timeStamp As Integer
    Public addressClaimed As Boolean
    Private addressClaimReset As Boolean
    Private addressConflict As Boolean
    Private myParent As Network
    Public canMsgs As New List(Of LongCANMsg)
    ''' <summary>
    ''' Counts only messages whose DLC is 8 or less, so longer reassembled messages are left out.
    ''' </summary>
    Private rawMsgCount As Integer
    Public pgnActivity As New List(Of PGNCounterStruct)
    Public Enum ECUStatus
        NOT_PRESENT
        ONLINE
        INACTIVE
        NON_RESPONSIVE
        PROGRAMMING
        ADDRESS_CONFLICT
        RUNNING_SCRIPT
    End Enum

    Private MyStatus As ECUStatus
    Private ecuSim As ECUSim
    ''' <summary>
    ''' Shared by all instances and filled by the first constructor call; maps each ECUStatus to its
    ''' display text.
    ''' </summary>
    Private Shared ECUStatusDescriptionTable As Hashtable = Nothing
    ''' <summary>
    ''' Watchdog restarted by every received message: 10 s normally, 30 s while programming, 4 s
    ''' after ResetAddrClaim.
    ''' </summary>
    Private commTmr As New Timers.Timer
    ''' <summary>
    ''' True for 3.5 s after the claimed address changes; IsECUReadyForIDRequests returns False
    ''' during that window.
    ''' </summary>
    Private addrClaimActive As Boolean = False
    Private addrClaimTmr As New Timers.Timer
    Private softwareReqIDTmr As New Timers.Timer
    Private ecuReqIDTmr As New Timers.Timer
    Private MyPID As Integer
    Private runningAutomationScript As Boolean
    Private beingProgrammed As Boolean
    Public Class TimeDoubleObject
        Public time As Double
        Public value As Double
        Public Sub New(time As Double, value As Double)
            Me.time = time
            Me.value = value
        End Sub
    End Class

    Public Class MsgTimingStatsClass
        Public avgDeltaTime As New TimeDoubleObject(0, 0)
        Public maxDeltaTime As New TimeDoubleObject(0, 0)
        ''' <summary>
        ''' The minimum starts at 10000000 so the first real delta always replaces it.
        ''' </summary>
        Public minDeltaTime As New TimeDoubleObject(0, 10000000)
    End Class

    Public Shared Event UpdateECUStatus()
    Public Shared Event ProgrammingStatus(ByVal state As String, ByVal completeLines As Integer, ByVal totalLines As Integer, ByVal stateEnum As ECUProgrammingClass.BLState)
    Public Shared Event ProgrammingFailure(ByVal stateEnum As ECUProgrammingClass.BLState)
    Private mPCBAssemblyNum As String
    Private mPCBAssemblyRev As String
    ''' <summary>
    ''' FIFO of object IDs still to be read; SendNextRequest takes from index 0.
    ''' </summary>
    Private mRequestList As List(Of Int32)
    ''' <summary>
    ''' Session ID of the MemAccess read in flight, used to ignore completions that belong to other
    ''' sessions.
    ''' </summary>
    Private mMaID As Integer
    ''' <summary>
    ''' Status saved by ScriptState(True) so ScriptState(False) can restore it.
    ''' </summary>
    Private statusPriorToAutomation As ECUStatus


#End Region

#Region "Get/Set Details"
    <CLSCompliant(False)>
    Public ReadOnly Property Parent As Network
        Get
            Return myParent
        End Get
    End Property

    Public ReadOnly Property MyRawMsgCount As Integer
        Get
            Return rawMsgCount
        End Get
    End Property

    Property Programming As Boolean
        Get
            Return beingProgrammed
        End Get
        Set(value As Boolean)
            beingProgrammed = value
        End Set
    End Property
    Property MyHandle() As String
        Get
            Return handle
        End Get
        Set(ByVal Value As String)
            handle = Value
        End Set
    End Property

    Public Property MyDescription() As String
        Get
            Return description
        End Get
        Set(ByVal Value As String)
            description = Value
        End Set
    End Property

    Public ReadOnly Property SoftwareID As String
        Get
            Return MySoftwareID
        End Get
    End Property

    Public ReadOnly Property ECUID As String
        Get
            Return MyECUID
        End Get
    End Property

    Public Property IsAddressConflicting() As Boolean
        Get
            Return addressConflict
        End Get
        Set(Value As Boolean)
            addressConflict = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns ADDRESS_CONFLICT whenever the conflict flag is set, even while programming, whereas
    ''' GetECUStatus gives programming priority.
    ''' </summary>
    Public ReadOnly Property status() As ECUStatus
        Get
            If addressConflict Then
                Return ECUStatus.ADDRESS_CONFLICT
            Else
                Return MyStatus

            End If

        End Get

    End Property

    ''' <summary>
    ''' The assigned value is ignored; any assignment while the address is claimed arms a short
    ''' watchdog. If no address claim arrives within 4 s (30 s while programming), ECUCommTimeout
    ''' marks the node NON_RESPONSIVE; a claim arriving first clears addressClaimReset in AddCanMsg.
    ''' </summary>
    Public WriteOnly Property ResetAddrClaim() As Boolean
        Set(Value As Boolean)
            If addressClaimed Then
                addressClaimReset = True
                If MyStatus = ECUStatus.PROGRAMMING Then
                    commTmr.Interval = 30000
                Else
                    commTmr.Interval = 4000
                End If

                commTmr.Enabled = True
            End If

        End Set
    End Property

    Public Property PID() As Integer
        Get
            Return MyPID
        End Get
        Set(Value As Integer)
            MyPID = Value
        End Set
    End Property

    Public ReadOnly Property GetPCBAssemblyNum() As String
        Get
            Return mPCBAssemblyNum
        End Get
    End Property

    Public ReadOnly Property GetPCBAssemblyRev() As String
        Get
            Return mPCBAssemblyRev
        End Get
    End Property

    ''' <summary>
    ''' Write-once: once a simulator is attached, later assignments are ignored.
    ''' </summary>
    Public Property ECUSimReference As ECUSim
        Set(value As ECUSim)

            If (IsNothing(ecuSim)) Then
                ecuSim = value
            End If

        End Set

        Get
            Return ecuSim
        End Get
    End Property

#End Region

#Region "Initialization"
    <CLSCompliant(False)>
    Public Sub New(ByVal lAddress As Byte, Optional ByRef parent As Network = Nothing)
        ' Builds the shared description table only once; later instances reuse it.
        If (IsNothing(ECUStatusDescriptionTable)) Then
            ECUStatusDescriptionTable = New Hashtable
            ECUStatusDescriptionTable.Add(ECUStatus.NOT_PRESENT, "Not Present")
            ECUStatusDescriptionTable.Add(ECUStatus.ONLINE, "Online")
            ECUStatusDescriptionTable.Add(ECUStatus.INACTIVE, "Inactive")
            ECUStatusDescriptionTable.Add(ECUStatus.NON_RESPONSIVE, "Offline")
            ECUStatusDescriptionTable.Add(ECUStatus.PROGRAMMING, "Programming..")
            ECUStatusDescriptionTable.Add(ECUStatus.ADDRESS_CONFLICT, "Address Conflict")
            ECUStatusDescriptionTable.Add(ECUStatus.RUNNING_SCRIPT, "Running Script")

        End If

        ma = New MemAccess(Me)
        pgnReq = New PGNRequests(Me)
        dtc = New DTCClass(Me)
        fp = New FastPacketProtocol(Me)
        ECUProgramming = New ECUProgrammingClass(Me)
        MyDescription = Nothing
        MySoftwareID = Nothing
        MyECUID = Nothing
        address = lAddress
        addressClaimed = False
        name = 0
        myParent = parent
        addressConflict = False
        rawMsgCount = 0
        beingProgrammed = False
        runningAutomationScript = False
        MyStatus = ECUStatus.ONLINE
        ' Started immediately, so a node that sends nothing for 10 s becomes INACTIVE.
        commTmr.Interval = 10000
        commTmr.Enabled = True

        mPCBAssemblyNum = Nothing
        mPCBAssemblyRev = Nothing
        messageTimingStats = New MsgTimingStatsClass

        ' Elapsed handlers run on a thread-pool thread, so they change the same fields as
        ' AddCanMsg from another thread.
        AddHandler commTmr.Elapsed, AddressOf ECUCommTimeout
        AddHandler addrClaimTmr.Elapsed, AddressOf AddressClaimTimeout
        AddHandler softwareReqIDTmr.Elapsed, AddressOf SoftwareIDTimeout
        AddHandler ecuReqIDTmr.Elapsed, AddressOf ECUIDTimeout

    End Sub
#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Starts only from ONLINE or INACTIVE when no programming is already running.
    ''' UpdateECUStatus is raised whether or not the start succeeds. The status and the
    ''' Programming flag are rolled back on failure.
    ''' </summary>
    Public Function ReprogramECU(ByRef data As HexFileInfoClass) As Boolean
        Dim startCmdSuccess As Boolean = False

        Dim prevStatus As ECUStatus = MyStatus

        If (MyStatus = ECUStatus.ONLINE Or MyStatus = ECUStatus.INACTIVE) And Not Programming Then

            MyStatus = ECUStatus.PROGRAMMING
            Programming = True
            ecuIDRequested = False
            softwareIDRequested = False

            startCmdSuccess = ECUProgramming.StartJ1939Update(data)

            If (Not startCmdSuccess) Then
                MyStatus = prevStatus
                Programming = False
            End If

            RaiseEvent UpdateECUStatus()

        End If

        Return startCmdSuccess

    End Function

    ''' <summary>
    ''' Programming has first priority and its text comes from ECUProgramming. An address conflict
    ''' is next. Otherwise the table text is returned, or an empty string for a status missing from
    ''' the table.
    ''' </summary>
    Public Function GetECUStatus() As String
        If MyStatus = ECUStatus.PROGRAMMING Then
            Return ECUProgramming.GetProgrammingStatus()
        ElseIf addressConflict Then
            Return CStr(ECUStatusDescriptionTable(ECUStatus.ADDRESS_CONFLICT))
        Else
            If ECUStatusDescriptionTable.ContainsKey(MyStatus) Then
                Return CStr(ECUStatusDescriptionTable(MyStatus))
            Else
                Return ""
            End If

        End If


    End Function

    ''' <summary>
    ''' Returns the node to ONLINE and then publishes the final programming state itself, appending
    ''' the address in hex, e.g. address 38 gives " (26)".
    ''' </summary>
    Public Sub ECUProgrammingComplete()
        Programming = False

        If MyStatus = ECUStatus.PROGRAMMING Then

            MyStatus = ECUStatus.ONLINE
            RaiseEvent UpdateECUStatus()

            Dim bLState As ECUProgrammingClass.BLState
            Dim completeLines As Integer
            Dim totalLines As Integer
            Dim data As String

            'update final status because it's not received
            data = ""
            ECUProgramming.GetProgrammingStatus(data, completeLines, totalLines, bLState)

            data = data + " (" + Hex(address) + ")"

            RaiseEvent ProgrammingStatus(data, completeLines, totalLines, bLState)
        End If

    End Sub


    ''' <summary>
    ''' Only clears the Programming flag and raises ProgrammingFailure with the bootloader state;
    ''' the status text that is fetched is not used.
    ''' </summary>
    Public Sub ECUProgrammingError()
        Programming = False
        Dim data As String
        data = ""
        Dim completeLines As Integer
        Dim totalLines As Integer
        Dim bLState As ECUProgrammingClass.BLState
        ECUProgramming.GetProgrammingStatus(data, completeLines, totalLines, bLState)
        RaiseEvent ProgrammingFailure(bLState)

    End Sub

    ''' <summary>
    ''' Called during an update to refresh observers; here the hex address is appended without a
    ''' leading space, e.g. "(26)".
    ''' </summary>
    Public Sub UpdateECUProgrammingStatus()

        If MyStatus = ECUStatus.PROGRAMMING Then
            RaiseEvent UpdateECUStatus()

            Dim bLState As ECUProgrammingClass.BLState
            Dim completeLines As Integer
            Dim totalLines As Integer
            Dim data As String

            data = ""
            ECUProgramming.GetProgrammingStatus(data, completeLines, totalLines, bLState)
            data = data & "(" + Hex(address) + ")"

            RaiseEvent ProgrammingStatus(data, completeLines, totalLines, bLState)
        End If


    End Sub

    ''' <summary>
    ''' Runs when the watchdog expires. A node that was claimed and then reset by ResetAddrClaim
    ''' becomes NON_RESPONSIVE. Any other node becomes INACTIVE unless it is already NON_RESPONSIVE.
    ''' A later message sets it back to ONLINE in AddCanMsg.
    ''' </summary>
    Public Sub ECUCommTimeout()
        commTmr.Enabled = False

        Dim strMsg As String = "Online"
        ' Any programming session is treated as over once the node goes quiet.
        Programming = False

        If (addressClaimReset And addressClaimed) Then
            MyStatus = ECUStatus.NON_RESPONSIVE
            strMsg = "Non-responsive"
        Else
            If Not (MyStatus = ECUStatus.NON_RESPONSIVE) Then
                MyStatus = ECUStatus.INACTIVE
                strMsg = "Inactive"
            End If

        End If

        Console.WriteLine("ECU Status: " & strMsg & ", Address: " & Hex(address))
        RaiseEvent UpdateECUStatus()

    End Sub

    ''' <summary>
    ''' Closes the 3.5 s window opened by an address change, allowing ID requests again.
    ''' </summary>
    Public Sub AddressClaimTimeout()
        addrClaimTmr.Enabled = False
        addrClaimActive = False
    End Sub
#End Region

#Region "Process Data"

    Public Function IsECUReadyForIDRequests() As Boolean
        ' Ready only when the address is claimed, no reset is pending, the claim window is closed
        ' and no programming is running.
        Return Not (addressClaimReset) And addressClaimed And Not addrClaimActive And Not beingProgrammed
    End Function

    ''' <summary>
    ''' Records one received message and updates timing stats, PGN counters and the identity fields.
    ''' It returns True only when the software ID, ECU ID or description changed, so the caller
    ''' knows a refresh is needed. It also brings a silent node back ONLINE and restarts the
    ''' watchdog.
    ''' </summary>
    Public Overridable Function AddCanMsg(ByVal msg As LongCANMsg) As Boolean
        AddCanMsg = False
        If (canMsgs.Count > 0) Then
            Dim delta As Double = msg.m_dblTime - canMsgs.Item(canMsgs.Count - 1).m_dblTime
            ' Incremental mean over the deltas seen so far; canMsgs.Count before the Add equals
            ' the number of deltas. Deltas 10 then 20 give avg 10, then 10 + (20 - 10)/2 = 15.
            Dim avg As Double = (delta - messageTimingStats.avgDeltaTime.value) / canMsgs.Count
            messageTimingStats.avgDeltaTime.value += avg

            If (delta > messageTimingStats.maxDeltaTime.value) Then
                messageTimingStats.maxDeltaTime.value = delta
                messageTimingStats.maxDeltaTime.time = msg.m_dblTime
            End If
            If (delta < messageTimingStats.minDeltaTime.value) Then
                messageTimingStats.minDeltaTime.value = delta
                messageTimingStats.minDeltaTime.time = msg.m_dblTime
            End If
        End If

        canMsgs.Add(msg)
        Dim bFound As Boolean = False
        'update PGN counters
        For Each PGNC As ECUPartner.PGNCounterStruct In pgnActivity
            If (CANDef.GetPGN(PGNC.msg) = CANDef.GetPGN(msg)) Then
                PGNC.count += 1
                PGNC.msg = msg
                bFound = True
                Exit For
            End If
        Next
        If (bFound = False) Then
            Dim pgnCount As New ECUPartner.PGNCounterStruct
            pgnCount.count = 1
            pgnCount.msg = msg
            pgnActivity.Add(pgnCount)
        End If

        If (msg.m_bDLC <= 8) Then
            rawMsgCount += 1
        End If

        Select Case msg.GetPGN
            Case CANDef.ADDRESS_CLAIM_ID
                If (addressClaimReset) Then
                    ' receiving address claimed messages but we previously reset - ECU works again - reset flag
                    addressClaimReset = False
                End If
                ' A changed address opens a 3.5 s window during which IsECUReadyForIDRequests
                ' returns False.
                If (address <> previousAddress) Then
                    previousAddress = address
                    addrClaimActive = True
                    addrClaimTmr.Interval = 3500
                    addrClaimTmr.Enabled = True
                End If

            ' A message of this PGN that names the software-ID or ECU-ID PGN stops that request's
            ' retry timer, so no further requests are resent.
            Case &HE800

                Dim reqPGN As Integer = PGNRequests.GetRequestedPGN(msg)
                If (reqPGN = CANDef.SFT_PGN_ID) Then
                    softwareReqIDTmr.Enabled = False
                ElseIf (reqPGN = CANDef.ECU_PGN_ID) Then
                    ecuReqIDTmr.Enabled = False
                End If
            ' Receiving the reply stops the retry loop driven by softwareReqIDTmr.
            Case CANDef.SFT_PGN_ID
                ' Software
                softwareReqIDTmr.Enabled = False

                Dim strTmp As String = Nothing
                ' Byte 0 is skipped; bytes 1 to DLC-1 become characters, one per byte.
                For iLn As Integer = 1 To msg.m_bDLC - 1
                    strTmp = strTmp & Chr(msg.m_bData(iLn))
                Next
                If (strTmp <> MySoftwareID) Then
                    MySoftwareID = strTmp
                    AddCanMsg = True
                End If

            Case CANDef.ECU_PGN_ID
                ' ECUID
                ecuReqIDTmr.Enabled = False

                Dim strTmp As String = Nothing
                Dim bFieldUpdated As Boolean = False
                ' Unlike the software ID, the ECU ID uses every byte from index 0.
                For iLn As Integer = 0 To msg.m_bDLC - 1
                    strTmp = strTmp & Chr(msg.m_bData(iLn))
                Next

                If (MyECUID <> strTmp) Then

                    MyECUID = strTmp

                    AddCanMsg = True
                End If

                'Attempt to query the database for for this ECU
                Dim strDescriptionFromDB As String = CANDef.GetECUDescriptionFromDatabase(Me)

                'nothing found, fall back to old method
                If (strDescriptionFromDB = vbNullString) Then

                    ' Fallback takes the fourth '*' field as the description, e.g. "A*B*C*D" gives
                    ' "D"; with fewer fields the description stays empty.
                    Dim idArray() As String = Me.MyECUID.ToString.Split("*"c)
                    If (idArray.Length > 3) Then
                        strDescriptionFromDB = idArray(3)
                    End If

                End If

                If (Me.description <> strDescriptionFromDB) Then
                    Me.description = strDescriptionFromDB
                    AddCanMsg = True
                End If

        End Select

        ' Any traffic brings an INACTIVE or NON_RESPONSIVE node back ONLINE; PROGRAMMING and
        ' RUNNING_SCRIPT are left unchanged so those flows keep control.
        If (MyStatus <> ECUStatus.ONLINE And MyStatus <> ECUStatus.PROGRAMMING And MyStatus <> ECUStatus.RUNNING_SCRIPT) Then
            Console.WriteLine("ECU Status: Msg Online, Address: " & Hex(address))
            MyStatus = ECUStatus.ONLINE
            RaiseEvent UpdateECUStatus()

        End If

        ' Programming gets the longer 30 s watchdog because the node can be busy between messages.
        If (MyStatus = ECUStatus.PROGRAMMING) Then
            commTmr.Interval = 30000
        Else
            commTmr.Interval = 10000
        End If

        ' Setting Interval on an enabled System.Timers.Timer restarts its count, and enabling it
        ' covers the case where it had already stopped; together these restart the watchdog from
        ' this message.
        commTmr.Enabled = True
    End Function

#End Region

#Region "Misc Functions"


    ''' <summary>
    ''' Sends nothing until the local network has claimed its own address, and nothing while this
    ''' node is programming. On a successful send, a 5 s timer calls back here, so the request
    ''' repeats until AddCanMsg disables the timer on a reply.
    ''' </summary>
    Public Sub SendSoftwareIDRequest()
        If Not (Parent.MyAddressClaimed) Then
            Exit Sub
        End If
        If Not (MyStatus = ECUStatus.PROGRAMMING) Then
            Dim msg As New LongCANMsg(8)
            ' The node address goes into bits 8–15 of the identifier, e.g. address &H26 gives
            ' &H18EA2600.
            msg.m_dwID = &H18EA0000 Or (CInt(address) << 8)
            msg.m_bDLC = 3
            ' The three data bytes carry the requested PGN, least significant byte first, as a
            ' J1939 request does.
            msg.m_bData(0) = &HDA
            msg.m_bData(1) = &HFE
            msg.m_bData(2) = &H0
            softwareIDRequested = NetworkMgt.TxMsgHandler(msg, Nothing, Parent, Nothing)
            If (softwareIDRequested = True) Then
                softwareReqIDTmr.Interval = 5000
                softwareReqIDTmr.Enabled = True
            End If
        End If
    End Sub

    Public Sub SoftwareIDTimeout()
        SendSoftwareIDRequest()
    End Sub

    ''' <summary>
    ''' Same retry scheme as the software-ID request, with a 5.5 s period; the reply handled in
    ''' AddCanMsg under the ECU-ID case stops it.
    ''' </summary>
    Public Sub SendECUIDRequest()
        If Not (Parent.MyAddressClaimed) Then
            Exit Sub
        End If
        If Not (MyStatus = ECUStatus.PROGRAMMING) Then
            Dim msg As New LongCANMsg(8)
            msg.m_dwID = &H18EA0000 Or (CInt(address) << 8)
            msg.m_bDLC = 3
            msg.m_bData(0) = &HC5
            msg.m_bData(1) = &HFD
            msg.m_bData(2) = &H0

            ecuIDRequested = NetworkMgt.TxMsgHandler(msg, Nothing, Parent, Nothing)
            If (ecuIDRequested = True) Then
                ecuReqIDTmr.Interval = 5500
                ecuReqIDTmr.Enabled = True
            End If

        End If
    End Sub

    Public Sub ECUIDTimeout()
        SendECUIDRequest()

    End Sub


    ''' <summary>
    ''' Returns the first ',' subfield of the first '*' field with one leading "P" removed, e.g.
    ''' "P123,x*456,y" gives "123". VB string comparison treats Nothing as an empty string, so null
    ''' and empty IDs both return Nothing.
    ''' </summary>
    Public Function GetECUPN() As String
        Dim ecuPN As String = Nothing

        If Me.ECUID <> Nothing Then
            If Me.ECUID <> vbNullString Then
                Dim idArray() As String = Me.ECUID.ToString.Split("*"c)
                If idArray.Length > 0 Then
                    Dim mstr() As String = idArray(0).Split(","c)
                    If mstr(0).StartsWith("P") Then
                        mstr(0) = mstr(0).Remove(0, 1)
                    End If

                    ecuPN = mstr(0)
                End If
            End If
        End If

        Return ecuPN

    End Function
    ''' <summary>
    ''' Uses the first ',' subfield of the second '*' field, e.g. "P123,x*456,y" gives "456".
    ''' </summary>
    Public Function GetECUSN() As String

        Dim ecuSN As String = Nothing

        If Me.ECUID <> Nothing Then
            If Me.ECUID <> vbNullString Then
                Dim idArray() As String = Me.ECUID.ToString.Split("*"c)
                If idArray.Length > 0 Then
                    Dim mstr() As String = idArray(0).Split(","c)
                    If idArray.Length > 1 Then
                        mstr = idArray(1).Split(","c)
                        ecuSN = mstr(0)
                    End If

                End If
            End If
        End If

        ' Without a usable ECU ID, the serial number is taken from the node's NAME and masked to
        ' its low 16 bits.
        If (ecuSN = Nothing) Then
            ecuSN = CStr(Network.jGetSerialNo(name) And 65535)
        End If
        Return ecuSN

    End Function

    ''' <summary>
    ''' Queues reads of the PCB assembly number and revision and starts the first one; each
    ''' completion starts the next, and the handler is detached once the queue is empty.
    ''' </summary>
    Public Overridable Sub SendPropRequests()

        If IsNothing(mRequestList) Then
            mRequestList = New List(Of Int32)
        End If
        mRequestList.Add(PCB_ASSEMBLY_NUM_OBJ_ID)
        mRequestList.Add(PCB_ASSEMBLY_REV_OBJ_ID)

        AddHandler ma.MemAccessOPComplete, AddressOf MemAccessOPComplete

        SendNextRequest()
    End Sub

    Private Sub MemAccessOPComplete(ByRef info As MemAccess.MARequestStruct, ByRef data() As Byte, ByVal ID As Integer, ByVal status As MemAccess.MAOpStatus)

        ' Completions from other MemAccess sessions are ignored; the next read starts whether or
        ' not this one succeeded.
        If (ID = mMaID) Then
            If (status = MemAccess.MAOpStatus.SESSION_SUCCESS) Then
                If (info.pointerExtension = PRODUCTION_INFO_SPACE And info.pointerType = MemAccess.MAPointerType.MA_SPATIAL_ACCESS) Then
                    Select Case info.pointer
                        Case PCB_ASSEMBLY_NUM_OBJ_ID
                            ' The reply is read as ASCII, and NUL padding at either end is
                            ' trimmed.
                            mPCBAssemblyNum = Encoding.ASCII.GetString(data).Trim(ChrW(0))
                        Case PCB_ASSEMBLY_REV_OBJ_ID
                            mPCBAssemblyRev = Encoding.ASCII.GetString(data).Trim(ChrW(0))

                    End Select

                End If
            End If

            SendNextRequest()
        End If


    End Sub

    ''' <summary>
    ''' Restoring happens only if the status is still RUNNING_SCRIPT, so a status set by another
    ''' path meanwhile, such as the watchdog's INACTIVE, is kept.
    ''' </summary>
    Public Sub ScriptState(commandedState As Boolean)
        If commandedState = True Then
            statusPriorToAutomation = MyStatus
            MyStatus = ECUStatus.RUNNING_SCRIPT
            RaiseEvent UpdateECUStatus()

        Else
            If MyStatus = ECUStatus.RUNNING_SCRIPT Then
                MyStatus = statusPriorToAutomation
                RaiseEvent UpdateECUStatus()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Reads one byte-length object per call from the production-info space with a 2000 timeout
    ''' argument, saving the session ID so the completion handler can recognise its own reply.
    ''' </summary>
    Public Sub SendNextRequest()
        If (Not (IsNothing(mRequestList)) AndAlso mRequestList.Count <> 0) Then
            Dim reqInfo As MemAccess.MARequestStruct
            reqInfo.command = MemAccess.MACommandByteEnum.MA_COMM_READ
            reqInfo.lengthRequested = 1
            reqInfo.pointer = mRequestList.Item(0)
            mRequestList.RemoveAt(0)
            reqInfo.pointerExtension = PRODUCTION_INFO_SPACE
            reqInfo.pointerType = MemAccess.MAPointerType.MA_SPATIAL_ACCESS

            mMaID = ma.InitializeMAReqSession(reqInfo, 2000, Nothing, Parent, Nothing)

        Else
            ' An empty queue ends the sequence by detaching the completion handler added in
            ' SendPropRequests.
            RemoveHandler ma.MemAccessOPComplete, AddressOf MemAccessOPComplete
        End If
    End Sub

    ''' <summary>
    ''' Only for nodes whose NAME carries the given manufacturer code. It returns the third ','
    ''' field of the "APP" section up to the next '*', e.g. "X*APP,a,1.2*Y" gives "1.2". Without a
    ''' closing '*' or enough fields it returns Nothing.
    ''' </summary>
    Public Function GetAppVersionFromSftID() As String

        Dim vrsnStr As String = Nothing

        If Network.jGetManfCode(name) = Network.RAVEN_MC Then
            'Manufacturer code
            'try to find version from software ID
            If (MySoftwareID <> vbNullString) Then
                Dim tmpStr As String = MySoftwareID
                If (tmpStr.Contains("APP")) Then
                    tmpStr = tmpStr.Substring(tmpStr.IndexOf("APP"))
                    Dim endIdx As Integer = tmpStr.IndexOf("*")
                    If endIdx <> -1 Then
                        tmpStr = tmpStr.Remove(endIdx)


                        Dim vrsnArray() As String = tmpStr.Split(","c)
                        If (vrsnArray.Length > 2) Then
                            vrsnStr = vrsnArray(2)
                        End If
                    End If

                End If
            End If
        End If

        Return vrsnStr
    End Function


    ''' <summary>
    ''' Same parsing as GetAppVersionFromSftID, applied to the section that begins with "BLD".
    ''' </summary>
    Public Function GetBootloaderVersionFromSftID() As String

        Dim vrsnStr As String = Nothing

        If Network.jGetManfCode(name) = Network.RAVEN_MC Then
            'Manufacturer code
            'try to find version from software ID
            If (MySoftwareID <> vbNullString) Then
                Dim tmpStr As String = MySoftwareID
                If (tmpStr.Contains("BLD")) Then
                    tmpStr = tmpStr.Substring(tmpStr.IndexOf("BLD"))
                    Dim endIdx As Integer = tmpStr.IndexOf("*")
                    If endIdx <> -1 Then
                        tmpStr = tmpStr.Remove(endIdx)

                        Dim vrsnArray() As String = tmpStr.Split(","c)


                        If (vrsnArray.Length > 2) Then
                            vrsnStr = vrsnArray(2)
                        End If
                    End If

                End If
            End If
        End If

        Return vrsnStr
    End Function

#End Region

#Region " IDisposable Support "
    ''' <summary>
    ''' Serializes the source with BinaryFormatter and points the caller's destECU variable at the
    ''' deserialized copy; the object destECU referred to before is not modified. A non-Nothing
    ''' destECU is required before anything is done.
    ''' </summary>
    Public Shared Sub DeepCopy(ByRef destECU As ECUPartner, ByVal sourceECU As ECUPartner)
        If Not IsNothing(destECU) Then
            Try
                Dim mstream As New MemoryStream()
                Dim bfrmtr As New BinaryFormatter()
                bfrmtr.Serialize(mstream, sourceECU)

                mstream.Position = 0

                destECU = CType(bfrmtr.Deserialize(mstream), ECUPartner)
                mstream.Close()
            Catch exp As Exception
                Throw exp
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Copies identity fields and shares the source's helper objects (ma, pgnReq, dtc, fp,
    ''' ECUProgramming) by reference, so both instances use the same helpers, which were constructed
    ''' with the source as their owner.
    ''' </summary>
    Public Shared Sub CopyData(ByRef destECU As ECUPartner, ByVal sourceECU As ECUPartner)
        If Not IsNothing(destECU) Then
            destECU.ma = sourceECU.ma
            destECU.name = sourceECU.name
            destECU.MySoftwareID = sourceECU.MySoftwareID
            destECU.MyECUID = sourceECU.MyECUID
            destECU.handle = sourceECU.handle
            destECU.description = sourceECU.description
            destECU.timeStamp = sourceECU.timeStamp
            destECU.myParent = sourceECU.myParent
            destECU.pgnReq = sourceECU.pgnReq
            destECU.dtc = sourceECU.dtc
            destECU.fp = sourceECU.fp
            destECU.ECUProgramming = sourceECU.ECUProgramming
            destECU.address = sourceECU.address
        End If

    End Sub


    ' IDisposable
    Private disposedValue As Boolean

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue makes repeat calls do nothing.
        If Not Me.disposedValue Then
            If disposing Then
                commTmr.Dispose()
                softwareReqIDTmr.Enabled = False
                softwareReqIDTmr.Dispose()

                ecuReqIDTmr.Enabled = False
                ecuReqIDTmr.Dispose()

                ECUProgramming.Dispose()
                ma.Dispose()
                pgnReq.CloseObj()
                dtc.CloseObj()
                fp.CloseObj()
                ECUProgramming.Dispose()

            End If
            ' Cleared whether or not disposing, so the message history can be collected.
            canMsgs = Nothing

        End If
        Me.disposedValue = True
    End Sub

#End Region

End Class
