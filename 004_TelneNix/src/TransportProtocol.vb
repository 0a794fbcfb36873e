Imports System
Imports System.Timers
Imports System.Threading
Imports LongCanMsgLib
Imports System.Collections.Concurrent

Public Class TransportProtocol
    Implements IDisposable

    Private Structure TPAbortInfoStruct
        Dim pgn As Integer
        Dim timeOutValue As Integer
        Dim key As Integer
    End Structure

    ''' <summary>
    ''' Local reasons a session ended early; they are stored in tpMsg.abortReason and turned into
    ''' text through AbortDescriptionTable by GetDetailedAbortDescriptionFromTP.
    ''' </summary>
    Public Enum AbortTableKeys
        NONE
        WAITING_FOR_CTS
        WAITING_FOR_NEXT_DATA_PACKET
        NO_DATA_AFTER_CTS
        WAITING_FOR_EOM_ACK
        UNEXPECTED_SEQUENCE_NUMBER
    End Enum

    ''' <summary>
    ''' Control byte values carried in data byte 0 of connection-management frames; TPMsgHandler
    ''' branches on them, and the TX thread writes RTS or BAM from them.
    ''' </summary>
    Public Enum CommandByteEnum
        RTS = 16
        CTS = 17
        EOM_ACK = 19
        BAM = 32
        ABORT = 255
    End Enum

    ''' <summary>
    ''' Transmit sessions move through INITIALIZED, CMD_MSG_COMPLETE, TRANSFERRING_DATA, sometimes
    ''' WAITING_FOR_EOM_ACK, and then COMPLETE, after which the TX thread drops them. Receive
    ''' sessions in tpHash never set this field.
    ''' </summary>
    Public Enum StateEnum
        INACTIVE
        INITIALIZED
        CMD_MSG_COMPLETE
        TRANSFERRING_DATA
        WAITING_FOR_EOM_ACK
        COMPLETE
    End Enum
    Public Enum TypeEnum
        CMDT
        BAM
    End Enum

    ''' <summary>
    ''' Reason codes written to byte 1 of outgoing ABORT frames and looked up in AbortReasonTable
    ''' when a received ABORT is described; UNKNOWN has no table entry.
    ''' </summary>
    Public Enum TPAbortReasonEnum
        ALREADY_IN_SESSION = 1
        NOT_ENOUGH_RESOURCES
        TIMEOUT
        UNKNOWN = 255
    End Enum

    ''' <summary>
    ''' Outcome passed with TPSessionComplete; this class raises only SUCCESSFUL and TIMEOUT.
    ''' </summary>
    Public Enum TPSessionStatus
        SUCCESSFUL
        TIMEOUT
        UNEXPECTED_SEQUENCE_NUMBER
        UNKNOWN_ABORT
    End Enum

    ''' <summary>
    ''' Both description tables are Shared and are filled by the constructor; the ContainsKey guards
    ''' there stop a second instance from throwing on a duplicate Hashtable.Add.
    ''' </summary>
    Private Shared AbortReasonTable As New Hashtable
    Private Shared AbortDescriptionTable As New Hashtable
    ''' <summary>
    ''' Auto-reset event the TX thread waits on for up to 1250 ms; a CTS that resumes a paused
    ''' transfer sets it, and so does the TX abort timer.
    ''' </summary>
    Private tpWaitHandle As EventWaitHandle
    Private myParent As Network
    ''' <summary>
    ''' Receive sessions, keyed by destination and source address as two-digit hex joined by a dot.
    ''' One sender-receiver pair can therefore hold only one session at a time, and an RTS or BAM
    ''' for a key already present is refused.
    ''' </summary>
    Private tpHash As New Hashtable

    ''' <summary>
    ''' Per-session state used in both directions: receive sessions live in tpHash, and transmit
    ''' sessions pass through tpMsgTxCollection into currentTpTxMsg.
    ''' </summary>
    Public Class tpMsg
        Implements IDisposable
        ''' <summary>
        ''' Holds the payload. On receive the data bytes are assembled into it and its ID carries
        ''' the PGN; on transmit it supplies the bytes that are sent.
        ''' </summary>
        Public canMsg As LongCANMsg
        ''' <summary>
        ''' Total bytes the session carries, taken from the RTS/BAM on receive or from the source
        ''' message DLC on transmit. On receive it can exceed canMsg's buffer, because that buffer
        ''' is capped at 1785 bytes.
        ''' </summary>
        Public dataLength As Integer
        ''' <summary>
        ''' Bytes handled so far. On receive it is one past the last byte stored; on transmit it is
        ''' the offset of the next 7-byte chunk, and the sequence number sent is dataIndex \ 7 + 1.
        ''' </summary>
        Public dataIndex As Integer
        ''' <summary>
        ''' Zero-based index of the last data packet received (its sequence number minus one), used
        ''' to detect skipped sequence numbers.
        ''' </summary>
        Public packetIndex As Integer
        Public state As StateEnum
        Public type As TypeEnum
        ''' <summary>
        ''' Packets the last CTS allowed; when packetsSent reaches this value the TX thread clears
        ''' handshakeRecd and waits for another CTS.
        ''' </summary>
        Public packetsAllowed As Byte
        Public packetsSent As Byte
        Public destAddr As Byte
        Public destECU As ECUPartner
        <CLSCompliant(False)>
        Public networkID As Network
        Public sourceAddr As Byte
        Public handshakeRecd As Boolean
        Public timeoutVal As Integer
        Public ID As Integer
        Public pgn As Integer
        Public hashKey As String
        Public abortReason As TransportProtocol.AbortTableKeys
        ''' <summary>
        ''' A Shared event, so the RxMsgTimeOut handler of every TransportProtocol instance hears
        ''' the timeouts of all sessions; each handler checks its own tpHash before acting.
        ''' </summary>
        Public Shared Event RxTimeOut(ByRef tpSession As tpMsg)
        Public lastTimeStamp As Double
        ''' <summary>
        ''' One-shot receive timer. TPMsgHandler arms it per stage, and if it fires,
        ''' TP_RX_AbortTimerEvent records why and raises RxTimeOut.
        ''' </summary>
        Public TPRxTmr As New System.Timers.Timer

        ''' <summary>
        ''' Allocates the payload buffer at the given size and sets the timer to one-shot and
        ''' disabled, so nothing times out until a handler enables it.
        ''' </summary>
        Public Sub New(Optional ByVal dataLength As Integer = 1785)
            canMsg = New LongCanMsgLib.LongCANMsg(dataLength)
            packetIndex = 0
            TPRxTmr.Enabled = False
            TPRxTmr.AutoReset = False
            AddHandler TPRxTmr.Elapsed, AddressOf TP_RX_AbortTimerEvent
        End Sub

        ''' <summary>
        ''' Runs on a timer thread when TPRxTmr elapses, and infers the abort reason from progress.
        ''' A BAM session always counts as stalled between packets. A CMDT session with dataIndex 0
        ''' never got data after its CTS, one at or past dataLength is waiting on the end of
        ''' message, and any other stalled between packets.
        ''' </summary>
        Private Sub TP_RX_AbortTimerEvent(ByVal source As Object, ByVal e As ElapsedEventArgs)
            Console.WriteLine("TP RX Abort at {0} with device: " & Hex(sourceAddr), e.SignalTime)
            ' Records the interval that expired, in milliseconds: for example 1250 after a CTS or
            ' 2000 between packets.
            Me.timeoutVal = TPRxTmr.Interval

            If Me.type = TypeEnum.BAM Then
                Me.abortReason = TransportProtocol.AbortTableKeys.WAITING_FOR_NEXT_DATA_PACKET
            Else
                If Me.dataIndex = 0 Then
                    Me.abortReason = TransportProtocol.AbortTableKeys.NO_DATA_AFTER_CTS
                ElseIf Me.dataIndex >= Me.dataLength Then
                    Me.abortReason = TransportProtocol.AbortTableKeys.WAITING_FOR_EOM_ACK
                Else
                    Me.abortReason = TransportProtocol.AbortTableKeys.WAITING_FOR_NEXT_DATA_PACKET
                End If
            End If

            RaiseEvent RxTimeOut(Me)
        End Sub

        ''' <summary>
        ''' Copies session fields from source into dest, with the payload going through
        ''' LongCANMsg.CopyMsg. The timer and lastTimeStamp of dest are left untouched, and both
        ''' arguments must be non-Nothing because their canMsg fields are read.
        ''' </summary>
        Public Shared Sub CopyTpMsg(ByRef dest As tpMsg, ByRef source As tpMsg)
            LongCANMsg.CopyMsg(dest.canMsg, source.canMsg)
            dest.dataLength = source.dataLength
            dest.dataIndex = source.dataIndex
            dest.packetIndex = source.packetIndex
            dest.state = source.state
            dest.type = source.type
            dest.packetsAllowed = source.packetsAllowed
            dest.packetsSent = source.packetsSent
            dest.destAddr = source.destAddr
            dest.destECU = source.destECU
            dest.networkID = source.networkID
            dest.sourceAddr = source.sourceAddr
            dest.handshakeRecd = source.handshakeRecd
            dest.timeoutVal = source.timeoutVal
            dest.ID = source.ID
            dest.pgn = source.pgn
            dest.hashKey = source.hashKey
            dest.abortReason = source.abortReason
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Only the timer needs releasing; the flag makes repeated calls do nothing more.
            If Not Me.disposedValue Then
                If disposing Then
                    TPRxTmr.Dispose()
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
    End Class

    ''' <summary>
    ''' Subscribes to the shared receive-timeout event, prepares the one-shot transmit timer, fills
    ''' the shared description tables and starts the TX thread, which runs until Dispose sets
    ''' threadStop. The parent network supplies our own address and the default bus for sending.
    ''' </summary>
    <CLSCompliant(False)>
    Sub New(Optional ByRef parent As Network = Nothing)
        myParent = parent
        threadStop = False
        ' Because RxTimeOut is Shared, this subscription also hears timeouts from sessions owned
        ' by other instances.
        AddHandler tpMsg.RxTimeOut, New tpMsg.RxTimeOutEventHandler(AddressOf RxMsgTimeOut)
        ' One-shot timer armed for 10 s after an RTS and disarmed when the CTS arrives; if it
        ' fires first, TP_TX_AbortTimer_Event ends the session.
        TPTxTmr.Enabled = False
        TPTxTmr.AutoReset = False
        AddHandler TPTxTmr.Elapsed, AddressOf TP_TX_AbortTimer_Event

        'Add the AbortReason to the hash table
        If Not AbortReasonTable.ContainsKey(TPAbortReasonEnum.ALREADY_IN_SESSION) Then _
      AbortReasonTable.Add(TPAbortReasonEnum.ALREADY_IN_SESSION, "Already in one or more connection-managed sessions and cannot support another.")
        If Not AbortReasonTable.ContainsKey(TPAbortReasonEnum.NOT_ENOUGH_RESOURCES) Then _
      AbortReasonTable.Add(TPAbortReasonEnum.NOT_ENOUGH_RESOURCES, "System resources were needed for another task so this connection was terminated.")
        If Not AbortReasonTable.ContainsKey(TPAbortReasonEnum.TIMEOUT) Then _
      AbortReasonTable.Add(TPAbortReasonEnum.TIMEOUT, "A timeout occurred.")

        If Not AbortDescriptionTable.ContainsKey(AbortTableKeys.NO_DATA_AFTER_CTS) Then _
          AbortDescriptionTable.Add(AbortTableKeys.NO_DATA_AFTER_CTS, "No data was received after CTS from RST.")
        If Not AbortDescriptionTable.ContainsKey(AbortTableKeys.WAITING_FOR_CTS) Then _
          AbortDescriptionTable.Add(AbortTableKeys.WAITING_FOR_CTS, "CTS was not received from partner.")
        If Not AbortDescriptionTable.ContainsKey(AbortTableKeys.WAITING_FOR_EOM_ACK) Then _
          AbortDescriptionTable.Add(AbortTableKeys.WAITING_FOR_EOM_ACK, "No EOM Ack was received.")
        If Not AbortDescriptionTable.ContainsKey(AbortTableKeys.WAITING_FOR_NEXT_DATA_PACKET) Then _
          AbortDescriptionTable.Add(AbortTableKeys.WAITING_FOR_NEXT_DATA_PACKET, "Next data packet was not received.")
        If Not AbortDescriptionTable.ContainsKey(AbortTableKeys.UNEXPECTED_SEQUENCE_NUMBER) Then _
          AbortDescriptionTable.Add(AbortTableKeys.UNEXPECTED_SEQUENCE_NUMBER, "Unexpected Sequence Number.")

        ' Created before the thread starts, since the thread may wait on it as soon as a transmit
        ' session exists.
        tpWaitHandle = New EventWaitHandle(False, EventResetMode.AutoReset)
        TPTxThread = New Thread(AddressOf Thread_TPTxThread)
        TPTxThread.Name = "Raven TP TX Thread"
        TPTxThread.Start()
    End Sub

    ''' <summary>
    ''' Passes every received frame through the transport layer. Connection-management frames open,
    ''' refuse, finish or abort receive sessions and drive the handshake of the current transmit
    ''' session; data frames are stored into the matching receive session. Returns a new message
    ''' holding the assembled payload when a receive session completes, otherwise Nothing.
    ''' </summary>
    <CLSCompliant(False)>
    Function TPMsgHandler(ByRef lMsg As LongCANMsg) As LongCANMsg
        Dim tmpMsg As LongCanMsg = Nothing
        If GetPGN(lMsg) = TP_CM Then
            ' The carried PGN sits low byte first in bytes 5 to 7; for example, bytes &HCA, &HFE
            ' and &H00 give &HFECA.
            Dim tpPGN As Integer = (CInt(lMsg.m_bData(5)) Or CInt(lMsg.m_bData(6)) << 8 Or CInt(lMsg.m_bData(7)) << 16)
            Dim totalMessageSize As Integer

            ' Destination then source of this frame: destination &H0 and source &H1C give "00.1C",
            ' the same key the sender's data frames will produce.
            Dim key As String = Hex(GetDestAddress(lMsg)).PadLeft(2, "0"c) & "." & Hex(GetSourceAddress(lMsg)).PadLeft(2, "0"c)
            ' An ABORT stops and removes any receive session under this key. It also ends the
            ' current transmit session when it comes from our partner to us about the same PGN. No
            ' TPSessionComplete event is raised on this path.
            If lMsg.m_bData(0) = CommandByteEnum.ABORT Then
                If tpHash.ContainsKey(key) Then
                    Dim tmpTP As tpMsg = CType(tpHash(key), tpMsg)
                    tmpTP.TPRxTmr.Enabled = False
                    tpHash.Remove(key)
                    tmpTP = Nothing
                End If
                If Not IsNothing(currentTpTxMsg) Then
                    If GetDestAddress(lMsg) = currentTpTxMsg.sourceAddr And GetSourceAddress(lMsg) = currentTpTxMsg.destAddr Then
                        If tpPGN = currentTpTxMsg.pgn Then currentTpTxMsg.state = StateEnum.COMPLETE
                    End If
                End If
            ElseIf lMsg.m_bData(0) = CommandByteEnum.EOM_ACK Then
                If Not IsNothing(currentTpTxMsg) Then
                    If GetDestAddress(lMsg) = currentTpTxMsg.sourceAddr And GetSourceAddress(lMsg) = currentTpTxMsg.destAddr And currentTpTxMsg.state = StateEnum.WAITING_FOR_EOM_ACK Then
                        If tpPGN = currentTpTxMsg.pgn Then currentTpTxMsg.state = StateEnum.COMPLETE
                    End If
                End If
                ' A receive session under this key is also closed as successful, and its payload
                ' is returned.
                If tpHash.ContainsKey(key) Then
                    Dim tmpTP As tpMsg = CType(tpHash(key), tpMsg)
                    tmpTP.TPRxTmr.Enabled = False
                    RaiseEvent TPSessionComplete(tmpTP, tmpTP.ID, TPSessionStatus.SUCCESSFUL)
                    tmpMsg = New LongCanMsgLib.LongCANMsg(1785)
                    tmpMsg.SaveMsg(tmpTP.canMsg)
                    tpHash.Remove(key)
                    tmpTP = Nothing
                End If
            ElseIf lMsg.m_bData(0) = CommandByteEnum.RTS Or lMsg.m_bData(0) = CommandByteEnum.BAM Then
                ' A second RTS or BAM for an open key does not replace the session. If the RTS is
                ' addressed to us, an ABORT with ALREADY_IN_SESSION goes back, echoing bytes 5 to
                ' 7 of the RTS.
                If tpHash.ContainsKey(key) Then
                    If lMsg.m_bData(0) = CommandByteEnum.RTS And GetDestAddress(lMsg) = Parent.MyAddress Then
                        Dim tmpMsg2 As New LongCanMsgLib.LongCANMsg(8)
                        SetMsgPriority(tmpMsg2, PRIORITY_DEF.PRIORITY_6)
                        SetPGN(tmpMsg2, TP_CM)
                        SetDestAddress(tmpMsg2, GetSourceAddress(lMsg))
                        tmpMsg2.m_bDLC = 8
                        tmpMsg2.m_bData(0) = CommandByteEnum.ABORT
                        tmpMsg2.m_bData(1) = TPAbortReasonEnum.ALREADY_IN_SESSION
                        tmpMsg2.m_bData(2) = 255
                        tmpMsg2.m_bData(3) = 255
                        tmpMsg2.m_bData(4) = 255
                        tmpMsg2.m_bData(5) = lMsg.m_bData(5)
                        tmpMsg2.m_bData(6) = lMsg.m_bData(6)
                        tmpMsg2.m_bData(7) = lMsg.m_bData(7)
                        NetworkMgt.TxMsgHandler(tmpMsg2, Nothing, Parent, Nothing)
                        tmpMsg2 = Nothing
                    End If
                    If lMsg.m_bData(0) = CommandByteEnum.BAM Then
                        Console.WriteLine("Already in TP.BAM session!")
                    Else
                        Console.WriteLine("Already in TP.CMDT session!")
                    End If

                Else
                    ' The total size is in bytes 1 and 2, low byte first. The buffer is capped at
                    ' 1785 bytes while dataLength keeps the announced size; the store loop below
                    ' stops at the buffer end.
                    totalMessageSize = CInt(lMsg.m_bData(1)) Or (CInt(lMsg.m_bData(2)) << 8)
                    Dim tmpTP As New tpMsg(Math.Min(totalMessageSize, 1785))
                    tmpTP.hashKey = key
                    tmpTP.dataLength = totalMessageSize
                    tmpTP.pgn = tpPGN
                    tmpTP.sourceAddr = GetSourceAddress(lMsg)
                    tmpTP.destAddr = GetDestAddress(lMsg)
                    tmpTP.lastTimeStamp = lMsg.m_dblTime
                    ' Keeps the top byte and the source address of the incoming ID and clears the
                    ' middle two bytes, which SetPGN then fills.
                    tmpTP.canMsg.m_dwID = (lMsg.m_dwID And &HFF0000FF)
                    ' For PGNs below &HF000 the low byte is replaced with this frame's destination
                    ' address; for example, &HEF00 sent to &H1C becomes &HEF1C.
                    If tpPGN < &HF000 Then
                        tpPGN = tpPGN And &H3FF00
                        tpPGN = tpPGN Or GetDestAddress(lMsg)
                    End If
                    SetPGN(tmpTP.canMsg, tpPGN)
                    tmpTP.dataIndex = 0
                    ' Only an RTS addressed to our own address gets a CTS. An RTS between other
                    ' nodes is still recorded so their data can be assembled, but no CTS is sent
                    ' and no timer is started here.
                    If lMsg.m_bData(0) = CommandByteEnum.RTS And GetDestAddress(lMsg) = Parent.MyAddress Then
                        Dim tmpMsg2 As New LongCanMsgLib.LongCANMsg(8)
                        SetMsgPriority(tmpMsg2, PRIORITY_DEF.PRIORITY_6)
                        SetPGN(tmpMsg2, TP_CM)
                        SetDestAddress(tmpMsg2, GetSourceAddress(lMsg))
                        tmpMsg2.m_bDLC = 8
                        tmpMsg2.m_bData(0) = CommandByteEnum.CTS
                        tmpMsg2.m_bData(1) = lMsg.m_bData(3)        'Total number of packets allowed
                        ' Asks for the whole message starting at packet 1, so a sender announcing
                        ' 3 packets gets a CTS for 3 packets beginning at 1.
                        tmpMsg2.m_bData(2) = 1
                        tmpMsg2.m_bData(3) = 255
                        tmpMsg2.m_bData(4) = 255
                        tmpMsg2.m_bData(5) = tmpTP.pgn And &HFF
                        tmpMsg2.m_bData(6) = (tmpTP.pgn >> 8) And &HFF
                        tmpMsg2.m_bData(7) = (tmpTP.pgn >> 16) And &HFF
                        ' The sender has 1250 ms to deliver the first data packet; otherwise the
                        ' timer reports NO_DATA_AFTER_CTS.
                        tmpTP.TPRxTmr.Interval = 1250
                        tmpTP.TPRxTmr.Enabled = True
                        tmpTP.type = TypeEnum.CMDT
                        NetworkMgt.TxMsgHandler(tmpMsg2, Nothing, Parent, Nothing)
                    ElseIf lMsg.m_bData(0) = CommandByteEnum.BAM Then
                        tmpTP.type = TypeEnum.BAM
                        ' BAM has no handshake; 2000 ms without the next packet ends the session.
                        tmpTP.TPRxTmr.Interval = 2000
                        tmpTP.TPRxTmr.Enabled = True
                    End If
                    tpHash.Add(key, tmpTP)
                End If
            ElseIf Not IsNothing(currentTpTxMsg) Then
                Dim nHandshake As Integer = 0
                If GetSourceAddress(lMsg) = currentTpTxMsg.destAddr Then nHandshake = nHandshake + 1
                If GetDestAddress(lMsg) = currentTpTxMsg.sourceAddr Then nHandshake = nHandshake + 1
                If lMsg.m_bData(0) = CommandByteEnum.CTS Then nHandshake = nHandshake + 1
                If currentTpTxMsg.state = StateEnum.CMD_MSG_COMPLETE Then nHandshake = nHandshake + 1

                ' All four conditions hold only for a CTS from our partner to us while our
                ' announcement is still unanswered. The 10 s CTS timer is stopped and the window
                ' recorded, and the TX thread moves to TRANSFERRING_DATA on its next pass.
                If nHandshake = 4 Then
                    TPTxTmr.Enabled = False
                    currentTpTxMsg.packetsAllowed = lMsg.m_bData(1)
                    currentTpTxMsg.packetsSent = 0
                    currentTpTxMsg.handshakeRecd = True
                ElseIf lMsg.m_bData(0) = CommandByteEnum.CTS And currentTpTxMsg.state = StateEnum.TRANSFERRING_DATA And GetDestAddress(lMsg) = currentTpTxMsg.sourceAddr And GetSourceAddress(lMsg) = currentTpTxMsg.destAddr Then
                    'Next seq number 
                    If currentTpTxMsg.handshakeRecd = False Then
                        ' A later CTS resumes a paused window, and its next sequence number
                        ' selects the restart offset: next packet 3 gives dataIndex (3 - 1) * 7 =
                        ' 14. Setting the wait handle wakes the TX thread blocked on it.
                        currentTpTxMsg.packetsAllowed = lMsg.m_bData(1)
                        currentTpTxMsg.dataIndex = (lMsg.m_bData(2) - 1) * 7
                        currentTpTxMsg.packetsSent = 0
                        currentTpTxMsg.handshakeRecd = True
                        tpWaitHandle.Set()
                    End If
                End If
            End If

        ElseIf GetPGN(lMsg) = TP_DT Then
            ' Data frames produce the same key as the RTS/BAM that opened the session; frames for
            ' unknown keys are ignored.
            Dim key As String = Hex(GetDestAddress(lMsg)).PadLeft(2, "0"c) & "." & Hex(GetSourceAddress(lMsg)).PadLeft(2, "0"c)
            If tpHash.ContainsKey(key) Then
                Dim tmpTP As tpMsg = CType(tpHash(key), tpMsg)

                ' Byte 0 is the one-based sequence number; curIndex is zero-based.
                Dim curIndex As Integer = lMsg.m_bData(0) - 1
                ' Only a jump of more than one packet aborts. With packetIndex 1 (packet 2 seen),
                ' packet 4 gives curIndex 3 > 2 and aborts, while a repeated or earlier packet is
                ' written over the buffer again.
                If curIndex > tmpTP.packetIndex + 1 Then
                    'Need to abort
                    tmpTP.packetIndex = curIndex
                    tmpTP.TPRxTmr.Enabled = False
                    tmpTP.abortReason = TransportProtocol.AbortTableKeys.UNEXPECTED_SEQUENCE_NUMBER
                    ' The abort frame goes out only for CMDT sessions addressed to us; monitored
                    ' sessions just end. The description and packet index are attached to the
                    ' incoming frame through MyEString.
                    If tmpTP.type = TypeEnum.CMDT And GetDestAddress(lMsg) = Parent.MyAddress Then
                        SendTPAbortUnexpectedSequence(tmpTP.pgn, tmpTP.destAddr, tmpTP.sourceAddr)
                    End If
                    lMsg.MyEString = AbortDescriptionTable.Item(TransportProtocol.AbortTableKeys.UNEXPECTED_SEQUENCE_NUMBER) + "at packet " + CStr(curIndex)
                    tpHash.Remove(key)
                    tmpTP = Nothing
                Else
                    ' The 0.75 threshold is reported as 750ms, so the time difference is treated
                    ' as seconds; the frame is still accepted and only annotated.
                    If (Math.Abs(lMsg.m_dblTime - tmpTP.lastTimeStamp) > 0.75) Then
                        lMsg.MyEString = "TP data messages separated by more than 750ms."
                    End If

                    tmpTP.packetIndex = curIndex
                    tmpTP.lastTimeStamp = lMsg.m_dblTime
                    Try
                        ' Copies bytes 1 to DLC-1 to offset curIndex * 7. With dataLength 9,
                        ' packet 2 gives curIndex 1: bytes go to offsets 7 and 8, dataIndex
                        ' reaches 9 and the loop stops, leaving the fill bytes unstored.
                        For i = 1 To lMsg.m_bDLC - 1
                            Dim pos As Integer = (curIndex * 7) + i - 1
                            ' These checks keep a packet from writing past the capped buffer, the
                            ' announced length or the incoming frame.
                            If pos < 0 OrElse pos >= tmpTP.canMsg.m_bData.Length OrElse pos >= tmpTP.dataLength OrElse i >= lMsg.m_bData.Length Then Exit For
                            tmpTP.canMsg.m_bData(pos) = lMsg.m_bData(i)
                            tmpTP.dataIndex = (curIndex * 7) + i
                            If tmpTP.dataIndex >= tmpTP.dataLength Then Exit For
                        Next
                    Catch
                    End Try

                    ' Sets the allowance between packets to 2000 ms.
                    tmpTP.TPRxTmr.Interval = 2000
                    ' Completion is judged by bytes stored, not packets; once dataIndex reaches
                    ' dataLength, the payload length becomes the message DLC.
                    If tmpTP.dataIndex >= tmpTP.dataLength Then
                        tmpTP.canMsg.m_bDLC = tmpTP.dataLength
                        ' Only a CMDT session addressed to us is acknowledged; the EOM_ACK carries
                        ' the byte count, the packet count (last zero-based index plus one) and
                        ' the PGN.
                        If tmpTP.type = TypeEnum.CMDT And GetDestAddress(lMsg) = Parent.MyAddress Then
                            'Send EOM ACK
                            Dim cmMsg As LongCanMsg
                            cmMsg = New LongCanMsgLib.LongCANMsg(8)
                            SetMsgPriority(cmMsg, PRIORITY_DEF.PRIORITY_6)
                            SetPGN(cmMsg, TP_CM)
                            SetDestAddress(cmMsg, GetSourceAddress(lMsg))
                            cmMsg.m_bDLC = 8
                            cmMsg.m_bData(0) = CommandByteEnum.EOM_ACK
                            cmMsg.m_bData(1) = tmpTP.dataLength And &HFF
                            cmMsg.m_bData(2) = (tmpTP.dataLength >> 8) And &HFF
                            cmMsg.m_bData(3) = tmpTP.packetIndex + 1
                            cmMsg.m_bData(4) = &HFFUI
                            cmMsg.m_bData(5) = tmpTP.pgn And &HFF
                            cmMsg.m_bData(6) = (tmpTP.pgn >> 8) And &HFF
                            cmMsg.m_bData(7) = (tmpTP.pgn >> 16) And &HFF
                            NetworkMgt.TxMsgHandler(cmMsg, Nothing, Parent, Nothing)
                        End If
                        tmpTP.TPRxTmr.Enabled = False

                        ' Subscribers see the session before it leaves tpHash; the payload is then
                        ' handed back to the caller.
                        RaiseEvent TPSessionComplete(tmpTP, tmpTP.ID, TPSessionStatus.SUCCESSFUL)
                        tmpMsg = New LongCanMsgLib.LongCANMsg(1785)
                        tmpMsg.SaveMsg(tmpTP.canMsg)
                        tpHash.Remove(key)
                        tmpTP = Nothing
                    End If
                End If
            End If
        End If
        ' Nothing unless a receive session completed during this call.
        Return tmpMsg
    End Function

    ''' <summary>
    ''' The single transmit session in progress. The TX thread, TPMsgHandler and the TX abort timer
    ''' callback all read and write it; only the thread sets it back to Nothing, once the state is
    ''' COMPLETE.
    ''' </summary>
    Dim currentTpTxMsg As tpMsg

    ''' <summary>
    ''' Transmit worker: it takes one queued session at a time and advances it one step per loop
    ''' pass, so sessions go out in the order InitializeTXTPSession queued them. threadStop is
    ''' checked once per pass.
    ''' </summary>
    Private Sub Thread_TPTxThread()
        Do
            ' The collection is Nothing after Dispose; sleeping avoids a busy loop until
            ' threadStop ends it.
            If IsNothing(tpMsgTxCollection) Then
                Thread.Sleep(500)
            Else
                If IsNothing(currentTpTxMsg) Then
                    Try
                        ' Waits up to 250 ms for a queued session so the loop keeps seeing
                        ' threadStop. Exceptions, such as from a collection already disposed, are
                        ' ignored.
                        tpMsgTxCollection.TryTake(currentTpTxMsg, 250)
                    Catch ex As Exception

                    End Try
                Else

                    Select Case currentTpTxMsg.state
                        ' First step: send the RTS or BAM announcement; after it a CMDT waits for
                        ' CTS and a BAM goes straight to data.
                        Case StateEnum.INITIALIZED
                            Dim tmpMsg As LongCanMsgLib.LongCANMsg
                            tmpMsg = New LongCanMsgLib.LongCANMsg(8)
                            If currentTpTxMsg.type = TypeEnum.BAM Then
                                tmpMsg.m_bData(0) = CommandByteEnum.BAM
                            ElseIf currentTpTxMsg.type = TypeEnum.CMDT Then
                                tmpMsg.m_bData(0) = CommandByteEnum.RTS
                            End If
                            tmpMsg.m_bData(1) = currentTpTxMsg.dataLength And &HFF
                            tmpMsg.m_bData(2) = (currentTpTxMsg.dataLength >> 8) And &HFF
                            ' The packet count is the byte count divided by 7, rounded up: 20
                            ' bytes gives 2 remainder 6, so 3 packets.
                            tmpMsg.m_bData(3) = currentTpTxMsg.dataLength \ 7
                            If (currentTpTxMsg.dataLength Mod 7 <> 0) Then
                                tmpMsg.m_bData(3) += 1
                            End If
                            ' A BAM puts 255 in byte 4; an RTS offers the whole message in one
                            ' window.
                            If currentTpTxMsg.type = TypeEnum.BAM Then
                                tmpMsg.m_bData(4) = 255
                            Else
                                tmpMsg.m_bData(4) = tmpMsg.m_bData(3)
                            End If
                            ' canMsg.m_dwID holds the PGN here; for PGNs below &HF000 the low byte
                            ' is sent as zero.
                            If currentTpTxMsg.canMsg.m_dwID < &HF000 Then
                                tmpMsg.m_bData(5) = &H0
                            Else
                                tmpMsg.m_bData(5) = currentTpTxMsg.canMsg.m_dwID And &HFF
                            End If

                            tmpMsg.m_bData(6) = (currentTpTxMsg.canMsg.m_dwID >> 8) And &HFF
                            tmpMsg.m_bData(7) = (currentTpTxMsg.canMsg.m_dwID >> 16) And &HFF

                            tmpMsg.m_bDLC = 8
                            ' Fixed base ID OR'd with the destination in bits 8 to 15 and the
                            ' source in bits 0 to 7.
                            tmpMsg.m_dwID = &H18EC0000 Or (CInt(currentTpTxMsg.destAddr) << 8) Or (currentTpTxMsg.sourceAddr)
                            ' The state advances before sending, so a CTS arriving while the frame
                            ' is going out already finds CMD_MSG_COMPLETE.
                            currentTpTxMsg.state = StateEnum.CMD_MSG_COMPLETE

                            NetworkMgt.TxMsgHandler(tmpMsg, Nothing, currentTpTxMsg.networkID, Nothing)
                            If currentTpTxMsg.type = TypeEnum.CMDT Then
                                ' A CMDT gives the partner 10 s to answer with CTS before
                                ' TP_TX_AbortTimer_Event ends the session.
                                TPTxTmr.Interval = 10000
                                TPTxTmr.Enabled = True
                            End If
                        Case StateEnum.CMD_MSG_COMPLETE
                            ' And binds tighter than Or, so a BAM advances at once and a CMDT
                            ' advances only after the CTS handler sets handshakeRecd.
                            If currentTpTxMsg.type = TypeEnum.BAM Or currentTpTxMsg.type = TypeEnum.CMDT And currentTpTxMsg.handshakeRecd Then
                                currentTpTxMsg.state = StateEnum.TRANSFERRING_DATA
                            End If
                        Case StateEnum.TRANSFERRING_DATA
                            If currentTpTxMsg.type = TypeEnum.BAM Then
                                Dim tmpMsg As LongCanMsg
                                tmpMsg = New LongCanMsgLib.LongCANMsg(8)
                                ' Gap between BAM packets: 51 ms normally, or 5 ms when
                                ' NetworkMgt.TpBamTimeOverrideProp is set.
                                If (Not NetworkMgt.TpBamTimeOverrideProp) Then
                                    Thread.Sleep(51)
                                Else
                                    Thread.Sleep(5)
                                End If

                                ' The sequence number comes from the offset: dataIndex 14 gives
                                ' Fix(2) + 1 = 3.
                                tmpMsg.m_bData(0) = CType((Fix((currentTpTxMsg.dataIndex / 7)) + 1.0), Byte)


                                Dim tmpI As Integer
                                For tmpI = 0 To 6
                                    ' Bytes past dataLength are filled with 255; with 20 bytes,
                                    ' the third packet carries offsets 14 to 19 and one fill byte.
                                    If (currentTpTxMsg.dataIndex + tmpI >= currentTpTxMsg.dataLength) Then
                                        tmpMsg.m_bData(tmpI + 1) = 255
                                    Else
                                        tmpMsg.m_bData(tmpI + 1) = currentTpTxMsg.canMsg.m_bData(currentTpTxMsg.dataIndex + tmpI)
                                    End If
                                Next
                                tmpMsg.m_bDLC = 8
                                ' Adds 8 per data packet sent; TP_TX_ByteCount reads and resets
                                ' the total.
                                l_dataTransferByteCount += tmpMsg.m_bDLC
                                tmpMsg.m_dwID = &H18EB0000 Or (CInt(currentTpTxMsg.destAddr) << 8) Or (currentTpTxMsg.sourceAddr)
                                currentTpTxMsg.dataIndex += 7
                                currentTpTxMsg.packetsSent += 1
                                If currentTpTxMsg.dataIndex >= currentTpTxMsg.dataLength Then
                                    If currentTpTxMsg.type = TypeEnum.BAM Then
                                        currentTpTxMsg.state = StateEnum.COMPLETE
                                    Else
                                        currentTpTxMsg.state = StateEnum.WAITING_FOR_EOM_ACK
                                        If (Not tpWaitHandle.WaitOne(1250)) Then
                                            TPTxTmr.Enabled = False
                                            SendTPAbortTimeout(currentTpTxMsg.pgn, currentTpTxMsg.sourceAddr, currentTpTxMsg.destAddr)
                                            RaiseEvent TPSessionComplete(currentTpTxMsg, currentTpTxMsg.ID, TPSessionStatus.TIMEOUT)
                                            currentTpTxMsg.state = StateEnum.COMPLETE
                                        End If
                                    End If
                                End If
                                NetworkMgt.TxMsgHandler(tmpMsg, Nothing, currentTpTxMsg.networkID, Nothing)
                                ' The last BAM packet marks the session COMPLETE, and SUCCESSFUL
                                ' is raised after the frame is handed to the bus; the next pass
                                ' clears currentTpTxMsg.
                                If currentTpTxMsg.state = StateEnum.COMPLETE Then RaiseEvent TPSessionComplete(currentTpTxMsg, currentTpTxMsg.ID, TPSessionStatus.SUCCESSFUL)
                            ElseIf currentTpTxMsg.type = TypeEnum.CMDT Then
                                ' A CMDT sends one packet per pass while the current CTS window is
                                ' open.
                                If currentTpTxMsg.handshakeRecd Then
                                    Dim tmpMsg As LongCanMsg
                                    tmpMsg = New LongCanMsgLib.LongCANMsg(8)
                                    tmpMsg.m_bData(0) = CType((Fix((currentTpTxMsg.dataIndex / 7)) + 1.0), Byte)
                                    Dim tmpI As Integer
                                    For tmpI = 0 To 6
                                        If (currentTpTxMsg.dataIndex + tmpI >= currentTpTxMsg.dataLength) Then
                                            tmpMsg.m_bData(tmpI + 1) = 255
                                        Else
                                            tmpMsg.m_bData(tmpI + 1) = currentTpTxMsg.canMsg.m_bData(currentTpTxMsg.dataIndex + tmpI)
                                        End If
                                    Next
                                    tmpMsg.m_bDLC = 8
                                    l_dataTransferByteCount += tmpMsg.m_bDLC
                                    tmpMsg.m_dwID = &H18EB0000 Or (CInt(currentTpTxMsg.destAddr) << 8) Or (currentTpTxMsg.sourceAddr)
                                    currentTpTxMsg.dataIndex += 7
                                    currentTpTxMsg.packetsSent += 1
                                    ' The last packet marks the session COMPLETE at once; the next
                                    ' pass releases it.
                                    If currentTpTxMsg.dataIndex >= currentTpTxMsg.dataLength Then
                                        currentTpTxMsg.state = StateEnum.COMPLETE
                                    ElseIf currentTpTxMsg.packetsSent >= currentTpTxMsg.packetsAllowed Then
                                        currentTpTxMsg.handshakeRecd = False
                                    End If
                                    NetworkMgt.TxMsgHandler(tmpMsg, Nothing, currentTpTxMsg.networkID, Nothing)
                                Else
                                    ' Waits up to 1250 ms for the CTS handler or the abort timer
                                    ' to set the handle. Without a signal, a TIMEOUT abort goes to
                                    ' the partner and the session is reported and closed; a signal
                                    ' just loops back to check handshakeRecd again.
                                    If (Not tpWaitHandle.WaitOne(1250)) Then
                                        TPTxTmr.Enabled = False
                                        SendTPAbortTimeout(currentTpTxMsg.pgn, currentTpTxMsg.sourceAddr, currentTpTxMsg.destAddr)
                                        RaiseEvent TPSessionComplete(currentTpTxMsg, currentTpTxMsg.ID, TPSessionStatus.TIMEOUT)
                                        currentTpTxMsg.state = StateEnum.COMPLETE
                                    End If
                                End If
                            End If
                        ' Releasing the session lets the next pass take the next queued one.
                        Case StateEnum.COMPLETE
                            currentTpTxMsg = Nothing
                    End Select
                End If
            End If
        Loop While threadStop = False
    End Sub

    ''' <summary>
    ''' Runs on a timer thread when the 10 s CTS wait expires. It keeps a snapshot in
    ''' lastTPAbortedItem and sends an ABORT only if a CMDT session was still waiting for CTS. It
    ''' then raises TIMEOUT and sets the wait handle, so a blocked TX thread wakes and sees
    ''' COMPLETE.
    ''' </summary>
    Private Sub TP_TX_AbortTimer_Event(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)
        If Not IsNothing(currentTpTxMsg) Then
            ' A fresh tpMsg gives the snapshot its own payload buffer and timer.
            lastTPAbortedItem = New tpMsg(1785)
            currentTpTxMsg.timeoutVal = TPTxTmr.Interval
            Console.WriteLine("TP TX Abort at {0} with device: " & Hex(currentTpTxMsg.sourceAddr), e.SignalTime)
            Select Case currentTpTxMsg.state
                Case StateEnum.CMD_MSG_COMPLETE
                    If currentTpTxMsg.type = TypeEnum.CMDT Then
                        currentTpTxMsg.abortReason = TransportProtocol.AbortTableKeys.WAITING_FOR_CTS
                        SendTPAbortTimeout(currentTpTxMsg.pgn, currentTpTxMsg.sourceAddr, currentTpTxMsg.destAddr)
                    End If
            End Select
            tpMsg.CopyTpMsg(lastTPAbortedItem, currentTpTxMsg)
            RaiseEvent TPSessionComplete(currentTpTxMsg, currentTpTxMsg.ID, TPSessionStatus.TIMEOUT)
            currentTpTxMsg.state = StateEnum.COMPLETE
            Me.tpWaitHandle.Set()
        End If
    End Sub

    ''' <summary>
    ''' Handles every session's RxTimeOut but acts only on keys in this instance's tpHash. It
    ''' removes the session and records it in lastTPAbortedItem. A TIMEOUT abort is sent only for a
    ''' CMDT session whose key names our address as destination, and TIMEOUT is then raised.
    ''' </summary>
    Private Sub RxMsgTimeOut(ByRef tpSession As tpMsg)
        If tpHash.ContainsKey(tpSession.hashKey) Then
            lastTPAbortedItem = tpSession
            tpHash.Remove(tpSession.hashKey)
            ' The first two characters of the key are the destination address in hex, parsed back
            ' with the &H prefix; "00.1C" gives 0.
            If tpSession.type = TypeEnum.CMDT And CInt("&H" & tpSession.hashKey.Substring(0, 2)) = Parent.MyAddress Then
                ' Sent from the session's destination, which is us, to its source, the sender.
                SendTPAbortTimeout(tpSession.pgn, tpSession.destAddr, tpSession.sourceAddr)
            End If
            RaiseEvent TPSessionComplete(tpSession, tpSession.ID, TPSessionStatus.TIMEOUT)
        End If
    End Sub

    ''' <summary>
    ''' Takes addresses as they appear in a session; the abort goes out with da as its source and sa
    ''' as its destination.
    ''' </summary>
    Private Sub RxMsgTimeOut(ByVal pgn As Integer, ByVal sa As Byte, ByVal da As Byte)
        SendTPAbortTimeout(pgn, da, sa)
    End Sub

    ''' <summary>
    ''' Builds an ABORT with reason byte 255 for the given PGN, placed low byte first in bytes 5 to
    ''' 7, from sa to da on the parent network.
    ''' </summary>
    Private Sub SendTPAbortUnexpectedSequence(ByVal pgn As Integer, ByVal sa As Byte, ByVal da As Byte)
        Dim tmpMsg As New LongCanMsgLib.LongCANMsg(8)
        SetMsgPriority(tmpMsg, PRIORITY_DEF.PRIORITY_6)
        SetPGN(tmpMsg, TP_CM)
        SetDestAddress(tmpMsg, da)
        SetSourceAddress(tmpMsg, sa)
        tmpMsg.m_bDLC = 8
        tmpMsg.m_bData(0) = CommandByteEnum.ABORT
        tmpMsg.m_bData(1) = 255
        tmpMsg.m_bData(2) = 255
        tmpMsg.m_bData(3) = 255
        tmpMsg.m_bData(4) = 255
        tmpMsg.m_bData(5) = pgn And &HFF
        tmpMsg.m_bData(6) = (pgn >> 8) And &HFF
        tmpMsg.m_bData(7) = (pgn >> 16) And &HFF

        NetworkMgt.TxMsgHandler(tmpMsg, Nothing, Parent, Nothing)
    End Sub

    ''' <summary>
    ''' Same layout as SendTPAbortUnexpectedSequence, but with TIMEOUT in the reason byte.
    ''' </summary>
    Private Sub SendTPAbortTimeout(ByVal pgn As Integer, ByVal sa As Byte, ByVal da As Byte)
        Dim tmpMsg As New LongCanMsgLib.LongCANMsg(8)
        SetMsgPriority(tmpMsg, PRIORITY_DEF.PRIORITY_6)
        SetPGN(tmpMsg, TP_CM)
        SetDestAddress(tmpMsg, da)
        SetSourceAddress(tmpMsg, sa)
        tmpMsg.m_bDLC = 8
        tmpMsg.m_bData(0) = CommandByteEnum.ABORT
        tmpMsg.m_bData(1) = TPAbortReasonEnum.TIMEOUT
        tmpMsg.m_bData(2) = 255
        tmpMsg.m_bData(3) = 255
        tmpMsg.m_bData(4) = 255
        tmpMsg.m_bData(5) = pgn And &HFF
        tmpMsg.m_bData(6) = (pgn >> 8) And &HFF
        tmpMsg.m_bData(7) = (pgn >> 16) And &HFF

        NetworkMgt.TxMsgHandler(tmpMsg, Nothing, Parent, Nothing)
    End Sub

    ''' <summary>
    ''' Last ID handed out; IDs start at 1, and 0 is returned when no network is available.
    ''' </summary>
    Dim tpIndex As Integer = 0
    ''' <summary>
    ''' Queues a long message for sending and returns its session ID, which TPSessionComplete later
    ''' reports. PGNs of &amp;HF000 and above go as BAM to 255; lower PGNs go as CMDT to the
    ''' destination in ID bits 8 to 15. The source comes from ID bits 0 to 7 and the length from the
    ''' message DLC.
    ''' </summary>
    <CLSCompliant(False)>
    Function InitializeTXTPSession(ByRef lMsg As LongCanMsg, Optional ByRef networkID As Network = Nothing) As Integer
        Dim tmpTP As New tpMsg

        ' Assigns the array itself rather than its contents, so the session reads the caller's
        ' bytes at send time.
        tmpTP.canMsg.m_bData = lMsg.m_bData

        Dim t As Integer = GetPGN(lMsg)
        tmpTP.pgn = t
        ' PGN &HFECA masks to &HF000 and goes as BAM, while &HEF00 masks to &HE000 and goes as
        ' CMDT.
        If (t And &HF000) = &HF000 Then
            tmpTP.destAddr = 255
            tmpTP.type = TypeEnum.BAM
        Else
            tmpTP.destAddr = (lMsg.m_dwID >> 8) And &HFF
            tmpTP.type = TypeEnum.CMDT
        End If
        tmpTP.dataLength = lMsg.m_bDLC
        ' canMsg.m_dwID carries the PGN rather than a full ID; the TX thread builds the wire IDs
        ' from destAddr and sourceAddr.
        tmpTP.canMsg.m_dwID = t
        tmpTP.dataIndex = 0
        tmpTP.sourceAddr = lMsg.m_dwID And &HFF
        ' The parent network takes precedence over the optional argument; with neither, nothing is
        ' queued and 0 is returned.
        If Not IsNothing(Me.Parent) Then
            tmpTP.networkID = Me.Parent
        ElseIf Not IsNothing(networkID) Then
            tmpTP.networkID = networkID
        Else
            tmpTP = Nothing
            Return 0
        End If
        tmpTP.state = StateEnum.INITIALIZED
        tmpTP.packetsAllowed = 0

        tmpTP.packetsSent = 0
        tmpTP.handshakeRecd = False
        ' Once added, the session may be taken by the TX thread at any time.
        tpMsgTxCollection.Add(tmpTP)
        tpIndex += 1
        tmpTP.ID = tpIndex
        Return tmpTP.ID
    End Function

    ''' <summary>
    ''' Reads the PGN from bytes 5 and 6, low byte first: &amp;HCA and &amp;HFE give &amp;HFECA.
    ''' </summary>
    Public Shared Function GetPGNFromTPCmdMsg(ByRef data() As Byte) As Integer
        Return CInt(data(6)) << 8 Or data(5)
    End Function

    ''' <summary>
    ''' CTS byte 2 is the next sequence number requested.
    ''' </summary>
    Public Shared Function GetNextPacketFromTPCTSMsg(ByRef data() As Byte) As Byte
        Return data(2)
    End Function

    ''' <summary>
    ''' CTS byte 1 is the number of packets allowed in this window.
    ''' </summary>
    Public Shared Function GetNumPacketsFromTPCTSMsg(ByRef data() As Byte) As Byte
        Return data(1)
    End Function

    ''' <summary>
    ''' RTS byte 3 is the total number of packets announced.
    ''' </summary>
    Public Shared Function GetTotalPacketsFromTPRTSMsg(ByRef data() As Byte) As Byte
        Return data(3)
    End Function

    ''' <summary>
    ''' Bytes 1 and 2, low byte first: &amp;H14 and &amp;H00 give 20.
    ''' </summary>
    Public Shared Function GetTotalBytesFromTPRTSMsg(ByRef data() As Byte) As Integer
        Return CInt(data(2)) << 8 Or data(1)
    End Function

    ''' <summary>
    ''' Looks up byte 1 of an ABORT in the shared reason table. Codes without an entry, such as
    ''' UNKNOWN, get no description, and the table is only filled once a TransportProtocol has been
    ''' constructed.
    ''' </summary>
    Public Shared Function GetAbortDescriptionFromTPCmdMsg(ByRef data() As Byte) As String
        If AbortReasonTable.ContainsKey(CType(data(1), TPAbortReasonEnum)) Then
            Return CType(AbortReasonTable(CType(data(1), TPAbortReasonEnum)), String)
        Else
            Return "" 'No description available
        End If
    End Function

    ''' <summary>
    ''' NONE has no entry, so it gets no description, as does any key looked up before an instance
    ''' has filled the table.
    ''' </summary>
    Public Shared Function GetDetailedAbortDescriptionFromTP(ByVal abortReason As TransportProtocol.AbortTableKeys) As String
        'returns the description of the abort reason
        Dim displayreason As String = ""
        If AbortDescriptionTable.ContainsKey(abortReason) Then
            displayreason = CType(AbortDescriptionTable.Item(abortReason), String)
        End If
        Return displayreason
    End Function


    ''' <summary>
    ''' Set by Dispose; the TX thread checks it once per loop pass.
    ''' </summary>
    Dim threadStop As Boolean
    Dim TPTxThread As Thread
    Dim TPTxTmr As New System.Timers.Timer
    ''' <summary>
    ''' Snapshot of the last session ended by a timeout; both timeout handlers set it, and Dispose
    ''' releases it.
    ''' </summary>
    Dim lastTPAbortedItem As tpMsg
    Public Event TPSessionComplete(ByRef info As tpMsg, ByVal ID As Integer, ByVal status As TPSessionStatus)
    Dim l_dataTransferByteCount As UInt32

    <CLSCompliant(False)>
    Public Property TP_TX_ByteCount As UInt32
        Get
            Return l_dataTransferByteCount
        End Get
        Set(value As UInt32)
            l_dataTransferByteCount = value
        End Set
    End Property

    ''' <summary>
    ''' Network this instance was created for; its MyAddress identifies frames meant for us, and
    ''' CTS, EOM_ACK and abort frames are sent on it.
    ''' </summary>
    <CLSCompliant(False)>
    Public ReadOnly Property Parent As Network
        Get
            Return myParent
        End Get
    End Property

    Dim tpMsgTxCollection As New System.Collections.Concurrent.BlockingCollection(Of tpMsg)

    ''' <summary>
    ''' True while the TX thread holds a session, from taking it off the queue until the pass after
    ''' it reaches COMPLETE.
    ''' </summary>
    Public ReadOnly Property TxInSession As Boolean
        Get
            If IsNothing(currentTpTxMsg) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

#Region "IDisposable Support"
    Private disposedValue As Boolean = False ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Stops the thread first and joins it, which can take one blocking step of the loop (a 250
        ' ms take, a 500 ms sleep or a 1250 ms wait). The timer, wait handle and queue are
        ' therefore disposed only after the thread has finished with them.
        If Not Me.disposedValue Then
            If disposing Then
                threadStop = True
                TPTxThread.Join()
                If Not IsNothing(Me.TPTxTmr) Then
                    TPTxTmr.Dispose()
                End If
                If Not IsNothing(Me.tpWaitHandle) Then
                    tpWaitHandle.Dispose()
                End If
                If Not IsNothing(tpMsgTxCollection) Then
                    ' CompleteAdding closes the queue to further sessions before it is disposed.
                    tpMsgTxCollection.CompleteAdding()
                    tpMsgTxCollection.Dispose()
                End If
                If Not IsNothing(Me.lastTPAbortedItem) Then
                    Me.lastTPAbortedItem.Dispose()
                End If
            End If
            ' Cleared even when disposing is False; the TX loop treats Nothing as having no queue.
            tpMsgTxCollection = Nothing
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
