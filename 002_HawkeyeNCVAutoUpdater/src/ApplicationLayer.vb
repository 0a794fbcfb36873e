' Automatically updates the firmware of NCV devices on a CAN bus. It finds a CAN probe, loads an
' Intel hex file, connects to the probe and creates a network on it, then scans for compatible
' ECUs. It reprograms each ECU whose application version differs from the file's and confirms the
' new version. A background thread started by the constructor runs a state machine over
' UpdaterStateEnum every 100 ms. Event handlers raised by the CAN hardware, the network manager
' and the programming classes move the same updaterState field forward from outside that loop. The
' host reads the public progress fields when UpdateGUI fires and must call CloseObj at the end to
' detach the shared handlers, stop the thread and close the logs.
Option Explicit On

Imports CANInterfaceLib
Imports TelneNix
Imports LongCanMsgLib
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Threading
Imports System.DateTime

Public Class ApplicationLayer

#Region "Variable Declarations"
    ''' <summary>
    ''' Delivers received frames, status messages and probe-table changes through the events hooked
    ''' up in the constructor. DisconnectProbe disposes it and sets it to Nothing.
    ''' </summary>
    Private CANHardware As CANInterfaceClass
    ''' <summary>
    ''' Runs UpdaterThread. CloseObj raises killUpdateThread and joins it.
    ''' </summary>
    Private StatusUpdateThread As Threading.Thread
    ''' <summary>
    ''' Set to HW_AVAILABLE by the connection-status handler and to HW_CH_CONNECTED once
    ''' ConnectToProbe opens a channel. ConnectToProbe only tries to connect while it is not
    ''' HW_CH_CONNECTED.
    ''' </summary>
    Private canConnectionState As CanConnectionStateEnum
    ''' <summary>
    ''' Exit flag for UpdaterThread. It is tested only after the current state case has finished, so
    ''' that case always runs to its end before the thread stops.
    ''' </summary>
    Private killUpdateThread As Boolean
    ''' <summary>
    ''' Network created on the connected probe. The scanning state uses it to resend address-claim
    ''' requests.
    ''' </summary>
    Private myNetwork As Network
    ''' <summary>
    ''' Serializes writes to f1Writer between the hardware-status path and the received-message
    ''' path. Both writers wait at most 10 ms for it and drop their line if they cannot get it.
    ''' </summary>
    Private writeFileMutex As Mutex = New Mutex
    ''' <summary>
    ''' CAN traffic log writer. It is opened by StartCANLogging and flushed and closed by
    ''' StopCANLogging.
    ''' </summary>
    Private f1Writer As StreamWriter
    Public loggingActive As Boolean
    ''' <summary>
    ''' Latest probe table reported by the connection-status event. FindCanProbe matches its keys
    ''' against validProbes.
    ''' </summary>
    Private hardwareList As Hashtable
    ''' <summary>
    ''' Patterns are tried in this order, each against every probe key, and the first hit wins. A
    ''' key matching "0:.\.." is therefore chosen over one that only matches "[012345]:.\..". The
    ''' patterns are unanchored and "." matches any character, so a key such as "3:x.y" is found
    ''' only by the third pattern.
    ''' </summary>
    Private validProbes As Array = New Regex() {New Regex("0:.\.."), New Regex("4:.\.1"), New Regex("[012345]:.\..")}
    ''' <summary>
    ''' Current step of the update state machine. UpdaterThread writes it, and so do ConnectToProbe,
    ''' FindCanProbe, the programming status and failure handlers and the address-table handler.
    ''' </summary>
    Private updaterState As UpdaterStateEnum
    ''' <summary>
    ''' Display text indexed by the integer value of UpdaterStateEnum. The constructor adds the 16
    ''' strings in enum order (values 0 to 15), so adding or reordering an enum member needs a
    ''' matching change there.
    ''' </summary>
    Public UpdaterStateString As List(Of String)
    Private filePath As String
    ''' <summary>
    ''' Raw lines of the hex file read by LoadFile. They are parsed again when the device scan
    ''' completes, and the proprietary-programming method sends them as they are.
    ''' </summary>
    Private my_HexFile As List(Of String) = New List(Of String)
    ''' <summary>
    ''' CAN errors gathered from hardware status messages and from error markers seen by the network
    ''' stack. More than 30 of them ends the device-information wait.
    ''' </summary>
    Private gCanErrors As List(Of CAN_ERROR)
    ''' <summary>
    ''' Compatible NCVs keyed by ECU address. Each GetDetectedNCVs call rebuilds it from scratch.
    ''' </summary>
    Private ncvObjects As Hashtable
    ''' <summary>
    ''' NCVs still to be programmed. It is counted up when the scan completes and counted down on
    ''' each success or final failure, and it is clamped at zero.
    ''' </summary>
    Private devicesNeedingProgramCount As Integer
    ''' <summary>
    ''' NCV currently being programmed or validated. It is Nothing when the target search found no
    ''' device left to update.
    ''' </summary>
    Private deviceUnderProgram As NCV
    ''' <summary>
    ''' Built by LoadFile from the hex file's configuration table. It decides which ECU partners are
    ''' treated as NCVs and stays Nothing if the hex file info could not be parsed.
    ''' </summary>
    Private deviceToProgramFilter As ECUProgrammingFilterClass
    Private deviceToProgramDiscovered As Boolean
    ''' <summary>
    ''' Parsed hex file info. Its softwareVersion is the version every NCV's application version is
    ''' compared against.
    ''' </summary>
    Private hexFileInfo As HexFileInfoClass
    ''' <summary>
    ''' NCVs that used up their retries, either while programming or while validating.
    ''' </summary>
    Private deviceProgrammingFailures As List(Of NCV)
    Private deviceProgrammingSuccesses As List(Of NCV)
    ''' <summary>
    ''' Retries for the current device. It is shared by the validation-timeout path and the
    ''' programming-failure path and is reset to 0 when a new target is picked.
    ''' </summary>
    Private deviceProgrammingAttempts As Integer
    ''' <summary>
    ''' When True, the thread leaves US_DEVICE_SCAN_COMPLETE by itself if any device needs
    ''' programming. Otherwise it waits for BeginUpdate.
    ''' </summary>
    Private autoAdvance As Boolean
    ''' <summary>
    ''' Suppresses the fatal-error message boxes. The log-overwrite prompt and the three-failure
    ''' warning are shown regardless.
    ''' </summary>
    Private silent As Boolean
    Private myTargetECU As ECUPartner = Nothing
    ''' <summary>
    ''' Key of the probe picked by FindCanProbe. It is later passed to ConnectToProbe as a string.
    ''' </summary>
    Private mTargetHWD_Handle As Object
    ''' <summary>
    ''' Line counts from proprietary programming; bootloader progress goes to thisStepProgress
    ''' instead.
    ''' </summary>
    Public totalProgrammingLines As Integer
    Public programmedLines As Integer
    Public programmingState As ECUProgrammingClass.BLState
    ''' <summary>
    ''' Progress within the current state. UpdaterThread resets it to 0 of 100 whenever the state
    ''' changes.
    ''' </summary>
    Public thisStepProgress As Integer = 0
    Public thisStepProgressMax As Integer = 100
    ''' <summary>
    ''' Overall progress in percent. It is set to 1 at start, 2 when hardware is found, 3 when
    ''' connected and 5 after the scan. Each finished device then adds an equal share of the
    ''' remaining 95.
    ''' </summary>
    Public totalProcessProgress As Double = 0
    Private retryWithPropProg As Boolean
    ''' <summary>
    ''' Nothing when the constructor gets no log directory; WriteToDebugFile then does nothing.
    ''' </summary>
    Private debugLogger As Logger = Nothing
#End Region

