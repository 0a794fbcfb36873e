' Runs a bootloader programming session with one device over the CAN network as a state machine
' held in programmingActivity. InitiatePropProgramming stores the target and the hex lines, sends
' the start command and arms PPTmr. RxMsgHandler then advances the state on reply codes &HD0 to
' &HD5, sending the erase command, the program command, each hex line and finally the reset
' command. SendHexFileBundle sends one non-empty hex line per call and then returns until an &HD4
' reply asks for the next, so the device paces the transfer. PPTmr's Elapsed handler runs on its
' own thread and retries or aborts the early states, touching the same programmingActivity and
' PPTmr as RxMsgHandler. Progress goes out through the shared ProgrammingStatus event.
Imports LongCanMsgLib

Public Class PropProgClass
    Private myParent As Network
    Public programData As HexFileInfoClass
    Public loadingHexFile As Boolean 'True when loading large file into array
    Private updateState As ProgrammingState
    ''' <summary>
    ''' Shared by RxMsgHandler, the timer handler and SendHexFileBundle: running gates all reply
    ''' handling, state picks which reply code is accepted, and lineIndex counts hex lines already
    ''' consumed, empty ones included.
    ''' </summary>
    Private programmingActivity As EasyProgrammingStruct
    Private ProgrammingThread As Threading.Thread
    Public J1939LoadHexFileThreadStop As Boolean
    Private loadHexFileWaitHandle As Threading.EventWaitHandle
    Private destinationAddr As Byte
    ''' <summary>
    ''' Holds the caller's list itself, not a copy, so lines the caller adds or removes during a
    ''' session change what is sent and the totals reported.
    ''' </summary>
    Private hexFileToSend As List(Of String)
    Private stopProgramming As Boolean = False
    ''' <summary>
    ''' One timer serves every timeout: 1 s while the bootloader is being started and 20 s after the
    ''' erase retry. It stays disabled until InitiatePropProgramming enables it.
    ''' </summary>
    Private PPTmr As New System.Timers.Timer
    Private retryAttempts As Integer = 0

    ''' <summary>
    ''' Listed in the order a session moves through them. RxMsgHandler has no Case for sendingData
    ''' or programmingComplete, so replies arriving in those states are ignored.
    ''' </summary>
    Public Enum ProgrammingState
        waitingForBootLoadEntry = 0
        waitingForStartResponse = 1
        waitingForEraseResponse = 2
        waitingForProgramStartResponse = 3
        waitingForACK = 4
        sendingData = 5
        waitingForProgramCompleteResponse = 6
        programmingComplete = 7
    End Enum

    Public Structure EasyProgrammingStruct
        Public running As Boolean
        Public state As ProgrammingState
        Public lineIndex As Long
    End Structure

    <CLSCompliant(False)>
    ReadOnly Property Parent As Network
        Get
            Return Me.myParent
        End Get
    End Property

    ''' <summary>
    ''' True from InitiatePropProgramming until the &amp;HD5 reply is handled or the timer aborts
    ''' the session.
    ''' </summary>
    ReadOnly Property IsProgramming As Boolean
        Get
            Return programmingActivity.running
        End Get
    End Property

    ''' <summary>
    ''' Shared, so every subscriber hears sessions from all instances. The arguments are a status
    ''' text, lines consumed so far, total lines and the current state; the abort report passes 0
    ''' for both counts.
    ''' </summary>
    Public Shared Event ProgrammingStatus(ByVal state As String, ByVal completeLines As Integer, ByVal totalLines As Integer, ByVal stateEnum As ProgrammingState)

    ''' <summary>
    ''' Only the two early states are retried. retryAttempts only grows on the bootloader-entry
    ''' path, and a retry is allowed while it is below 2. A timeout that is not retried, the
    ''' erase retry's included, aborts the session.
    ''' </summary>
    Private Sub PropProg_AbortTimer_Event(source As Object, e As System.Timers.ElapsedEventArgs)

        'If time elapsed...abort!
        PPTmr.Enabled = False

        ' Trace with no replies: start is sent at t=0 in waitingForBootLoadEntry. At 1 s the next
        ' branch resends start, moves to waitingForStartResponse and sets retryAttempts to 1. At 2
        ' s this branch sends erase and waits 20 s, and at 22 s the last branch aborts. An &HD0
        ' reply also moves to waitingForStartResponse without restarting the timer, so the same 1
        ' s expiry lands here.
        If Me.programmingActivity.state = ProgrammingState.waitingForStartResponse And Me.retryAttempts < 2 Then
            SendEraseApplicationMsg()
            RaiseEvent ProgrammingStatus("Retrying...Erasing", Me.programmingActivity.lineIndex, Me.hexFileToSend.Count, Me.programmingActivity.state)
            Me.programmingActivity.state = ProgrammingState.waitingForEraseResponse
            PPTmr.Interval = 20000
            PPTmr.Enabled = True

        ElseIf Me.programmingActivity.state = ProgrammingState.waitingForBootLoadEntry And Me.retryAttempts < 2 Then

            SendStartBootloaderMsg()

            RaiseEvent ProgrammingStatus("Retrying... Starting bootloader", Me.programmingActivity.lineIndex, Me.hexFileToSend.Count, Me.programmingActivity.state)
            Me.programmingActivity.state = ProgrammingState.waitingForStartResponse
            PPTmr.Interval = 1000
            PPTmr.Enabled = True
            retryAttempts = retryAttempts + 1

        ElseIf Me.programmingActivity.state = ProgrammingState.waitingForStartResponse Or Me.programmingActivity.state = ProgrammingState.waitingForBootLoadEntry Or Me.programmingActivity.state = ProgrammingState.waitingForEraseResponse Then
            Me.programmingActivity.running = False
            RaiseEvent ProgrammingStatus("Programming Unsuccessful...Aborting!", 0, 0, Me.programmingActivity.state)
        End If
    End Sub

    ''' <summary>
    ''' Called for each received frame. It acts only while a session runs and only on frames passing
    ''' the ID check below, and it reads byte 0 as the reply code the current state expects. A code
    ''' that does not match the state is dropped without touching the timer.
    ''' </summary>
    Public Sub RxMsgHandler(ByRef myMsg As LongCANMsg)

        If Me.programmingActivity.running = True Then
            Dim pgnFromMsg As Integer = myMsg.m_dwID Mod &H10000
            ' For us, only care if we have a P2
            If (myMsg.m_dwID Mod &H8000) = &H10F1 Then
                Select Case Me.programmingActivity.state
                    Case ProgrammingState.waitingForBootLoadEntry

                        ' An &HD0 reply resends the start command while the 1 s timer armed by
                        ' InitiatePropProgramming keeps running. If no &HD1 comes within that
                        ' time, the timer handler's erase retry follows.
                        If myMsg.m_bData(0) = &HD0 Then  'Send start bootloader msg
                            SendStartBootloaderMsg()
                            programmingActivity.state = ProgrammingState.waitingForStartResponse
                            RaiseEvent ProgrammingStatus("Starting bootloader", Me.programmingActivity.lineIndex, Me.hexFileToSend.Count, Me.programmingActivity.state)

                        ElseIf myMsg.m_bData(0) = &HD1 Then 'Receive bootloader started msg

                            RaiseEvent ProgrammingStatus("Bootloader started", Me.programmingActivity.lineIndex, Me.hexFileToSend.Count, Me.programmingActivity.state)
                            ' Stopping the timer here leaves the erase step with no timeout on
                            ' this path; only the timer's own erase retry arms the 20 s wait.
                            PPTmr.Enabled = False

                            'Move to waitingForEraseResponse state and send the erase msg
                            SendEraseApplicationMsg()
                            programmingActivity.state = ProgrammingState.waitingForEraseResponse
                            RaiseEvent ProgrammingStatus("Waiting for erase response", Me.programmingActivity.lineIndex, Me.hexFileToSend.Count, Me.programmingActivity.state)

                        End If

                    Case ProgrammingState.waitingForStartResponse

                        If myMsg.m_bData(0) = &HD1 Then 'Receive bootloader started msg
                            PPTmr.Enabled = False

                            'Move to waitingForEraseResponse state and send the erase msg
                            SendEraseApplicationMsg()
                            programmingActivity.state = ProgrammingState.waitingForEraseResponse
                            RaiseEvent ProgrammingStatus("Erasing", Me.programmingActivity.lineIndex, Me.hexFileToSend.Count, Me.programmingActivity.state)

                        End If

                    Case ProgrammingState.waitingForEraseResponse

                        ' State is set before the program command goes out, so an &HD3 reply is
                        ' matched by the next Case. If the erase came from the timer retry, the 20
                        ' s timer may still run, and its later expiry matches no branch.
                        If myMsg.m_bData(0) = &HD2 Then 'Rx of erase complete response
                            'Move to programming start state and send program msg
                            programmingActivity.state = ProgrammingState.waitingForProgramStartResponse
                            RaiseEvent ProgrammingStatus("Erase complete", Me.programmingActivity.lineIndex, Me.hexFileToSend.Count, Me.programmingActivity.state)

                            SendProgramHexFileMsg()
                        End If

                    Case ProgrammingState.waitingForProgramStartResponse

                        ' &HD3 restarts the line counter and sends the first non-empty line. The
                        ' event afterwards reports the state SendHexFileBundle left: waitingForACK
                        ' or waitingForProgramCompleteResponse.
                        If myMsg.m_bData(0) = &HD3 Then 'Rx of program start response
                            InitializeHexFileTX()
                            SendHexFileBundle()
                            RaiseEvent ProgrammingStatus("Programming...", Me.programmingActivity.lineIndex, Me.hexFileToSend.Count, Me.programmingActivity.state)
                        End If

                    Case ProgrammingState.waitingForACK
                        ' Each &HD4 acknowledges the previous line and triggers the next one.
                        If myMsg.m_bData(0) = &HD4 Then
                            'Send hex file
                            SendHexFileBundle()

                        Else
                            Dim returnedValue As Integer
                            Dim prevReturnedValue As Integer
                            returnedValue = myMsg.m_bData(0)
                            returnedValue = returnedValue << 8 Or myMsg.m_bData(1)
                            prevReturnedValue = myMsg.m_bData(2)
                            prevReturnedValue = prevReturnedValue << 8 Or myMsg.m_bData(3)

                        End If

                    Case ProgrammingState.waitingForProgramCompleteResponse

                        ' lineIndex is zeroed before the event, so the completion report shows 0
                        ' of the total lines. running is cleared after the reset command, so later
                        ' frames are ignored.
                        If myMsg.m_bData(0) = &HD5 Then
                            programmingActivity.lineIndex = 0
                            programmingActivity.state = ProgrammingState.programmingComplete
                            RaiseEvent ProgrammingStatus("Programming Complete", Me.programmingActivity.lineIndex, Me.hexFileToSend.Count, Me.programmingActivity.state)

                            SendResetMsg()
                            programmingActivity.running = False
                        End If
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends a one-byte &amp;HBF frame to every address key in propPIDTable, in the order its
    ''' enumerator yields them; nothing is sent when the table is Nothing.
    ''' </summary>
    Public Sub SendPropCalRequests()
        If Not IsNothing(propPIDTable) Then

            Dim propPID As DictionaryEntry
            Dim myTxMsg As LongCanMsgLib.LongCANMsg
            Dim tblEnumerator As IDictionaryEnumerator = propPIDTable.GetEnumerator

            While tblEnumerator.MoveNext
                propPID = tblEnumerator.Current

                myTxMsg = New LongCanMsg(&H1)
                myTxMsg.m_bData(0) = &HBF
                myTxMsg.m_bDLC = 1
                ' The key goes into ID bits 8 to 15: key &H25 gives &H18EF2510.
                myTxMsg.m_dwID = &H18EF0010 Or (CInt(propPID.Key) << 8)

                NetworkMgt.TxMsgHandler(myTxMsg, , Me.Parent)

            End While
        End If
    End Sub
    ''' <summary>
    ''' Initialize parameters for hex file programming
    ''' </summary>
    ''' <param name="destAddress">Destination Address</param>
    ''' <param name="fileData">A list of strings for each line (Intel hex format only)</param>
    ''' <remarks></remarks>
    Public Sub InitiatePropProgramming(ByVal destAddress As Byte, ByRef fileData As List(Of String))
        ' Resetting here gives every session the full retry allowance the timer handler checks.
        retryAttempts = 0

        ' running and state are set before anything is sent, so RxMsgHandler accepts replies to
        ' the frames sent below.
        Me.programmingActivity.running = True
        Me.programmingActivity.state = ProgrammingState.waitingForBootLoadEntry
        destinationAddr = destAddress
        hexFileToSend = fileData

        'Passing these associations to device makes it possible with multiple controllers...

        If (Not destAddress = &HF1) Then
            Dim myTxMsg As New LongCanMsg(8)  'Passing these associations to device makes it possible with multiple controllers.

            ' Destination goes into ID bits 8 to 15: &H25 gives &H18EF2510. The whole frame is
            ' skipped when destAddress is &HF1.
            myTxMsg.m_dwID = &H18EF0010 Or (CInt(destinationAddr) << 8)
            myTxMsg.m_bDLC = 1
            myTxMsg.m_bData(0) = &HF1

            myTxMsg.m_bData(1) = &HFF 'Control byte
            myTxMsg.m_bData(2) = &HFF 'Byte to be controlled
            myTxMsg.m_bData(3) = &HFF 'Control byte
            myTxMsg.m_bData(4) = &HFF 'Control byte
            myTxMsg.m_bData(5) = &HFF 'Control byte
            myTxMsg.m_bData(6) = &HFF 'Control byte
            myTxMsg.m_bData(7) = &HFF 'Control byte
            NetworkMgt.TxMsgHandler(myTxMsg, , Me.Parent)
            ' Blocks the calling thread 50 ms, so this frame precedes the start command by at
            ' least that gap.
            System.Threading.Thread.Sleep(50)
        End If

        ' The state is already waitingForBootLoadEntry, so a &HD0 or &HD1 reply drives the next
        ' step; without one the timer retries the start after 1 s.
        SendStartBootloaderMsg()
        PPTmr.Interval = 1000
        PPTmr.Enabled = True

    End Sub

    ''' <summary>
    ''' Sends the fixed 8-byte start command to &amp;H18EFF110, the ID every bootloader-step command
    ''' here uses. It changes no state; InitiatePropProgramming, the &amp;HD0 branch and the timer
    ''' retry each set state themselves.
    ''' </summary>
    Public Sub SendStartBootloaderMsg()

        Dim myTxMsg As New LongCanMsg(8)

        myTxMsg.m_dwID = &H18EFF110
        myTxMsg.m_bDLC = 8
        myTxMsg.m_bData(0) = &H3C 'Start bootloader cmd
        myTxMsg.m_bData(1) = &H53
        myTxMsg.m_bData(2) = &H74
        myTxMsg.m_bData(3) = &H61
        myTxMsg.m_bData(4) = &H72
        myTxMsg.m_bData(5) = &H74
        myTxMsg.m_bData(6) = &H3E
        myTxMsg.m_bData(7) = &H0

        NetworkMgt.TxMsgHandler(myTxMsg, , Me.Parent)

    End Sub

    ''' <summary>
    ''' The program command spans two frames with a 2 ms pause between them; the second frame
    ''' carries &amp;H3E and then seven zero bytes. RxMsgHandler then waits for &amp;HD3.
    ''' </summary>
    Private Sub SendProgramHexFileMsg()

        Dim myTxMsg As New LongCanMsg(8)

        myTxMsg.m_dwID = &H18EFF110
        myTxMsg.m_bDLC = 8
        myTxMsg.m_bData(0) = &H3C 'Setup for programming <Program>
        myTxMsg.m_bData(1) = &H50
        myTxMsg.m_bData(2) = &H72
        myTxMsg.m_bData(3) = &H6F
        myTxMsg.m_bData(4) = &H67
        myTxMsg.m_bData(5) = &H72
        myTxMsg.m_bData(6) = &H61
        myTxMsg.m_bData(7) = &H6D
        NetworkMgt.TxMsgHandler(myTxMsg, , Me.Parent)
        System.Threading.Thread.Sleep(2)

        myTxMsg.m_dwID = &H18EFF110
        myTxMsg.m_bDLC = 8
        myTxMsg.m_bData(0) = &H3E 'Setup for programming >
        myTxMsg.m_bData(1) = &H0
        myTxMsg.m_bData(2) = &H0
        myTxMsg.m_bData(3) = &H0
        myTxMsg.m_bData(4) = &H0
        myTxMsg.m_bData(5) = &H0
        myTxMsg.m_bData(6) = &H0
        myTxMsg.m_bData(7) = &H0
        NetworkMgt.TxMsgHandler(myTxMsg, , Me.Parent)

    End Sub

    ''' <summary>
    ''' Single-frame erase command, sent after &amp;HD1 or by the timer retry; RxMsgHandler then
    ''' waits for &amp;HD2.
    ''' </summary>
    Private Sub SendEraseApplicationMsg()

        Dim myTxMsg As New LongCanMsg(8)

        myTxMsg.m_dwID = &H18EFF110
        myTxMsg.m_bDLC = 8
        myTxMsg.m_bData(0) = &H3C 'Erase application region
        myTxMsg.m_bData(1) = &H45
        myTxMsg.m_bData(2) = &H72
        myTxMsg.m_bData(3) = &H61
        myTxMsg.m_bData(4) = &H73
        myTxMsg.m_bData(5) = &H65
        myTxMsg.m_bData(6) = &H3E
        myTxMsg.m_bData(7) = &H0

        NetworkMgt.TxMsgHandler(myTxMsg, , Me.Parent)

    End Sub

    ''' <summary>
    ''' Restarts streaming at the first hex line; called when &amp;HD3 arrives.
    ''' </summary>
    Sub InitializeHexFileTX()

        programmingActivity.lineIndex = 0

    End Sub


    ''' <summary>
    ''' Sends the next non-empty line and returns, leaving state at waitingForACK or, after the last
    ''' line, waitingForProgramCompleteResponse. Characters go out as their codes, 8 per frame: a
    ''' 43-character line gives five full frames and then a frame of 3 characters plus &amp;HA with
    ''' DLC 4. A line whose length is a multiple of 8 ends on a full frame with no &amp;HA.
    ''' </summary>
    Sub SendHexFileBundle()

        Dim hexFileLine As String
        Dim charCount As Integer

        Dim strIndex As Integer

        Dim myTxMsg As New LongCanMsg(8)
        ' While this is set, RxMsgHandler has no matching Case, so replies arriving mid-line are
        ' dropped.
        programmingActivity.state = ProgrammingState.sendingData

        myTxMsg.m_dwID = &H18EFF110

        Do Until (programmingActivity.lineIndex = hexFileToSend.Count) Or stopProgramming

            hexFileLine = hexFileToSend(programmingActivity.lineIndex)
            ' Advanced before sending, so lineIndex counts lines consumed, empty ones included,
            ' and equals Count right after the last line.
            programmingActivity.lineIndex += 1

            If hexFileLine = "" Then
                Continue Do
            End If
            charCount = 0
            strIndex = 0
            'fully process the current hex file line
            While strIndex < hexFileLine.Length
                myTxMsg.m_bData(charCount) = Asc(hexFileLine.Substring(strIndex, 1))
                strIndex += 1
                charCount += 1

                If (charCount = 8) And (strIndex < hexFileLine.Length) Then
                    myTxMsg.m_bDLC = 8
                    NetworkMgt.TxMsgHandler(myTxMsg, , Me.Parent)
                    charCount = 0
                Else
                    If (charCount = 8) And (strIndex = hexFileLine.Length) Then
                        myTxMsg.m_bDLC = 8

                        NetworkMgt.TxMsgHandler(myTxMsg, , Me.Parent)

                        ' Comparing against Count decides the next expected reply: &HD5 after the
                        ' last line, &HD4 otherwise.
                        If Me.programmingActivity.lineIndex = Me.hexFileToSend.Count Then
                            Me.programmingActivity.state = ProgrammingState.waitingForProgramCompleteResponse
                        Else
                            Me.programmingActivity.state = ProgrammingState.waitingForACK
                        End If
                        RaiseEvent ProgrammingStatus("Programming...", Me.programmingActivity.lineIndex, Me.hexFileToSend.Count, Me.programmingActivity.state)

                        Exit Sub

                    ElseIf (Not (charCount = 8)) And (strIndex = hexFileLine.Length) Then

                        myTxMsg.m_bData(charCount) = &HA 'control byte
                        myTxMsg.m_bDLC = charCount + 1

                        NetworkMgt.TxMsgHandler(myTxMsg, , Me.Parent)

                        If Me.programmingActivity.lineIndex = Me.hexFileToSend.Count Then
                            Me.programmingActivity.state = ProgrammingState.waitingForProgramCompleteResponse
                        Else
                            Me.programmingActivity.state = ProgrammingState.waitingForACK
                        End If
                        RaiseEvent ProgrammingStatus("Programming...", Me.programmingActivity.lineIndex, Me.hexFileToSend.Count, Me.programmingActivity.state)

                        Exit Sub

                    End If
                End If
            End While

        Loop
        ' Reached when the remaining lines are all empty or hexFileToSend is empty. Nothing more
        ' is sent, yet the state still moves to waiting for &HD5. If stopProgramming ended the
        ' loop early, the state stays sendingData.
        If Me.programmingActivity.lineIndex = Me.hexFileToSend.Count Then
            Me.programmingActivity.state = ProgrammingState.waitingForProgramCompleteResponse
        End If

    End Sub

    ''' <summary>
    ''' Sends every line of hexList in one pass without waiting for &amp;HD4 replies. Each line ends
    ''' with &amp;HA, placed in the last frame when there is room and otherwise sent as an extra
    ''' one-byte frame. A 16-character line therefore gives two 8-byte frames plus a frame holding
    ''' only &amp;HA.
    ''' </summary>
    Private Sub Send_HexFile_List(ByVal hexList As List(Of String))
        Dim hexFileLine As String
        Dim charCount As Integer
        Dim strIndex As Integer
        Dim inc As Integer
        Dim hexchar(7) As Byte
        Dim hexIndex As Integer

        hexIndex = 0
        inc = 0
        Dim linesSinceSleep As Integer = 0

        Dim myTxMsg As New LongCanMsg(8)

        myTxMsg.m_dwID = &H18EFF110

        ' The body runs before the exit test, so hexList must hold at least one line; on an empty
        ' list hexList(0) throws.
        Do
            hexFileLine = hexList(hexIndex)  'single line of hex data

            ' Continue Do jumps to the Loop Until test, so a trailing empty line still ends the
            ' loop.
            If hexFileLine = "" Then
                hexIndex = hexIndex + 1
                Continue Do
            End If

            charCount = 0
            strIndex = 0

            'fully process the current hex file line
            While strIndex < hexFileLine.Length
                myTxMsg.m_bData(charCount) = Asc(hexFileLine.Substring(strIndex, 1))
                strIndex += 1
                charCount += 1

                If (charCount = 8) And (strIndex < hexFileLine.Length) Then
                    myTxMsg.m_bDLC = 8
                    NetworkMgt.TxMsgHandler(myTxMsg, , Me.Parent)
                    charCount = 0

                ElseIf (charCount = 8) And (strIndex = hexFileLine.Length) Then
                    myTxMsg.m_bDLC = 8

                    NetworkMgt.TxMsgHandler(myTxMsg, , Me.Parent)

                    myTxMsg.m_bDLC = 1
                    myTxMsg.m_bData(0) = &HA

                    NetworkMgt.TxMsgHandler(myTxMsg, , Me.Parent)

                    charCount = 0
                ElseIf (Not (charCount = 8)) And (strIndex = hexFileLine.Length) Then
                    myTxMsg.m_bData(charCount) = &HA  'control byte
                    myTxMsg.m_bDLC = charCount + 1
                    NetworkMgt.TxMsgHandler(myTxMsg, , Me.Parent)
                    charCount = 0
                End If

            End While

            hexIndex = hexIndex + 1
            ' With the > 1 test, the 1 ms sleep happens after every second line.
            linesSinceSleep += 1

            If (linesSinceSleep > 1) Then 'no other thread will run until sleep issued
                System.Threading.Thread.Sleep(1)
                linesSinceSleep = 0
            End If
            ' Reports programmingActivity.lineIndex and hexFileToSend.Count, not hexIndex and
            ' hexList, so the counts do not follow this loop's progress.
            RaiseEvent ProgrammingStatus("", Me.programmingActivity.lineIndex, Me.hexFileToSend.Count, Me.programmingActivity.state)

        Loop Until (hexIndex = hexList.Count) Or stopProgramming

    End Sub

    ''' <summary>
    ''' Sent once, after &amp;HD5, as a single fixed frame whose last byte is &amp;HA.
    ''' </summary>
    Private Sub SendResetMsg()

        Dim myTxMsg As New LongCanMsg(8)

        myTxMsg.m_dwID = &H18EFF110
        myTxMsg.m_bDLC = 8
        myTxMsg.m_bData(0) = &H3C
        myTxMsg.m_bData(1) = &H52
        myTxMsg.m_bData(2) = &H65
        myTxMsg.m_bData(3) = &H73
        myTxMsg.m_bData(4) = &H65
        myTxMsg.m_bData(5) = &H74
        myTxMsg.m_bData(6) = &H3E
        myTxMsg.m_bData(7) = &HA

        NetworkMgt.TxMsgHandler(myTxMsg, , Me.Parent)

    End Sub

    ''' <summary>
    ''' Only hooks the timer, which is left disabled until a session starts. The handler disables
    ''' the timer first on each expiry, so with the default AutoReset it fires again only when a
    ''' branch re-enables it.
    ''' </summary>
    <CLSCompliant(False)>
    Public Sub New(ByRef parent As Network)

        Me.myParent = parent

        AddHandler Me.PPTmr.Elapsed, AddressOf PropProg_AbortTimer_Event


    End Sub
End Class
