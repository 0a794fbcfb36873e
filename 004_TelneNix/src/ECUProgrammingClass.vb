' Drives a firmware update of one ECU partner through memory-access sessions on a background
' thread. StartJ1939Update stores the hex file data, hooks MemAccessOpComplete to the partner's
' memory-access completion event and starts LoadHexFileUpdate_Thread. That thread walks a state
' machine from IDLE through an optional bootload command, then erase, write and checksum stages.
' Each stage opens a session, keeps its ID in maID and blocks on an auto-reset wait handle until
' the callback sets it for a completion with that ID; a timeout, busy reply, failed session start
' or expired wait sets the stop flag instead. When the loop ends, the stage it stopped in picks
' the result message and decides whether the parent hears of an error, while GetProgrammingStatus
' reads the same state and counters for display and J1939Update_Close or Dispose unhooks the event
' and waits for the thread.
Imports LongCanMsgLib

Imports TelneNix.MemAccess
Imports System.Threading


Public Class ECUProgrammingClass
	Implements IDisposable

	''' <summary>
	''' Supplies the memory-access object ma, the owner argument passed to every session and the
	''' status, completion and error notifications; every stage dereferences it, so a run needs a
	''' parent that is not Nothing.
	''' </summary>
	Private myParent As ECUPartner

	Public ReadOnly Property Parent() As ECUPartner
		Get
			Return Me.myParent
		End Get
	End Property


	''' <summary>
	''' Set by StartJ1939Update; the thread reads flash regions, erase flags, write blocks and the
	''' checksum from it, and the status methods read its counts.
	''' </summary>
	Public programData As HexFileInfoClass
	''' <summary>
	''' Progress counters are zeroed in the IDLE stage and advanced after each acknowledged write;
	''' bytesSent feeds the percentage and tpSessionsComplete the completed-line count.
	''' </summary>
	Private bytesSent As Integer
	Private tpSessionsComplete As Integer

	''' <summary>
	''' Maps each BLState to display text; the first constructor builds it and every instance shares
	''' it, so later constructors skip the fill.
	''' </summary>
	Public Shared BLStateDescription As Hashtable = Nothing
	Private loadingHexFile As Boolean
	''' <summary>
	''' Advances only after a stage succeeds, so when the loop stops it still names the stage that
	''' failed, or COMPLETE on success.
	''' </summary>
	Private updateState As BLState

	''' <summary>
	''' Request info and status from the last completion whose ID matched, used to add busy or
	''' timeout detail to failure messages.
	''' </summary>
	Private lastMASessionStatus As MASessionStruct

	Private J1939LoadHexFileThread As Thread
	''' <summary>
	''' Written by the callback, the closing code and the thread itself; setting it ends the
	''' thread's Do loop at its next Loop Until check.
	''' </summary>
	Public J1939LoadHexFileThreadStop As Boolean
	''' <summary>
	''' Auto-reset, so each Set satisfies a single WaitOne and the handle is cleared again for the
	''' next session.
	''' </summary>
	Private loadHexFileWaitHandle As EventWaitHandle

	Private destinationAddr As Byte
	''' <summary>
	''' ID returned by the latest InitializeMAReqSession; 0 is treated as a failed start, and the
	''' callback ignores completions carrying any other ID.
	''' </summary>
	Private maID As ULong


#Region "New- Dispose"
       ''' <summary>
       ''' Stores the optional parent and fills the shared description table only when it does not
       ''' exist yet.
       ''' </summary>
       Public Sub New(Optional ByRef parent As ECUPartner = Nothing)
           myParent = parent
           If IsNothing(BLStateDescription) Then
               BLStateDescription = New Hashtable
               BLStateDescription.Add(BLState.IDLE, "Idle")
               BLStateDescription.Add(BLState.STARTING_BL, "Initiating Programming")
               BLStateDescription.Add(BLState.ERASING, "Erasing Memory")
               BLStateDescription.Add(BLState.WRITING, "Programming..")
               BLStateDescription.Add(BLState.VERIFYING_CHECKSUM, "Verifying Checksum")
               BLStateDescription.Add(BLState.READBACK_FILE, "Verifying File")
               BLStateDescription.Add(BLState.COMPLETE, "Programming Complete")
           End If
       End Sub

       ' IDisposable
       Protected Overridable Sub Dispose(ByVal disposing As Boolean)
           If Not Me.disposedValue Then
               If disposing Then
                   ' Unhooks the event and blocks until the programming thread ends, which can
                   ' take as long as the thread's current wait.
                   J1939Update_Close()
                   If Not IsNothing(loadHexFileWaitHandle) Then loadHexFileWaitHandle.Dispose()
               End If
           End If
           ' Marked disposed even when disposing is False, so a second call does nothing.
           Me.disposedValue = True
       End Sub

#Region " IDisposable Support "
       ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
       Private disposedValue As Boolean  ' To detect redundant calls
       Public Sub Dispose() Implements IDisposable.Dispose
           Dispose(True)
           GC.SuppressFinalize(Me)
       End Sub
#End Region
#End Region

#Region "Thread"

       ''' <summary>
       ''' Initializes the threading and waithandle for receiving the reponse from HW
       ''' </summary>
       ''' <param name="progData"></param>
       ''' <remarks></remarks>
       Public Function StartJ1939Update(ByRef progData As HexFileInfoClass) As Boolean
           Me.programData = progData
           ' Refuses to start without flash regions because the erase stage iterates over them;
           ' the message box appears on the caller's thread.
           If Me.programData.Flash.numOfRegions = 0 Then
               MsgBox("The flash memory regions have not been defined!", MsgBoxStyle.Exclamation, "Error!")
               Return False
           End If

           ' Added on each call and removed once per J1939Update_Close; the callback's ID filter
           ' means only the session the thread is waiting on releases it.
           AddHandler Parent.ma.MemAccessOPComplete, AddressOf MemAccessOpComplete

           ' Created on the first start and reused by later runs of the thread.
           If IsNothing(Me.loadHexFileWaitHandle) Then Me.loadHexFileWaitHandle = New EventWaitHandle(False, EventResetMode.AutoReset)

           Me.J1939LoadHexFileThread = New System.Threading.Thread(AddressOf LoadHexFileUpdate_Thread)
           ' Cleared before Start so a stop left over from a previous run does not end the new
           ' loop at its first check.
           Me.J1939LoadHexFileThreadStop = False
           Me.J1939LoadHexFileThread.Start()

           ' Returns as soon as the thread starts; the outcome arrives later through the parent's
           ' completion and error calls.
           Return True
       End Function

       ''' <summary>
       ''' receives responses and determines if the events need to be extended or if the stack failed. Responses are signaled
       '''  then set to an event wait handle to be used by the programming thread
       ''' </summary>
       ''' <param name="info"></param>
       ''' <param name="data"></param>
       ''' <param name="ID"></param>
       ''' <param name="status"></param>
       ''' <remarks></remarks>
       Private Sub MemAccessOpComplete(ByRef info As MARequestStruct, ByRef data() As Byte, ByVal ID As Integer, ByVal status As MAOpStatus)
           ' Drops completions for any session other than the one most recently started, such as a
           ' late reply to an earlier request.
           If Me.maID <> ID Then Exit Sub

           Me.lastMASessionStatus.sessionInfo = info
           Me.lastMASessionStatus.status = status

           ' Timeout and busy replies set the stop flag before signalling, so the woken thread
           ' sees it and leaves its stage; any other status only releases the wait, and the stage
           ' treats the request as done.
           If status = MAOpStatus.TIMEOUT Then
               Console.WriteLine("MA timeout " & ID) 'FOR TESTING
               Me.J1939LoadHexFileThreadStop = True
               Me.loadHexFileWaitHandle.Set()
           ElseIf status = MAOpStatus.BUSY_PARTNER Then
               Console.WriteLine("MA Busy " & ID) 'FOR TESTING
               Me.J1939LoadHexFileThreadStop = True
               Me.loadHexFileWaitHandle.Set()
           Else
               Me.loadHexFileWaitHandle.Set()
           End If
       End Sub

#End Region

#Region "JI1939 Loading Methods"

       ''' <summary>
       ''' Stack requests data from interface and will timeout if support is not given
       ''' </summary>
       ''' <remarks></remarks>
       Private Sub LoadHexFileUpdate_Thread()
           ' Reset to IDLE so each run starts from the first stage, even if a previous run ended
           ' in another state.
           Me.updateState = BLState.IDLE
           Dim startAddress As UInteger
           Dim dataInfo As New MARequestStruct()
           ' Run-length counter: 1 for the bootload command and, in ERASING, the number of
           ' consecutive regions flagged for erase.
           Dim k As Integer = 0
           Dim totalK = 0
           Me.loadingHexFile = True

           Do
               Select Case updateState
                   Case BLState.IDLE
                       'Intializes the whole process
                       Caffeinate.decaffeinate()
                       Me.bytesSent = 0
                       Me.tpSessionsComplete = 0
                       ' When the hex file does not ask for a bootload command, the bootloader
                       ' stage is skipped and erasing starts directly.
                       If (Me.programData.SendBLCommand) Then
                           Me.updateState = BLState.STARTING_BL
                       Else
                           Me.updateState = BLState.ERASING
                       End If
                       Me.Parent.UpdateECUProgrammingStatus()

                   Case BLState.STARTING_BL
                       'Starts Bootload
                       Caffeinate.caffeinate()
                       startAddress = &H900 'Program word address 0x480 for bootloader
                       k = 1
                       'Sends bootload command
                       dataInfo.pointer = CInt(startAddress And &HFFFFFFUI)
                       dataInfo.pointerExtension = CByte((startAddress >> 24))
                       dataInfo.lengthRequested = k
                       dataInfo.pointerType = MAPointerType.MA_DIRECT_ACCESS
                       dataInfo.command = MACommandByteEnum.MA_COMM_BOOT_LOAD
                       dataInfo.address = Me.destinationAddr
                       maID = Parent.ma.InitializeMAReqSession(dataInfo, 1000, Nothing, Parent.Parent, Nothing)
                       ' An ID of 0 means no session was started, so the stage stops without
                       ' waiting.
                       If Me.maID = 0 Then
                           Me.J1939LoadHexFileThreadStop = True
                       Else
                           ' The run stops here if no matching completion arrives within 30
                           ' seconds.
                           If Not Me.loadHexFileWaitHandle.WaitOne(30000) Then Me.J1939LoadHexFileThreadStop = True
                       End If
                       ' Reset to 0 because the erase stage assumes k starts with no open run.
                       k = 0
                       ' Leaves updateState at STARTING_BL so the failure message names this
                       ' stage.
                       If Me.J1939LoadHexFileThreadStop Then Continue Do

                       'Waits for EDC to reboot to boot mode
                       totalK = 0
                       Me.updateState = BLState.ERASING
                       Me.Parent.UpdateECUProgrammingStatus()
                       Thread.Sleep(2500)

                   Case BLState.ERASING
                       ' Merges consecutive regions flagged 1 into one erase request that starts
                       ' at the first region's address and has a length of k regions. For
                       ' banksToErase {1,1,0,1}, index 2 sends an erase at regions(0,0) with
                       ' length 2, and index 3 opens a new run at regions(3,0) that is sent after
                       ' the loop.
                       For i As Integer = 0 To programData.Flash.numOfRegions - 1
                           If programData.Flash.banksToErase(i) = 1 And k = 0 Then
                               startAddress = programData.Flash.regions(i, 0)
                               k = 1
                           ElseIf programData.Flash.banksToErase(i) = 1 And k > 0 Then
                               k += 1
                           ElseIf k > 0 Then
                               'Sends erase command
                               dataInfo.pointer = CInt(startAddress And &HFFFFFFUI)
                               dataInfo.pointerExtension = CByte((startAddress >> 24))
                               dataInfo.lengthRequested = k
                               dataInfo.pointerType = MAPointerType.MA_DIRECT_ACCESS
                               dataInfo.command = MACommandByteEnum.MA_COMM_ERASE
                               dataInfo.address = Me.destinationAddr
                               maID = Parent.ma.InitializeMAReqSession(dataInfo, 20000, Nothing, Parent.Parent, Nothing)
                               If Me.maID = 0 Then
                                   Me.J1939LoadHexFileThreadStop = True
                               Else
                                   If Not Me.loadHexFileWaitHandle.WaitOne(30000) Then Me.J1939LoadHexFileThreadStop = True
                               End If
                               k = 0
                               ' Continue Do leaves the For loop and goes straight to the stop
                               ' check, so updateState stays ERASING.
                               If Me.J1939LoadHexFileThreadStop Then Continue Do
                           End If
                       Next

                       ' Sends the run that is still open when the last region is flagged, since
                       ' the loop only sends a run when it reaches an unflagged region.
                       If k > 0 Then
                           'Sends erase command
                           dataInfo.pointer = CInt(startAddress And &HFFFFFFUI)
                           dataInfo.pointerExtension = CByte((startAddress >> 24))
                           dataInfo.lengthRequested = k
                           dataInfo.pointerType = MAPointerType.MA_DIRECT_ACCESS
                           dataInfo.command = MACommandByteEnum.MA_COMM_ERASE
                           dataInfo.address = Me.destinationAddr
                           maID = Parent.ma.InitializeMAReqSession(dataInfo, 20000, Nothing, Parent.Parent, Nothing)
                           If Me.maID = 0 Then
                               Me.J1939LoadHexFileThreadStop = True
                           Else
                               If Not Me.loadHexFileWaitHandle.WaitOne(30000) Then Me.J1939LoadHexFileThreadStop = True
                           End If
                           If Me.J1939LoadHexFileThreadStop Then Continue Do
                       End If
                       Me.updateState = BLState.WRITING
                       Me.Parent.UpdateECUProgrammingStatus()

                   Case BLState.WRITING
                       'Prepares to use bootloader 
                       For i As Integer = 0 To Me.programData.ProgrammingData.Count - 1
                           dataInfo.pointer = CInt(Me.programData.ProgrammingData(i).address And &HFFFFFFUI)
                           dataInfo.pointerExtension = CByte((Me.programData.ProgrammingData(i).address >> 24))
                           dataInfo.lengthRequested = CInt(Me.programData.ProgrammingData(i).length)
                           dataInfo.pointerType = MAPointerType.MA_DIRECT_ACCESS
                           dataInfo.command = MACommandByteEnum.MA_COMM_WRITE
                           dataInfo.address = Me.destinationAddr
                           maID = Parent.ma.InitializeMAReqSession(dataInfo, 5000, Me.programData.ProgrammingData(i).data, Parent.Parent, Nothing)
                           If Me.maID = 0 Then
                               Me.J1939LoadHexFileThreadStop = True
                           Else
                               ' Waits up to 11 seconds for each block's completion.
                               If Not Me.loadHexFileWaitHandle.WaitOne(11000) Then Me.J1939LoadHexFileThreadStop = True
                           End If
                           If Me.J1939LoadHexFileThreadStop Then Continue Do

                           ' Counters advance only after the block is acknowledged, so progress
                           ' never includes a block that failed.
                           Me.bytesSent += dataInfo.lengthRequested
                           Me.tpSessionsComplete += 1

                           Me.Parent.UpdateECUProgrammingStatus()
                       Next
                       totalK = 0
                       Me.updateState = BLState.VERIFYING_CHECKSUM
                       Me.Parent.UpdateECUProgrammingStatus()

                   Case BLState.VERIFYING_CHECKSUM
                       ' Reads four bytes at a spatial location first; only whether the session
                       ' completes matters, because the callback does not inspect the returned
                       ' data.
                       dataInfo.pointer = 1
                       dataInfo.pointerExtension = &HC0
                       dataInfo.lengthRequested = 4
                       dataInfo.pointerType = MAPointerType.MA_SPATIAL_ACCESS
                       dataInfo.command = MACommandByteEnum.MA_COMM_READ
                       dataInfo.address = Me.destinationAddr
                       maID = Parent.ma.InitializeMAReqSession(dataInfo, 1000, Nothing, Parent.Parent, Nothing)
                       If Me.maID = 0 Then
                           Me.J1939LoadHexFileThreadStop = True
                       Else
                           If Not Me.loadHexFileWaitHandle.WaitOne(5000) Then Me.J1939LoadHexFileThreadStop = True
                       End If
                       If Me.J1939LoadHexFileThreadStop Then Continue Do


                       dataInfo.pointer = 1
                       dataInfo.pointerExtension = &HC0
                       dataInfo.lengthRequested = 4
                       dataInfo.pointerType = MAPointerType.MA_SPATIAL_ACCESS
                       dataInfo.command = MACommandByteEnum.MA_COMM_WRITE
                       dataInfo.address = Me.destinationAddr

                       ' dataChecksum is packed low byte first, so &H12345678 becomes &H78, &H56,
                       ' &H34, &H12, and then written to the location that was just read.
                       Dim writeData(3) As Byte

                       writeData(0) = CByte((Me.programData.dataChecksum >> 0) And &HFF)
                       writeData(1) = CByte((Me.programData.dataChecksum >> 8) And &HFF)
                       writeData(2) = CByte((Me.programData.dataChecksum >> 16) And &HFF)
                       writeData(3) = CByte((Me.programData.dataChecksum >> 24) And &HFF)

                       maID = Parent.ma.InitializeMAReqSession(dataInfo, 1000, writeData, Parent.Parent, Nothing)
                       If Me.maID = 0 Then
                           Me.J1939LoadHexFileThreadStop = True
                       Else
                           If Not Me.loadHexFileWaitHandle.WaitOne(5000) Then Me.J1939LoadHexFileThreadStop = True
                       End If

                       If Me.J1939LoadHexFileThreadStop Then Continue Do

                       Me.updateState = BLState.COMPLETE
                       Me.Parent.UpdateECUProgrammingStatus()

                   Case BLState.COMPLETE
                       'Done
                       Me.J1939LoadHexFileThreadStop = True
                       Me.Parent.UpdateECUProgrammingStatus()
                       Thread.Sleep(1500)

                   Case BLState.READBACK_FILE

               End Select
           Loop Until Me.J1939LoadHexFileThreadStop
           ' Called after every run, successful or not, before any message box.
           Me.Parent.ECUProgrammingComplete()

           'Error Situations
           Dim errorHandleMsgBox As String
           ' The state here is the stage that failed, or COMPLETE; a busy reply adds the partner's
           ' failure indicator text and a timeout adds a timeout note.
           Select Case (Me.updateState)
               Case BLState.IDLE
                   If NetworkMgt.DisplayFailureMsgBox Then
                       errorHandleMsgBox = "Programming failure before initializing"
                       If Me.lastMASessionStatus.status = MAOpStatus.BUSY_PARTNER Then
                           errorHandleMsgBox = errorHandleMsgBox & vbCrLf & "Busy - " & MemAccess.GetEDCParamString(Me.lastMASessionStatus.sessionInfo.EDCFailureIndicator)
                       ElseIf Me.lastMASessionStatus.status = MAOpStatus.TIMEOUT Then
                           errorHandleMsgBox = errorHandleMsgBox & vbCrLf & "Session Timeout"
                       End If
                       MsgBox(errorHandleMsgBox)
                   End If
                   Exit Select
               Case BLState.ERASING
                   If NetworkMgt.DisplayFailureMsgBox Then
                       errorHandleMsgBox = "Programming failure while erasing memory"
                       If Me.lastMASessionStatus.status = MAOpStatus.BUSY_PARTNER Then
                           errorHandleMsgBox = errorHandleMsgBox & vbCrLf & "Busy - " & MemAccess.GetEDCParamString(Me.lastMASessionStatus.sessionInfo.EDCFailureIndicator)
                       ElseIf Me.lastMASessionStatus.status = MAOpStatus.TIMEOUT Then
                           errorHandleMsgBox = errorHandleMsgBox & vbCrLf & "Session Timeout"
                       End If
                       MsgBox(errorHandleMsgBox)
                   End If
                   Exit Select
               Case BLState.STARTING_BL
                   If NetworkMgt.DisplayFailureMsgBox Then
                       errorHandleMsgBox = "Programming failure while starting bootloader"
                       If Me.lastMASessionStatus.status = MAOpStatus.BUSY_PARTNER Then
                           errorHandleMsgBox = errorHandleMsgBox & vbCrLf & "Busy - " & MemAccess.GetEDCParamString(Me.lastMASessionStatus.sessionInfo.EDCFailureIndicator)
                       ElseIf Me.lastMASessionStatus.status = MAOpStatus.TIMEOUT Then
                           errorHandleMsgBox = errorHandleMsgBox & vbCrLf & "Session Timeout"
                       End If
                       MsgBox(errorHandleMsgBox)
                   End If
                   Exit Select
               Case BLState.COMPLETE
                   If NetworkMgt.DisplaySuccessMsgBox Then
                       errorHandleMsgBox = "Programming Complete"
                       MsgBox(errorHandleMsgBox)
                   End If
                   Exit Select
               Case BLState.WRITING
                   If NetworkMgt.DisplayFailureMsgBox Then
                       errorHandleMsgBox = "Programming failure while writing to memory"
                       If Me.lastMASessionStatus.status = MAOpStatus.BUSY_PARTNER Then
                           errorHandleMsgBox = errorHandleMsgBox & vbCrLf & "Busy - " & MemAccess.GetEDCParamString(Me.lastMASessionStatus.sessionInfo.EDCFailureIndicator)
                       ElseIf Me.lastMASessionStatus.status = MAOpStatus.TIMEOUT Then
                           errorHandleMsgBox = errorHandleMsgBox & vbCrLf & "Session Timeout"
                       End If
                       MsgBox(errorHandleMsgBox)
                   End If
                   Exit Select
               ' The checksum failure message carries no busy or timeout detail.
               Case BLState.VERIFYING_CHECKSUM
                   If NetworkMgt.DisplayFailureMsgBox Then
                       errorHandleMsgBox = "Programming failure while verifying checksum"
                       MsgBox(errorHandleMsgBox)
                   End If
                   Exit Select
           End Select

           ' Only a run that reached COMPLETE skips the parent's error notification.
           If Me.updateState <> BLState.COMPLETE Then Me.Parent.ECUProgrammingError()
           Me.loadingHexFile = False
           Console.WriteLine("LoadHexFileUpdate_Thread terminated")
       End Sub

#End Region

#Region "Programming Status"

       ''' <summary>
       ''' Returns the current stage's description, plus a whole percentage while writing: 512 of
       ''' 2048 bytes gives Programming..25%, and because Fix drops the fraction, 1023 of 2048 shows
       ''' 49%.
       ''' </summary>
       Public Function GetProgrammingStatus() As String
           Dim returnInfo = ""
           If BLStateDescription.ContainsKey(Me.updateState) Then
               returnInfo = CStr(BLStateDescription.Item(Me.updateState))
               If updateState = BLState.WRITING Then returnInfo = returnInfo & Fix(Me.bytesSent / (Me.programData.totalByteCount) * 100) & "%"
           End If
           Return returnInfo
       End Function

       ''' <summary>
       ''' Returns the current state of the program updating 
       ''' </summary>
       ''' <param name="state"></param>
       ''' <param name="completedLines"></param>
       ''' <param name="totalLines"></param>
       ''' <param name="stateEnum"></param>
       ''' <remarks></remarks>
       Public Sub GetProgrammingStatus(ByRef state As String, ByRef completedLines As Integer, ByRef totalLines As Integer, ByRef stateEnum As BLState)
           ' Fills the caller's variables with the stage text, the number of acknowledged write
           ' sessions and the total number of write blocks, so progress can be shown per block
           ' instead of per byte.
           state = ""
           If BLStateDescription.ContainsKey(Me.updateState) Then state = CStr(BLStateDescription.Item(Me.updateState))
           completedLines = Me.tpSessionsComplete
           totalLines = Me.programData.ProgrammingData.Count()
           stateEnum = updateState
       End Sub