#Region "Application Layer Properties and Events"

    Public ReadOnly Property CanConnectionStatus As CanConnectionStateEnum
        Get
            Return canConnectionState
        End Get
    End Property

    Public ReadOnly Property NCVCount As Integer
        Get
            Return ncvObjects.Count()
        End Get
    End Property

    Public ReadOnly Property NCVsNeedingUpdateCount As Integer
        Get
            Return devicesNeedingProgramCount
        End Get
    End Property

    Public ReadOnly Property NCVsUpdatedSuccessfully As List(Of NCV)
        Get
            Return deviceProgrammingSuccesses
        End Get
    End Property

    Public ReadOnly Property NCVUpdateFailures As List(Of NCV)
        Get
            Return deviceProgrammingFailures
        End Get
    End Property

    Public ReadOnly Property CurrentState As UpdaterStateEnum
        Get
            Return updaterState
        End Get
    End Property

    ''' <summary>
    ''' Returns "?" until LoadFile has parsed the hex file.
    ''' </summary>
    Public ReadOnly Property NewAppVersion As String
        Get
            If Not IsNothing(hexFileInfo) Then
                Return hexFileInfo.softwareVersion
            Else
                Return "?"
            End If
        End Get
    End Property

    Public ReadOnly Property CanErrorCount As Integer
        Get
            Return gCanErrors.Count()
        End Get
    End Property

    ''' <summary>
    ''' Raised from the updater thread and from the hardware and network event handlers. Subscribers
    ''' therefore run on whatever thread raised it, which is not the UI thread when it comes from
    ''' UpdaterThread.
    ''' </summary>
    Public Event UpdateGUI()

    ''' <summary>
    ''' Nothing until the first hardware connection-status event arrives.
    ''' </summary>
    Public ReadOnly Property CANConnectionList As Hashtable
        Get
            Return hardwareList
        End Get
    End Property

    ''' <summary>
    ''' Raised on fatal conditions so the host can end the run. Detaching handlers, closing the
    ''' hardware and closing the logs happen only in CloseObj.
    ''' </summary>
    Public Event ShutDownOnError()
#End Region

#Region "Application Layer Methods"

    ''' <summary>
    ''' Builds the state strings, the optional logger and CAN log, and the CAN interface with its
    ''' event handlers. It starts the updater thread last, so every field the thread reads is
    ''' already set when it first runs. Nothing connects here: the thread does the probe search,
    ''' file load and connection.
    ''' </summary>
    Public Sub New(ByVal hexFilePath As String, Optional ByVal autoAdvance As Boolean = False, Optional ByVal logDir As String = Nothing, Optional ByVal logLevel As Logger.LogLevelEnum = Logger.LogLevelEnum.LL_ERROR, Optional ByVal silent As Boolean = False)
        UpdaterStateString = New List(Of String)
        UpdaterStateString.Add("Initialized")
        UpdaterStateString.Add("Searching for compatible hardware")
        UpdaterStateString.Add("Hardware Found")
        ' Reads the file information only to put the hex file's name into the importing-state
        ' text.
        Dim fInfo As FileInfo = My.Computer.FileSystem.GetFileInfo(hexFilePath)
        UpdaterStateString.Add("Importing Hex File: " + fInfo.Name)
        UpdaterStateString.Add("Connected to hardware")
        UpdaterStateString.Add("Hardware Connection Failure")
        UpdaterStateString.Add("Scanning For Devices")
        UpdaterStateString.Add("Collecting NCV Information")
        UpdaterStateString.Add("Scanning Complete")
        UpdaterStateString.Add("Selecting NCV to Program")
        UpdaterStateString.Add("Programming NCV")
        UpdaterStateString.Add("All Devices Updated")
        UpdaterStateString.Add("Validating ECU Software")
        UpdaterStateString.Add("NCV Programming Failure...Preparing to Try Again")
        UpdaterStateString.Add("Disconnecting from hardware")
        UpdaterStateString.Add("Shutting Down")

        ' A debug logger exists only when a log directory is given, which in turn is required for
        ' the CAN traffic log below.
        If Not IsNothing(logDir) Then
            debugLogger = New Logger(logDir, "HawkeyeNCVAutoUpdater_", logLevel)
        End If

        If Not IsNothing(debugLogger) Then
            ' The CAN traffic log is written only when the logger has a directory and its level is
            ' numerically below LL_WARNING (LL_VERBOSE or LL_DEBUG). The directory string is joined to
            ' the file name without adding a separator.
            If (Not IsNothing(debugLogger.GetLoggingDirectory)) And (debugLogger.GetLogLevel < Logger.LogLevelEnum.LL_WARNING) Then
                Dim logFile As String = debugLogger.GetLoggingDirectory + "CANLog_" + Date.Now.ToString("MM_dd_yyyy_HH_mm_ss") + ".txt"
                StartCANLogging(logFile)
            End If
        End If

        WriteToDebugFile("New Application Layer", Logger.LogLevelEnum.LL_VERBOSE)

        canConnectionState = CanConnectionStateEnum.HW_NOT_AVAILABLE
        updaterState = UpdaterStateEnum.US_INITIALIZED
        RaiseEvent UpdateGUI()
        killUpdateThread = False
        filePath = hexFilePath

        ' The CAN interface gets the same log directory, which may be Nothing.
        CANHardware = New CANInterfaceClass(logDir)
        ' The handlers are attached before the thread starts, so probe-table events that fill
        ' hardwareList are caught before FindCanProbe reads it.
        AddHandler CANHardware.RxCANMsg, AddressOf CanHwdRxMsgEvent
        AddHandler CANHardware.StatusMsg, AddressOf CanHardwareStatusEvent
        AddHandler CANHardware.CANConnectionStatusChange, AddressOf CanHardwareConnectionStatusEvent

        retryWithPropProg = False

        ncvObjects = New Hashtable
        gCanErrors = New List(Of CAN_ERROR)
        deviceUnderProgram = Nothing
        deviceToProgramDiscovered = False
        devicesNeedingProgramCount = 0
        hexFileInfo = Nothing
        Me.autoAdvance = autoAdvance
        Me.silent = silent

        deviceProgrammingFailures = New List(Of NCV)
        deviceProgrammingSuccesses = New List(Of NCV)
        mTargetHWD_Handle = Nothing
        ' Starting the thread is the last step, once all state it reads has been initialized.
        StatusUpdateThread = New Threading.Thread(AddressOf UpdaterThread)
        StatusUpdateThread.Name = "Updater Thread"
        StatusUpdateThread.Start()
    End Sub

    ''' <summary>
    ''' Forwards to the logger with the given level and does nothing when no log directory was
    ''' given.
    ''' </summary>
    Public Sub WriteToDebugFile(ByVal line As String, level As Logger.LogLevelEnum)
        If Not IsNothing(debugLogger) Then
            debugLogger.WriteLine(line, level)
        End If
    End Sub

    ''' <summary>
    ''' Tears down in a fixed order. It first removes this instance's handlers from the shared
    ''' events on NetworkMgt, Network, ECUPartner and PropProgClass. While attached, those shared
    ''' events hold a reference to this object and would keep calling it. Next it detaches and
    ''' disposes the hardware, then stops the thread. The logger and CAN log close last, once
    ''' nothing else can write to them.
    ''' </summary>
    Public Sub CloseObj()
        RemoveHandler NetworkMgt.CanMsgRxEvent, AddressOf J1939StackRxMsg
        RemoveHandler Network.AddressTableUpdate, AddressOf J1939StackAddressTableUpdate
        RemoveHandler NetworkMgt.TransmitCANMessage, AddressOf CanHwdTxMsgEvent
        RemoveHandler ECUPartner.ProgrammingStatus, AddressOf ProgrammingStatusUpdate
        RemoveHandler ECUPartner.ProgrammingFailure, AddressOf ProgrammingFailure
        RemoveHandler PropProgClass.ProgrammingStatus, AddressOf PropProgrammingStatusUpdate


        If Not IsNothing(CANHardware) Then
            RemoveHandler CANHardware.RxCANMsg, AddressOf CanHwdRxMsgEvent
            RemoveHandler CANHardware.StatusMsg, AddressOf CanHardwareStatusEvent
            RemoveHandler CANHardware.CANConnectionStatusChange, AddressOf CanHardwareConnectionStatusEvent
        End If
        ' The network manager closes before the hardware is disposed.
        NetworkMgt.CloseObj()
        DisconnectProbe()

        ' Join waits for the loop's current pass to finish. If the thread is showing a message box
        ' at that moment, Join blocks until the box is dismissed.
        killUpdateThread = True
        If Not IsNothing(StatusUpdateThread) Then
            StatusUpdateThread.Join()
            StatusUpdateThread = Nothing
        End If

        If Not IsNothing(debugLogger) Then
            debugLogger.Dispose()
        End If

        StopCANLogging()
    End Sub

    ''' <summary>
    ''' Progress from bootloader programming of an ECU partner. A COMPLETE report while the thread
    ''' is in US_TARGET_ECU_PROGRAMMING moves it to validation, where the thread polls the ECU's
    ''' reported version. A report arriving in any other state only updates the progress fields.
    ''' </summary>
    Private Sub ProgrammingStatusUpdate(ByVal state As String, ByVal completeLines As Integer, ByVal totalLines As Integer, ByVal stateEnum As ECUProgrammingClass.BLState)
        thisStepProgressMax = totalLines
        thisStepProgress = completeLines
        programmingState = stateEnum

        If ((stateEnum = ECUProgrammingClass.BLState.COMPLETE) And (updaterState = UpdaterStateEnum.US_TARGET_ECU_PROGRAMMING)) Then
            updaterState = UpdaterStateEnum.US_TARGET_ECU_SFT_VALIDATION
        End If

        RaiseEvent UpdateGUI()
    End Sub

    ''' <summary>
    ''' Proprietary-programming counterpart of ProgrammingStatusUpdate. It fills
    ''' totalProgrammingLines and programmedLines instead of the per-step progress fields, and
    ''' advances to validation on programmingComplete the same way.
    ''' </summary>
    Private Sub PropProgrammingStatusUpdate(ByVal state As String, ByVal completeLines As Integer, ByVal totalLines As Integer, ByVal stateEnum As PropProgClass.ProgrammingState)
        totalProgrammingLines = totalLines
        programmedLines = completeLines
        programmingState = stateEnum

        If ((stateEnum = PropProgClass.ProgrammingState.programmingComplete) And (updaterState = UpdaterStateEnum.US_TARGET_ECU_PROGRAMMING)) Then
            updaterState = UpdaterStateEnum.US_TARGET_ECU_SFT_VALIDATION
        End If

        RaiseEvent UpdateGUI()
    End Sub

    ''' <summary>
    ''' Switches to the failure state whatever the current state is. The thread's failure case then
    ''' either waits and reprograms or gives the device up.
    ''' </summary>
    Private Sub ProgrammingFailure(ByVal stateEnum As ECUProgrammingClass.BLState)
        updaterState = UpdaterStateEnum.US_TARGET_ECU_PROGRAMMING_FAILURE
    End Sub

    ''' <summary>
    ''' Manual start of programming. It only acts in US_DEVICE_SCAN_COMPLETE and ignores calls in
    ''' any other state.
    ''' </summary>
    Public Sub BeginUpdate()
        If updaterState = UpdaterStateEnum.US_DEVICE_SCAN_COMPLETE Then
            updaterState = UpdaterStateEnum.US_FINDING_TARGET_ECUS
            RaiseEvent UpdateGUI()
        End If
    End Sub

    ''' <summary>
    ''' Each pass handles the current state once and then sleeps 100 ms, so every count below is in
    ''' tenths of a second. For example, count &gt; 200 is about 20 s and count Mod 5 is every 0.5
    ''' s. Handlers on other threads can change updaterState between passes, and the change is
    ''' handled on the next pass.
    ''' </summary>
    Private Sub UpdaterThread()
        Dim count As Integer = 0
        Dim totalProgressPerDevice As Double = 0.0
        ' Parsed again from the same file when the scan completes and passed to every ReprogramECU
        ' call. It is Nothing until then.
        Dim selectedHexFileInfo As HexFileInfoClass
        Dim previousState As UpdaterStateEnum = updaterState



        ' Short delay before the first pass.
        Thread.Sleep(100)
        Do
            ' A state changed since the last pass, whether by this loop or by an event handler,
            ' restarts the per-state counter and the step progress.
            If updaterState <> previousState Then
                count = 0
                thisStepProgress = 0
                thisStepProgressMax = 100
            End If


            Select Case updaterState

                ' Switches to the search state before asking for probes. The connection-status
                ' handler logs found interfaces only while the state is US_SEARCHING_FOR_HARDWARE.
                Case UpdaterStateEnum.US_INITIALIZED
                    updaterState = UpdaterStateEnum.US_SEARCHING_FOR_HARDWARE
                    WriteToDebugFile("Application Thread Started", Logger.LogLevelEnum.LL_VERBOSE)
                    totalProcessProgress = 1
                    RaiseEvent UpdateGUI()
                    CANHardware.CheckForCANProbes()

                ' Waits for probe-table events, then makes a single FindCanProbe attempt on the
                ' pass where count reaches 21, about 2.1 s in. If FindCanProbe leaves the state
                ' unchanged, no matching probe exists and the run ends.
                Case UpdaterStateEnum.US_SEARCHING_FOR_HARDWARE
                    count = count + 1
                    If count > 20 Then
                        FindCanProbe()
                        If updaterState = UpdaterStateEnum.US_SEARCHING_FOR_HARDWARE Then
                            WriteToDebugFile("Hardware could not be connected", Logger.LogLevelEnum.LL_ERROR)
                            If silent = False Then
                                MsgBox("Unable to find hardware. Updater will automatically close. Please verify hardware connection to CAN Probe and restart application.", MsgBoxStyle.Critical, "Fatal Error!")
                            End If
                            killUpdateThread = True
                            RaiseEvent ShutDownOnError()
                        End If
                    End If
                    ' thisStepProgress is still 0 only on the first pass in this state, so the bar
                    ' maximum is set once, to 20.
                    If thisStepProgress = 0 Then
                        thisStepProgressMax = 20
                    End If
                    thisStepProgress = count
                    RaiseEvent UpdateGUI()

                Case UpdaterStateEnum.US_HDW_FOUND
                    updaterState = UpdaterStateEnum.US_IMPORTING_HEX_FILE
                    totalProcessProgress = 2
                    RaiseEvent UpdateGUI()

                ' On success, ConnectToProbe moves to US_CONNECTED_TO_HDW or to
                ' US_CONNECTION_FAILURE. No case handles US_CONNECTION_FAILURE, so after a failed
                ' connect the loop keeps idling until it is stopped.
                Case UpdaterStateEnum.US_IMPORTING_HEX_FILE
                    If LoadFile() = True Then
                        ConnectToProbe(CStr(mTargetHWD_Handle))
                    Else
                        killUpdateThread = True
                        RaiseEvent ShutDownOnError()
                    End If

                Case UpdaterStateEnum.US_CONNECTED_TO_HDW
                    WriteToDebugFile("Hardware successfully connected", Logger.LogLevelEnum.LL_VERBOSE)
                    updaterState = UpdaterStateEnum.US_SCANNING_FOR_DEVICES
                    totalProcessProgress = 3
                    RaiseEvent UpdateGUI()

                ' Resends an address-claim request every 100 passes (10 s).
                ' J1939StackAddressTableUpdate moves the state to US_WAITING_FOR_DEVICES as soon
                ' as a compatible partner shows up. If none does within about 30 s, the run ends.
                Case UpdaterStateEnum.US_SCANNING_FOR_DEVICES
                    count = count + 1
                    If (count Mod 100) = 0 Then
                        myNetwork.SendAddressClaimRequest()
                    End If
                    If count > 300 Then
                        WriteToDebugFile("No devices were discovered. Shutting down", Logger.LogLevelEnum.LL_ERROR)
                        If silent = False Then
                            MsgBox("Unable to find any NCVs. Updater will automatically close. Please verify that system is connected, powered on and restart application.", MsgBoxStyle.Critical, "Fatal Error!")
                        End If
                        killUpdateThread = True
                        RaiseEvent ShutDownOnError()
                    End If

                    If thisStepProgress = 0 Then
                        thisStepProgressMax = 100
                    End If
                    ' The bar shows count Mod 100, so it restarts at each request cycle.
                    thisStepProgress = count Mod 100
                    RaiseEvent UpdateGUI()

                ' Passes 1 to 199 (about 20 s) give the devices time to report. From count 200,
                ' every tenth pass (200, 210, ... 300) rebuilds ncvObjects, checks the CAN error
                ' total, and checks that every NCV has both an ECU ID and a software ID.
                Case UpdaterStateEnum.US_WAITING_FOR_DEVICES
                    count = count + 1
                    If (count >= 200) And ((count Mod 10) = 0) Then
                        GetDetectedNCVs()
                        If gCanErrors.Count > 30 Then
                            WriteToDebugFile("Too many CAN errors (" + gCanErrors.Count.ToString + ") have occurred. Shutting down.", Logger.LogLevelEnum.LL_ERROR)
                            If silent = False Then
                                MsgBox("Too many CAN errors (" + gCanErrors.Count.ToString + ") have occurred. . Updater will automatically close. Please verify that system is connected, powered on and restart application.", MsgBoxStyle.Critical, "Fatal Error!")
                            End If
                            killUpdateThread = True
                            RaiseEvent ShutDownOnError()
                        ElseIf AllECUInfoReceived() = True Then
                            WriteToDebugFile(CStr(ncvObjects.Count) + " NCVs detected.", Logger.LogLevelEnum.LL_VERBOSE)
                            Dim index As Integer = 1
                            ' Logs each NCV and counts those not yet updated whose application
                            ' version differs from the hex file's. Hex(...).PadLeft(2) prints
                            ' address 5 as "05".
                            For Each ncvItem As NCV In ncvObjects.Values
                                Dim verStr As String = "Bootloader: v" + ncvItem.ECU.GetBootloaderVersionFromSftID()
                                If ncvItem.ECU.GetAppVersionFromSftID() <> "" Then
                                    verStr = verStr + " , App: v" + ncvItem.ECU.GetAppVersionFromSftID()
                                End If
                                WriteToDebugFile("  NCV " + CStr(index) + " Info - SN: " + ncvItem.ECU.GetECUSN() + ", Address: " + Hex(ncvItem.ECU.address).PadLeft(2, "0"c) + ", " + verStr, Logger.LogLevelEnum.LL_VERBOSE)
                                index = index + 1
                                If ((ncvItem.updated = False) And (DoesDeviceRequireUpdate(ncvItem.ECU) = True)) Then
                                    devicesNeedingProgramCount += 1
                                End If
                            Next
                            ' Splits the remaining 95 percent evenly among the devices to program.
                            ' For example, 2 devices give 47.5 each, so overall progress reaches
                            ' 100 after both.
                            totalProcessProgress = 5
                            totalProgressPerDevice = (100 - totalProcessProgress) / devicesNeedingProgramCount
                            selectedHexFileInfo = LoadHexFile.LoadIntelHexFileToServiceToolMemory(my_HexFile, filePath)
                            updaterState = UpdaterStateEnum.US_DEVICE_SCAN_COMPLETE
                            RaiseEvent UpdateGUI()
                        Else
                            If count = 200 Then
                                WriteToDebugFile("Did not receive all software IDs or ECU IDs", Logger.LogLevelEnum.LL_DEBUG)
                            End If
                        End If
                    End If
                    ' At count 300 the check above has already run for that pass. This block is
                    ' therefore reached only if the information was still incomplete then: it logs
                    ' what did arrive and ends the run.
                    If count >= 300 And updaterState = UpdaterStateEnum.US_WAITING_FOR_DEVICES Then
                        WriteToDebugFile("Software ID or ECU ID has not been completely recieved. Shutting down", Logger.LogLevelEnum.LL_DEBUG)
                        Dim index As Integer = 1
                        For Each ncvItem As NCV In ncvObjects.Values
                            Dim verStr As String = "Bootloader: v" + ncvItem.ECU.GetBootloaderVersionFromSftID()
                            If ncvItem.ECU.GetAppVersionFromSftID() <> "" Then
                                verStr = verStr + " , App: v" + ncvItem.ECU.GetAppVersionFromSftID()
                            End If
                            WriteToDebugFile("  NCV " + CStr(index) + " Info - SN: " + ncvItem.ECU.GetECUSN() + ", Address: " + Hex(ncvItem.ECU.address).PadLeft(2, "0"c) + ", " + verStr, Logger.LogLevelEnum.LL_VERBOSE)
                            index = index + 1
                            If ((ncvItem.updated = False) And (DoesDeviceRequireUpdate(ncvItem.ECU) = True)) Then
                                devicesNeedingProgramCount += 1
                            End If
                        Next
                        If silent = False Then
                            MsgBox("Unable to collect all NCV information. Updater will automatically close. Please cycle power to entire system and restart application.", MsgBoxStyle.Critical, "Fatal Error!")
                        End If
                        killUpdateThread = True
                        RaiseEvent ShutDownOnError()
                    End If
                    If thisStepProgress = 0 Then
                        thisStepProgressMax = 200
                    End If
                    thisStepProgress = count
                    RaiseEvent UpdateGUI()

                ' Waits here for BeginUpdate unless autoAdvance is on and at least one device
                ' needs programming. With autoAdvance on and nothing to program, the thread stays
                ' in this state.
                Case UpdaterStateEnum.US_DEVICE_SCAN_COMPLETE
                    If autoAdvance = True And devicesNeedingProgramCount > 0 Then
                        updaterState = UpdaterStateEnum.US_FINDING_TARGET_ECUS
                        RaiseEvent UpdateGUI()
                    End If

                ' Picks the first NCV in Hashtable enumeration order, which is not the order of
                ' discovery, that still needs an update and has not been tried. It is marked
                ' updated before programming starts, so a device that later fails is never picked
                ' again. When none is left, the run moves to US_TARGET_ECU_UPDATE_COMPLETE.
                Case UpdaterStateEnum.US_FINDING_TARGET_ECUS
                    thisStepProgressMax = 100
                    thisStepProgress = 0
                    deviceProgrammingAttempts = 0
                    deviceUnderProgram = Nothing

                    For Each ncvItem As NCV In ncvObjects.Values
                        If ((DoesDeviceRequireUpdate(ncvItem.ECU) = True) And (ncvItem.updated = False)) Then
                            deviceUnderProgram = ncvItem
                            ncvItem.updated = True
                            updaterState = UpdaterStateEnum.US_TARGET_ECU_PROGRAMMING
                            WriteToDebugFile("Programming ECU @ Address: " + Hex(deviceUnderProgram.ECU.address) + " with SN: " + deviceUnderProgram.ECU.GetECUSN() + " from SFT Version: " + deviceUnderProgram.ECU.GetAppVersionFromSftID(), Logger.LogLevelEnum.LL_VERBOSE)
                            ' Replaces the display text for the programming state so it shows the
                            ' serial number of the device being programmed.
                            UpdaterStateString.Item(UpdaterStateEnum.US_TARGET_ECU_PROGRAMMING) = "Programming NCV with SN: " + deviceUnderProgram.ECU.GetECUSN()
                            RaiseEvent UpdateGUI()
                            ' The state is already US_TARGET_ECU_PROGRAMMING before this call, so
                            ' status events raised during programming can move it on to validation
                            ' or failure.
                            ncvItem.ECU.ReprogramECU(selectedHexFileInfo)
                            Exit For
                        End If
                    Next
                    If IsNothing(deviceUnderProgram) Then
                        updaterState = UpdaterStateEnum.US_TARGET_ECU_UPDATE_COMPLETE
                        RaiseEvent UpdateGUI()
                    End If

                ' Nothing to do. The thread waits here for ProgrammingStatusUpdate (to validation)
                ' or ProgrammingFailure (to the failure state), with no timeout of its own.
                Case UpdaterStateEnum.US_TARGET_ECU_PROGRAMMING

                ' Every fifth pass (0.5 s) it compares the ECU's reported application version with
                ' the hex file's, and a match counts as success. After 201 passes without a match
                ' the device is reprogrammed while deviceProgrammingAttempts is 4 or less. The
                ' counter therefore runs 1 to 5, and the sixth timeout gives the device up.
                Case UpdaterStateEnum.US_TARGET_ECU_SFT_VALIDATION
                    count = count + 1

                    If ((count Mod 5) = 0) Then
                        If (DoesDeviceRequireUpdate(deviceUnderProgram.ECU) = False) Then
                            WriteToDebugFile("  ECU @ Address: " & Hex(deviceUnderProgram.ECU.address) & " with SN: " & deviceUnderProgram.ECU.GetECUSN() + " successfully updated to SFT Version: " & deviceUnderProgram.ECU.GetAppVersionFromSftID(), Logger.LogLevelEnum.LL_VERBOSE)
                            updaterState = UpdaterStateEnum.US_FINDING_TARGET_ECUS
                            deviceProgrammingSuccesses.Add(deviceUnderProgram)
                            totalProcessProgress += totalProgressPerDevice
                            devicesNeedingProgramCount -= 1
                            If devicesNeedingProgramCount < 0 Then devicesNeedingProgramCount = 0
                        End If
                    End If
                    If count > 200 Then
                        WriteToDebugFile("Timeout waiting for software validation for ECU @ Address: " + Hex(deviceUnderProgram.ECU.address), Logger.LogLevelEnum.LL_VERBOSE)
                        If deviceProgrammingAttempts > 4 Then
                            deviceProgrammingFailures.Add(deviceUnderProgram)
                            updaterState = UpdaterStateEnum.US_FINDING_TARGET_ECUS
                            totalProcessProgress += totalProgressPerDevice
                            devicesNeedingProgramCount -= 1
                            If devicesNeedingProgramCount < 0 Then devicesNeedingProgramCount = 0
                            ' Once more than two devices have failed, meaning the third failure,
                            ' the run is ended.
                            If deviceProgrammingFailures.Count > 2 Then
                                TooManyFailedNCVs()
                            End If
                            WriteToDebugFile("3 failed programming attempts for ECU @ Address: " + Hex(deviceUnderProgram.ECU.address), Logger.LogLevelEnum.LL_VERBOSE)
                            WriteToDebugFile("  !!!ECU @ Address: " + Hex(deviceUnderProgram.ECU.address) + " with SN: " + deviceUnderProgram.ECU.GetECUSN() + " could not successfully validate software!!!", Logger.LogLevelEnum.LL_DEBUG)
                        Else
                            deviceProgrammingAttempts += 1
                            WriteToDebugFile("Another programming attempt for ECU @ Address: " + Hex(deviceUnderProgram.ECU.address), Logger.LogLevelEnum.LL_VERBOSE)
                            WriteToDebugFile("  ECU @ Address: " + Hex(deviceUnderProgram.ECU.address) + " with SN: " + deviceUnderProgram.ECU.GetECUSN() + " could not validate software version on attempt " + CStr(deviceProgrammingAttempts), Logger.LogLevelEnum.LL_DEBUG)
                            ' Setting the programming state changes the state, so count starts
                            ' again from zero on the next validation.
                            updaterState = UpdaterStateEnum.US_TARGET_ECU_PROGRAMMING
                            deviceUnderProgram.ECU.ReprogramECU(selectedHexFileInfo)
                        End If
                    End If

                ' If the retry limit was already exceeded when this state is entered, the device
                ' is recorded as failed on the first pass and the loop moves to the next target.
                ' Otherwise it waits 81 passes (about 8 s), increments the attempt counter and
                ' reprograms.
                Case UpdaterStateEnum.US_TARGET_ECU_PROGRAMMING_FAILURE
                    count = count + 1
                    If deviceProgrammingAttempts > 4 Then
                        deviceProgrammingFailures.Add(deviceUnderProgram)
                        updaterState = UpdaterStateEnum.US_FINDING_TARGET_ECUS
                        totalProcessProgress += totalProgressPerDevice
                        devicesNeedingProgramCount -= 1
                        If devicesNeedingProgramCount < 0 Then devicesNeedingProgramCount = 0
                        If deviceProgrammingFailures.Count > 2 Then
                            TooManyFailedNCVs()
                        End If
                        ' The detailed failure lines are logged only when this was the last device
                        ' still needing programming.
                        If devicesNeedingProgramCount = 0 Then
                            WriteToDebugFile("3 failed programming attempts for ECU @ Address: " + Hex(deviceUnderProgram.ECU.address), Logger.LogLevelEnum.LL_VERBOSE)
                            WriteToDebugFile("  !!!ECU @ Address: " + Hex(deviceUnderProgram.ECU.address) + " with SN: " + deviceUnderProgram.ECU.GetECUSN() + " could not successfully update device!!!", Logger.LogLevelEnum.LL_DEBUG)
                        End If
                    End If
                    If count > 80 Then
                        deviceProgrammingAttempts += 1
                        WriteToDebugFile("Another programming attempt for ECU @ Address: " + Hex(deviceUnderProgram.ECU.address), Logger.LogLevelEnum.LL_VERBOSE)
                        WriteToDebugFile("  ECU @ Address: " + Hex(deviceUnderProgram.ECU.address) + " with SN: " + deviceUnderProgram.ECU.GetECUSN() + " could not update device on attempt " + CStr(deviceProgrammingAttempts), Logger.LogLevelEnum.LL_DEBUG)
                        updaterState = UpdaterStateEnum.US_TARGET_ECU_PROGRAMMING
                        deviceUnderProgram.ECU.ReprogramECU(selectedHexFileInfo)
                    End If

                ' Logs the success and failure totals and stops the thread. The hardware is
                ' actually released only when the host calls CloseObj.
                Case UpdaterStateEnum.US_TARGET_ECU_UPDATE_COMPLETE
                    updaterState = UpdaterStateEnum.US_DISCONNECTING_HDW
                    WriteToDebugFile("Update application has finished with " + CStr(deviceProgrammingSuccesses.Count) + " and " + CStr(deviceProgrammingFailures.Count) + " failures.", Logger.LogLevelEnum.LL_VERBOSE)
                    For Each failure As NCV In deviceProgrammingFailures
                        WriteToDebugFile("  ECU with SN: " + failure.ECU.GetECUSN() + " could not be updated!", Logger.LogLevelEnum.LL_DEBUG)
                    Next
                    WriteToDebugFile(" ", Logger.LogLevelEnum.LL_DEBUG)
                    WriteToDebugFile(" ", Logger.LogLevelEnum.LL_DEBUG)
                    WriteToDebugFile(" ", Logger.LogLevelEnum.LL_DEBUG)
                    killUpdateThread = True
                    RaiseEvent UpdateGUI()


            End Select
            ' Recorded after the case has run, so a transition made inside a case counts as a
            ' change on the next pass and resets count.
            previousState = updaterState
            Thread.Sleep(100)
        Loop Until killUpdateThread = True
    End Sub

    ''' <summary>
    ''' Exact string comparison: any difference, including an empty reported version, counts as
    ''' needing an update, and "1.2" differs from "1.20". hexFileInfo must have been parsed by
    ''' LoadFile before this is called.
    ''' </summary>
    Private Function DoesDeviceRequireUpdate(ByRef lECU As ECUPartner) As Boolean
        If lECU.GetAppVersionFromSftID() <> hexFileInfo.softwareVersion Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' True only if every NCV has both IDs. An empty ncvObjects therefore also returns True.
    ''' </summary>
    Private Function AllECUInfoReceived() As Boolean
        For Each ncvItem As NCV In ncvObjects.Values
            Dim ecu As ECUPartner = ncvItem.ECU
            If IsNothing(ecu.ECUID) Or IsNothing(ecu.SoftwareID) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' The message box blocks the updater thread until it is dismissed and is shown even in silent
    ''' mode. Only after that does the thread get its stop flag.
    ''' </summary>
    Private Sub TooManyFailedNCVs()
        MsgBox("Three NCVs have failed programming, this is usually due to a system problem.  Please " +
               "power down and verify all NCV connections, CAN termination, and power to the NCVs.  " +
               "Then restart the programming process.", MsgBoxStyle.OkOnly, "WARNING")

        killUpdateThread = True
        RaiseEvent ShutDownOnError()
    End Sub

    ''' <summary>
    ''' Reads the file into my_HexFile and parses it. It then builds deviceToProgramFilter from the
    ''' configuration entries whose keys exactly match the names listed. Keys not listed are
    ''' ignored. It returns True once at least one line was read, even if parsing gave no info, in
    ''' which case the filter stays Nothing.
    ''' </summary>
    Private Function LoadFile() As Boolean
        Dim fileName As String
        Dim fileLoaded As Boolean = False
        fileName = filePath

        my_HexFile.Clear()
        LoadHexFile.ReadFileIntoList(fileName, my_HexFile)

        ' Boolean True is -1 in a bitwise And, so with a non-empty path the expression equals the
        ' line count and is true whenever at least one line was read.
        If (fileName <> "") And my_HexFile.Count Then
            deviceToProgramFilter = Nothing

            hexFileInfo = LoadHexFile.LoadIntelHexFileToServiceToolMemory(my_HexFile, fileName)
            WriteToDebugFile(String.Format("Using Hex File {0}", fileName), Logger.LogLevelEnum.LL_VERBOSE)

            If Not (IsNothing(hexFileInfo)) Then
                Dim fs As ECUProgrammingFilterClass.TargetInformationStruct = Nothing
                For Each entry As DictionaryEntry In hexFileInfo.configStringToDataTable
                    Select Case entry.Key
                        Case "ECU P/N"
                            fs.ecuPN = CStr(entry.Value)
                        Case "Prod Fam"
                            fs.idNumExt = CStr(entry.Value)
                        Case "FC"
                            fs.funcCode = CStr(entry.Value)
                        Case "Fi"
                            fs.funcInst = CStr(entry.Value)
                        Case "MN"
                            fs.manuNum = CStr(entry.Value)
                        Case "SN"
                            fs.ecuSN = CStr(entry.Value)
                        Case "VS"
                            fs.devClass = CStr(entry.Value)
                        Case "VSi"
                            fs.devClassInst = CStr(entry.Value)
                        Case "ECUi"
                            fs.ecuInst = CStr(entry.Value)
                        Case "IG"
                            fs.indGroup = CStr(entry.Value)
                        Case "ID"
                            fs.idNum = CStr(entry.Value)
                    End Select

                Next
                deviceToProgramFilter = New ECUProgrammingFilterClass(fs)
            End If

            fileLoaded = True
        Else
            If silent = False Then
                MsgBox("File not selected or content may be invalid", MsgBoxStyle.OkOnly, "File specification warning")
            End If
            fileLoaded = False
        End If

        Return fileLoaded
    End Function

    ''' <summary>
    ''' Before handing the raw hex lines to the network's proprietary programming for the
    ''' destination address, it checks the record type of every line. That is the two characters at
    ''' positions 7 and 8 of an Intel HEX record ":LLAAAATT...". For example ":10000000..." has type
    ''' "00". Any type above 05 stops the whole operation.
    ''' </summary>
    Private Sub RavenProprietaryProgramming(ByVal destECU As ECUPartner)
        'Check hex file to make sure it is compatible with this method
        For i As Integer = 0 To my_HexFile.Count - 1
            If CDbl("&H" + my_HexFile(i).Substring(7, 2)) > 5 Then
                'There is data in this hex line which does not fit
                If silent = False Then
                    MsgBox("This type of file cannot be loaded using this method!", MsgBoxStyle.Exclamation, "Error!")
                End If
                Return
            End If
        Next

        NetworkMgt.NetworkInfo(destECU.Parent.Key).propProgramming.InitiatePropProgramming(destECU.address, my_HexFile)
    End Sub

    ''' <summary>
    ''' Records only error markers: frames with ID -1, zero data length and error text attached.
    ''' </summary>
    Private Sub AddCanError(ByRef lMsg As LongCANMsg)
        Dim ce As CAN_ERROR = Nothing
        If lMsg.m_dwID = -1 And lMsg.m_bDLC = 0 And Not IsNothing(lMsg.MyEString) Then
            ce.errorStr = lMsg.MyEString
            ce.time = lMsg.m_dblTime
            gCanErrors.Add(ce)
        End If
    End Sub

    ''' <summary>
    ''' Clears ncvObjects and refills it with new NCV objects for every partner that passes the
    ''' filter, across all networks, keyed by address. Hashtable.Add throws on a duplicate key, so
    ''' the same address on two networks would raise an exception. Rebuilding also drops any updated
    ''' flags, which is why it is only called during the device wait, before any programming.
    ''' </summary>
    Private Function GetDetectedNCVs() As Boolean
        Dim newDeviceDetected As Boolean = False

        ncvObjects.Clear()
        If NetworkMgt.NetworkCount > 0 Then

            For Each nw As DictionaryEntry In NetworkMgt.Networks
                With CType(nw.Value, Network)
                    For Each entry As DictionaryEntry In .MyAddressToECUPartnerTable
                        Dim partner As ECUPartner = CType(entry.Value, ECUPartner)
                        If deviceToProgramFilter.CheckCompatibility(partner) Then
                            ncvObjects.Add(partner.address, New NCV(partner))
                            newDeviceDetected = True
                        End If
                    Next
                End With
            Next
        End If

        Return newDeviceDetected
    End Function

    ''' <summary>
    ''' Logs every probe key, then tries each pattern in validProbes against all keys. The first
    ''' match stores the key and sets US_HDW_FOUND. With no match the state is left unchanged, and
    ''' UpdaterThread treats that as failure.
    ''' </summary>
    Private Sub FindCanProbe()
        Dim probe As DictionaryEntry

        For Each probe In hardwareList
            WriteToDebugFile("hardwareList (key " + probe.Key + ")", Logger.LogLevelEnum.LL_VERBOSE)
        Next

        For Each x As Regex In validProbes
            For Each probe In hardwareList
                Dim foundMatch As Boolean = False

                foundMatch = x.Match(CStr(probe.Key)).Success
                WriteToDebugFile("found probe (key " + probe.Key + ") (match " + CStr(foundMatch) + ")", Logger.LogLevelEnum.LL_VERBOSE)
                If foundMatch Then
                    mTargetHWD_Handle = probe.Key
                    updaterState = UpdaterStateEnum.US_HDW_FOUND
                    Return
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Opens the probe at 250 kbit/s, creates the network on it and sets the network manager's
    ''' options. It then attaches the shared handlers and moves to US_CONNECTED_TO_HDW. Address
    ''' claim starts only after the handlers are attached, so address-table updates caused by the
    ''' claim reach J1939StackAddressTableUpdate. Any failure leads to US_CONNECTION_FAILURE and
    ''' ShutDownOnError.
    ''' </summary>
    Public Sub ConnectToProbe(ByVal probeHandle As String)
        Dim retVal As Boolean = False

        WriteToDebugFile("connecting to probe " + probeHandle, Logger.LogLevelEnum.LL_VERBOSE)
        If canConnectionState <> CanConnectionStateEnum.HW_CH_CONNECTED Then
            If CANHardware.ConnectToCANProbe(probeHandle, Nothing, CANInterfaceClass.BaudRateEnum._250kbps) = CANInterfaceClass.ChannelConnectionStatusEnum.CH_CONNECTED Then
                canConnectionState = CanConnectionStateEnum.HW_CH_CONNECTED
                myNetwork = NetworkMgt.CreateNetwork(probeHandle, Nothing, Nothing)

                NetworkMgt.SendECUInfoRequests = True
                NetworkMgt.SendPropECUCalRequests = False
                NetworkMgt.DisplaySuccessMsgBox = False
                NetworkMgt.DisplayFailureMsgBox = False
                If Not IsNothing(myNetwork) Then
                    myNetwork.LoadMyNAME()                   'Master Data Logger
                    AddHandler NetworkMgt.CanMsgRxEvent, AddressOf J1939StackRxMsg
                    AddHandler Network.AddressTableUpdate, AddressOf J1939StackAddressTableUpdate
                    AddHandler NetworkMgt.TransmitCANMessage, AddressOf CanHwdTxMsgEvent
                    AddHandler ECUPartner.ProgrammingStatus, AddressOf ProgrammingStatusUpdate
                    AddHandler ECUPartner.ProgrammingFailure, AddressOf ProgrammingFailure
                    AddHandler PropProgClass.ProgrammingStatus, AddressOf PropProgrammingStatusUpdate
                    updaterState = UpdaterStateEnum.US_CONNECTED_TO_HDW
                    ' Logs the state's number together with its display text, looked up by the
                    ' enum's integer value.
                    WriteToDebugFile("state is " + CStr(CInt(updaterState)) + " (" + UpdaterStateString.Item(CInt(updaterState)) + ")", Logger.LogLevelEnum.LL_VERBOSE)
                    retVal = True
                End If
                If Not IsNothing(myNetwork) Then
                    myNetwork.StartAddressClaim()
                End If
            End If
        End If
        If retVal = False Then
            If silent = False Then
                MsgBox("Unable to find hardware. Updater will automatically close. Please verify hardware connection to CAN Probe device and restart application.", MsgBoxStyle.Critical, "Fatal Error!")
            End If
            updaterState = UpdaterStateEnum.US_CONNECTION_FAILURE
            WriteToDebugFile(CStr(CInt(updaterState)), Logger.LogLevelEnum.LL_VERBOSE)
            RaiseEvent ShutDownOnError()
        End If
        RaiseEvent UpdateGUI()
    End Sub

    ''' <summary>
    ''' Disposes the CAN interface and clears the reference, so a second call does nothing.
    ''' </summary>
    Public Sub DisconnectProbe()
        If Not IsNothing(CANHardware) Then
            CANHardware.Dispose()
            CANHardware = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Passes each received frame into the network manager, which raises CanMsgRxEvent and
    ''' address-table updates. The message status is not used.
    ''' </summary>
    Private Sub CanHwdRxMsgEvent(ByRef canMsg As LongCANMsg, ByVal probe As CANInterfaceClass.InterfaceInfoStruct)
        Dim mStat As MessageStatus = Nothing
        NetworkMgt.AddReceiveMessage(canMsg, mStat)
    End Sub

    ''' <summary>
    ''' Stamps the frame with the network key before queueing it on the hardware. The traffic log
    ''' later derives its channel number from m_Network.
    ''' </summary>
    Private Sub CanHwdTxMsgEvent(ByVal canMsg As LongCANMsg, ByVal key As Object)
        canMsg.m_Network = key
        CANHardware.AddTxMsgToHwdQueue(canMsg)
    End Sub

    ''' <summary>
    ''' Every status message with text is written to the debug log. Only when a probe is supplied is
    ''' it also written to the CAN log and counted as a CAN error, and that count ends the device
    ''' wait above 30.
    ''' </summary>
    Private Sub CanHardwareStatusEvent(ByRef statusInfo As CANInterfaceClass.StatusClass, ByVal probe As CANInterfaceClass.InterfaceInfoStruct)
        If Not IsNothing(statusInfo) Then
            If Not IsNothing(statusInfo.eMsg) Then
                WriteToDebugFile(statusInfo.eMsg, Logger.LogLevelEnum.LL_VERBOSE)
                If Not IsNothing(probe) Then
                    WriteErrorMsgToFile(statusInfo, probe)
                    Dim ce As CAN_ERROR = Nothing
                    ce.time = statusInfo.timeStamp
                    ce.errorStr = statusInfo.eMsg
                    gCanErrors.Add(ce)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any status other than connected or disconnected marks hardware as available. During the
    ''' search it also logs each physical interface. The probe table is stored for FindCanProbe
    ''' whatever the status.
    ''' </summary>
    Private Sub CanHardwareConnectionStatusEvent(ByRef probeTable As Hashtable, ByVal status As CANInterfaceClass.HWConnectionStatusEnum)
        Dim statusInfo As CANInterfaceClass.InterfaceInfoStruct
        Dim entry As DictionaryEntry

        If (status <> CANInterfaceClass.HWConnectionStatusEnum.HW_CONNECTED) And (status <> CANInterfaceClass.HWConnectionStatusEnum.HW_DISCONNECTED) Then
            For Each entry In probeTable
                statusInfo = CType(entry.Value, CANInterfaceClass.InterfaceInfoStruct)
                If (statusInfo.isPhysicalHardware = True) Then
                    If (updaterState = UpdaterStateEnum.US_SEARCHING_FOR_HARDWARE) Then
                        WriteToDebugFile("Found CAN Interface (sn " + statusInfo.serialNum + ") (key " + entry.Key + ")", Logger.LogLevelEnum.LL_VERBOSE)
                    End If
                End If
            Next
            canConnectionState = CanConnectionStateEnum.HW_AVAILABLE
            WriteToDebugFile("State is now " + CStr(CInt(updaterState)) + " (" + UpdaterStateString.Item(CInt(updaterState)) + ")", Logger.LogLevelEnum.LL_VERBOSE)
        End If

        hardwareList = probeTable
        RaiseEvent UpdateGUI()
    End Sub

    ''' <summary>
    ''' Error markers are recorded as CAN errors. Every message, error markers included, then goes
    ''' to the traffic log writer.
    ''' </summary>
    Private Sub J1939StackRxMsg(ByRef lMsg As LongCANMsg)
        If lMsg.m_dwID = -1 And lMsg.m_bDLC = 0 Then
            AddCanError(lMsg)
        End If
        WriteCANMsgToFile(lMsg)
    End Sub

    ''' <summary>
    ''' While the state is US_SCANNING_FOR_DEVICES, the first partner that passes the filter moves
    ''' the state to US_WAITING_FOR_DEVICES. With no filter loaded, nothing changes.
    ''' </summary>
    Private Sub J1939StackAddressTableUpdate()
        Dim newDeviceDetected As Boolean = False

        If NetworkMgt.NetworkCount > 0 Then

            For Each nw As DictionaryEntry In NetworkMgt.Networks
                With CType(nw.Value, Network)
                    For Each entry As DictionaryEntry In .MyAddressToECUPartnerTable
                        Dim partner As ECUPartner = CType(entry.Value, ECUPartner)
                        If deviceToProgramDiscovered = False Then
                            If Not (IsNothing(deviceToProgramFilter)) Then
                                If deviceToProgramFilter.CheckCompatibility(partner) Then
                                    If updaterState = UpdaterStateEnum.US_SCANNING_FOR_DEVICES Then
                                        updaterState = UpdaterStateEnum.US_WAITING_FOR_DEVICES
                                        RaiseEvent UpdateGUI()
                                    End If
                                End If
                            End If
                        End If
                    Next
                End With
            Next

        End If

    End Sub

    ''' <summary>
    ''' If the log file already exists, the user is asked whether to overwrite it, even in silent
    ''' mode, and declining leaves logging off. With isAscFormat False, the header is written as
    ''' "//" comment lines that include the application's assembly version.
    ''' </summary>
    Private Sub StartCANLogging(ByVal logFile As String)
        Dim saveResult As Integer
        Dim today As DateTime = DateTime.Now
        Dim isAscFormat As Boolean = False
        Dim isOkayToLog As Boolean = False

        If File.Exists(logFile) Then
            saveResult = CInt(MsgBox("File already exists, overwrite?", MsgBoxStyle.YesNo, "File Exists"))
            If saveResult = MsgBoxResult.Yes Then
                f1Writer = File.CreateText(logFile)
                isOkayToLog = True
            End If
        Else
            f1Writer = File.CreateText(logFile)
            isOkayToLog = True
        End If

        If isOkayToLog Then
            If isAscFormat Then
                f1Writer.WriteLine("date " & today.ToString("ddd MMM dd hh:mm:ss tt yyyy"))
                f1Writer.WriteLine("base hex  timestamps absolue")
                f1Writer.WriteLine("internal events logged")
                f1Writer.WriteLine("Begin Triggerblock " & today.ToString("ddd MMM dd hh:mm:ss tt yyyy"))
            Else
                f1Writer.WriteLine("// RST: " + String.Format("v{0}.{1}.{2}.{3}", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build, My.Application.Info.Version.Revision))
                f1Writer.WriteLine("// date " + today.ToString("ddd MMM dd,yyyy  hh:mm:ss tt"))
                f1Writer.WriteLine("// Filters")
                f1Writer.WriteLine("// Triggers")
                f1Writer.WriteLine("// Network Information")
                f1Writer.WriteLine("    // My Address = ??")
            End If

            loggingActive = True
        End If
    End Sub

    ''' <summary>
    ''' Clears loggingActive first so the writers skip new lines, then flushes and closes the
    ''' writer. Any exception while closing is ignored.
    ''' </summary>
    Private Sub StopCANLogging()
        loggingActive = False

        Try
            If Not IsNothing(f1Writer) Then
                f1Writer.Flush()
                f1Writer.Close()
            End If
        Catch e As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Writes one error line under writeFileMutex, for example "r xtd 1     &lt;message padded to
    ''' 31&gt;0   0 0001500000    //... !!!!ERROR!!!!". Here "1" comes from a numeric appHandle of 0
    ''' plus 1, and 0001500000 is a 1.5 s timestamp in microseconds, zero-padded to ten digits.
    ''' </summary>
    Private Sub WriteErrorMsgToFile(ByRef statusInfo As CANInterfaceClass.StatusClass, ByVal probe As CANInterfaceClass.InterfaceInfoStruct)
        Dim writeToFileLine As String
        Dim isAscFormat As Boolean = False

        ' Gives up after 10 ms and drops the line rather than blocking the hardware thread.
        If writeFileMutex.WaitOne(10) Then
            ' In Visual Basic a string compared with Nothing is treated as compared with "", so an
            ' empty error message is skipped too.
            If loggingActive And Not IsNothing(f1Writer) And statusInfo.eMsg <> Nothing Then
                If isAscFormat = True Then
                    writeToFileLine = "0.0"

                    If (IsNumeric(probe.appHandle)) Then
                        writeToFileLine = writeToFileLine + (CDbl(probe.appHandle) + 1).ToString + "  "
                    Else
                        writeToFileLine = writeToFileLine + probe.appHandle.ToString + "  "
                    End If

                    writeToFileLine = writeToFileLine + "ErrorFrame "

                    writeToFileLine = writeToFileLine + "  " + statusInfo.eMsg

                    f1Writer.WriteLine(writeToFileLine)
                ElseIf Not IsNothing(f1Writer.BaseStream) Then
                    writeToFileLine = "r "
                    writeToFileLine = writeToFileLine + "xtd "
                    If (IsNumeric(probe.appHandle)) Then
                        writeToFileLine = writeToFileLine + (CDbl(probe.appHandle) + 1).ToString + " "
                    Else
                        writeToFileLine = writeToFileLine + probe.appHandle.ToString + " "
                    End If

                    writeToFileLine = writeToFileLine + "    "
                    writeToFileLine = writeToFileLine + statusInfo.eMsg.PadRight(31)
                    writeToFileLine = writeToFileLine + "0   0 "
                    writeToFileLine = writeToFileLine + CLng(statusInfo.timeStamp * 1000000).ToString().PadLeft(10, "0"c) + "    //... "
                    writeToFileLine = writeToFileLine + "!!!!ERROR!!!!"

                    f1Writer.WriteLine(writeToFileLine)
                End If
            End If
            writeFileMutex.ReleaseMutex()
        End If
    End Sub

    ''' <summary>
    ''' Formats one frame for the traffic log under writeFileMutex; frames longer than 8 bytes are
    ''' skipped. For example, a received extended frame 18FEF100 on network 0 with data 01 02 at
    ''' 0.25 s is written as "r xtd 1 18FEF100 2 " + "01 02" padded to 24 + "0   0 0000250000
    ''' //... ". Exceptions are swallowed so the mutex is always released.
    ''' </summary>
    Private Sub WriteCANMsgToFile(lMsg As LongCANMsg)
        Dim writeToFileLine As String
        Dim signals As String
        Dim isAscFormat As Boolean = False

        If writeFileMutex.WaitOne(10) Then
            Try
                If lMsg.m_bDLC <= 8 Then
                    If loggingActive And Not IsNothing(f1Writer) And isAscFormat = True Then
                        writeToFileLine = CLng(lMsg.m_dblTime * 1000000).ToString.PadLeft(7, "0"c).PadLeft(10, " "c) 'formats time in micro sec.
                        writeToFileLine = writeToFileLine.Insert(writeToFileLine.Length - 6, ".")        'inserts the decimal into time

                        Dim channel As String
                        ' The channel number is the network key plus 1. A non-numeric key keeps
                        ' only its digits, so a key "ch2" becomes channel 3.
                        If (IsNumeric(lMsg.m_Network)) Then
                            channel = (CInt(lMsg.m_Network) + 1).ToString
                        Else
                            channel = CType(lMsg.m_Network, String)
                            channel = Regex.Replace(channel, "[^0-9]", "")
                            channel = CStr(CInt(channel) + 1)
                        End If
                        writeToFileLine = writeToFileLine + " " + channel + "  "

                        Dim dwidStr As String = Hex(lMsg.m_dwID).PadLeft(8, "0"c) + "x"
                        writeToFileLine = writeToFileLine + dwidStr + "       "
                        If lMsg.m_TxMsg = True Then
                            writeToFileLine = writeToFileLine + "Tx"
                        Else
                            writeToFileLine = writeToFileLine + "Rx"
                        End If

                        writeToFileLine = writeToFileLine + "   d " + lMsg.m_bDLC.ToString + " "
                        Dim myStr As String = ""
                        If lMsg.m_bDLC > 0 Then
                            For ii As Integer = 0 To lMsg.m_bDLC - 1
                                myStr = myStr + Hex(lMsg.m_bData(ii)).PadLeft(2, "0"c) + " "
                            Next
                        End If
                        myStr = Trim(myStr)
                        writeToFileLine = writeToFileLine + myStr


                        f1Writer.WriteLine(writeToFileLine)
                        If lMsg.MyEString <> Nothing Then f1Writer.WriteLine("     " + lMsg.MyEString)

                    ElseIf loggingActive And Not IsNothing(f1Writer) Then
                        If Not IsNothing(f1Writer.BaseStream) Then
                            If lMsg.m_TxMsg = True Then
                                writeToFileLine = "t "    'writes to file if received or transmitted
                            Else
                                writeToFileLine = "r "    'writes to file if received or transmitted
                            End If

                            If lMsg.m_idType = LongCANMsg.IDTypeEnum.EXTENDED Then
                                writeToFileLine = writeToFileLine + "xtd "
                            Else
                                writeToFileLine = writeToFileLine + "std "
                            End If

                            If (IsNumeric(lMsg.m_Network)) Then
                                writeToFileLine = writeToFileLine + (CInt(lMsg.m_Network) + 1).ToString + " "
                            Else
                                Dim channel As String = Regex.Replace(CStr(lMsg.m_Network), "[^0-9]", "")
                                channel = (CInt(channel) + 1).ToString
                                writeToFileLine = writeToFileLine + channel + " "
                            End If

                            ' Extended IDs are printed as eight hex digits. Standard IDs get five
                            ' spaces and three digits so the columns stay aligned.
                            If lMsg.m_idType = LongCANMsg.IDTypeEnum.EXTENDED Then
                                writeToFileLine = writeToFileLine + lMsg.m_dwID.ToString("X8")
                            Else
                                writeToFileLine = writeToFileLine + "     "
                                writeToFileLine = writeToFileLine + lMsg.m_dwID.ToString("X3")
                            End If

                            writeToFileLine = writeToFileLine + " " + lMsg.m_bDLC.ToString() + " "

                            Dim myStr As String = ""
                            For ii As Integer = 0 To lMsg.m_bDLC - 1
                                myStr = myStr + Hex(lMsg.m_bData(ii)).PadLeft(2, "0"c) + " "
                            Next
                            myStr = Trim(myStr)
                            writeToFileLine = writeToFileLine + myStr.PadRight(24)
                            writeToFileLine = writeToFileLine + "0   0 "
                            writeToFileLine = writeToFileLine + CLng(lMsg.m_dblTime * 1000000).ToString().PadLeft(10, "0"c) + "    //... "
                            signals = ""
                            If Not IsNothing(CANDef.msgDef) Then
                                signals = CANDef.msgDef.GetPGNNameFromDB(lMsg)
                            End If
                            signals = ""
                            writeToFileLine = writeToFileLine + signals


                            f1Writer.WriteLine(writeToFileLine)
                            ' Error text attached to a frame goes on its own indented line after
                            ' the frame.
                            If lMsg.MyEString <> Nothing Then f1Writer.WriteLine("    Warning : " + lMsg.MyEString)
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
            writeFileMutex.ReleaseMutex()
        End If
    End Sub

