''' <summary>
''' Get Profile: finds a probe and the ECU on the bus, then runs the chosen profile script through
''' AutomationScriptClass, whose MemDirectReadRequest lines read the ECU's memory into an Intel HEX
''' file. Works on its own thread like UpdaterApplicationLayer.
''' </summary>
Public Class MemoryReaderApplicationLayer

    ''' <summary>
    ''' The reader thread and several event handlers both move mrState through these values.
    ''' CanHardwareStatusEvent sets MR_HDW_FOUND, ConnectToProbe sets MR_CONNECTED_TO_HDW,
    ''' J1939StackAddressTableUpdate sets MR_TARGET_ECU_FOUND and ScriptComplete sets
    ''' MR_READ_COMPLETE. The declaration order must stay in step with MRStateString.
    ''' </summary>
    Public Enum MemoryReaderStateEnum
        MR_INITIALIZED = 0
        MR_SEARCHING_FOR_HARDWARE
        MR_HDW_FOUND
        MR_CONNECTED_TO_HDW
        MR_CONNECTION_FAILURE
        MR_TARGET_ECU_FOUND
        MR_READING_MEMORY
        MR_READ_COMPLETE
        MR_DISCONNECTING_HDW
        MR_SHUTDOWN
    End Enum

    ''' <summary>
    ''' Declared WithEvents, so the Handles clauses below attach to whichever instance is assigned
    ''' here.
    ''' </summary>
    Dim WithEvents CANHardware As CANInterfaceLib.CANInterfaceClass
    ''' <summary>
    ''' Stays Nothing until the MR_TARGET_ECU_FOUND step creates it, so FilenameWritten and the
    ''' script's Handles clauses have nothing to act on before then.
    ''' </summary>
    Dim WithEvents automationScript As AutomationScriptClass
    Dim ReaderThread As Threading.Thread
    ''' <summary>
    ''' Set by CloseObj, ShutDown, a failed script and MR_SHUTDOWN; the reader loop tests it only at
    ''' the end of each pass.
    ''' </summary>
    Dim killReaderThread As Boolean
    Dim myNetwork As Network
    Public mrState As MemoryReaderStateEnum
    Public MRStateString As List(Of String)
    Dim scriptPath As String
    Private myTargetECU As ECUPartner = Nothing
    ''' <summary>
    ''' Untyped; it holds the key of the probe chosen in CanHardwareStatusEvent and is passed to
    ''' ConnectToProbe as its String handle.
    ''' </summary>
    Private mTargetHWD_Handle
    Private mProgress As Single
    ''' <summary>
    ''' Guards f1Writer and loggingActive between the logging writers and StopLogging.
    ''' </summary>
    Private writeFileMutex As New Threading.Mutex
    Private f1Writer As StreamWriter
    Private loggingActive As Boolean

    Public ReadOnly Property Progress() As Single
        Get
            Return mProgress
        End Get
    End Property

    ''' <summary>
    ''' myTargetECU stays Nothing until an ECU has claimed its address, so this property and
    ''' ECUPartnerSN are usable only from MR_TARGET_ECU_FOUND on.
    ''' </summary>
    Public ReadOnly Property ECUPartnerPN() As String
        Get
            Return myTargetECU.GetECUPN
        End Get
    End Property

    Public ReadOnly Property ECUPartnerSN() As String
        Get
            Return myTargetECU.GetECUSN
        End Get
    End Property

    Public ReadOnly Property FilenameWritten() As String
        Get
            Return automationScript.DestinationFileName
        End Get
    End Property

    Public Event UpdateGUI()
    Public Event ShutDownOnError()
    Public Event OperationComplete()

    ''' <summary>
    ''' success is always set True here, and the reader thread starts before New returns, so the
    ''' state machine is already running when the caller gets the object.
    ''' </summary>
    Sub New(ByVal filename As String, ByRef success As Boolean)
        ' Each string's index equals the matching MemoryReaderStateEnum value.
        MRStateString = New List(Of String) From {"Initialized", "Searching for compatible hardware", "Hardware Found",
            "Connected to hardware", "Hardware Connection Failure", "ECU Found", "Reading ECU Memory",
            "Profile Read Completed", "Disconnecting from hardware", "Shutting Down"}

        mrState = MemoryReaderStateEnum.MR_INITIALIZED
        killReaderThread = False
        scriptPath = filename
        success = True

        CANHardware = New CANInterfaceLib.CANInterfaceClass(vbNullString)

        ReaderThread = New Threading.Thread(AddressOf MemoryReaderThread)
        ReaderThread.Name = "Memory Reader Thread"
        ReaderThread.Start()
    End Sub

    ''' <summary>
    ''' Stack handlers are removed first so no more frames reach this object while the network and
    ''' probe shut down. The join waits out the loop's current pass, at most about one 100 ms sleep.
    ''' The log is closed last.
    ''' </summary>
    Public Sub CloseObj()
        RemoveHandler NetworkMgt.CanMsgRxEvent, AddressOf J1939StackRxMsg
        RemoveHandler Network.AddressTableUpdate, AddressOf J1939StackAddressTableUpdate
        RemoveHandler NetworkMgt.TransmitCANMessage, AddressOf CanHwdTxMsgEvent

        NetworkMgt.CloseObj()

        DisconnectProbe()
        killReaderThread = True
        If IsNothing(ReaderThread) = False Then
            ReaderThread.Join()
            ReaderThread = Nothing
        End If

        StopLogging()
    End Sub

    Private Sub MemoryReaderThread()
        Dim prevCount As Integer = 0
        Dim prevState As MemoryReaderStateEnum = mrState

        ' prevCount counts 100 ms passes spent in one state and is the only timer the timeouts
        ' below use.
        Threading.Thread.Sleep(100)
        Do
            ' On a state change the pass runs at once without sleeping and the count restarts.
            If prevState <> mrState Then
                prevCount = 0
                prevState = mrState
            Else
                Threading.Thread.Sleep(100)
            End If

            Select Case mrState
                Case MemoryReaderStateEnum.MR_INITIALIZED
                    ' The state is set before the scan, because CanHardwareStatusEvent accepts
                    ' HW_FOUND only while searching, even if the event is raised during
                    ' CheckForCANProbes.
                    mrState = MemoryReaderStateEnum.MR_SEARCHING_FOR_HARDWARE
                    RaiseEvent UpdateGUI()
                    CANHardware.CheckForCANProbes()

                Case MemoryReaderStateEnum.MR_SEARCHING_FOR_HARDWARE
                    prevCount += 1
                    ' Passes 1 to 20 go by quietly; the 21st pass in this state, about 2 seconds
                    ' of 100 ms sleeps, gives up.
                    If prevCount > 20 Then
                        ShutDown("Unable to find hardware")
                    End If

                Case MemoryReaderStateEnum.MR_HDW_FOUND
                    ' ConnectToProbe itself moves the state on, to MR_CONNECTED_TO_HDW or to
                    ' MR_CONNECTION_FAILURE with a shutdown.
                    ConnectToProbe(mTargetHWD_Handle)

                Case MemoryReaderStateEnum.MR_CONNECTED_TO_HDW
                    prevCount += 1
                    ' About 6 seconds without an ECU ends the read.
                    If prevCount > 60 Then
                        ShutDown("Unable to find target ECU")
                    End If

                Case MemoryReaderStateEnum.MR_TARGET_ECU_FOUND
                    prevCount += 1
                    ' The script's file name tags need the ECU's IDs, which the network asks for
                    ' once its own address is claimed; after about 6 seconds the script runs without them.
                    If (myTargetECU.ECUID <> Nothing And myTargetECU.SoftwareID <> Nothing) Or prevCount > 60 Then
                        Dim lines As New List(Of String)(IO.File.ReadAllLines(scriptPath))
                        ' The script looks for "\" to place a bare file name beside itself.
                        automationScript = New AutomationScriptClass(scriptPath)
                        ' The state is set before the script runs, so if the script raises its
                        ' completion during ProcessAutomationScript, ScriptComplete's
                        ' MR_READ_COMPLETE is not overwritten.
                        mrState = MemoryReaderStateEnum.MR_READING_MEMORY
                        automationScript.ProcessAutomationScript(lines, myTargetECU, scriptPath.Replace("/", "\"))
                        RaiseEvent UpdateGUI()
                    End If

                Case MemoryReaderStateEnum.MR_READ_COMPLETE
                    ' Each step takes its own pass and UpdateGUI, so the GUI can show every state
                    ' in turn.
                    mrState = MemoryReaderStateEnum.MR_DISCONNECTING_HDW
                    RaiseEvent UpdateGUI()

                Case MemoryReaderStateEnum.MR_DISCONNECTING_HDW
                    DisconnectProbe()
                    mrState = MemoryReaderStateEnum.MR_SHUTDOWN

                Case MemoryReaderStateEnum.MR_SHUTDOWN
                    ' The loop ends after this pass, and OperationComplete is raised on the reader
                    ' thread.
                    killReaderThread = True
                    RaiseEvent OperationComplete()
            End Select
        Loop While killReaderThread = False
    End Sub

    Private Sub ShutDown(ByVal message As String)
        ' The message box blocks the calling thread until it is dismissed; only then is the flag
        ' set. mrState keeps its value.
        MsgBox(message, vbCritical + vbOKOnly, "Fatal Error!")
        killReaderThread = True
        RaiseEvent ShutDownOnError()
    End Sub

    Private Sub ScriptProgress(ByVal scriptName As String, ByVal progressPercentage As Single, ByRef ecuRef As ECUPartner) Handles automationScript.AutomationScriptProgressUpdate
        mProgress = progressPercentage
        RaiseEvent UpdateGUI()
    End Sub

    Private Sub ScriptComplete(ByVal scriptName As String, ByVal successful As Boolean, ByRef ecuRef As ECUPartner) Handles automationScript.AutomationScriptComplete
        ' On failure the state stays MR_READING_MEMORY and the thread just stops; the probe is
        ' released only by CloseObj.
        If successful Then
            mProgress = 100
            mrState = MemoryReaderStateEnum.MR_READ_COMPLETE
            RaiseEvent UpdateGUI()
        Else
            killReaderThread = True
            RaiseEvent ShutDownOnError()
        End If
    End Sub

    Public Sub ConnectToProbe(ByVal probeHandle As String)
        ' myNetwork stays Nothing when either the probe connection or CreateNetwork fails, and
        ' that one check covers both cases.
        If CANHardware.ConnectToCANProbe(probeHandle, Nothing, CANInterfaceClass.BaudRateEnum._250kbps) = CANInterfaceClass.ChannelConnectionStatusEnum.CH_CONNECTED Then
            myNetwork = NetworkMgt.CreateNetwork(probeHandle, New CANDef.NetworkDBDef, NetworkMgt.NetworkMgtResponseEnum.OK)
        End If

        If IsNothing(myNetwork) Then
            mrState = MemoryReaderStateEnum.MR_CONNECTION_FAILURE
            ShutDown("Unable to connect to hardware")
        Else
            myNetwork.SetMyName(1, Network.RAVEN_MC, 129, 0, 0, 0, 0, 0, True, 249, 128, 132)
            ' Handlers are attached and the state set before StartAddressClaim, so
            ' J1939StackAddressTableUpdate accepts table updates raised during the claim.
            AddHandler NetworkMgt.CanMsgRxEvent, AddressOf J1939StackRxMsg
            AddHandler Network.AddressTableUpdate, AddressOf J1939StackAddressTableUpdate
            AddHandler NetworkMgt.TransmitCANMessage, AddressOf CanHwdTxMsgEvent
            mrState = MemoryReaderStateEnum.MR_CONNECTED_TO_HDW
            myNetwork.StartAddressClaim()
        End If
        RaiseEvent UpdateGUI()
    End Sub

    Public Sub DisconnectProbe()
        ' This runs from MR_DISCONNECTING_HDW and again from CloseObj, so a normal finish disposes
        ' the same object twice.
        If IsNothing(CANHardware) = False Then
            CANHardware.Dispose()
        End If
    End Sub

    Private Sub CanHwdRxMsgEvent(ByRef canMsg As LongCANMsg, ByVal probe As CANInterfaceClass.InterfaceInfoStruct) Handles CANHardware.RxCANMsg
        ' Every hardware frame goes into the stack, which then raises CanMsgRxEvent and so reaches
        ' J1939StackRxMsg.
        NetworkMgt.AddReceiveMessage(canMsg, Nothing)
    End Sub

    Private Sub CanHwdTxMsgEvent(ByVal canMsg As LongCANMsg, ByVal key As Object)
        ' The stack's key is stamped on the frame so that the hardware queue and the log's channel
        ' column know the channel.
        canMsg.m_Network = key
        WriteCANMsgToFile(canMsg)
        CANHardware.AddTxMsgToHwdQueue(canMsg)
    End Sub

    Private Sub CanHardwareStatusEvent(ByRef probeTable As Hashtable, ByVal status As CANInterfaceClass.HWConnectionStatusEnum) Handles CANHardware.CANConnectionStatusChange
        ' The first probe registered while searching is taken.
        If status = CANInterfaceClass.HWConnectionStatusEnum.HW_FOUND And mrState = MemoryReaderStateEnum.MR_SEARCHING_FOR_HARDWARE Then
            ' Hashtable enumeration decides which entry is taken; its key becomes the hardware
            ' handle.
            For Each probe As DictionaryEntry In probeTable
                mTargetHWD_Handle = probe.Key
                mrState = MemoryReaderStateEnum.MR_HDW_FOUND
                Exit For
            Next
        End If
        RaiseEvent UpdateGUI()
    End Sub

    ''' <summary>
    ''' The script's OnRxMsg triggers see every frame the stack receives; the traffic log takes those
    ''' not sent by this program, which CanHwdTxMsgEvent logs whether or not the probe echoes them.
    ''' </summary>
    Private Sub J1939StackRxMsg(ByRef lMsg As LongCANMsg)
        ' Frames marked as sent were already logged by CanHwdTxMsgEvent, so an echo is not logged
        ' twice.
        If Not lMsg.m_TxMsg Then WriteCANMsgToFile(lMsg)
        If Not IsNothing(automationScript) Then automationScript.RxMsgHandler(lMsg)
    End Sub

    ''' <summary>
    ''' The script's Log Start: the traffic from now on goes to the file named, its folder created
    ''' when missing. A file that cannot be created leaves logging off.
    ''' </summary>
    Private Sub StartLogging(ByVal fileName As String) Handles automationScript.RequestStartLogging
        StopLogging()
        Try
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(fileName.Replace("\", "/")))
            f1Writer = File.CreateText(fileName)
            loggingActive = True
        Catch ex As Exception

        End Try
    End Sub

    Private Sub StopLogging() Handles automationScript.RequestStopLogging
        ' Cleared before closing so writers stop appending; the lock keeps a frame's line whole.
        writeFileMutex.WaitOne()
        loggingActive = False
        If Not IsNothing(f1Writer) Then
            f1Writer.Close()
            f1Writer = Nothing
        End If
        writeFileMutex.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' One line a frame of up to 8 data bytes, as 002's CAN log writes it: t/r, xtd/std, channel,
    ''' ID, DLC, data, then the time in microseconds.
    ''' </summary>
    Private Sub WriteCANMsgToFile(ByVal lMsg As LongCANMsg)
        Dim writeToFileLine As String

        ' If the mutex is not free within 10 ms, the frame is left out of the log, so the receive
        ' and transmit paths are never held up for longer.
        If writeFileMutex.WaitOne(10) Then
            Try
                ' Frames longer than 8 bytes are not logged.
                If loggingActive And lMsg.m_bDLC <= 8 Then
                    If lMsg.m_TxMsg = True Then
                        writeToFileLine = "t "
                    Else
                        writeToFileLine = "r "
                    End If

                    If lMsg.m_idType = LongCANMsg.IDTypeEnum.Extended Then
                        writeToFileLine = writeToFileLine + "xtd "
                    Else
                        writeToFileLine = writeToFileLine + "std "
                    End If

                    ' A numeric handle is written plus one. A string handle keeps only its digits:
                    ' "4:2.1" gives 421 and is written as 422. A handle with no digits makes CInt
                    ' throw, and the catch drops the line.
                    If (IsNumeric(lMsg.m_Network)) Then
                        writeToFileLine = writeToFileLine + (CInt(lMsg.m_Network) + 1).ToString + " "
                    Else
                        writeToFileLine = writeToFileLine + (CInt(Text.RegularExpressions.Regex.Replace(CStr(lMsg.m_Network), "[^0-9]", "")) + 1).ToString + " "
                    End If

                    If lMsg.m_idType = LongCANMsg.IDTypeEnum.Extended Then
                        writeToFileLine = writeToFileLine + lMsg.m_dwID.ToString("X8")
                    Else
                        ' Five spaces and three hex digits fill the same 8 columns as an extended
                        ' ID.
                        writeToFileLine = writeToFileLine + "     " + lMsg.m_dwID.ToString("X3")
                    End If

                    writeToFileLine = writeToFileLine + " " + lMsg.m_bDLC.ToString() + " "

                    Dim myStr As String = ""
                    For ii As Integer = 0 To lMsg.m_bDLC - 1
                        myStr = myStr + Hex(lMsg.m_bData(ii)).PadLeft(2, "0"c) + " "
                    Next
                    ' 24 columns hold 8 bytes of two digits and a space each.
                    writeToFileLine = writeToFileLine + Trim(myStr).PadRight(24) + "0   0 "
                    ' Seconds become microseconds padded to 10 digits: 1.5 s is written as
                    ' 0001500000.
                    writeToFileLine = writeToFileLine + CLng(lMsg.m_dblTime * 1000000).ToString().PadLeft(10, "0"c) + "    //... "
                    f1Writer.WriteLine(writeToFileLine)
                End If
            Catch ex As Exception

            End Try
            writeFileMutex.ReleaseMutex()
        End If
    End Sub

    ''' <summary>The first ECU other than this program that has claimed its address is read.</summary>
    Private Sub J1939StackAddressTableUpdate()
        ' This acts only in MR_CONNECTED_TO_HDW, so later table updates cannot replace a target
        ' already chosen.
        If IsNothing(myNetwork) = False And mrState = MemoryReaderStateEnum.MR_CONNECTED_TO_HDW Then
            For Each entry As DictionaryEntry In myNetwork.MyAddressToECUPartnerTable
                ' The name comparison skips this program's own entry, and only partners whose
                ' address claim has succeeded count.
                If myNetwork.MyName <> entry.Value.name And entry.Value.addressClaimed Then
                    myTargetECU = entry.Value
                    mrState = MemoryReaderStateEnum.MR_TARGET_ECU_FOUND
                    Exit For
                End If
            Next
        End If
    End Sub

End Class
