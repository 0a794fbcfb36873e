' Manages an IXXAT USB CAN adapter through the VCI3 library and passes its frames to and from the
' rest of the program as LongCANMsg objects. A scan enumerates the devices and gives each a
' channel key of the form type:objectId.channel. The scan stores each key in probeTable and
' announces it through the shared RegisterCANProbes event. Connecting parses such a key, opens
' channel 0 of the matching device and starts a receive thread that pushes frames into the
' BlockingCollection given to the constructor. The device, channel, reader, writer and controller
' all live in single fields, so each instance drives one connected channel at a time.
' Disconnecting stops the line, aborts the threads and disposes those objects.
Imports LongCanMsgLib
Imports System.Threading
Imports System.Collections
Imports Ixxat.Vci3
Imports Ixxat.Vci3.Bal
Imports Ixxat.Vci3.Bal.Can
Imports System.Collections.Concurrent

Public Class IXXATCanProbeHWInterface
    Inherits HDInterfaceClass

    Public Overrides Property InterfaceType As CANInterfaceClass.InterfaceTypeEnum = CANInterfaceClass.InterfaceTypeEnum.IXXAT_CAN_PROBE

    ''' <summary>
    ''' Table entry for one channel key: the device that owns it and the application handle stamped
    ''' on received frames as their network.
    ''' </summary>
    Private Structure ProbeTableValue
        Dim usbCANInstance As IVciDevice
        Dim appHandle As Object
    End Structure

    'VCI Variables
    Dim myDevices() As IVciDevice
    Dim mDevice As IVciDevice = Nothing
    Dim mCanChn As ICanChannel = Nothing
    Dim mReader As ICanMessageReader = Nothing
    Dim mWriter As ICanMessageWriter = Nothing
    Dim mCanCtl As ICanControl = Nothing
    Dim deviceManager As IVciDeviceManager = Nothing
    Dim deviceList As IVciDeviceList = Nothing
    Dim deviceEnum As System.Collections.IEnumerator = Nothing
    Private mRxEvent As AutoResetEvent = Nothing

    Dim rxThread As Threading.Thread = Nothing
    Dim changeEvent As AutoResetEvent = New AutoResetEvent(True)
    Dim interfaceChangeThread As Threading.Thread = Nothing
    ''' <summary>
    ''' Maps channel key strings to ProbeTableValue structures; entries are added by the scan and
    ''' never removed in this class.
    ''' </summary>
    Dim probeTable As Hashtable

    Dim msgRxCollection As BlockingCollection(Of LongCANMsg)
    Dim msgStatusCollection As BlockingCollection(Of CANInterfaceClass.StatusClass)
    Dim mCanIntObj As CANInterfaceClass

    'Events to indicate CAN messages were received and probes were found
    Public Shared Event ReceiveCANMsgs(ByRef canMsg As LongCANMsg, ByVal probeKey As Object)
    ''' <summary>
    ''' Shared event, so a handler attached by any instance receives probe registrations raised by
    ''' every instance.
    ''' </summary>
    Public Shared Event RegisterCANProbes(ByVal newProbe As CANInterfaceClass.InterfaceInfoStruct)

    ''' <summary>
    ''' The RegisterCANProbes handler is attached here and detached in _disconnectProbe. A Nothing
    ''' receive collection leaves the field unset, and the receive thread then drops every frame.
    ''' </summary>
    Public Sub New(ByRef msgRxColl As BlockingCollection(Of LongCanMsg), ByRef canIntClass As CANInterfaceClass, Optional ByRef stColl As BlockingCollection(Of CANInterfaceClass.StatusClass) = Nothing)

        AddHandler RegisterCANProbes, AddressOf canIntClass.RegisterCANProbes
        mCanIntObj = canIntClass

        probeTable = New Hashtable

        If Not IsNothing(msgRxColl) Then
            msgRxCollection = msgRxColl

        End If

        If Not IsNothing(stColl) Then
            msgStatusCollection = stColl
        End If


    End Sub

    Public Overrides Sub _checkForCANProbes()
        RegisterIXXATCANProbes(myDevices)

    End Sub

    ''' <summary>
    ''' Rebuilds the device list from the VCI server and fills classArray with the devices found. It
    ''' returns True when at least one device was enumerated and False when none was or an exception
    ''' occurred. The deviceList kept here is the one _connectToCANprobe searches later, so a scan
    ''' must happen before any connect.
    ''' </summary>
    Private Function RegisterIXXATCANProbes(ByRef classArray() As IVciDevice) As Boolean

        Dim devIndex As Integer = 0

        Try
            deviceManager = VciServer.GetDeviceManager
            deviceList = deviceManager.GetDeviceList

            changeEvent = New AutoResetEvent(False)

            ' The device list signals changeEvent when its contents change.
            deviceList.AssignEvent(Me.changeEvent)

            deviceEnum = deviceList.GetEnumerator
            deviceEnum.Reset()

            Do While deviceEnum.MoveNext()

                mDevice = deviceEnum.Current
                If Not IsNothing(mDevice) Then

                    ReDim Preserve classArray(devIndex)
                    classArray(devIndex) = mDevice
                    Dim serText As String
                    Dim probeInfo As CANInterfaceClass.InterfaceInfoStruct = New CANInterfaceClass.InterfaceInfoStruct
                    Dim hwUID As Object = mDevice.UniqueHardwareId
                    ' A hardware ID that is a Guid goes through GetSerialNumber; any other type is
                    ' used via ToString.
                    If TypeOf (hwUID) Is System.Guid Then
                        serText = GetSerialNumber(hwUID)
                    Else
                        serText = hwUID.ToString
                    End If


                    ' serialNum drops NUL characters before trimming. pn only trims spaces, so
                    ' NULs decoded from a GUID stay in it.
                    probeInfo.serialNum = Trim(Replace(serText, Chr(0), "", , , CompareMethod.Binary))
                    probeInfo.pn = Trim(serText)
                    probeInfo.localHandle = mDevice.Description
                    probeInfo.deviceInstance = mDevice.VciObjectId
                    probeInfo.interfaceType = CANInterfaceClass.InterfaceTypeEnum.IXXAT_CAN_PROBE
                    probeInfo.isPhysicalHardware = True
                    probeInfo.connected = CANInterfaceClass.ChannelConnectionStatusEnum.CH_NOT_CONNECTED
                    ' Each device is registered with a single channel, so its only key ends in
                    ' ".0".
                    probeInfo.numOfChannels = 1

                    For chnIdx As Integer = 0 To probeInfo.numOfChannels - 1
                        probeInfo.myChannel = chnIdx
                        ' Example: VciObjectId 5 gives a key made of the interface type text,
                        ' ":5.0". ReceiveThreadFunc rebuilds this same form from the thread name.
                        Dim probeHandle As String = probeInfo.interfaceType & ":" & probeInfo.deviceInstance & "." & chnIdx
                        ' An existing key keeps its entry and stored appHandle on a rescan, but
                        ' the registration event below is still raised, so every scan re-announces
                        ' every probe.
                        If probeTable.ContainsKey(probeHandle) Then
                        Else
                            Dim tmpProbeTableValue As ProbeTableValue = New ProbeTableValue
                            tmpProbeTableValue.usbCANInstance = classArray(devIndex)
                            tmpProbeTableValue.appHandle = Nothing
                            probeTable.Add(probeHandle, tmpProbeTableValue)
                        End If
                        RaiseEvent RegisterCANProbes(probeInfo)
                    Next

                End If

                devIndex += 1

            Loop

        Catch ex As Exception
            Return False
        End Try


        If devIndex > 0 Then
            Return True
        Else
            Return False
        End If


    End Function

    ''' <summary>
    ''' Returns CH_CONNECTED only when the key is in probeTable, a listed device has the matching
    ''' VciObjectId and InitSocket reports success. Any exception, such as from a Nothing deviceList
    ''' before a scan, is swallowed and CH_NOT_CONNECTED is returned.
    ''' </summary>
    Public Overrides Function _connectToCANprobe(ByVal myHandle As Object, Optional ByVal lAppHandle As Object = Nothing, Optional ByVal baud As CANInterfaceClass.BaudRateEnum = CANInterfaceClass.BaudRateEnum._250kbps) As CANInterfaceClass.ChannelConnectionStatusEnum

        ' Parses the key text: "x:5.0" gives device object ID 5 and channel 0. myHandle is
        ' late-bound, so it must be a String at run time.
        Dim tmpDevIdx As Long = CLng(myHandle.Split(":")(1).Split(".")(0))

        Dim tmpChnIdx As Byte = CByte(myHandle.Split(":")(1).Split(".")(1))
        Dim tmpCANStatus As CANInterfaceClass.ChannelConnectionStatusEnum = CANInterfaceClass.ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        Dim DriverOpenResult As String
        Dim tmpDevInst As IVciDevice = Nothing
        DriverOpenResult = ""

        If probeTable.ContainsKey(myHandle) Then
            Try

                deviceEnum = deviceList.GetEnumerator
                deviceEnum.Reset()

                Do While deviceEnum.MoveNext()
                    tmpDevInst = deviceEnum.Current

                    If tmpDevInst.VciObjectId = tmpDevIdx Then

                        ' ProbeTableValue is a structure, so this is a copy. The new appHandle
                        ' takes effect only when it is written back into the table on success.
                        Dim tmpPtv As ProbeTableValue = probeTable(myHandle)
                        tmpPtv.appHandle = lAppHandle
                        mDevice = tmpDevInst

                        Dim serText As String
                        Dim hwUID As Object = tmpDevInst.UniqueHardwareId
                        If TypeOf (hwUID) Is System.Guid Then
                            serText = GetSerialNumber(hwUID)
                        Else
                            serText = hwUID.ToString
                        End If

                        ' Channel 0 of the device is always opened, whatever channel the key
                        ' names.
                        DriverOpenResult = InitSocket(0, baud)

                        If DriverOpenResult.Contains("SUCCESS") Then
                            ' Written back before the thread starts, because ReceiveThreadFunc
                            ' reads its table entry once, at start-up.
                            probeTable(myHandle) = tmpPtv
                            tmpCANStatus = CANInterfaceClass.ChannelConnectionStatusEnum.CH_CONNECTED

                            rxThread = New Threading.Thread(AddressOf ReceiveThreadFunc)
                            ' The thread name equals the key of channel 0; ReceiveThreadFunc uses
                            ' it to find its table entry.
                            rxThread.Name = CANInterfaceClass.InterfaceTypeEnum.IXXAT_CAN_PROBE & ":" & tmpDevIdx & ".0"


                            rxThread.Start()
                        End If

                    End If
                Loop

            Catch ex As System.Exception
            End Try

        End If

        Return tmpCANStatus

    End Function

    ''' <summary>
    ''' Opens the bus access layer of mDevice. It sets up the channel with its FIFOs, reader, writer
    ''' and receive event, then starts the controller line at the chosen bit rate. It reports
    ''' "SUCCESS" or "FAIL: " plus the exception text. The callers test the returned text, not an
    ''' exception.
    ''' </summary>
    Private Function InitSocket(ByVal canNo As Byte, ByVal baud As CANInterfaceClass.BaudRateEnum) As String

        ' prepare a CAN channel
        Dim mBalObj As IBalObject
        Dim canChnType As Type = GetType(ICanChannel)
        Dim returnStatus As String = ""

        Try
            mBalObj = mDevice.OpenBusAccessLayer()
            mCanChn = mBalObj.OpenSocket(canNo, canChnType)

            ' initialize channel
            ' Specifies the number of CAN messages that can be stored in the receive FIFO of the CAN channel.
            ' Specifies the number of CAN messages that can be stored in the transmit FIFO of the CAN channel.
            ' Specifies if the transmit FIFO can overwrite older messages 
            mCanChn.Initialize(1024, 128, False)
            ' retrieve reader object
            mReader = mCanChn.GetMessageReader
            ' A threshold of 1 makes the reader signal mRxEvent as soon as a single frame is
            ' waiting.
            mReader.Threshold = 1
            ' prepare event object by message reader. Automatic Reset (Event is reset automatically)
            mRxEvent = New AutoResetEvent(False)
            mReader.AssignEvent(mRxEvent)
            ' retrieve writer object
            mWriter = mCanChn.GetMessageWriter
            mWriter.Threshold = 1
            ' activate channel
            mCanChn.Activate()

            ' open & initialize controller
            Dim mCanCtlType As Type = GetType(ICanControl)
            mCanCtl = mBalObj.OpenSocket(canNo, mCanCtlType)

            ' initialize controller
            Dim canOp As Byte = &H3
            ' The line runs at the baud value passed to _connectToCANprobe.
            Dim CanBaud As CanBitrate = Choose(baud + 1, CanBitrate.Cia125KBit, CanBitrate.Cia250KBit, CanBitrate.Cia500KBit, CanBitrate.Cia1000KBit)

            mCanCtl.InitLine(canOp, CanBaud)
            Dim accCode As UInt32 = 0
            Dim accMask As UInt32 = 0
            mCanCtl.SetAccFilter(CanFilter.Std, accCode, accMask)
            mCanCtl.StartLine()
            returnStatus = "SUCCESS"

        Catch ex As Exception
            returnStatus = "FAIL: " & ex.ToString
        End Try

        Return returnStatus

    End Function

    ''' <summary>
    ''' When the GUID's first two bytes are ASCII "H" and "W", all 16 bytes are decoded as ASCII
    ''' text; otherwise the standard GUID string form is returned.
    ''' </summary>
    Private Function GetSerialNumber(ByVal inputGuid As Guid) As String

        Dim guidArray() As Byte = inputGuid.ToByteArray

        If Chr(guidArray(0)) = "H" And Chr(guidArray(1)) = "W" Then
            Return System.Text.Encoding.ASCII.GetString(guidArray)
        End If


        Return inputGuid.ToString

    End Function

    ''' <summary>
    ''' Ignores which key is passed and tears down the single open channel through CloseAll.
    ''' </summary>
    Public Overrides Function _disconnectFromCANProbe(ByVal myHandle As Object, ByVal lAppHandle As Object) As CANInterfaceClass.ChannelConnectionStatusEnum

        Dim tmpProbeTable As ProbeTableValue = probeTable(myHandle)
        CloseAll()

        Return CANInterfaceClass.ChannelConnectionStatusEnum.CH_NOT_CONNECTED

    End Function

    ''' <summary>
    ''' The order matters: the controller line is stopped first, then the threads are aborted and
    ''' joined, and only then are the VCI objects they use disposed. Each Join waits for its thread
    ''' to end before disposal.
    ''' </summary>
    Private Sub CloseAll()

        If Not mCanCtl Is Nothing Then
            Try
                mCanCtl.StopLine()
            Catch ex As Exception
                ' Ignore exception
            End Try
        End If

        If Not rxThread Is Nothing Then
            rxThread.Abort()
            rxThread.Join()
            rxThread = Nothing
        End If

        If Not interfaceChangeThread Is Nothing Then
            interfaceChangeThread.Abort()
            interfaceChangeThread.Join()
            interfaceChangeThread = Nothing
        End If


        CloseVciObjects(True)

    End Sub

    ''' <summary>
    ''' Disposes the reader, writer, channel and controller and clears their fields. mDevice is
    ''' disposed but keeps its reference.
    ''' </summary>
    Private Sub CloseVciObjects(ByVal closeVciObject As Boolean)
        If Not mReader Is Nothing Then
            DisposeVciObject(mReader)
            mReader = Nothing
        End If
        If Not mWriter Is Nothing Then
            DisposeVciObject(mWriter)
            mWriter = Nothing
        End If
        If Not mCanChn Is Nothing Then
            DisposeVciObject(mCanChn)
            mCanChn = Nothing
        End If
        If Not mCanCtl Is Nothing Then
            DisposeVciObject(mCanCtl)
            mCanCtl = Nothing
        End If

        DisposeVciObject(mDevice)
    End Sub

    Private Sub DisposeVciObject(ByVal obj As Object)
        If Not obj Is Nothing Then
            Dim disp As IDisposable = CType(obj, IDisposable)
            If Not disp Is Nothing Then
                disp.Dispose()
                obj = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs until aborted by CloseAll. The table entry, and so the appHandle stamped on frames, is
    ''' captured once at start-up.
    ''' </summary>
    Private Sub ReceiveThreadFunc()

        Dim tmpMsgStr As LongCANMsg

        Dim myName As String = rxThread.Name
        Dim tmpProbeTableValue As ProbeTableValue = probeTable(myName)

        Dim tmpMsg As CanMessage

        Do While 1

            ' The 100 ms timeout lets the loop wake periodically even when no frames arrive.
            If mRxEvent.WaitOne(100, False) Then

                If probeTable.ContainsKey(myName) Then

                    If Not IsNothing(msgRxCollection) Then

                        ' Drains every frame waiting in the reader FIFO per signal, because the
                        ' auto-reset event fires once for possibly several frames.
                        While mReader.ReadMessage(tmpMsg)

                            ' Frames start as EXTENDED; ConvertToLongCanMsg tags 11-bit ones Standard.
                            tmpMsgStr = New LongCANMsg(tmpMsg.DataLength, Nothing, LongCanMsgLib.LongCANMsg.IDTypeEnum.EXTENDED)
                            ConvertToLongCanMsg(tmpMsgStr, tmpMsg)
                            tmpMsgStr.m_Network = tmpProbeTableValue.appHandle
                            tmpMsgStr.m_TxMsg = False
                            Dim added As Boolean

                            If Not IsNothing(msgRxCollection) Then

                                If (Not msgRxCollection.IsAddingCompleted) Then
                                    ' Waits up to 500 ms for room in the collection. Nothing is
                                    ' added once the consumer has called CompleteAdding.
                                    added = msgRxCollection.TryAdd(tmpMsgStr, 500)
                                End If


                            End If

                        End While

                    End If

                End If

            End If

        Loop

    End Sub

    Private Sub USBCan_StatusEvent(ByVal deviceNumber As Byte, ByVal channel As Byte)

    End Sub

    ''' <summary>
    ''' Copies the ID, DLC and data bytes into a VCI data frame and sends it through the writer. It
    ''' returns a status text beginning "SUCCESS" or "FAIL"; probeKey is not used, because the
    ''' single open channel is always the target.
    ''' </summary>
    Public Overrides Function TransmitMsg(ByRef lMsg As LongCANMsg, ByVal probeKey As Object) As String

        Dim outMsg As String = ""

        If Not mWriter Is Nothing Then

            Dim vciMsg As CanMessage = New CanMessage

            vciMsg.Clear()
            vciMsg.TimeStamp = 0
            vciMsg.Identifier = lMsg.m_dwID
            vciMsg.FrameType = CanMsgFrameType.Data
            vciMsg.DataLength = lMsg.m_bDLC
            vciMsg.SelfReceptionRequest = False

            ' The extended (29-bit) frame flag follows the message's ID type; any other ID type is
            ' sent as a standard frame.
            vciMsg.ExtendedFrameFormat = (lMsg.m_idType = LongCANMsg.IDTypeEnum.Extended)
            Console.WriteLine("Sending IXXAT CAN Msg: 0x" & Hex(vciMsg.Identifier))

            Dim i As Integer

            For i = 0 To lMsg.m_bDLC - 1
                vciMsg.Data(i) = lMsg.m_bData(i)
            Next

            Dim success As Boolean
            ' Capacity is the writer FIFO's free room; at 0 no send is attempted.
            If mWriter.Capacity > 0 Then
                success = mWriter.SendMessage(vciMsg)
                ' The text starts with "SUCCESS" only when SendMessage returns True.
                outMsg = If(success, "SUCCESS: ", "FAIL: ") & success
            Else
                outMsg = "FAIL: IXXATT transmit capacity is 0"
            End If


        Else
            outMsg = "FAIL: No IXXATT probe transmit object."

        End If

        Return outMsg

    End Function

    ''' <summary>
    ''' Copies a VCI frame into lMsg. lMsg keeps the ID type it was created with unless the frame is
    ''' not extended, in which case it becomes Standard. Returns the number of data bytes copied,
    ''' because a For variable ends one past its last value: DLC 8 leaves i at 8, and DLC 0 returns
    ''' 0.
    ''' </summary>
    Private Function ConvertToLongCanMsg(ByRef lMsg As LongCANMsg, ByRef CANMsg As CanMessage) As Integer

        Dim i As Integer

        lMsg.m_bDLC = CANMsg.DataLength
        lMsg.m_dwID = CANMsg.Identifier
        ' Example: a timestamp of 2500 gives m_dblTime 2.5.
        lMsg.m_dblTime = CANMsg.TimeStamp / 1000
        If Not CANMsg.ExtendedFrameFormat Then lMsg.m_idType = LongCANMsg.IDTypeEnum.Standard

        For i = 0 To CANMsg.DataLength - 1
            lMsg.m_bData(i) = CANMsg.Data(i)
        Next

        Return i

    End Function

    ''' <summary>
    ''' Detaches this instance's registration handler, closes the channel and threads, and drops
    ''' both collection references.
    ''' </summary>
    Public Overrides Function _disconnectProbe() As Boolean

        RemoveHandler RegisterCANProbes, AddressOf mCanIntObj.RegisterCANProbes
        CloseAll()

        ' Only the constructor sets these collections, so after this no frames are queued and
        ' no status is reported.
        msgRxCollection = Nothing
        msgStatusCollection = Nothing

        Return True

    End Function


End Class