#End Region

#Region "Types"
    ''' <summary>
    ''' One CAN error as stored in gCanErrors, taken from either a hardware status message or an
    ''' error-marker frame.
    ''' </summary>
    Public Structure CAN_ERROR
        Public errorStr As String
        Public time As Double
    End Structure

    Public Enum CanConnectionStateEnum As Integer
        HW_NOT_AVAILABLE = 0
        HW_AVAILABLE = 1
        HW_CH_CONNECTED = 2
    End Enum

    ''' <summary>
    ''' The values double as indexes into UpdaterStateString. Their numeric order is not the order
    ''' of a run: validation (12) follows programming (10), and update complete (11) comes last in
    ''' the programming loop.
    ''' </summary>
    Public Enum UpdaterStateEnum As Integer
        US_INITIALIZED = 0
        US_SEARCHING_FOR_HARDWARE = 1
        US_HDW_FOUND = 2
        US_IMPORTING_HEX_FILE = 3
        US_CONNECTED_TO_HDW = 4
        US_CONNECTION_FAILURE = 5
        US_SCANNING_FOR_DEVICES = 6
        US_WAITING_FOR_DEVICES = 7
        US_DEVICE_SCAN_COMPLETE = 8
        US_FINDING_TARGET_ECUS = 9
        US_TARGET_ECU_PROGRAMMING = 10
        US_TARGET_ECU_UPDATE_COMPLETE = 11
        US_TARGET_ECU_SFT_VALIDATION = 12
        US_TARGET_ECU_PROGRAMMING_FAILURE = 13
        US_DISCONNECTING_HDW = 14
        US_SHUTDOWN = 15
    End Enum
#End Region

End Class
