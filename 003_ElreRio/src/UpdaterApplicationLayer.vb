' Drives a firmware update of one ECU through a CAN probe, as a state machine that a background
' thread polls about every 100 ms. The constructor creates the CAN interface and starts
' UpdaterThread, while the hardware-status and J1939 address-table handlers move updaterState
' forward from outside the loop. The path runs from probe search, through loading the hex file and
' building an ECU filter, connecting at 250 kbps and claiming an address, to finding a compatible
' ECU. It then reprograms that ECU by the bootloader or the proprietary method, disconnects and
' raises OperationComplete. Progress comes back through shared ECUPartner and PropProgClass
' events, and CloseObj must be called to unhook those shared handlers and join the thread.
Imports CANInterfaceLib
Imports TelneNix
Imports LongCanMsgLib

Public Class UpdaterApplicationLayer

    ''' <summary>
    ''' canConnectionState moves from HW_NOT_AVAILABLE to HW_AVAILABLE in CanHardwareStatusEvent,
    ''' then to HW_CH_CONNECTED in ConnectToProbe.
    ''' </summary>
    Public Enum CanConnectionStateEnum
        HW_NOT_AVAILABLE = 0
        HW_AVAILABLE
        HW_CH_CONNECTED
    End Enum
    ''' <summary>
    ''' Each value's number indexes UpdaterStateString, so the order here must match the order of
    ''' the strings added in the constructor (11 each, 0 to 10).
    ''' </summary>
    Public Enum UpdaterStateEnum
        US_INITIALIZED = 0
        US_SEARCHING_FOR_HARDWARE
        US_HDW_FOUND
        US_IMPORTING_HEX_FILE
        US_CONNECTED_TO_HDW
        US_CONNECTION_FAILURE
        US_TARGET_ECU_FOUND
        US_TARGET_ECU_PROGRAMMING
        US_TARGET_ECU_UPDATE_COMPLETE
        US_DISCONNECTING_HDW
        US_SHUTDOWN
    End Enum

    ''' <summary>
    ''' WithEvents binds the Handles clauses of CanHwdRxMsgEvent and CanHardwareStatusEvent to
    ''' whichever object this field holds.
    ''' </summary>
    Dim WithEvents CANHardware As CANInterfaceLib.CANInterfaceClass
    Dim StatusUpdateThread As Threading.Thread
    Dim canConnectionState As CanConnectionStateEnum
    Private ecuFilter As ECUProgrammingFilterClass
    ''' <summary>
    ''' Checked only at the bottom of the loop, so setting it lets the current iteration finish; it
    ''' is set by the thread itself and by CloseObj.
    ''' </summary>
    Dim killUpdateThread As Boolean
    Dim myNetwork As Network
    ''' <summary>
    ''' Written both by UpdaterThread and by the event handlers; the handlers only act on particular
    ''' states, so the order of these writes decides what happens next.
    ''' </summary>
    Public updaterState As UpdaterStateEnum
    Public UpdaterStateString As List(Of String)
    Dim filePath As String

    Private my_HexFile As New List(Of String)
    Private myTargetECU As ECUPartner = Nothing

    ''' <summary>
    ''' "Any" accepts the first probe reported; any other value is compared to a probe serial number
    ''' with its leading zeros removed.
    ''' </summary>
    Private mTargetHWD_SN As String

    ''' <summary>
    ''' Holds the probe-table key of the chosen probe, later passed to ConnectToProbe as the probe
    ''' handle.
    ''' </summary>
    Private mTargetHWD_Handle

    Public totalProgrammingLines As Integer
    Public programmedLines As Integer
    Public programmingState As ECUProgrammingClass.BLState
    ''' <summary>
    ''' Limits the proprietary-programming fallback in ProgrammingFailure to one attempt per
    ''' updater.
    ''' </summary>
    Dim retryWithPropProg As Boolean
    Private mProgress As Single

#Region "Properties"
    Public ReadOnly Property CanConnectionStatus() As CanConnectionStateEnum
        Get
            Return canConnectionState
        End Get
    End Property

    Public ReadOnly Property Progress() As Single
        Get
            Return mProgress
        End Get
    End Property

    Public ReadOnly Property ECU() As ECUPartner
        Get
            Return myTargetECU
        End Get
    End Property
#End Region

