' Drives a global bootloader update of ECUs on a J1939 network from parsed hex file data, as a
' state machine running on its own worker thread. StartGlobalJ1939Update checks the flash layout
' and starts LoadHexFileUpdate_Thread. The worker sends program info, optionally restarts the ECUs
' into the bootloader, erases banks, sends each segment's address, length and data, then sends the
' checksum, all as PGN 65455 messages. Between steps the worker blocks on an auto-reset wait
' handle, which RxMsgHandler and TPSessionComplete set when a matching reply arrives or a
' transport session ends; both callbacks ignore traffic unless programming is True. Progress goes
' out through the shared ProgrammingStatus event, and an optional shared debug file logs each
' step.
Imports LongCanMsgLib
Imports System.Threading

Public Class GlobalECUProgramming
    ''' <summary>
    ''' These are bit positions in the 16-bit field mask sent after the NAME, marking which NAME
    ''' fields were filled from config data.
    ''' </summary>
    Const SERIAL_NR_MASK = 1 << 0
    Const MANF_CODE_MASK = 1 << 1
    Const ECU_INST_MASK = 1 << 2
    Const FUNC_INST_MASK = 1 << 3
    Const FUNC_CODE_MASK = 1 << 4
    Const VEH_SYST_MASK = 1 << 5
    Const VEH_SINST_MASK = 1 << 6
    Const IND_GRP_MASK = 1 << 7
    Const ARB_CAP_MASK = 1 << 8
    Const PROD_FAM_MASK = 1 << 9
    Const FULL_NAME_MASK = 1 << 15

    ''' <summary>
    ''' Command codes placed in data byte 0 of each PGN 65455 message the worker sends, telling the
    ''' ECU which step the payload belongs to.
    ''' </summary>
    Public Enum GLOBAL_PROG_MULT_BYTE_ENUM As Integer 'CMD Byte
        UPDATE_INFO = 1
        PROG_START_SIZE = 2
        BANK_ERASE = 3
        SEG_START_ADDRESS_LENGTH = 4
        SEG_PROG_DATA = 5
        PROG_CHECKSUM = 6
        PROG_END = 7
    End Enum

    ''' <summary>
    ''' Worker states, in the order LoadHexFileUpdate_Thread normally moves through them. START_BL
    ''' is skipped when the hex data does not ask for a bootloader command. The state the loop is in
    ''' when it ends selects the final message box.
    ''' </summary>
    Public Enum BLState As Integer
        IDLE
        PROGRAM_INFO
        VERIFYING_UPDATE_REQUIRED
        START_BL
        ERASING
        WRITING_DATA
        WRITING_CHECKSUM
        COMPLETE
    End Enum
    ''' <summary>
    ''' Raised from the worker thread, so handlers run on that thread. completeLines and totalLines
    ''' carry bytes sent and the hex file's total byte count, or 100 and 100 when no ECU needs
    ''' updating.
    ''' </summary>
    Public Shared Event ProgrammingStatus(ByVal state As String, ByVal completeLines As Integer, ByVal totalLines As Integer, ByVal stateEnum As BLState)
    Public Shared BLStateDescription As Hashtable = Nothing


    ''''''''''''''''''''''''' Private Variables '''''''''''''''''''''''''
    Private myParent As Network
    ''' <summary>
    ''' Hex file data of the current run, set by StartGlobalJ1939Update before the worker starts and
    ''' read by the worker and both message builders.
    ''' </summary>
    Public programData As HexFileInfoClass
    Private bytesSent As Integer

    ''' <summary>
    ''' Gate for RxMsgHandler and TPSessionComplete: set after the worker starts and cleared when
    ''' its loop ends, so replies outside a run are ignored.
    ''' </summary>
    Private programming As Boolean
    Private tpSessionsComplete As Integer
    Private loadingHexFile As Boolean
    ''' <summary>
    ''' Current worker state. RxMsgHandler reads it on the receive path so that the update reply is
    ''' accepted only during VERIFYING_UPDATE_REQUIRED.
    ''' </summary>
    Private updateState As BLState
    Private tpSessionID As Integer

    Private J1939LoadHexFileThread As Thread        'thread to upload .hex file to flash memory.
    ''' <summary>
    ''' Loop-exit flag for the worker, set on a transmit failure, a timeout, a transport failure or
    ''' on completion. It is public, so other code can set it and the loop will exit after the
    ''' current step.
    ''' </summary>
    Public J1939LoadHexFileThreadStop As Boolean
    ''' <summary>
    ''' Auto-reset handle shared by the worker and the two receive callbacks: each Set releases one
    ''' WaitOne, and then the handle resets.
    ''' </summary>
    Private loadHexFileWaitHandle As EventWaitHandle

    ''''''''''''''''''''''''''' Static Variables ''''''''''''''''''''''''''''
    Private Shared writeToDebugFile As Boolean
    Private Shared fWriter As System.IO.StreamWriter
    Private Shared debugFilename As String


    ''''''''''''''''''''''''''' Properties '''''''''''''''''''''''''''''''''
    Public ReadOnly Property Parent() As Network
        Get
            Return myParent
        End Get
    End Property


    ''''''''''''''''''''''''''' Shared Functions '''''''''''''''''''''''''
    Public Shared Sub EnableDebugLogFile(ByVal fileName As String, Optional ByVal paramsArray() As Object = Nothing)
        Dim path As String
        ' VB compares a String with Nothing as if Nothing were an empty string, so an empty
        ' fileName also takes the close branch.
        If Not IsNothing(fileName) AndAlso fileName <> Nothing Then
            If debugFilename = fileName Then Exit Sub

            ' Cuts the name at the last backslash to get its folder, e.g. C:\logs\a.txt gives
            ' C:\logs. With no backslash, LastIndexOf returns -1, Max turns that into 0, and the
            ' folder is empty, so no directory is created.
            path = fileName.Remove(Math.Max(fileName.LastIndexOf("\"), 0))

            ' Cleared before the attempt so that a failed open leaves logging switched off.
            writeToDebugFile = False
            Try
                If path <> "" AndAlso Not System.IO.Directory.Exists(path) Then
                    System.IO.Directory.CreateDirectory(path)
                End If
                If Not IsNothing(fWriter) Then
                    fWriter.Close()
                    fWriter = Nothing
                End If
                ' CreateText overwrites any existing file of that name.
                fWriter = IO.File.CreateText(fileName)
                fWriter.WriteLine("// date " + Date.Now.ToString("ddd MMM dd,yyyy  hh:mm:ss tt"))
                fWriter.WriteLine("Fast-Packet Protocol Debug")
                writeToDebugFile = True
                debugFilename = fileName
            Catch
                MsgBox("Debug file for FastPacketProtocol could not be created. Debug information will not be written!", MsgBoxStyle.OkOnly, "Debug Error!")
            End Try
        Else
            writeToDebugFile = False
            debugFilename = Nothing
            If Not IsNothing(fWriter) Then
                Try
                    fWriter.Flush()
                    fWriter.Close()
                    fWriter = Nothing
                Catch
                    MsgBox("Failed to flush fWriter in Fast-Packet Protocol in CloseObj()", MsgBoxStyle.OkOnly, "File IO Error!")
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Formats one CAN frame as a trace line: t or r for direction, xtd or std, the network, the ID
    ''' in hex, the DLC, the data bytes, two fixed zero columns, the timestamp, and then the
    ''' optional comment.
    ''' </summary>
    Private Shared Sub WriteCANMsgToDebugFile(ByRef lMsg As LongCANMsg, Optional ByVal comment As String = Nothing)
        If IsNothing(fWriter) Then Exit Sub
        Dim line As String
        If lMsg.m_TxMsg Then
            line = "t "
        Else
            line = "r "
        End If
        If lMsg.m_idType = LongCANMsg.IDTypeEnum.Extended Then
            line = line & "xtd "
        Else
            line = line & "std "
        End If
        line = line & lMsg.m_Network.ToString & " "
        If lMsg.m_idType = LongCANMsg.IDTypeEnum.Extended Then
            ' Extended IDs get eight hex digits and standard IDs three, so ID 1A3 prints as
            ' 000001A3 when extended and 1A3 when standard.
            line = line & lMsg.m_dwID.ToString("X8")
        Else
            line = line & lMsg.m_dwID.ToString("X3")
        End If
        line = line & " " & lMsg.m_bDLC.ToString & " "
        Dim dataBytes As String = ""
        For i = 0 To lMsg.m_bDLC - 1
            dataBytes = dataBytes & Hex(lMsg.m_bData(i)).PadLeft(2, "0") & " "
        Next
        dataBytes = Trim(dataBytes)
        ' Eight bytes written as two hex digits plus a space take 23 characters, so padding to 24
        ' keeps the following columns aligned.
        line = line & dataBytes.PadRight(24) & "0   0 "

        ' Seconds are turned into milliseconds, left-padded to seven digits, and followed by three
        ' zeros, so a time of 1.234 s prints as 0001234000.
        line = line & (lMsg.m_dblTime * 1000).ToString.PadLeft(7, "0") & "000"

        line = line & "    //... "

        If comment <> Nothing Then
            line = line + comment
        End If

        fWriter.WriteLine(line)
    End Sub

    ''''''''''''''''''''''''''' Private Functions '''''''''''''''''''''''''
    Private Sub WriteLineToDebugFile(ByVal line As String)
        ' The null check makes this a no-op once the shared writer has been closed.
        If IsNothing(fWriter) Then Exit Sub
        fWriter.WriteLine(line)
    End Sub

    ''''''''''''''''''''''''''' Public Functions '''''''''''''''''''''''''
    Public Sub New(ByRef parent As Network)
        ' Keeps the Network whose transport protocol and transmit path the worker uses.
        ' programming starts False, so the receive callbacks do nothing before a run.
        myParent = parent
        programming = False

    End Sub

    ''' <summary>
    ''' Returns False without starting anything when the hex data defines no flash regions.
    ''' Otherwise it starts the worker and returns True at once, before any message is sent, so the
    ''' result only says that the run began.
    ''' </summary>
    Public Function StartGlobalJ1939Update(ByRef progData As HexFileInfoClass) As Boolean
        programData = progData

        If programData.Flash.numOfRegions = 0 Then
            MsgBox("The flash memory regions have not been defined!", MsgBoxStyle.Exclamation, "Hex File Format Error!")
            Return False
        End If

        ' Created on the first run and kept for later runs.
        If IsNothing(loadHexFileWaitHandle) Then loadHexFileWaitHandle = New EventWaitHandle(False, EventResetMode.AutoReset)

        'start load hex thread
        J1939LoadHexFileThread = New Thread(AddressOf Me.LoadHexFileUpdate_Thread)
        J1939LoadHexFileThread.Name = "Global PGM Load Hex Thread"
        ' The stop flag is cleared before Start, so the loop's Until test does not end a new run
        ' at once.
        J1939LoadHexFileThreadStop = False
        J1939LoadHexFileThread.Start()

        programming = True
        Return True
    End Function

    ''' <summary>
    ''' Releases the worker's VERIFYING_UPDATE_REQUIRED wait when a PGN 65455 frame arrives whose
    ''' first four bytes are 02 03 02 01. Any other frame, or any frame in another state, is
    ''' ignored, so silence lets that wait time out.
    ''' </summary>
    Public Sub RxMsgHandler(ByRef myMsg As LongCANMsg)
        If Not programming Then Exit Sub
        If updateState = BLState.VERIFYING_UPDATE_REQUIRED And CANDef.GetPGN(myMsg) = 65455 Then
            'checked update information response
            If (myMsg.m_bDLC >= 4 AndAlso myMsg.m_bData(0) = &H2 And myMsg.m_bData(1) = &H3 And myMsg.m_bData(2) = &H2 And myMsg.m_bData(3) = &H1) Then
                loadHexFileWaitHandle.Set()
                If writeToDebugFile Then
                    WriteLineToDebugFile("Rx Msg Handler loadHexFileWaitHandle.Set() @ " + myMsg.m_dblTime.ToString)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles transport sessions for PGN 65455 while programming. Success releases the waiting
    ''' worker. Failure also sets the stop flag before releasing it, so the worker wakes at once and
    ''' exits instead of waiting out its timeout.
    ''' </summary>
    Public Sub TPSessionComplete(ByRef info As TransportProtocol.tpMsg, ID As Integer, ByVal status As TransportProtocol.TPSessionStatus)
        If Not programming Then Exit Sub
        If info.pgn = 65455 Then
            If status = TransportProtocol.TPSessionStatus.SUCCESSFUL Then
                loadHexFileWaitHandle.Set()
                If writeToDebugFile Then
                    WriteLineToDebugFile("TPSessionComplete successful loadHexFileWaitHandle.Set() @ " + info.canMsg.m_dblTime.ToString)
                End If
            Else
                Console.WriteLine("GlobalECUProgramming TP Failure")
                J1939LoadHexFileThreadStop = True
                loadHexFileWaitHandle.Set()
                If writeToDebugFile Then
                    WriteLineToDebugFile("!!TPSessionComplete failure loadHexFileWaitHandle.Set() @ " + info.canMsg.m_dblTime.ToString)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the whole update as a loop over updateState, one step per pass, until
    ''' J1939LoadHexFileThreadStop is set. Each step that transmits sets the stop flag to the
    ''' inverse of TxMsgHandler's result. A failed send therefore ends the loop with updateState
    ''' still naming the failing step, and the final Select turns that state into a message box.
    ''' </summary>
    Private Sub LoadHexFileUpdate_Thread()
        'progData is the .hex file data  
        Dim dataSent, currentByte As Integer
        Dim lMsg As LongCANMsg
        Dim timeRemaining As Integer
        ' Starting from IDLE on each run resets the counters, even when the object has been used
        ' before.
        updateState = BLState.IDLE

        Dim waitCnt As Integer = 0

        Dim blCommandSegment As Integer = 0
        loadingHexFile = True

        ' Subscribed for this run only and removed after the loop.
        AddHandler Parent.tp.TPSessionComplete, AddressOf TPSessionComplete

        Do
            Select Case Me.updateState
                Case BLState.IDLE
                    dataSent = 0
                    tpSessionsComplete = 0
                    updateState = BLState.PROGRAM_INFO
                    If writeToDebugFile Then
                        WriteLineToDebugFile("Sending Program Info")
                    End If
                    RaiseEvent ProgrammingStatus("Sending Program Info...", 0, programData.totalByteCount, updateState)
                Case BLState.PROGRAM_INFO
                    lMsg = New LongCANMsg(1785, Nothing, LongCANMsg.IDTypeEnum.Extended)
                    ' The builder returns the index of its last written byte, so adding 1 gives
                    ' the length. With a nine-character platform text it returns 20, and the DLC
                    ' is 21.
                    lMsg.m_bDLC = CreateVersionAndPlatformInfoDataArray(lMsg.m_bData) + 1
                    lMsg.SetPGN(65455)
                    J1939LoadHexFileThreadStop = Not NetworkMgt.TxMsgHandler(lMsg, Nothing, Parent, Nothing)

                    If Not J1939LoadHexFileThreadStop Then
                        ' During PROGRAM_INFO only TPSessionComplete can release this wait,
                        ' because RxMsgHandler acts only in VERIFYING_UPDATE_REQUIRED. The info
                        ' message is always at least 15 bytes long. Five seconds without a
                        ' release, or a failed session, aborts the run.
                        If Not loadHexFileWaitHandle.WaitOne(5000) Then
                            J1939LoadHexFileThreadStop = True
                        End If
                        If writeToDebugFile Then
                            WriteLineToDebugFile("** Handle Released")
                        End If

                        If J1939LoadHexFileThreadStop Then
                            'request update info response wasn't received
                            If writeToDebugFile Then
                                WriteLineToDebugFile("!!Program Info Timeout")
                            End If
                            RaiseEvent ProgrammingStatus("TX Msg Timeout...Aborting", 0, programData.totalByteCount, updateState)
                            Exit Do
                        Else
                            'the proprietary response message was received
                            'request update info response was received. Continue with bootlocking process.
                            updateState = BLState.VERIFYING_UPDATE_REQUIRED
                            If writeToDebugFile Then
                                WriteLineToDebugFile("Verifying Update")
                            End If
                            RaiseEvent ProgrammingStatus("Verifying Update...", 0, programData.totalByteCount, updateState)
                        End If
                    End If
                Case BLState.VERIFYING_UPDATE_REQUIRED
                    ' Here the release comes from RxMsgHandler's reply. If no reply arrives within
                    ' five seconds, the run stops and is reported as finished with every ECU up to
                    ' date, which is why the final Select has no failure case for this state.
                    If Not loadHexFileWaitHandle.WaitOne(5000) Then
                        If writeToDebugFile Then
                            WriteLineToDebugFile("!!Verifying Update Timeout")
                        End If
                        J1939LoadHexFileThreadStop = True
                    End If
                    If writeToDebugFile Then
                        WriteLineToDebugFile("** Handle Released")
                    End If

                    If J1939LoadHexFileThreadStop Then
                        'device already has the most recent software. Abort.
                        If writeToDebugFile Then
                            WriteLineToDebugFile("ALL ECUs ARE UP TO DATE!!")
                        End If
                        RaiseEvent ProgrammingStatus("Programming Complete!", 100, 100, updateState)
                        MsgBox("All relevant ECUs are up to date!", MsgBoxStyle.OkOnly, "No Action Required!")
                    Else
                        ' SendBLCommand decides whether the ECUs must first be told to enter the
                        ' bootloader; without it the run goes straight to erasing.
                        If programData.SendBLCommand Then
                            updateState = BLState.START_BL
                            If writeToDebugFile Then
                                WriteLineToDebugFile("Starting BL")
                            End If
                            RaiseEvent ProgrammingStatus("Starting BL...", 0, programData.totalByteCount, updateState)
                        Else
                            updateState = BLState.ERASING
                            If writeToDebugFile Then
                                WriteLineToDebugFile("Erasing Flash 1")
                            End If
                            RaiseEvent ProgrammingStatus("Erasing flash...", 0, programData.totalByteCount, updateState)
                        End If


                        'Different products need different timings for COMPLETE message
                        Thread.Sleep(750)
                    End If

                Case BLState.START_BL
                    ' No reply is awaited for this command. After a successful send the worker
                    ' sleeps and moves to ERASING; a failed send leaves the state at START_BL for
                    ' the failure message.
                    lMsg = New LongCANMsg(8, Nothing, LongCANMsg.IDTypeEnum.Extended)
                    lMsg.SetPGN(65455) 'actually get destination address back in the response then
                    lMsg.m_bData(0) = &H2
                    lMsg.m_bData(1) = &H1
                    lMsg.m_bData(2) = &H1
                    lMsg.m_bData(3) = &H1
                    lMsg.m_bData(4) = &H1
                    Dim sum As Integer = CInt(lMsg.m_bData(1)) + lMsg.m_bData(2) + lMsg.m_bData(3) + lMsg.m_bData(4)
                    lMsg.m_bData(5) = sum And &HFF
                    ' Bytes 5 and 6 add up to 0 modulo 256. With the four 1 bytes, sum is 4, byte 5
                    ' is 4 and byte 6 is 252.
                    lMsg.m_bData(6) = (256 - sum) And &HFF
                    lMsg.m_bData(7) = &HA5
                    lMsg.m_bDLC = 8
                    J1939LoadHexFileThreadStop = Not NetworkMgt.TxMsgHandler(lMsg, Nothing, Parent, Nothing)

                    If Not J1939LoadHexFileThreadStop Then
                        If writeToDebugFile Then
                            WriteLineToDebugFile("Waiting for ECUs to restart and perform address claim")
                        End If

                        Thread.Sleep(2500) 'wait for all ECUs to restart and re-claim address
                        If writeToDebugFile Then
                            WriteLineToDebugFile("Erasing Flash 2")
                        End If
                        updateState = BLState.ERASING
                        RaiseEvent ProgrammingStatus("Erasing flash...", 0, programData.totalByteCount, updateState)
                    Else 'TX Error
                        If writeToDebugFile Then
                            WriteLineToDebugFile("!!Starting BL Timeout")
                        End If
                    End If
                Case BLState.ERASING
                    lMsg = New LongCANMsg(8, Nothing, LongCANMsg.IDTypeEnum.Extended)
                    lMsg.SetPGN(65455) 'actually get destination address back in the response then
                    lMsg.m_bData(0) = GLOBAL_PROG_MULT_BYTE_ENUM.BANK_ERASE
                    ' Builds a bit mask of the regions flagged for erase, with bit i for region i.
                    ' With regions 0 and 2 flagged the mask is 5, and bytes 1 to 4 carry 05 00 00
                    ' 00, lowest byte first; bytes 5 to 7 are FF.
                    Dim banksToErase As Integer = 0
                    For i = 0 To programData.Flash.numOfRegions - 1
                        If programData.Flash.banksToErase(i) = 1 Then
                            'banks need to be erased
                            banksToErase = banksToErase + (1 << i)
                        End If
                    Next
                    For i = 0 To 3
                        lMsg.m_bData(1 + i) = CByte((banksToErase >> (i * 8)) And &HFF)
                    Next
                    lMsg.m_bData(5) = &HFF
                    lMsg.m_bData(6) = &HFF
                    lMsg.m_bData(7) = &HFF
                    lMsg.m_bDLC = 8
                    J1939LoadHexFileThreadStop = Not NetworkMgt.TxMsgHandler(lMsg, Nothing, Parent, Nothing)

                    If Not J1939LoadHexFileThreadStop Then
                        If writeToDebugFile Then
                            WriteLineToDebugFile("Waiting for erase to complete")
                        End If
                        RaiseEvent ProgrammingStatus("Waiting for erase to complete...", 0, programData.totalByteCount, updateState)
                        ' No reply confirms the erase. The worker waits a fixed 15 seconds before
                        ' sending data.
                        Thread.Sleep(15000)
                        updateState = BLState.WRITING_DATA
                        If writeToDebugFile Then
                            WriteLineToDebugFile("Begin Programming!")
                        End If
                        ' Minutes remaining, estimated at 7000 bytes per minute: 140000 bytes left
                        ' gives 140000 / 7 / 1000 = 20. The Double result is rounded when it is
                        ' stored in the Integer.
                        timeRemaining = (programData.totalByteCount - dataSent) / 7 / 1000
                        RaiseEvent ProgrammingStatus("Programming..." & timeRemaining & " min remain", 0, programData.totalByteCount, updateState)
                    Else
                        Exit Do
                    End If
                Case BLState.WRITING_DATA
                    ' A one-millisecond wait consumes any Set still pending on the auto-reset
                    ' handle, so the first data wait below is not satisfied by an earlier signal.
                    loadHexFileWaitHandle.WaitOne(1)
                    For i = 0 To programData.ProgrammingData.Count - 1 'Iterate through each segment that we want to program
                        lMsg = New LongCANMsg(8, Nothing, LongCANMsg.IDTypeEnum.Extended)
                        lMsg.SetPGN(65455) 'actually get destination address back in the response then
                        ' Announces the segment. The length goes in bytes 1 to 3, with byte 3
                        ' fixed at 0, so only the low 16 bits of the length are sent. The 32-bit
                        ' address follows in bytes 4 to 7, lowest byte first. Address &H8000 with
                        ' length 256 gives 04 00 01 00 00 80 00 00.
                        lMsg.m_bData(0) = GLOBAL_PROG_MULT_BYTE_ENUM.SEG_START_ADDRESS_LENGTH
                        lMsg.m_bData(1) = CByte(programData.ProgrammingData(i).length And &HFFUL)
                        lMsg.m_bData(2) = CByte(programData.ProgrammingData(i).length >> 8 And &HFFUL)
                        lMsg.m_bData(3) = 0
                        lMsg.m_bData(4) = CByte(programData.ProgrammingData(i).address And &HFFUL)
                        lMsg.m_bData(5) = CByte(programData.ProgrammingData(i).address >> 8 And &HFFUL)
                        lMsg.m_bData(6) = CByte(programData.ProgrammingData(i).address >> 16 And &HFFUL)
                        lMsg.m_bData(7) = CByte(programData.ProgrammingData(i).address >> 24 And &HFFUL)
                        J1939LoadHexFileThreadStop = Not NetworkMgt.TxMsgHandler(lMsg, Nothing, Parent, Nothing)
                        If J1939LoadHexFileThreadStop Then Exit Do

                        'The ECU is writing this data block
                        Thread.Sleep(250)
                        ' The data message is one command byte followed by the segment bytes,
                        ' copied in order from byte 1.
                        lMsg = New LongCANMsg(programData.ProgrammingData(i).length + 1, Nothing, LongCANMsg.IDTypeEnum.Extended)
                        lMsg.SetPGN(65455) 'actually get destination address back in the response then
                        lMsg.m_bData(0) = GLOBAL_PROG_MULT_BYTE_ENUM.SEG_PROG_DATA
                        currentByte = 1
                        For j As Integer = 0 To programData.ProgrammingData(i).length - 1
                            lMsg.m_bData(currentByte) = programData.ProgrammingData(i).data(j)
                            currentByte += 1
                        Next
                        J1939LoadHexFileThreadStop = Not NetworkMgt.TxMsgHandler(lMsg, Nothing, Parent, Nothing)

                        If Not J1939LoadHexFileThreadStop Then
                            'just verify that the data was received. We'll check the checksum at the end
                            If lMsg.m_bDLC <= 8 Then
                                If writeToDebugFile Then
                                    WriteLineToDebugFile("Programming: Datalength <= 8. Addr = " + Hex(programData.ProgrammingData(i).address))
                                End If
                                Console.WriteLine("GlobalECuProgramming: No data timeout. Addr = " + Hex(programData.ProgrammingData(i).address))
                            ElseIf Not loadHexFileWaitHandle.WaitOne(CInt(lMsg.m_bDLC / 7.0 * 70 + 2000)) Then
                                If writeToDebugFile Then
                                    WriteLineToDebugFile("!! Programming: WRITING_DATA timeout. Addr = " + Hex(programData.ProgrammingData(i).address))
                                End If
                                Console.WriteLine("GlobalECuProgramming: WRITING_DATA timeout. Addr = " + Hex(programData.ProgrammingData(i).address))
                                J1939LoadHexFileThreadStop = True
                            Else
                                If writeToDebugFile Then
                                    WriteLineToDebugFile("** Handle Released")
                                End If
                                Console.WriteLine("GlobalECuProgramming: WRITING_DATA success. Addr = " + Hex(programData.ProgrammingData(i).address))
                            End If

                            If J1939LoadHexFileThreadStop Then
                                RaiseEvent ProgrammingStatus("TX Msg Timeout...Aborting", 0, programData.totalByteCount, updateState)
                                Exit Do
                            End If
                        Else
                            Exit Do
                        End If

                        ' The counters advance only after a segment is confirmed or needed no
                        ' wait. dataSent feeds both the progress event and the time estimate.
                        dataSent += programData.ProgrammingData(i).length
                        tpSessionsComplete += 1
                        timeRemaining = (programData.totalByteCount - dataSent) / 7 / 1000
                        RaiseEvent ProgrammingStatus("Programming..." & timeRemaining & " min remain", dataSent, programData.totalByteCount, updateState)
                    Next
                    Thread.Sleep(250)
                    ' The checksum step follows even when ProgrammingData is empty, in which case
                    ' only the checksum is sent.
                    updateState = BLState.WRITING_CHECKSUM
                    If writeToDebugFile Then
                        WriteLineToDebugFile("Writing checksum")
                    End If
                    RaiseEvent ProgrammingStatus("Writing Checksum...", dataSent, programData.totalByteCount, updateState)
                Case BLState.WRITING_CHECKSUM
                    ' Sends the 32-bit data checksum, lowest byte first. No reply is awaited, so a
                    ' successful send moves straight to COMPLETE.
                    lMsg = New LongCANMsg(5, Nothing, LongCANMsg.IDTypeEnum.Extended)
                    lMsg.SetPGN(65455) 'actually get destination address back in the response then
                    lMsg.m_bData(0) = GLOBAL_PROG_MULT_BYTE_ENUM.PROG_CHECKSUM
                    lMsg.m_bData(1) = CByte(programData.dataChecksum And &HFF)
                    lMsg.m_bData(2) = CByte(programData.dataChecksum >> 8 And &HFF)
                    lMsg.m_bData(3) = CByte(programData.dataChecksum >> 16 And &HFF)
                    lMsg.m_bData(4) = CByte(programData.dataChecksum >> 24 And &HFF)
                    J1939LoadHexFileThreadStop = Not NetworkMgt.TxMsgHandler(lMsg, Nothing, Parent, Nothing)

                    If Not J1939LoadHexFileThreadStop Then
                        updateState = BLState.COMPLETE
                    Else
                        Exit Do
                    End If
                Case BLState.COMPLETE
                    If writeToDebugFile Then
                        WriteLineToDebugFile("Programming Complete!!!!!!")
                    End If
                    RaiseEvent ProgrammingStatus("Programming Complete!", dataSent, programData.totalByteCount, updateState)
                    ' Setting the stop flag here is the normal way the loop ends, leaving
                    ' updateState at COMPLETE for the success message.
                    J1939LoadHexFileThreadStop = True
            End Select
        Loop Until J1939LoadHexFileThreadStop

        lMsg = Nothing
        ' Cleared before the handler is removed, so late callbacks from this run return at their
        ' first check.
        programming = False
        RemoveHandler Parent.tp.TPSessionComplete, AddressOf TPSessionComplete

        ' Reports the outcome according to the state the loop stopped in; the NetworkMgt flags let
        ' callers suppress these boxes.
        Select Case updateState
            Case BLState.IDLE
                If NetworkMgt.DisplayFailureMsgBox Then _
                    MsgBox("Programming failure before initializing")
            Case BLState.ERASING
                If NetworkMgt.DisplayFailureMsgBox Then _
                    MsgBox("Programming failure while erasing memory")
            Case BLState.START_BL
                If NetworkMgt.DisplayFailureMsgBox Then _
                    MsgBox("Programming failure while starting bootloader")
            Case BLState.PROGRAM_INFO
                If NetworkMgt.DisplayFailureMsgBox Then _
                    MsgBox("Programming failure while sending program information")
            Case BLState.WRITING_CHECKSUM
                If NetworkMgt.DisplayFailureMsgBox Then _
                    MsgBox("Programming failure while writing checksum")
            Case BLState.WRITING_DATA
                If NetworkMgt.DisplayFailureMsgBox Then _
                    MsgBox("Programming failure while writing data")
            Case BLState.COMPLETE
                If NetworkMgt.DisplaySuccessMsgBox Then _
                    MsgBox("Programming Complete")
        End Select

        loadingHexFile = False
    End Sub

    ''' <summary>
    ''' Fills a J1939 NAME from config-table entries and adds the matching bit to lMask for each
    ''' field it sets. Entries that are absent or Nothing leave that field and its bit untouched.
    ''' The function always returns True.
    ''' </summary>
    Private Function CreateNAMEFromConfigData(ByRef lNAME As ULong, ByRef lMask As Integer) As Boolean
        Dim tempKey As String
        ' When both ID and Prod Fam are present, they are combined into one serial value with Prod
        ' Fam from bit 16 up. ID 5 and Prod Fam 3 give &H30005 and set mask bits 0 and 9, i.e.
        ' &H201.
        If programData.configStringToDataTable.ContainsKey("ID") AndAlso
            Not IsNothing(programData.configStringToDataTable("ID")) And
            programData.configStringToDataTable.ContainsKey("Prod Fam") AndAlso
            Not IsNothing(programData.configStringToDataTable("Prod Fam")) Then
            Network.jSetSerialNo(lNAME, CInt(programData.configStringToDataTable("Prod Fam")) << 16 Or CInt(programData.configStringToDataTable("ID")))
            lMask += SERIAL_NR_MASK + PROD_FAM_MASK
        Else
            ' When only one of the two is present, that one alone goes through the same serial
            ' setter, with Prod Fam still shifted up 16 bits.
            tempKey = "ID"
            If programData.configStringToDataTable.ContainsKey(tempKey) AndAlso
                Not IsNothing(programData.configStringToDataTable(tempKey)) Then
                Network.jSetSerialNo(lNAME, CInt(programData.configStringToDataTable(tempKey)))
                lMask += SERIAL_NR_MASK
            End If
            tempKey = "Prod Fam"
            If programData.configStringToDataTable.ContainsKey(tempKey) AndAlso
                Not IsNothing(programData.configStringToDataTable(tempKey)) Then
                Network.jSetSerialNo(lNAME, CInt(programData.configStringToDataTable(tempKey)) << 16)
                lMask += PROD_FAM_MASK
            End If
        End If

        ' Each remaining key maps one config value to one NAME field through CInt, which throws on
        ' a value that does not convert.
        tempKey = "MN"
        If programData.configStringToDataTable.ContainsKey(tempKey) AndAlso
            Not IsNothing(programData.configStringToDataTable(tempKey)) Then
            Network.jSetManfCode(lNAME, CInt(programData.configStringToDataTable(tempKey)))
            lMask += MANF_CODE_MASK
        End If
        tempKey = "ECUi"
        If programData.configStringToDataTable.ContainsKey(tempKey) AndAlso
            Not IsNothing(programData.configStringToDataTable(tempKey)) Then
            Network.jSetECUInst(lNAME, CInt(programData.configStringToDataTable(tempKey)))
            lMask += ECU_INST_MASK
        End If
        tempKey = "Fi"
        If programData.configStringToDataTable.ContainsKey(tempKey) AndAlso
            Not IsNothing(programData.configStringToDataTable(tempKey)) Then
            Network.jSetFuncInst(lNAME, CInt(programData.configStringToDataTable(tempKey)))
            lMask += FUNC_INST_MASK
        End If
        tempKey = "FC"
        If programData.configStringToDataTable.ContainsKey(tempKey) AndAlso
            Not IsNothing(programData.configStringToDataTable(tempKey)) Then
            Network.jSetFuncCode(lNAME, CInt(programData.configStringToDataTable(tempKey)))
            lMask += FUNC_CODE_MASK
        End If
        tempKey = "VS"
        If programData.configStringToDataTable.ContainsKey(tempKey) AndAlso
            Not IsNothing(programData.configStringToDataTable(tempKey)) Then
            Network.jSetVehSys(lNAME, CInt(programData.configStringToDataTable(tempKey)))
            lMask += VEH_SYST_MASK
        End If
        tempKey = "VSi"
        If programData.configStringToDataTable.ContainsKey(tempKey) AndAlso
            Not IsNothing(programData.configStringToDataTable(tempKey)) Then
            Network.jSetVehSysInst(lNAME, CInt(programData.configStringToDataTable(tempKey)))
            lMask += VEH_SINST_MASK
        End If
        tempKey = "IG"
        If programData.configStringToDataTable.ContainsKey(tempKey) AndAlso
            Not IsNothing(programData.configStringToDataTable(tempKey)) Then
            Network.jSetIndGroup(lNAME, CInt(programData.configStringToDataTable(tempKey)))
            lMask += IND_GRP_MASK
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds the PROGRAM_INFO payload in lArray and returns the index of its last written byte.
    ''' Byte 0 is the UPDATE_INFO code and byte 1 is a fixed 4. Then come the ASCII text
    ''' version*part*ecuver*, the eight NAME bytes lowest first, and the two mask bytes lowest
    ''' first.
    ''' </summary>
    Private Function CreateVersionAndPlatformInfoDataArray(ByRef lArray As Byte()) As Integer
        Dim lName As ULong = 0
        Dim lMask As Integer = 0
        CreateNAMEFromConfigData(lName, lMask)

        'creating version and platform information array
        Dim platformInfo As String = ""
        If Not IsNothing(programData.softwareVersion) Then platformInfo = platformInfo + programData.softwareVersion
        ' Each field is followed by an asterisk even when it is empty, so the text always has
        ' three separators and at least three characters.
        platformInfo = platformInfo + "*"

        Dim tempKey As String = "ECU P/N"
        If programData.configStringToDataTable.ContainsKey(tempKey) AndAlso
                Not IsNothing(programData.configStringToDataTable(tempKey)) Then
            platformInfo = platformInfo + programData.configStringToDataTable(tempKey)
        End If

        platformInfo = platformInfo + "*"
        tempKey = "ECU Ver"
        If programData.configStringToDataTable.ContainsKey(tempKey) AndAlso
                Not IsNothing(programData.configStringToDataTable(tempKey)) Then
            platformInfo = platformInfo + programData.configStringToDataTable(tempKey)
        End If
        platformInfo = platformInfo + "*"

        lArray(0) = GLOBAL_PROG_MULT_BYTE_ENUM.UPDATE_INFO
        lArray(1) = 4
        Dim i, j As Integer
        Dim temp() As Char
        temp = platformInfo.ToCharArray
        ' After this loop, i equals the text length, the index just past the text.
        For i = 0 To platformInfo.Length - 1
            lArray(2 + i) = Asc(temp(i))
        Next
        ' Writes nine bytes from 2 + i onward, but after the loop j is i + 9. The two mask bytes
        ' below therefore land at 2 + i + 8 and 2 + i + 9 and replace the ninth byte, leaving the
        ' NAME in 2 + i to 2 + i + 7. For a nine-character text, the NAME fills bytes 11 to 18,
        ' the mask fills bytes 19 and 20, and the function returns 20.
        For j = i To i + 8
            lArray(2 + j) = CByte(lName >> ((j - i) * 8) And &HFF)
        Next
        lArray(1 + j) = CByte(lMask And &HFF)
        lArray(1 + j + 1) = CByte((lMask >> 8) And &HFF)
        Return j + 2
    End Function
End Class