#End Region

#Region "Close and Dipsose"

       ''' <summary>
       ''' Unhooks the callback first so no further completion releases the wait, then sets the stop
       ''' flag and joins; a thread blocked in WaitOne ends only when its wait expires, and Join
       ''' also waits for the thread's closing notifications and any message box it shows.
       ''' </summary>
       Public Sub J1939Update_Close()
           RemoveHandler Parent.ma.MemAccessOPComplete, AddressOf MemAccessOpComplete
           Me.J1939LoadHexFileThreadStop = True
           If Not IsNothing(Me.J1939LoadHexFileThread) Then Me.J1939LoadHexFileThread.Join()
           If Not IsNothing(Me.J1939LoadHexFileThread) Then Me.J1939LoadHexFileThread.Abort()
       End Sub
#End Region

#Region "Enum & Types"

       ''' <summary>
       ''' Stages in the order a normal run visits them: IDLE, optionally STARTING_BL, then ERASING,
       ''' WRITING, VERIFYING_CHECKSUM and COMPLETE.
       ''' </summary>
       Public Enum BLState
           IDLE = 0
           STARTING_BL = 1
           ERASING = 2
           WRITING = 3
           VERIFYING_CHECKSUM = 4
           READBACK_FILE = 5
           COMPLETE = 6
       End Enum

       Public Enum GLOBAL_PROG_MULT_BYTE_ENUM
           UPDATE_INFO = 1
           PROG_START_SIZE = 2
           SEG_START_ADDRESS_LENGTH = 3
           SEG_PROG_DATA = 4
           PROG_CHECKSUM = 5
           PROG_END = 6
       End Enum

       ''' <summary>
       ''' Written on the callback's thread and read by the programming thread after its loop ends.
       ''' </summary>
       Public Structure MASessionStruct
           Dim sessionInfo As MARequestStruct
           Dim status As MAOpStatus
       End Structure

#End Region

   End Class