#Region "Events"
    Public Event UpdateGUI()
    Public Event ShutDownOnError()
    Public Event OperationComplete()
#End Region

#Region "Constructor"
    ''' <summary>
    ''' The chained constructor first sets mTargetHWD_SN to "Any", so the caller's serial number
    ''' overrides it here.
    ''' </summary>
    Public Sub New(ByVal hexFilePath As String, ByRef success As Boolean, targetSN As String)
        Me.New(hexFilePath, success)
        mTargetHWD_SN = targetSN
    End Sub

    ''' <summary>
    ''' success is always set to True here; failures are reported later through ShutDownOnError
    ''' instead.
    ''' </summary>
    Sub New(ByVal hexFilePath As String, ByRef success As Boolean)

        UpdaterStateString = New List(Of String)
        UpdaterStateString.Add("Initialized")
        UpdaterStateString.Add("Searching for compatible hardware")
        UpdaterStateString.Add("Hardware Found")
        UpdaterStateString.Add("Importing Hex File")
        UpdaterStateString.Add("Connected to hardware")
        UpdaterStateString.Add("Hardware Connection Failure")
        UpdaterStateString.Add("ECU Found")
        UpdaterStateString.Add("ECU Programming")
        UpdaterStateString.Add("ECU Update Completed")
        UpdaterStateString.Add("Disconnecting from hardware")
        UpdaterStateString.Add("Shutting Down")

        Console.WriteLine("New Updater Application Layer")
        canConnectionState = CanConnectionStateEnum.HW_NOT_AVAILABLE
        updaterState = UpdaterStateEnum.US_INITIALIZED
        RaiseEvent UpdateGUI()
        killUpdateThread = False
        filePath = hexFilePath
        success = True

        CANHardware = New CANInterfaceLib.CANInterfaceClass(vbNullString)

        ' The state machine starts running at once; UpdaterThread sleeps 100 ms before its first
        ' step.
        StatusUpdateThread = New Threading.Thread(AddressOf UpdaterThread)
        StatusUpdateThread.Name = "Updater Thread"
        StatusUpdateThread.Start()

        retryWithPropProg = False

        mTargetHWD_SN = "Any"
        mTargetHWD_Handle = Nothing

    End Sub

    ''' <summary>
    ''' Shared handlers are removed first so that no callbacks reach this instance during teardown;
    ''' the hardware is then disposed and the thread joined. Join blocks until the current iteration
    ''' ends, including any message box the thread is showing.
    ''' </summary>
    Public Sub CloseObj()
        RemoveHandler NetworkMgt.CanMsgRxEvent, AddressOf J1939StackRxMsg
        RemoveHandler Network.AddressTableUpdate, AddressOf J1939StackAddressTableUpdate
        RemoveHandler NetworkMgt.TransmitCANMessage, AddressOf CanHwdTxMsgEvent

        RemoveHandler ECUPartner.ProgrammingStatus, AddressOf ProgrammingStatusUpdate
        RemoveHandler ECUPartner.ProgrammingFailure, AddressOf ProgrammingFailure
        RemoveHandler PropProgClass.ProgrammingStatus, AddressOf PropProgrammingStatusUpdate

        NetworkMgt.CloseObj()

        DisconnectProbe()
        killUpdateThread = True
        If IsNothing(StatusUpdateThread) = False Then
            StatusUpdateThread.Join()
            StatusUpdateThread = Nothing
        End If
    End Sub
#End Region

#Region "Programming Status Updates"

    ''' <summary>
    ''' Progress is a percentage: 250 of 1000 lines gives 25.0. Because the division is in Single, a
    ''' total of zero yields Infinity or NaN rather than an exception. Completion only advances the
    ''' state from US_TARGET_ECU_PROGRAMMING, so a late completion event cannot move any other
    ''' state.
    ''' </summary>
    Private Sub ProgrammingStatusUpdate(ByVal state As String, ByVal completeLines As Integer, ByVal totalLines As Integer, stateEnum As ECUProgrammingClass.BLState)

        totalProgrammingLines = totalLines
        programmedLines = completeLines
        mProgress = (programmedLines * 100.0F) / (totalProgrammingLines)
        programmingState = stateEnum
        If stateEnum = ECUProgrammingClass.BLState.COMPLETE And updaterState = UpdaterStateEnum.US_TARGET_ECU_PROGRAMMING Then
            updaterState = UpdaterStateEnum.US_TARGET_ECU_UPDATE_COMPLETE
        End If

        RaiseEvent UpdateGUI()

    End Sub

    ''' <summary>
    ''' This is the proprietary-method counterpart of ProgrammingStatusUpdate and uses the same
    ''' percentage and completion rule.
    ''' </summary>
    Private Sub PropProgrammingStatusUpdate(ByVal state As String, ByVal completeLines As Integer, ByVal totalLines As Integer, stateEnum As PropProgClass.ProgrammingState)
        totalProgrammingLines = totalLines
        programmedLines = completeLines
        mProgress = (programmedLines * 100.0F) / (totalProgrammingLines)
        programmingState = stateEnum
        If stateEnum = PropProgClass.ProgrammingState.programmingComplete And updaterState = UpdaterStateEnum.US_TARGET_ECU_PROGRAMMING Then
            updaterState = UpdaterStateEnum.US_TARGET_ECU_UPDATE_COMPLETE
        End If

        RaiseEvent UpdateGUI()

    End Sub

    ''' <summary>
    ''' The fallback runs only for an ECU that has claimed an address, that failed while starting
    ''' the bootloader, and that has not been retried yet. Every other failure ends the update
    ''' through ShutDownOnError.
    ''' </summary>
    Private Sub ProgrammingFailure(stateEnum As ECUProgrammingClass.BLState)
        If myTargetECU.addressClaimed = True And stateEnum = ECUProgrammingClass.BLState.STARTING_BL And retryWithPropProg = False Then
            retryWithPropProg = True
            RavenProprietaryProgramming(myTargetECU)
        Else
            RaiseEvent ShutDownOnError()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' prevCount counts loop passes spent in the current state. On a state change it resets and the
    ''' sleep is skipped, so the new state is handled at once. The pass counts therefore act as
    ''' timeouts of roughly 100 ms per pass.
    ''' </summary>
    Private Sub UpdaterThread()
        Dim frame As New LongCanMsg(8)
        Dim prevCount As Integer = 0
        Dim prevState As UpdaterStateEnum = updaterState

        Threading.Thread.Sleep(100)
        Do

            If prevState <> updaterState Then
                prevCount = 0
                prevState = updaterState
            Else
                Threading.Thread.Sleep(100)
            End If

            Select Case updaterState

                Case UpdaterStateEnum.US_INITIALIZED
                    updaterState = UpdaterStateEnum.US_SEARCHING_FOR_HARDWARE
                    Console.WriteLine(updaterState)

                    RaiseEvent UpdateGUI()

                    ' Results arrive through CanHardwareStatusEvent, which moves the state to
                    ' US_HDW_FOUND when a matching probe is listed.
                    CANHardware.CheckForCANProbes()

                Case UpdaterStateEnum.US_SEARCHING_FOR_HARDWARE
                    prevCount += 1

                    ' On the 21st pass without a probe, about 2 s, the search is abandoned.
                    If prevCount > 20 Then
                        MsgBox("Unable to find hardware", vbCritical + vbOKOnly, "Fatal Error!")
                        killUpdateThread = True
                        RaiseEvent ShutDownOnError()
                    End If

                Case UpdaterStateEnum.US_HDW_FOUND
                    updaterState = UpdaterStateEnum.US_IMPORTING_HEX_FILE
                    Console.WriteLine(updaterState)
                    RaiseEvent UpdateGUI()

                Case UpdaterStateEnum.US_IMPORTING_HEX_FILE
                    ' ConnectToProbe sets US_CONNECTED_TO_HDW or US_CONNECTION_FAILURE. No case
                    ' handles the failure state, so the loop just idles until killUpdateThread is
                    ' set.
                    If LoadFile() Then
                        ConnectToProbe(mTargetHWD_Handle)
                    Else
                        killUpdateThread = True
                        RaiseEvent ShutDownOnError()
                    End If

                Case UpdaterStateEnum.US_CONNECTED_TO_HDW
                    prevCount += 1

                    ' The address-table handler normally moves the state on first. If no
                    ' compatible ECU appears after about 4 s (pass 41), a start-bootloader message
                    ' is sent over this network, and after about 6 s (pass 61) the update gives
                    ' up.
                    If prevCount = 41 Then
                        NetworkMgt.NetworkInfo(myNetwork.Key).propProgramming.SendStartBootloaderMsg()
                    ElseIf prevCount = 61 Then
                        MsgBox("Unable to find target ECU", vbCritical + vbOKOnly, "Fatal Error!")
                        killUpdateThread = True
                        RaiseEvent ShutDownOnError()
                    End If

                Case UpdaterStateEnum.US_TARGET_ECU_FOUND
                    prevCount += 1

                    ' This waits about 3 s after the ECU is found before programming starts.
                    If prevCount > 30 Then

                        If CANHardware.AnyHardwareRunning = True Then

                            ' The hex lines are parsed again here to get the file info that
                            ' ReprogramECU needs.
                            Dim infoObj As HexFileInfoClass = LoadHexFile.LoadIntelHexFileToServiceToolMemory(my_HexFile, filePath)

                            Threading.Thread.Sleep(1500)

                            ''If restarting a download after a turning keyswitch off left an ECU in BAM mode
                            ''then disable success dialog box.

                            NetworkMgt.DisplaySuccessMsgBox = False

                            ' Standard reprogramming needs both a claimed address and a non-empty
                            ' config table from the hex file; otherwise the proprietary method is
                            ' used.
                            If myTargetECU.addressClaimed = True And infoObj.configStringToDataTable.Count <> 0 Then
                                myTargetECU.ReprogramECU(infoObj)
                            Else
                                RavenProprietaryProgramming(myTargetECU)
                            End If

                            ' Status events advance the state from here to
                            ' US_TARGET_ECU_UPDATE_COMPLETE.
                            updaterState = UpdaterStateEnum.US_TARGET_ECU_PROGRAMMING
                            Console.WriteLine(updaterState)
                        Else
                            MsgBox("Hardware is disconnected.", vbCritical + vbOKOnly, "Fatal Error!")
                            killUpdateThread = True
                            RaiseEvent ShutDownOnError()
                        End If
                        RaiseEvent UpdateGUI()
                    End If

                Case UpdaterStateEnum.US_TARGET_ECU_UPDATE_COMPLETE
                    updaterState = UpdaterStateEnum.US_DISCONNECTING_HDW
                    RaiseEvent UpdateGUI()

                Case UpdaterStateEnum.US_DISCONNECTING_HDW
                    DisconnectProbe()
                    updaterState = UpdaterStateEnum.US_SHUTDOWN

                ' Setting killUpdateThread ends the loop after this pass, so OperationComplete is
                ' raised once.
                Case UpdaterStateEnum.US_SHUTDOWN
                    killUpdateThread = True
                    RaiseEvent OperationComplete()
            End Select
        Loop While killUpdateThread = False
    End Sub

    ''' <summary>
    ''' Reads the file into my_HexFile and parses it, then builds ecuFilter from the config table.
    ''' It returns True only when parsing produced file info, which is also the only case where
    ''' ecuFilter is set. An empty path or a file with no lines shows a warning and returns False.
    ''' </summary>
    Private Function LoadFile() As Boolean

        Dim retVal As Boolean = False
        Dim returnString As String = filePath

        Call my_HexFile.Clear()

        Call LoadHexFile.ReadFileIntoList(returnString, my_HexFile)

        If returnString <> "" And my_HexFile.Count <> 0 Then
            Dim hexFileInfo As HexFileInfoClass
            Dim targInfoStructure As ECUProgrammingFilterClass.TargetInformationStruct

            ecuFilter = Nothing

            hexFileInfo = LoadHexFile.LoadIntelHexFileToServiceToolMemory(my_HexFile, returnString)

            If Not IsNothing(hexFileInfo) Then

                targInfoStructure = New ECUProgrammingFilterClass.TargetInformationStruct

                ' Keys that are not listed are ignored, and keys that are missing leave the
                ' matching struct field at its default.
                For Each element As DictionaryEntry In hexFileInfo.configStringToDataTable
                    Select Case element.Key
                        Case "ECU P/N"
                            targInfoStructure.ecuPN = element.Value

                        Case "Prod Fam"
                            targInfoStructure.idNumExt = element.Value

                        Case "FC"
                            targInfoStructure.funcCode = element.Value

                        Case "Fi"
                            targInfoStructure.funcInst = element.Value

                        Case "MN"
                            targInfoStructure.manuNum = element.Value

                        Case "SN"
                            targInfoStructure.ecuSN = element.Value

                        Case "VS"
                            targInfoStructure.devClass = element.Value

                        Case "VSi"
                            targInfoStructure.devClassInst = element.Value

                        Case "ECUi"
                            targInfoStructure.ecuInst = element.Value

                        Case "IG"
                            targInfoStructure.indGroup = element.Value

                        Case "ID"
                            targInfoStructure.idNum = element.Value
                    End Select
                Next

                ecuFilter = New ECUProgrammingFilterClass(targInfoStructure)
            End If

            ' False when no file info was parsed, as ecuFilter then stays Nothing.
            retVal = Not IsNothing(hexFileInfo)

        Else
            MsgBox("File not selected or content may be invalid", Title:="File specification warning")
            retVal = False
        End If

        Return retVal
    End Function


    ''' <summary>
    ''' Characters 7 and 8 of an Intel HEX line are its record type; for example ":10010000..." has
    ''' type 00. Any type above 5 rejects the whole file before programming starts. A line shorter
    ''' than 9 characters makes Substring throw.
    ''' </summary>
    Private Sub RavenProprietaryProgramming(ByVal destECU As ECUPartner)
        Dim hexline As Integer = 0

        For hexline = 0 To my_HexFile.Count - 1
            If "&H" & my_HexFile(hexline).Substring(7, 2) > 5 Then
                MsgBox("This type of file cannot be loaded using this method!", MsgBoxStyle.Exclamation, "Error!")
                RaiseEvent ShutDownOnError()
                Exit Sub
            End If
        Next

        ' The whole line list and the ECU's address go to the proprietary programmer of the
        ' network that owns the ECU.
        NetworkMgt.NetworkInfo(destECU.Parent.Key).propProgramming.InitiatePropProgramming(destECU.address, my_HexFile)
    End Sub

    Public Sub ConnectToProbe(ByVal probeHandle As String)
        Dim connectedToCAN As Boolean = False

        If canConnectionState <> CanConnectionStateEnum.HW_CH_CONNECTED Then

            If CANHardware.ConnectToCANProbe(probeHandle, Nothing, CANInterfaceClass.BaudRateEnum._250kbps) = CANInterfaceClass.ChannelConnectionStatusEnum.CH_CONNECTED Then
                canConnectionState = CanConnectionStateEnum.HW_CH_CONNECTED
                ' The network is keyed by the probe handle, and CanHwdTxMsgEvent later stamps that
                ' key onto outgoing frames.
                myNetwork = NetworkMgt.CreateNetwork(probeHandle, New CANDef.NetworkDBDef, NetworkMgt.NetworkMgtResponseEnum.OK)

                If IsNothing(myNetwork) = False Then
                    myNetwork.SetMyName(1, Network.RAVEN_MC, 129, 0, 0, 0, 0, 0, True, 249, 128, 132)

                    ' Handlers are attached before StartAddressClaim so that the address-table
                    ' updates caused by the claim reach J1939StackAddressTableUpdate.
                    AddHandler NetworkMgt.CanMsgRxEvent, AddressOf J1939StackRxMsg
                    AddHandler Network.AddressTableUpdate, AddressOf J1939StackAddressTableUpdate
                    AddHandler NetworkMgt.TransmitCANMessage, AddressOf CanHwdTxMsgEvent

                    AddHandler ECUPartner.ProgrammingStatus, AddressOf ProgrammingStatusUpdate
                    AddHandler ECUPartner.ProgrammingFailure, AddressOf ProgrammingFailure
                    AddHandler PropProgClass.ProgrammingStatus, AddressOf PropProgrammingStatusUpdate

                    ' J1939StackAddressTableUpdate only accepts ECUs while in this state.
                    updaterState = UpdaterStateEnum.US_CONNECTED_TO_HDW
                    Console.WriteLine(updaterState)
                    connectedToCAN = True
                End If


                If IsNothing(myNetwork) = False Then
                    myNetwork.StartAddressClaim()
                End If

            End If
        End If

        If connectedToCAN = False Then
            MsgBox("Unable to connect to hardware", vbCritical + vbOKOnly, "Fatal Error!")
            updaterState = UpdaterStateEnum.US_CONNECTION_FAILURE
            Console.WriteLine(updaterState)
            RaiseEvent ShutDownOnError()
        End If

        RaiseEvent UpdateGUI()
    End Sub

    Public Sub DisconnectProbe()

        If IsNothing(CANHardware) = False Then
            CANHardware.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Each received frame is passed to NetworkMgt for the J1939 stack; the result of
    ''' AddReceiveMessage is not acted on.
    ''' </summary>
    Private Sub CanHwdRxMsgEvent(ByRef canMsg As LongCANMsg, ByVal probe As CANInterfaceLib.CANInterfaceClass.InterfaceInfoStruct) Handles CANHardware.RxCANMsg

        If NetworkMgt.AddReceiveMessage(canMsg, Nothing) = False Then

        End If
    End Sub


    ''' <summary>
    ''' Outgoing frames from the stack are tagged with their network key and queued to the hardware.
    ''' </summary>
    Private Sub CanHwdTxMsgEvent(ByVal canMsg As LongCANMsg, ByVal key As Object)

        canMsg.m_Network = key

        CANHardware.AddTxMsgToHwdQueue(canMsg)
    End Sub

    ''' <summary>
    ''' Only statuses other than connected and disconnected trigger a scan of the probe table. While
    ''' searching, a probe matches on its serial or on "Any". The scan does not stop at a match, so
    ''' the last match in Hashtable order wins. For example, a target of "00123" matches serial
    ''' "123".
    ''' </summary>
    Private Sub CanHardwareStatusEvent(ByRef probeTable As Hashtable, ByVal status As CANInterfaceClass.HWConnectionStatusEnum) Handles CANHardware.CANConnectionStatusChange
        Dim tempProbeInfo As CANInterfaceClass.InterfaceInfoStruct

        If status <> CANInterfaceClass.HWConnectionStatusEnum.HW_CONNECTED And status <> CANInterfaceClass.HWConnectionStatusEnum.HW_DISCONNECTED Then
            For Each probe As DictionaryEntry In probeTable
                tempProbeInfo = probe.Value

                If updaterState = UpdaterStateEnum.US_SEARCHING_FOR_HARDWARE And (tempProbeInfo.serialNum = mTargetHWD_SN.TrimStart("0") Or mTargetHWD_SN = "Any") Then
                    mTargetHWD_Handle = probe.Key
                    updaterState = UpdaterStateEnum.US_HDW_FOUND
                End If
            Next

            canConnectionState = CanConnectionStateEnum.HW_AVAILABLE
            Console.WriteLine(updaterState)
        End If

        RaiseEvent UpdateGUI()
    End Sub

    Private Sub J1939StackRxMsg(ByRef lMsg As LongCANMsg)

    End Sub

    ''' <summary>
    ''' Each entry is skipped if it is this tool's own NAME or is at address 16 without a claimed
    ''' address. The first other entry that passes ecuFilter becomes the target and moves the state
    ''' to US_TARGET_ECU_FOUND. Updates after that are ignored because of the state check. ecuFilter
    ''' is set whenever this state is reached, since ConnectToProbe is only called after LoadFile
    ''' returns True.
    ''' </summary>
    Private Sub J1939StackAddressTableUpdate()
        Dim ecuFound As Boolean = False

        If NetworkMgt.NetworkCount > 0 Then
            If IsNothing(myNetwork) = False Then
                For Each entry As DictionaryEntry In myNetwork.MyAddressToECUPartnerTable
                    Console.WriteLine(Hex(entry.Value.address) & " : " & Hex(entry.Value.name))

                    If myNetwork.MyName <> entry.Value.name And updaterState = UpdaterStateEnum.US_CONNECTED_TO_HDW Then

                        If entry.Value.address = 16 And entry.Value.addressClaimed = False Then

                        Else
                            Dim functionalECUInfo As ECUPartner = entry.Value

                            Console.WriteLine(functionalECUInfo.GetECUPN)
                            If ecuFilter.CheckCompatibility(entry.Value) Then
                                updaterState = UpdaterStateEnum.US_TARGET_ECU_FOUND
                                myTargetECU = entry.Value

                                Exit For
                            End If
                        End If
                    End If
                Next
            End If
        End If
    End Sub

End Class
