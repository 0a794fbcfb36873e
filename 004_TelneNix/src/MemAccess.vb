Option Explicit On
Imports System.Threading
Imports LongCanMsgLib
Imports System.Collections.Concurrent

Public Class MemAccess
    Implements IDisposable
    ''' <summary>
    ''' Each request is split into chunks of at most 1784 bytes (223 * 8). MAClass.txBuffer is sized
    ''' from this value, and InitializeMAReqSession advances the pointer by it for each chunk.
    ''' </summary>
    Public CONST TP_MAX_DATA_SIZE As Integer = 223 * 8  'Implemented according to J1939/73 Section 19.5.2

    ''' <summary>
    ''' These values fill the 3-bit command field in bits 1-3 of byte 1 of the request frame.
    ''' GetDM14Command and GetDM14RequestString read the same field back, and all eight values 0-7
    ''' are defined.
    ''' </summary>
    Public Enum MACommandByteEnum As Integer
        MA_COMM_ERASE = 0
        MA_COMM_READ = 1
        MA_COMM_WRITE = 2
        MA_COMM_STATUS_REQ = 3
        MA_COMM_OP_COMPLETE = 4
        MA_COMM_OP_FAILED = 5
        MA_COMM_BOOT_LOAD = 6
        MA_COMM_EDCP_GEN = 7
    End Enum

    ''' <summary>
    ''' Sent as bit 4 of byte 1 of the request frame.
    ''' </summary>
    Public Enum MAPointerType As Integer
        MA_DIRECT_ACCESS = 0
        MA_SPATIAL_ACCESS = 1
    End Enum

    ''' <summary>
    ''' Outcome passed to MemAccessOPComplete. TIMEOUT comes from the abort timer and BUSY_PARTNER
    ''' from a busy response. SUCCESSFUL follows a completed read or write chunk with more queued in
    ''' its session, and SESSION_SUCCESS follows the last one. Erase and boot load completions
    ''' always report SUCCESSFUL.
    ''' </summary>
    Public Enum MAOpStatus As Integer
        SUCCESSFUL = 0
        TIMEOUT = 1
        BUSY_PARTNER = 2
        SESSION_SUCCESS = 3
    End Enum

    ''' <summary>
    ''' One memory access request, both as callers give it and as the state machine carries it.
    ''' lengthRequested travels as 11 bits (byte 0 plus three bits of byte 1). pointer travels as 24
    ''' bits in bytes 2-4 and pointerExtension as byte 5. An address of 254 makes the partner
    ''' address be looked up from name.
    ''' </summary>
    Public Structure MARequestStruct
        Public lengthRequested As Integer
        Public pointerType As MAPointerType
        Public command As MACommandByteEnum
        <CLSCompliant(False)> Public keyOrUserLevel As UInt16
        Public pointer As Integer
        Public pointerExtension As Byte
        Public address As Byte
        <CLSCompliant(False)> Public name As UInt64
        ''' <summary>
        ''' Filled from bytes 2-4 of a busy response before BUSY_PARTNER is raised.
        ''' </summary>
        Public EDCFailureIndicator As Integer
    End Structure

    ''' <summary>
    ''' Values of the 3-bit status field in bits 1-3 of byte 1 of a partner response. BUSY is
    ''' implicitly 1 and OP_FAILED 5, matching the keys of DM15StatusDefTable.
    ''' </summary>
    Private Enum MAResponseEnum As Integer
        PROCEED = 0
        BUSY
        OP_COMPLETE = 4
        OP_FAILED
    End Enum

    ''' <summary>
    ''' Per-request state, moved on by the transmit thread, MARxMsgHandler, the abort timer and
    ''' AbortTPMASession. The thread only acts on MA_READY_TO_START, MA_PROCEED_WITH_KEY,
    ''' MA_WAITING_FOR_DATA, MA_ABORT and MA_FINISHED. In the other states used, the request waits
    ''' for a partner frame or for the timer.
    ''' </summary>
    Public Enum MAStateEnum As Integer
        MA_NO_STATE
        MA_READY_TO_START
        MA_REQUESTED
        MA_PROCEED
        MA_WAITING_FOR_DATA
        MA_WAITING_FOR_ERASE
        MA_DATA_TRANSFERRED
        MA_OP_COMPLETE_TX
        MA_OP_COMPLETE_RX
        MA_OP_ERROR
        MA_PROCEED_WITH_KEY
        MA_PROCEED_WAIT_FOR_KEY
        MA_PROCEED_PROCESS_KEY
        MA_BOOTLOAD_OK
        MA_ABORT
        MA_FINISHED
    End Enum

    Private Structure MAWriteStruct
        Public address As Integer
        Public value As Byte
        Public updated As Byte
    End Structure

    ''' <summary>
    ''' Raised with the request, its txBuffer, the session ID returned by InitializeMAReqSession and
    ''' the outcome. For reads, txBuffer holds the received data and lengthRequested is updated to
    ''' the received count. Every raise happens while maMutex is held, so handlers run inside the
    ''' lock.
    ''' </summary>
    Public Event MemAccessOPComplete(ByRef info As MARequestStruct, ByRef data() As Byte, ByVal ID As Integer, status As MAOpStatus)
    Private threadRunning As Boolean
    Private myParent As ECUPartner
    ''' <summary>
    ''' Holds one inner queue per InitializeMAReqSession call. The thread moves one inner queue at a
    ''' time into currentQueue and runs its requests one by one through currentMA.
    ''' </summary>
    Private maQueue As New ConcurrentQueue(Of Queue(Of MAClass))
    Private currentMA As MAClass
    Private currentQueue As Queue(Of MAClass)
    Private currentQueueInitialLength As Integer
    ''' <summary>
    ''' Guards currentMA and its state across the transmit thread, MARxMsgHandler, the timer's
    ''' Elapsed handler and AbortTPMASession.
    ''' </summary>
    Private maMutex As Mutex
    ''' <summary>
    ''' Incremented once per InitializeMAReqSession call and stamped on every request of that call
    ''' as ID and sessionID. It starts at 0, so the first ID handed out is 1 and 0 is never a
    ''' session ID.
    ''' </summary>
    Private maIndex As Integer = 0
    Private MATxThread As System.Threading.Thread
    ''' <summary>
    ''' Started when a request is sent and given a new Interval at each later step. When it elapses,
    ''' the current request is reported as TIMEOUT and aborted.
    ''' </summary>
    Private MATmr As New Timers.Timer
    Private l_memaccess_instance_name As String
    ''' <summary>
    ''' Shared lookup tables for the shared string helpers. Each constructor rebuilds them, and they
    ''' are released when instanceCount shows the last instance disposed.
    ''' </summary>
    Private Shared EDCParamDefTable As Hashtable
    Private Shared DM15StatusDefTable As Hashtable
    Private Shared instanceCount As Integer
    ''' <summary>
    ''' Auto-reset signal that wakes the transmit thread early when a session is queued or a
    ''' received frame moves the state on.
    ''' </summary>
    Private txThreadWaitHandle As EventWaitHandle

    ''' <summary>
    ''' Runtime record for one chunk of a request: its wire fields, state, data buffer and owning
    ''' session ID.
    ''' </summary>
    Private Class MAClass
        Public maRequestMsg As MARequestStruct
        Public currentState As MAStateEnum
        Public txWaiting As Boolean
        Public stateTimeStampMs As Integer
        Public lastPointer As Integer
        Public prevWriteInfo As MAWriteStruct
        ''' <summary>
        ''' The VB array bound TP_MAX_DATA_SIZE + 1 gives 1786 elements. It holds write data to send
        ''' and also receives read data from the partner.
        ''' </summary>
        Public txBuffer(TP_MAX_DATA_SIZE + 1) As Byte
        Public tx As Boolean
        Public ID As Integer
        Public timeoutMs As Integer
        ''' <summary>
        ''' Passed to NetworkMgt.NetworkInfo on every transmit of this request.
        ''' </summary>
        Public networkKey As Object
        Public TPEventHandler As EventHandler
        Public sessionID As Object = Nothing
    End Class

    Public ReadOnly Property Parent As ECUPartner
        Get
            Parent = myParent
        End Get
    End Property

    ''' <summary>
    ''' Share of the current session's requests already taken off its queue; the request in progress
    ''' counts as taken. Example: 4 chunks queued, with two taken (one finished, one running),
    ''' leaves Count 2, giving (4 - 2) / 4 * 100 = 50.
    ''' </summary>
    Public ReadOnly Property GetMultiSessionCompletePercent As Single
        Get
            GetMultiSessionCompletePercent = 0
            If currentQueueInitialLength > 0 Then
                GetMultiSessionCompletePercent = CSng((currentQueueInitialLength - currentQueue.Count) / currentQueueInitialLength * 100)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Each new instance rebuilds the shared tables with the same fixed content. The transmit
    ''' thread is not started here but on the first InitializeMAReqSession call.
    ''' </summary>
    Public Sub New(ByRef parent As ECUPartner)
        myParent = parent
        ' Counts live instances so Dispose can release the shared tables along with the last one.
        Threading.Interlocked.Increment(instanceCount)
        threadRunning = False
        maMutex = New Mutex
        MATmr = New Timers.Timer
        EDCParamDefTable = New Hashtable
        DM15StatusDefTable = New Hashtable

        EDCParamDefTable.Clear()
        DM15StatusDefTable.Clear()

        ' Error codes are 24-bit values assembled from bytes 2-4 by GetEDCParam, and are looked up
        ' by GetDM15ResponseString and GetEDCParamString.
        EDCParamDefTable.Add(&H0, "No Error")
        EDCParamDefTable.Add(&H1, "Error NOT Identified")
        EDCParamDefTable.Add(&H2, "Currently processing for someone else")
        EDCParamDefTable.Add(&H10, "Currently processing Erase Request")
        EDCParamDefTable.Add(&H11, "Currently processing Read Request")
        EDCParamDefTable.Add(&H12, "Currently processing Write Request")
        EDCParamDefTable.Add(&H13, "Currently processing Status Request")
        EDCParamDefTable.Add(&H16, "Currently processing Boot Load Request")
        EDCParamDefTable.Add(&H17, "Currently processing EDCP Generation Request")
        EDCParamDefTable.Add(&H1F, "Currently processing unspecified request from this address")
        EDCParamDefTable.Add(&H21, "RAM did not verify on Write")
        EDCParamDefTable.Add(&H22, "FLASH did not verify on Write")
        EDCParamDefTable.Add(&H23, "PROM did not verify on Write")
        EDCParamDefTable.Add(&H24, "Internal Failure")
        EDCParamDefTable.Add(&H100, "Addressing or DATA General Error")
        EDCParamDefTable.Add(&H101, "Address not on valid boundary")
        EDCParamDefTable.Add(&H102, "Length not valid for memory structure or operation")
        EDCParamDefTable.Add(&H105, "Requested operation required prior erase of program memory")
        EDCParamDefTable.Add(&H1001, "Security Error - Invalid Password")
        EDCParamDefTable.Add(&H1003, "Security Error - Invalid Key/Seed")
        EDCParamDefTable.Add(&HFFFFFF, "No Error Indicator Available")

        ' Keyed by the 3-bit status from GetDM15Status; the keys match MAResponseEnum.
        DM15StatusDefTable.Add(&H0, "Proceed")
        DM15StatusDefTable.Add(&H1, "Busy")
        DM15StatusDefTable.Add(&H4, "OP Complete")
        DM15StatusDefTable.Add(&H5, "OP Failed")

        currentQueueInitialLength = 0

        If IsNothing(txThreadWaitHandle) Then
            txThreadWaitHandle = New EventWaitHandle(False, EventResetMode.AutoReset)
        End If
    End Sub

    Public Property MemAccess_Instance_Name() As String
        Get
            Return l_memaccess_instance_name
        End Get
        Set(ByVal value As String)
            l_memaccess_instance_name = value
        End Set
    End Property

    ''' <summary>
    ''' Handles one incoming frame. Bits 16-23 of the identifier select the message type, bits 8-15
    ''' must equal this node's address, and bits 0-7 must be the partner of the current request. A
    ''' matching response moves currentMA's state on and re-arms the timer, and a data frame fills
    ''' txBuffer. Each change signals the transmit thread, which sends any follow-up frame.
    ''' </summary>
    Public Sub MARxMsgHandler(ByRef lMsg As LongCANMsg)
        ' For identifier &H18D8F203, pgn is &HD8, the destination (bits 8-15) is &HF2 and the
        ' source (bits 0-7) is &H03.
        Dim pgn As Integer = (lMsg.m_dwID >> 16) And &HFF

        Select Case pgn
            Case &HD7, &HD8, &HD9
                ' If the lock is not free within 250 ms, the frame is dropped without effect.
                If maMutex.WaitOne(250) Then
                    ' &HD9 frames use the request format this class sends; here they change
                    ' nothing.
                    If pgn = &HD9 Then
                        'Not sure what this one is
                    ElseIf pgn = &HD8 And Not IsNothing(currentMA) Then
                        'This PGN is the typical response from a partner
                        If GetMAPartnerAddress(currentMA.maRequestMsg) = (lMsg.m_dwID And &HFF) And (((lMsg.m_dwID >> 8) And &HFF) = Parent.Parent.MyAddress) Then
                            'This is from the partner that I requested
                            If Not IsNothing(currentMA) Then
                                ' Status is bits 1-3 of byte 1. Values 2, 3, 6 and 7 match none of
                                ' the branches below and leave the state as it is.
                                Dim response As MemAccess.MAResponseEnum = CType((lMsg.m_bData(1) >> 1) And 7, MemAccess.MAResponseEnum)
                                If currentMA.currentState = MemAccess.MAStateEnum.MA_REQUESTED Then
                                    If response = MemAccess.MAResponseEnum.PROCEED Then
                                        ' Bytes 6-7 are little endian: byte 6 = &H34 and byte 7 =
                                        ' &H12 give &H1234.
                                        Dim key As Integer = ((lMsg.m_bData(7) And &HFF) << 8) Or (lMsg.m_bData(6) And &HFF)
                                        If key = &HFFFF Then
                                            'No key required for this operation
                                            If currentMA.maRequestMsg.command = MemAccess.MACommandByteEnum.MA_COMM_ERASE Then
                                                ' Erase gets 20 s for its final response. Setting
                                                ' Interval on the running timer restarts its
                                                ' countdown, so each assignment sets a new deadline.
                                                MATmr.Interval = 20000
                                                currentMA.stateTimeStampMs = 0
                                                currentMA.currentState = MemAccess.MAStateEnum.MA_WAITING_FOR_ERASE
                                            ElseIf currentMA.maRequestMsg.command = MemAccess.MACommandByteEnum.MA_COMM_BOOT_LOAD Then
                                                MATmr.Interval = 250
                                                currentMA.stateTimeStampMs = 0
                                                currentMA.currentState = MemAccess.MAStateEnum.MA_BOOTLOAD_OK
                                            Else
                                                ' The timeout is 50 ms per 8 bytes, with a minimum
                                                ' of 2 s. Example: 1784 bytes gives 1784 * 50 / 8 =
                                                ' 11150 ms, while 100 bytes gives 625, raised to
                                                ' 2000.
                                                Dim timeoutMs As Integer = currentMA.maRequestMsg.lengthRequested * 50 / 8
                                                If timeoutMs < 2000 Then timeoutMs = 2000
                                                MATmr.Interval = timeoutMs
                                                currentMA.stateTimeStampMs = 0
                                                ' Reads now wait for the data frame; writes are sent
                                                ' on the thread's next pass.
                                                currentMA.currentState = MemAccess.MAStateEnum.MA_WAITING_FOR_DATA
                                            End If
                                        Else
                                            'This device requires a key. Next state must be to respond with the key.
                                            MATmr.Interval = 250
                                            currentMA.stateTimeStampMs = 0
                                            ' The partner's value is kept and sent back in bytes
                                            ' 6-7 of the next request by the thread's
                                            ' MA_PROCEED_WITH_KEY step.
                                            currentMA.maRequestMsg.keyOrUserLevel = key
                                            currentMA.currentState = MemAccess.MAStateEnum.MA_PROCEED_WITH_KEY
                                        End If
                                        ' Wakes the thread so any follow-up frame (write data or
                                        ' the key request) goes out without waiting out the poll
                                        ' interval.
                                        txThreadWaitHandle.Set()
                                    ElseIf response = MemAccess.MAResponseEnum.BUSY Then
                                        ' The timer is stopped first so it cannot also report
                                        ' TIMEOUT for this request.
                                        MATmr.Enabled = False
                                        currentMA.maRequestMsg.EDCFailureIndicator = MemAccess.GetEDCParam(lMsg.m_bData)
                                        ' After BUSY_PARTNER, the thread's MA_ABORT step drops
                                        ' this request and the rest of its session.
                                        RaiseEvent MemAccessOPComplete(currentMA.maRequestMsg, currentMA.txBuffer, currentMA.ID, MemAccess.MAOpStatus.BUSY_PARTNER)
                                        currentMA.currentState = MemAccess.MAStateEnum.MA_ABORT
                                        txThreadWaitHandle.Set()
                                    End If
                                Else
                                    ' After a data transfer, only an OP_COMPLETE response ends the
                                    ' request; any other response leaves the state and timer
                                    ' unchanged.
                                    If currentMA.currentState = MemAccess.MAStateEnum.MA_DATA_TRANSFERRED Then
                                        If response = MemAccess.MAResponseEnum.OP_COMPLETE Then
                                            'Send an acknowledge that the result was received properly
                                            Dim txMsg As New LongCANMsg(8, Nothing) With {.m_dwID = &H18D90000 Or (CInt(GetMAPartnerAddress(currentMA.maRequestMsg)) << 8), .m_bDLC = 8}
                                            txMsg.m_bData(0) = currentMA.maRequestMsg.lengthRequested And &HFF
                                            ' The acknowledgment repeats the length in byte 0 and
                                            ' in the top three bits of byte 1. &H8 places
                                            ' MA_COMM_OP_COMPLETE (4) in bits 1-3, and &H11 sets
                                            ' bit 0 and the bit 4 position that requests use for
                                            ' the pointer type.
                                            txMsg.m_bData(1) = ((currentMA.maRequestMsg.lengthRequested >> 3) And &HE0) Or &H11 Or &H8
                                            txMsg.m_bData(2) = 0
                                            txMsg.m_bData(3) = 0
                                            txMsg.m_bData(4) = 0
                                            txMsg.m_bData(5) = 0
                                            txMsg.m_bData(6) = 0
                                            txMsg.m_bData(7) = 0
                                            MATmr.Enabled = False
                                            NetworkMgt.TxMsgHandler(txMsg, Parent)
                                            ' Count is what remains after currentMA was dequeued,
                                            ' so zero means this was the last request of the
                                            ' session.
                                            If currentQueue.Count <> 0 Then
                                                RaiseEvent MemAccessOPComplete(currentMA.maRequestMsg, currentMA.txBuffer, currentMA.ID, MemAccess.MAOpStatus.SUCCESSFUL)
                                            Else
                                                RaiseEvent MemAccessOPComplete(currentMA.maRequestMsg, currentMA.txBuffer, currentMA.ID, MemAccess.MAOpStatus.SESSION_SUCCESS)
                                            End If
                                            ' MA_FINISHED lets the thread release currentMA and,
                                            ' once the queue is empty, the session.
                                            currentMA.currentState = MemAccess.MAStateEnum.MA_FINISHED
                                            txThreadWaitHandle.Set()
                                        End If
                                    ElseIf currentMA.currentState = MemAccess.MAStateEnum.MA_WAITING_FOR_ERASE Or _
                                            currentMA.currentState = MemAccess.MAStateEnum.MA_BOOTLOAD_OK Then
                                        'This is the final partner response to an erase operation
                                        If response = MemAccess.MAResponseEnum.OP_COMPLETE Then
                                            'Send an acknowledge that the result was received properly
                                            Dim txMsg As New LongCANMsg(8, Nothing) With {.m_dwID = &H18D90000 Or (CInt(GetMAPartnerAddress(currentMA.maRequestMsg)) << 8), .m_bDLC = 8}
                                            txMsg.m_bData(0) = currentMA.maRequestMsg.lengthRequested And &HFF
                                            txMsg.m_bData(1) = ((currentMA.maRequestMsg.lengthRequested >> 3) And &HE0) Or &H11 Or &H8
                                            txMsg.m_bData(2) = 0
                                            txMsg.m_bData(3) = 0
                                            txMsg.m_bData(4) = 0
                                            txMsg.m_bData(5) = 0
                                            txMsg.m_bData(6) = 0
                                            txMsg.m_bData(7) = 0
                                            MATmr.Enabled = False
                                            NetworkMgt.TxMsgHandler(txMsg, Parent)
                                            ' Erase and boot load completions report SUCCESSFUL
                                            ' regardless of what remains queued.
                                            RaiseEvent MemAccessOPComplete(currentMA.maRequestMsg, currentMA.txBuffer, currentMA.ID, MemAccess.MAOpStatus.SUCCESSFUL)
                                            currentMA.currentState = MemAccess.MAStateEnum.MA_FINISHED
                                        End If
                                        ' Signalled for any response in these states, including
                                        ' responses that leave the state unchanged.
                                        txThreadWaitHandle.Set()
                                    End If
                                End If
                            End If
                        End If
                    ElseIf pgn = &HD7 Then
                        'This is the requested data from the partner
                        If Not IsNothing(currentMA) Then
                            If GetMAPartnerAddress(currentMA.maRequestMsg) = (lMsg.m_dwID And &HFF) And (((lMsg.m_dwID >> 8) And &HFF) = Parent.Parent.MyAddress) Then
                                'This is from the partner that I requested
                                If currentMA.currentState = MemAccess.MAStateEnum.MA_WAITING_FOR_DATA Then
                                    'First byte can be 255 or actual number of bytes sent
                                    If (lMsg.m_bDLC > 8) Then
                                        ' A frame longer than 8 bytes carries data from byte 1 on;
                                        ' DLC 101 copies 100 bytes into txBuffer(0..99). For
                                        ' direct reads, lengthRequested keeps the requested value.
                                        For i As Integer = 0 To lMsg.m_bDLC - 2
                                            currentMA.txBuffer(i) = lMsg.m_bData(i + 1)
                                        Next
                                        'For spatial read operations we have to adjust the size here
                                        If currentMA.maRequestMsg.pointerType = MAPointerType.MA_SPATIAL_ACCESS Then currentMA.maRequestMsg.lengthRequested = lMsg.m_bDLC - 1
                                    ElseIf (lMsg.m_bDLC > 0) Then
                                        ' In a single frame, byte 0 is the count. Byte 0 = 5
                                        ' copies bytes 1-5 into txBuffer(0..4) and sets
                                        ' lengthRequested to 5.
                                        For i As Integer = 0 To lMsg.m_bData(0) - 1
                                            currentMA.txBuffer(i) = lMsg.m_bData(i + 1)
                                        Next
                                        currentMA.maRequestMsg.lengthRequested = lMsg.m_bData(0)
                                    Else
                                        ' A frame with no bytes completes the read with zero
                                        ' length.
                                        currentMA.maRequestMsg.lengthRequested = 0
                                    End If
                                    ' From here, only the partner's OP_COMPLETE response ends the
                                    ' request.
                                    currentMA.currentState = MemAccess.MAStateEnum.MA_DATA_TRANSFERRED
                                    currentMA.stateTimeStampMs = 0
                                    txThreadWaitHandle.Set()
                                End If
                            End If
                        End If
                    End If
                    maMutex.ReleaseMutex()
                Else
                    '***************************
                    'Unable to obtain mutex
                    '***************************
                End If

            ' All other message types are ignored without taking the lock.
            Case Else
                '=============================================================================
                '=============================================================================
                ' Then must be a J1939/13 that is not addressed to my device
                ' We might want to log this event in the future
                '=============================================================================
                '=============================================================================
        End Select

    End Sub

    'Thread code here to process available MA data structures
    'All and fast calls to the CAN interface have to be
    'done with this task not a callback thread
    Private Sub Thread_MATxThread()
        ' Transmit loop: takes a session from maQueue, then its requests one at a time. On each
        ' pass it waits briefly for the signal, takes maMutex and performs the send or cleanup
        ' step for currentMA's state. Every outgoing frame is sent from here, except the
        ' acknowledgments sent by MARxMsgHandler. The loop runs until Dispose clears
        ' threadRunning.
        Dim txMsg As LongCANMsg
        threadRunning = True
        Dim i As Integer
        Dim indx As Integer = 0

        MATmr.Enabled = False
        ' The Elapsed handler is attached once per thread start. The timer stays off until the
        ' first request is sent.
        AddHandler MATmr.Elapsed, AddressOf MA_AbortTimer_Event

        Do
            ' Dispose sets maQueue to Nothing; after that the loop only sleeps until threadRunning
            ' ends it.
            If IsNothing(maQueue) Then
                Thread.Sleep(500)
            Else
                If IsNothing(currentQueue) Then
                    If maQueue.TryDequeue(currentQueue) Then
                        ' Records the session size for GetMultiSessionCompletePercent; it is 0
                        ' while idle.
                        currentQueueInitialLength = currentQueue.Count
                    Else
                        currentQueueInitialLength = 0
                        txThreadWaitHandle.WaitOne(500)
                    End If
                Else
                    If IsNothing(currentMA) Then
                        ' Requests run strictly in the order they were enqueued, one at a time.
                        If currentQueue.Count > 0 Then currentMA = currentQueue.Dequeue()
                    Else
                        Dim TMPTimeout As Integer
                        ' When NetworkMgt.MaTimeOverrideProp is set, each pass waits 1 ms instead
                        ' of 100 ms, both for the signal and for the lock.
                        If Not NetworkMgt.MaTimeOverrideProp Then
                            TMPTimeout = 100
                        Else
                            TMPTimeout = 1
                        End If

                        ' Returns early when InitializeMAReqSession or MARxMsgHandler signals. The
                        ' result is not checked, so the state is examined either way.
                        txThreadWaitHandle.WaitOne(TMPTimeout)

                        ' If the lock stays busy for the wait time, the pass is skipped and
                        ' retried.
                        If maMutex.WaitOne(TMPTimeout) Then
                            Select Case currentMA.currentState
                                Case MemAccess.MAStateEnum.MA_READY_TO_START

                                    ' The partner address goes in identifier bits 8-15, the same
                                    ' position MARxMsgHandler checks as the destination on
                                    ' incoming frames.
                                    txMsg = New LongCANMsg(8, Nothing) With {.m_dwID = &H18D90000 Or (CInt(GetMAPartnerAddress(currentMA.maRequestMsg)) << 8), .m_bDLC = 8}
                                    txMsg.m_bData(0) = currentMA.maRequestMsg.lengthRequested And &HFF
                                    ' Example: a direct read of 1784 (&H6F8) bytes gives byte 0 =
                                    ' &HF8 and byte 1 = &HC0 Or 0 Or 1 Or 2 = &HC3.
                                    ' GetRequestLength turns these back into &H6F8.
                                    txMsg.m_bData(1) = ((currentMA.maRequestMsg.lengthRequested >> 3) And &HE0) Or currentMA.maRequestMsg.pointerType << 4 Or 1 Or currentMA.maRequestMsg.command << 1
                                    ' The pointer is sent little endian in bytes 2-4, with the
                                    ' extension in byte 5.
                                    txMsg.m_bData(2) = currentMA.maRequestMsg.pointer And &HFF
                                    txMsg.m_bData(3) = (currentMA.maRequestMsg.pointer >> 8) And &HFF
                                    txMsg.m_bData(4) = (currentMA.maRequestMsg.pointer >> 16) And &HFF
                                    txMsg.m_bData(5) = currentMA.maRequestMsg.pointerExtension
                                    txMsg.m_bData(6) = 0
                                    txMsg.m_bData(7) = 0
                                    ' The partner has 5 s for its first response. The timer is
                                    ' enabled only here; later steps only change Interval.
                                    MATmr.Interval = 5000
                                    MATmr.Enabled = True
                                    currentMA.stateTimeStampMs = 0
                                    currentMA.currentState = MemAccess.MAStateEnum.MA_REQUESTED
                                    NetworkMgt.TxMsgHandler(txMsg, Parent, NetworkMgt.NetworkInfo(currentMA.networkKey))
                                Case MemAccess.MAStateEnum.MA_PROCEED_WITH_KEY

                                    ' Resends the same request frame, now carrying in bytes 6-7
                                    ' the value the partner returned, low byte first. The state
                                    ' returns to MA_REQUESTED, so the next response is handled
                                    ' like the first.
                                    txMsg = New LongCANMsg(8, Nothing) With {.m_dwID = &H18D90000 Or (CInt(GetMAPartnerAddress(currentMA.maRequestMsg)) << 8), .m_bDLC = 8}
                                    txMsg.m_bData(0) = currentMA.maRequestMsg.lengthRequested And &HFF
                                    txMsg.m_bData(1) = ((currentMA.maRequestMsg.lengthRequested >> 3) And &HE0) Or currentMA.maRequestMsg.pointerType << 4 Or 1 Or currentMA.maRequestMsg.command << 1
                                    txMsg.m_bData(2) = currentMA.maRequestMsg.pointer And &HFF
                                    txMsg.m_bData(3) = (currentMA.maRequestMsg.pointer >> 8) And &HFF
                                    txMsg.m_bData(4) = (currentMA.maRequestMsg.pointer >> 16) And &HFF
                                    txMsg.m_bData(5) = currentMA.maRequestMsg.pointerExtension
                                    txMsg.m_bData(6) = currentMA.maRequestMsg.keyOrUserLevel And &HFF
                                    txMsg.m_bData(7) = CType((currentMA.maRequestMsg.keyOrUserLevel >> 8), Byte)
                                    MATmr.Interval = 250
                                    currentMA.stateTimeStampMs = 0
                                    currentMA.currentState = MemAccess.MAStateEnum.MA_REQUESTED
                                    NetworkMgt.TxMsgHandler(txMsg, Parent, NetworkMgt.NetworkInfo(currentMA.networkKey))
                                Case MemAccess.MAStateEnum.MA_WAITING_FOR_DATA
                                    'Data stored in the object is the data to send
                                    If currentMA.maRequestMsg.command = MACommandByteEnum.MA_COMM_WRITE Then
                                        ' Up to 7 bytes fit in one 8-byte frame behind the count
                                        ' byte. Example: lengthRequested 3 sends 03 d0 d1 d2 FF FF
                                        ' FF FF.
                                        If currentMA.maRequestMsg.lengthRequested < 8 Then
                                            txMsg = New LongCANMsg(8, Nothing) With {.m_dwID = &H18D70000 Or (CInt(GetMAPartnerAddress(currentMA.maRequestMsg)) << 8), .m_bDLC = 8}
                                            txMsg.m_bData(0) = CByte(currentMA.maRequestMsg.lengthRequested)
                                            For i = 1 To 7
                                                If i > currentMA.maRequestMsg.lengthRequested Then
                                                    txMsg.m_bData(i) = &HFF
                                                Else
                                                    txMsg.m_bData(i) = currentMA.txBuffer(i - 1)
                                                End If
                                            Next
                                            ' Allows 250 ms for the partner's OP_COMPLETE
                                            ' response.
                                            MATmr.Interval = 250
                                            currentMA.stateTimeStampMs = 0
                                            currentMA.currentState = MemAccess.MAStateEnum.MA_DATA_TRANSFERRED
                                            NetworkMgt.TxMsgHandler(txMsg, Parent, NetworkMgt.NetworkInfo(currentMA.networkKey))
                                        Else
                                            'Need to do a transport protocol session
                                            txMsg = New LongCANMsg(currentMA.maRequestMsg.lengthRequested + 1, Nothing) With {.m_dwID = &H18D70000 Or (CInt(GetMAPartnerAddress(currentMA.maRequestMsg)) << 8), .m_bDLC = currentMA.maRequestMsg.lengthRequested + 1}
                                            ' Longer writes go out as one frame of lengthRequested
                                            ' + 1 bytes, with &HFF in byte 0 instead of the count,
                                            ' followed by the data; 1784 bytes gives a 1785-byte
                                            ' frame.
                                            txMsg.m_bData(0) = &HFF
                                            For i = 1 To currentMA.maRequestMsg.lengthRequested
                                                txMsg.m_bData(i) = currentMA.txBuffer(i - 1)
                                            Next
                                            ' Uses the same per-length timeout as a read of this
                                            ' size.
                                            Dim timeoutMs As Integer = currentMA.maRequestMsg.lengthRequested * 50 / 8
                                            If timeoutMs < 2000 Then timeoutMs = 2000
                                            MATmr.Interval = timeoutMs
                                            currentMA.stateTimeStampMs = 0
                                            currentMA.currentState = MemAccess.MAStateEnum.MA_DATA_TRANSFERRED
                                            ' Attached for each long write and removed in the
                                            ' MA_ABORT and MA_FINISHED steps; the handler body
                                            ' does nothing.
                                            AddHandler Parent.Parent.tp.TPSessionComplete, AddressOf TPSessionComplete
                                            NetworkMgt.TxMsgHandler(txMsg, Parent, NetworkMgt.NetworkInfo(currentMA.networkKey))
                                        End If
                                    End If

                                ' Sends a one-byte frame on &H18FFFF00, then drops currentMA and
                                ' the whole current session, including requests still queued in
                                ' it. The next pass takes the next session from maQueue.
                                Case MemAccess.MAStateEnum.MA_ABORT
                                    txMsg = New LongCANMsg(3, Nothing) With {.m_dwID = &H18FFFF00, .m_bDLC = 1}
                                    txMsg.m_bData(0) = &HFE

                                    NetworkMgt.TxMsgHandler(txMsg, Parent, NetworkMgt.NetworkInfo(currentMA.networkKey))
                                    Try
                                        ' Reads and short writes never attach the handler; the Try
                                        ' keeps cleanup going if removal throws.
                                        RemoveHandler Parent.Parent.tp.TPSessionComplete, AddressOf TPSessionComplete
                                    Catch ex As Exception
                                    End Try
                                    currentMA = Nothing
                                    currentQueue = Nothing

                                Case MemAccess.MAStateEnum.MA_FINISHED
                                    Try
                                        RemoveHandler Parent.Parent.tp.TPSessionComplete, AddressOf TPSessionComplete
                                    Catch ex As Exception
                                    End Try

                                    ' The session stays current while requests remain, so the next
                                    ' pass dequeues the next one.
                                    If (currentQueue.Count = 0) Then currentQueue = Nothing
                                    currentMA = Nothing
                            End Select
                            maMutex.ReleaseMutex()
                        Else
                            'Did not get a mutex
                        End If
                    End If
                End If
            End If
        Loop While threadRunning

    End Sub

    ''' <summary>
    ''' Reports TIMEOUT for the current request unless it already finished, and marks it MA_ABORT so
    ''' the thread drops the session. It waits on the lock without a limit, so it runs after any
    ''' step already in progress.
    ''' </summary>
    Private Sub MA_AbortTimer_Event(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)
        MATmr.Enabled = False
        maMutex.WaitOne()
        If Not IsNothing(currentMA) AndAlso currentMA.currentState <> MemAccess.MAStateEnum.MA_FINISHED Then
            RaiseEvent MemAccessOPComplete(currentMA.maRequestMsg, currentMA.txBuffer, currentMA.ID, MemAccess.MAOpStatus.TIMEOUT)
            currentMA.currentState = MemAccess.MAStateEnum.MA_ABORT
        End If
        maMutex.ReleaseMutex()
    End Sub

    'with this function, the main systems have no need to access the thread and interfere with the processing
    Public Function InitializeMAReqSession(ByRef maReqs As List(Of MARequestStruct), Optional ByVal timeoutMs As Integer = 2000, Optional ByRef data() As Byte = Nothing, Optional ByRef networkKey As Object = Nothing, Optional ByRef sessionKey As Object = Nothing) As Integer
        ' Builds one session from the list. Each request is split into chunks of at most
        ' TP_MAX_DATA_SIZE bytes, stamped with a new session ID, queued as one inner queue, and
        ' the thread is signalled; the thread itself is started on the first call. Returns the
        ' session ID, or 0 when a write of nonzero length comes without data, in which case
        ' nothing is queued.
        Dim enqueueMe As Queue(Of MAClass)

        If IsNothing(MATxThread) Then
            MATxThread = New Thread(AddressOf Thread_MATxThread)
            MATxThread.Name = "Mem Access for " & myParent.MyDescription
            MATxThread.Start()
        End If

        'All elements in this particular list will be processed AS.IF. they were one
        'Depending upon the request, we may need to break this into multiple sessions
        enqueueMe = New Queue(Of MAClass)
        Dim lengthRemain As Integer
        Dim pointerTmp As UInt32
        ' Offset into data across all chunks and all requests of the list, so data must hold the
        ' write lengths back to back.
        Dim runningDataSize As UInt32 = 0

        ' The ID is used up even when the call later returns 0.
        maIndex += 1
        For Each request In maReqs
            lengthRemain = request.lengthRequested
            ' Joins pointer and extension into one 32-bit value, so advancing by a chunk carries
            ' from the 24-bit pointer into the extension byte.
            pointerTmp = request.pointer Or (CUInt(request.pointerExtension) << 24)
            'zero byte length can only occur on read, status request
            If lengthRemain = 0 Then
                'Singular packets should be handled as single packets from
                'the external event handler

                'We need to add an item here for the read, status request
                Dim maClassItem As New MAClass
                ' A zero-length request becomes a single item, and no data is copied for it.
                maClassItem.sessionID = maIndex
                maClassItem.maRequestMsg.lengthRequested = 0
                maClassItem.maRequestMsg.pointerType = request.pointerType
                maClassItem.maRequestMsg.command = request.command
                maClassItem.maRequestMsg.keyOrUserLevel = request.keyOrUserLevel
                maClassItem.maRequestMsg.pointer = pointerTmp And &HFFFFFF
                maClassItem.maRequestMsg.pointerExtension = (pointerTmp >> 24) And &HFF
                maClassItem.maRequestMsg.address = request.address
                maClassItem.maRequestMsg.name = Me.Parent.name
                ' Any nonzero parent name forces address 254. The partner address is then looked
                ' up from the name table on every send and receive, and request.address is not
                ' used.
                If maClassItem.maRequestMsg.name <> 0 Then
                    maClassItem.maRequestMsg.address = 254
                End If
                maClassItem.tx = False
                maClassItem.currentState = MAStateEnum.MA_READY_TO_START
                maClassItem.timeoutMs = timeoutMs
                maClassItem.networkKey = networkKey

                If maClassItem.maRequestMsg.command = MACommandByteEnum.MA_COMM_WRITE Then
                    If Not IsNothing(data) Then
                        For i = 0 To maClassItem.maRequestMsg.lengthRequested - 1
                            maClassItem.txBuffer(i) = data(i + runningDataSize)
                        Next
                        maClassItem.tx = True
                        'Increment running data index
                        runningDataSize += maClassItem.maRequestMsg.lengthRequested
                    Else
                        'Write operation - no data - chuck it
                    End If
                Else
                    'Leave it here for the read operations
                End If
                'We are all done - enqueue
                enqueueMe.Enqueue(maClassItem)
                ' Setting ID after Enqueue still takes effect, because enqueueMe reaches the
                ' thread only at the end of the call.
                maClassItem.ID = maIndex
            Else
                'We will enter this loop one or more times dependingupon the length
                Do While lengthRemain <> 0
                    'Create a new MAStructure and fill it in
                    Dim maClassItem As New MAClass
                    maClassItem.sessionID = maIndex
                    ' Example: pointer &HFFFF00, extension 0, length 2000 gives a first chunk of
                    ' 1784 bytes at &HFFFF00 extension 0. pointerTmp then becomes &H10005F8, so
                    ' the second chunk is 216 bytes at &H0005F8 extension 1.
                    maClassItem.maRequestMsg.lengthRequested = Math.Min(TP_MAX_DATA_SIZE, lengthRemain)
                    lengthRemain -= maClassItem.maRequestMsg.lengthRequested
                    maClassItem.maRequestMsg.pointerType = request.pointerType
                    maClassItem.maRequestMsg.command = request.command
                    maClassItem.maRequestMsg.keyOrUserLevel = request.keyOrUserLevel
                    maClassItem.maRequestMsg.pointer = pointerTmp And &HFFFFFF
                    maClassItem.maRequestMsg.pointerExtension = (pointerTmp >> 24) And &HFF
                    maClassItem.maRequestMsg.address = request.address
                    maClassItem.maRequestMsg.name = Me.Parent.name
                    ' Advances by the full chunk size; only the last chunk of a request can be
                    ' shorter.
                    pointerTmp += TP_MAX_DATA_SIZE 'Increment our request pointer value
                    If maClassItem.maRequestMsg.name <> 0 Then
                        maClassItem.maRequestMsg.address = 254
                    End If
                    maClassItem.tx = False
                    maClassItem.currentState = MAStateEnum.MA_READY_TO_START
                    maClassItem.timeoutMs = timeoutMs
                    maClassItem.networkKey = networkKey


                    If maClassItem.maRequestMsg.command = MACommandByteEnum.MA_COMM_WRITE Then
                        ' Without data, the whole call returns 0 and discards the items built so
                        ' far for this list.
                        If Not IsNothing(data) Then
                            For i = 0 To maClassItem.maRequestMsg.lengthRequested - 1
                                ' Copies this chunk's slice of data; the second 1784-byte chunk of
                                ' the first request reads data(1784..3567).
                                maClassItem.txBuffer(i) = data(i + runningDataSize)
                            Next
                            maClassItem.tx = True
                            'Increment running data index
                            runningDataSize += maClassItem.maRequestMsg.lengthRequested
                        Else
                            'Write operation - no data - chuck it
                            Return 0
                        End If
                    Else
                        'Leave it here for the read operations
                    End If

                    'We are all done - enqueue
                    enqueueMe.Enqueue(maClassItem)
                    maClassItem.ID = maIndex
                Loop
            End If
        Next

        ' After Dispose has cleared maQueue, the session is not queued, but its ID is still
        ' returned.
        If Not IsNothing(maQueue) Then
            'Enqueue the whole list into a queue and execute it
            maQueue.Enqueue(enqueueMe)
            txThreadWaitHandle.Set()
        End If

        Return maIndex

    End Function

    'with this function, the main systems have no need to access the thread and interfere with the processing
    Public Function InitializeMAReqSession(ByRef maReq As MARequestStruct, Optional ByVal timeoutMs As Integer = 2000, Optional ByRef data() As Byte = Nothing, Optional ByRef networkKey As Object = Nothing, Optional ByRef sessionKey As Object = Nothing) As Integer
        ' Wraps a single request in a list, so it gets its own session ID.
        Dim maList As New List(Of MARequestStruct)
        maList.Add(maReq)
        Return InitializeMAReqSession(maList, timeoutMs, data, networkKey, sessionKey)
    End Function

    ''' <summary>
    ''' Acts only when ID belongs to the session now running: the current request and every request
    ''' still queued in it are set to MA_ABORT. The thread's next pass sends the abort frame and
    ''' drops the session, and no event is raised. IDs of sessions still waiting in maQueue are
    ''' ignored.
    ''' </summary>
    Public Sub AbortTPMASession(ByVal ID As Integer)

        'Is this the currently executing session?
        maMutex.WaitOne()
        If Not IsNothing(currentMA) AndAlso currentMA.ID = ID Then
            For Each tMa As MAClass In currentQueue
                tMa.currentState = MAStateEnum.MA_ABORT
            Next
            currentMA.currentState = MAStateEnum.MA_ABORT
        Else
            'Queued sessions that are not yet executing are left as they are
        End If
        maMutex.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Address 254 means the partner is looked up by name through the parent's name table; any
    ''' other value is used as is.
    ''' </summary>
    Private Function GetMAPartnerAddress(ByRef maRequestMsg As MARequestStruct) As Byte
        'Does a partner address need to be looked up here
        If maRequestMsg.address = 254 Then
            'Yes - look up a partner address
            GetMAPartnerAddress = Parent.Parent.GetAddressFromNameTable(maRequestMsg.name)
        Else
            'No - use the given address
            GetMAPartnerAddress = maRequestMsg.address
        End If

    End Function


    'Shared methods for processing DM14 and DM15 messages
    Public Shared Function GetDM15ResponseString(ByRef data() As Byte) As String

        ' Builds a readable summary of a partner response: the status name from bits 1-3 of byte
        ' 1, then extra detail by status. For PROCEED it describes bytes 6-7, and for BUSY it adds
        ' the error text from bytes 2-4 when byte 5 is 6. Returns only "MA.Response" when the
        ' tables are released or the status has no entry.
        GetDM15ResponseString = "MA.Response"
        Dim DM15Status As Integer
        DM15Status = GetDM15Status(data)

        If Not IsNothing(DM15StatusDefTable) Then
            If DM15StatusDefTable.ContainsKey(DM15Status) Then
                GetDM15ResponseString = GetDM15ResponseString + (" - " + DM15StatusDefTable(DM15Status))
                If DM15Status = &H0 Then 'PROCEED?
                    ' For bytes 6-7, the values 0, 1 and &HFFFF have fixed meanings here; any
                    ' other value is reported as a short key.
                    DM15Status = GetDM15Seed(data)
                    If DM15Status = &H0 Then 'Seed already completed?
                        'no key required
                        GetDM15ResponseString = GetDM15ResponseString + " - Seed already completed"
                    ElseIf DM15Status = &H1 Then
                        'proceed with key
                        GetDM15ResponseString = GetDM15ResponseString + " - Long Key Required"
                    ElseIf DM15Status = &HFFFF Then
                        'proceed without key
                        GetDM15ResponseString = GetDM15ResponseString + " - No Key Required"
                    Else
                        'proceed with seed
                        GetDM15ResponseString = GetDM15ResponseString + " - Short Key Required"
                    End If
                ElseIf DM15Status = &H1 Then 'BUSY??
                    Dim EDCError As Integer

                    If MemAccess.GetEDCPExtension(data) = 6 Then
                        EDCError = MemAccess.GetEDCParam(data)
                        If EDCParamDefTable.ContainsKey(EDCError) Then
                            GetDM15ResponseString = GetDM15ResponseString + (" - ERROR - " + EDCParamDefTable(EDCError))
                        End If
                    End If
                End If
            End If
        End If

    End Function

    Private Shared Function GetEDCPExtension(ByRef data() As Byte) As Integer
        GetEDCPExtension = data(5)
    End Function

    Private Shared Function GetEDCParam(ByRef data() As Byte) As Integer
        ' Bytes 2-4 are little endian: 01 10 00 gives &H1001, listed in the table as an invalid
        ' password error.
        GetEDCParam = CInt(data(4)) << 16 Or CInt(data(3)) << 8 Or data(2)
    End Function

    Private Shared Function GetDM15Status(ByRef data() As Byte) As Integer
        ' Reads bits 1-3 of byte 1, the same field as GetDM14Command: a response holds the status
        ' there and a request holds the command.
        GetDM15Status = CInt((data(1) >> 1)) And &H7
    End Function

    Public Shared Function GetDM14Command(ByRef data() As Byte) As Integer
        GetDM14Command = CInt((data(1) >> 1)) And &H7
    End Function

    Private Shared Function GetDM15Seed(ByRef data() As Byte) As Integer
        ' Byte 6 is the low byte and byte 7 the high byte.
        GetDM15Seed = (CInt(data(7)) << 8) Or CInt(data(6))
    End Function

    ''' <summary>
    ''' Byte 5, the pointer extension, becomes the top byte: bytes 2-5 = 00 10 00 01 give
    ''' &amp;H01001000.
    ''' </summary>
    <CLSCompliant(False)>
    Public Shared Function GetRequestedDirectAddress(ByRef data() As Byte) As UInt32
        GetRequestedDirectAddress = (CUInt(data(5)) << 24) Or (CUInt(data(4)) << 16) Or _
            (CUInt(data(3)) << 8) Or data(2)
    End Function

    ''' <summary>
    ''' Returns only the 24-bit pointer; GetDM14RequestString reports the extension separately as
    ''' the space.
    ''' </summary>
    <CLSCompliant(False)>
    Public Shared Function GetRequestedSpatialAddress(ByRef data() As Byte) As UInt32
        GetRequestedSpatialAddress = (CUInt(data(4)) << 16) Or _
            (CUInt(data(3)) << 8) Or data(2)
    End Function

    Public Shared Function GetRequestedPointerExtension(ByRef data() As Byte) As Byte
        GetRequestedPointerExtension = data(5)
    End Function

    ''' <summary>
    ''' Returns bit 4 of byte 1 in place, as 0 or &amp;H10. GetDM14RequestString only compares it
    ''' with MA_DIRECT_ACCESS.
    ''' </summary>
    Public Shared Function GetPointerType(ByRef data() As Byte) As MAPointerType
        GetPointerType = (data(1) And &H10)
    End Function

    ''' <summary>
    ''' Reverses the length packing of the request: byte 1 = &amp;HC3 and byte 0 = &amp;HF8 give
    ''' (&amp;HC0 &lt;&lt; 3) Or &amp;HF8 = &amp;H6F8, which is 1784.
    ''' </summary>
    Public Shared Function GetRequestLength(ByRef data() As Byte) As Integer
        GetRequestLength = ((data(1) And &HE0) << 3) Or data(0)
    End Function


    ''' <summary>
    ''' Describes a request frame. The cases cover all eight command values, so a suffix is always
    ''' appended. Erase lengths are reported as sectors and boot load shows only the address.
    ''' </summary>
    Public Shared Function GetDM14RequestString(ByRef data() As Byte) As String
        GetDM14RequestString = "MA.Request - "
        Select Case (data(1) >> 1) And 7
            Case MemAccess.MACommandByteEnum.MA_COMM_ERASE
                GetDM14RequestString = GetDM14RequestString + "Erase " + CStr(MemAccess.GetRequestLength(data)) + _
                " sectors @ 0x" + Hex(MemAccess.GetRequestedDirectAddress(data))
            Case MemAccess.MACommandByteEnum.MA_COMM_READ
                If MemAccess.GetPointerType(data) = MAPointerType.MA_DIRECT_ACCESS Then
                    GetDM14RequestString = GetDM14RequestString + "Read " + CStr(MemAccess.GetRequestLength(data)) + _
                       " bytes @ 0x" + Hex(MemAccess.GetRequestedDirectAddress(data))
                Else
                    GetDM14RequestString = GetDM14RequestString + "Read Object 0x" + Hex(MemAccess.GetRequestedSpatialAddress(data)) + _
                        " at SPACE 0x" + Hex(MemAccess.GetRequestedPointerExtension(data))
                End If
            Case MemAccess.MACommandByteEnum.MA_COMM_WRITE
                If MemAccess.GetPointerType(data) = MAPointerType.MA_DIRECT_ACCESS Then
                    GetDM14RequestString = GetDM14RequestString + "Write " + CStr(MemAccess.GetRequestLength(data)) + _
                      " bytes @ 0x" + Hex(MemAccess.GetRequestedDirectAddress(data))
                Else
                    GetDM14RequestString = GetDM14RequestString + "Write Object 0x" + Hex(MemAccess.GetRequestedSpatialAddress(data)) + _
                        " at SPACE 0x" + Hex(MemAccess.GetRequestedPointerExtension(data))
                End If
            Case MemAccess.MACommandByteEnum.MA_COMM_BOOT_LOAD
                GetDM14RequestString = GetDM14RequestString + "Boot Load @ 0x" + Hex(MemAccess.GetRequestedDirectAddress(data))
            Case MemAccess.MACommandByteEnum.MA_COMM_OP_COMPLETE
                GetDM14RequestString = GetDM14RequestString + "Operation Complete"
            Case MemAccess.MACommandByteEnum.MA_COMM_OP_FAILED
                GetDM14RequestString = GetDM14RequestString + "Operation Failed"
            Case MemAccess.MACommandByteEnum.MA_COMM_EDCP_GEN
                GetDM14RequestString = GetDM14RequestString + "EDCP Gen"
            Case MemAccess.MACommandByteEnum.MA_COMM_STATUS_REQ
                GetDM14RequestString = GetDM14RequestString + "Status Request"
        End Select

    End Function

    ''' <summary>
    ''' Returns "" for codes that are not in the table.
    ''' </summary>
    Public Shared Function GetEDCParamString(ByVal id As Integer) As String

        If EDCParamDefTable.ContainsKey(id) Then
            GetEDCParamString = CStr(EDCParamDefTable.Item(id))
        Else
            GetEDCParamString = ""
        End If
    End Function

    ''' <summary>
    ''' Attached during long writes, but has no body. Completion is therefore taken only from the
    ''' partner's response or from the timer.
    ''' </summary>
    Private Sub TPSessionComplete(ByRef info As TransportProtocol.tpMsg, ByVal ID As Integer, ByVal status As TransportProtocol.TPSessionStatus)

    End Sub

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Clears threadRunning and joins the thread, so it returns once the loop finishes its
        ' current pass. The timer and queue are released only on an explicit dispose, and the
        ' shared tables when the last instance goes. A second call changes nothing.
        If Not Me.disposedValue Then
            threadRunning = False
            If Not IsNothing(MATxThread) Then MATxThread.Join()

            If disposing Then
                If Not IsNothing(MATmr) Then MATmr.Dispose()
                ' With maQueue cleared, later InitializeMAReqSession calls return an ID but queue
                ' nothing.
                If Not IsNothing(maQueue) Then maQueue = Nothing
            End If

            ' The tables are shared: the last instance disposed clears them.
            If Threading.Interlocked.Decrement(instanceCount) = 0 Then
                If Not IsNothing(EDCParamDefTable) Then
                    EDCParamDefTable.Clear()
                    EDCParamDefTable = Nothing
                End If

                If Not IsNothing(DM15StatusDefTable) Then
                    DM15StatusDefTable.Clear()
                    DM15StatusDefTable = Nothing
                End If
            End If

        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) Above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
