' Wraps the Vector XL driver as a CAN probe interface. The probe check opens the driver, picks or
' looks up a CAN-capable hardware channel for the application, opens a port on it, and raises
' RegisterCANProbes once per application channel. Connecting with a registered probe key sets the
' bitrate, activates the channel and starts a thread that moves received frames into the shared
' message collection as LongCANMsg objects. Sending and receiving use the one shared port handle
' and the first channel mask entry. The check must run before connect, transmit or disconnect,
' because only the check fills in the port, the masks, the event handle and the probe table.
Imports System.Collections.Concurrent
Imports LongCanMsgLib
Imports LongCanMsgLib.LongCANMsg
Imports System.Threading
Imports vxlapi_NET
Imports CANInterfaceLib.CANInterfaceClass

Public Class VectorXLModuleClass
    Inherits HDInterfaceClass

    ''' <summary>
    ''' Driver object used by every port-level call. The check also stores it as element 0 of
    ''' sUSBcan, so probe-table entries and the receive thread use the same instance.
    ''' </summary>
    Private m_USBCan As XLDriver
    ''' <summary>
    ''' Channel masks from XL_GetChannelMask, indexed by application channel. Only index 0 is used
    ''' for opening, bitrate, activation, transmit and close. Because the field is Shared, every
    ''' instance sees the same masks.
    ''' </summary>
    Shared m_xlChannelMask(0 To 2) As ULong
    ''' <summary>
    ''' Set equal to the channel mask just before XL_OpenPort, so init access is requested on the
    ''' same channel that is opened.
    ''' </summary>
    Private Shared permissionMask As ULong
    Dim sUSBcan(0 To 1) As XLDriver
    ''' <summary>
    ''' Maps "interfaceType:deviceInstance.channel" keys to ProbeTableValue entries. The check fills
    ''' it, and connect, disconnect, transmit and the receive thread look keys up in it.
    ''' </summary>
    Dim probeTable As Hashtable

    ''' <summary>
    ''' Caps how many hardware channels are assigned to the application and also sets numOfChannels.
    ''' With 1, only the first CAN-capable channel found is configured.
    ''' </summary>
    Private maxAppChannels As UInt32 = 1
    Dim channelMask(0 To maxAppChannels) As UInt32

    ''' <summary>
    ''' Per-key entry holding the driver instance the receive thread polls and the caller's
    ''' application handle.
    ''' </summary>
    Private Structure ProbeTableValue
        Dim usbCANInstance As XLDriver
        Dim appHandle As Object
    End Structure

    Shared busTypeCAN As XLDefine.XL_BusTypes = XLDefine.XL_BusTypes.XL_BUS_TYPE_CAN

    Public Overrides Property InterfaceType As CANInterfaceClass.InterfaceTypeEnum

    Shared flags As UInt32
    ''' <summary>
    ''' Passed to XL_SetNotification during the check, then waited on by the receive thread with a
    ''' 100 ms timeout.
    ''' </summary>
    Shared eventHandle As Integer
    Dim rxThread As Thread

    Shared driverConfig As XLClass.xl_driver_config = New XLClass.xl_driver_config()
    ''' <summary>
    ''' Passed to XL_OpenPort during the check and then used by every later port call on every path.
    ''' </summary>
    Shared portHandle As Integer = 0

    Public Shared Event ReceiveCANMsgs(ByRef canMsg As LongCanMsgLib.LongCANMsg, ByVal probeKey As Object)
    Public Shared Event RegisterCANProbes(ByVal newProbe As InterfaceInfoStruct)
    Private msgRxCollection As BlockingCollection(Of LongCANMsg)
    Private msgStatusCollection As BlockingCollection(Of CANInterfaceClass.StatusClass)
    Private mCanIntObj As CANInterfaceClass


    ''' <summary>
    ''' Subscribes canIntClass.RegisterCANProbes to the Shared RegisterCANProbes event so found
    ''' probes reach it; _disconnectProbe removes this handler. A Nothing receive collection leaves
    ''' the receive thread with nothing to do.
    ''' </summary>
    Public Sub New(ByRef msgRxColl As BlockingCollection(Of LongCANMsg), ByRef canIntClass As CANInterfaceClass, Optional ByRef stColl As BlockingCollection(Of StatusClass) = Nothing)
        Me.InterfaceType = InterfaceTypeEnum.VECTOR_CAN_PROBE
        AddHandler RegisterCANProbes, AddressOf canIntClass.RegisterCANProbes
        mCanIntObj = canIntClass
        m_USBCan = New XLDriver
        probeTable = New Hashtable
        If Not IsNothing(msgRxColl) Then msgRxCollection = msgRxColl
        If Not IsNothing(stColl) Then msgStatusCollection = stColl
    End Sub

    Public Overrides Sub _checkForCANProbes()
        RegisterVectorXLCANProbes(sUSBcan)
    End Sub

    ''' <summary>
    ''' Returns False if opening the driver fails, or if no CAN channel is found (the driver is
    ''' closed first in that case), and True after registering. XL_Status values are tested as
    ''' Booleans, so any non-zero status counts as failure.
    ''' </summary>
    Private Function RegisterVectorXLCANProbes(ByRef classArray() As XLDriver) As Boolean
        Dim i As Byte = 0
        Dim appName As String = "EvlaZoVectorXL"
        Dim appChannel As UInt32 = 0
        Dim availablePort1 As Boolean = False

        classArray(0) = m_USBCan

        'Start by opening the Vector XL driver
        Dim status As XLDefine.XL_Status = classArray(0).XL_OpenDriver
        If status Then
            Return False
        End If

        classArray(0).XL_GetDriverConfig(driverConfig)

        Dim hwType As UInt32 = 0
        Dim hwIndex, hwChannel As UInt32

        ' A zero status means the hardware config already has a channel for appName at application
        ' channel 0. A non-zero status sends the code into the branch that assigns channels.
        Dim applConfigStatus As XLDefine.XL_Status = classArray(0).XL_GetApplConfig(appName, 0, hwType, hwIndex, hwChannel, busTypeCAN)

        If applConfigStatus Then
            'This application is NOT yet defined in HWconfig
            For i = 0 To driverConfig.channelCount

                ' Not binds to the capability word before And, so the test is non-zero exactly
                ' when the CAN active bit is clear, and such channels are skipped.
                If Not driverConfig.channel(i).channelBusCapabilities And XLDefine.XL_BusCapabilities.XL_BUS_ACTIVE_CAP_CAN Then
                    Continue For
                End If

                ' Once maxAppChannels channels are assigned, the loop keeps running but skips
                ' every remaining channel.
                If (appChannel >= maxAppChannels) Then
                    'we ran out of the maximum number of channels to use in this application
                    Continue For
                End If

                hwType = driverConfig.channel(i).hwType
                hwIndex = driverConfig.channel(i).hwIndex
                hwChannel = driverConfig.channel(i).hwChannel

                'Now add this channel to be used in the application
                classArray(0).XL_SetApplConfig(appName, appChannel, hwType, hwIndex, hwChannel, busTypeCAN)

                ' The mask is stored at the application channel's index. m_xlChannelMask has three
                ' slots, 0 to 2.
                m_xlChannelMask(appChannel) = classArray(0).XL_GetChannelMask(hwType, CType(hwIndex, Integer), CType(hwChannel, Integer))

                'Increase amount of available physical hardware
                appChannel += 1
                availablePort1 = True
            Next
        Else
            'This application is already defined in hwconfig
            Try
                ' hwType, hwIndex and hwChannel were filled by the XL_GetApplConfig call above.
                ' The loop then confirms that this mask belongs to a CAN-capable channel.
                m_xlChannelMask(0) = classArray(0).XL_GetChannelMask(hwType, CType(hwIndex, Integer), CType(hwChannel, Integer))

                'Search for a hardwarechannel from the list that we have detected earlier during driver start
                For i = 0 To driverConfig.channelCount
                    If driverConfig.channel(i).channelMask = m_xlChannelMask(0) _
                        And driverConfig.channel(i).channelBusCapabilities And XLDefine.XL_BusCapabilities.XL_BUS_ACTIVE_CAP_CAN Then
                        'We found a CAN hardwarechannel!
                        availablePort1 = True
                        Exit For
                    End If
                Next

                ' Any exception in this block is swallowed, so availablePort1 stays False unless a
                ' match was already found, and the driver is then closed below.
                classArray(0).XL_GetApplConfig(appName, 0, hwType, hwIndex, hwChannel, busTypeCAN)
            Catch

            End Try
        End If

        If availablePort1 = False Then
            'There's still no CAN channel defined in the hwconfig. Exit...
            classArray(0).XL_CloseDriver()

            Return False
        End If

        permissionMask = m_xlChannelMask(0)
        ' Opens one port on the first mask with a 1024-event receive queue. It then requests the
        ' chip state, links the event handle with notify level 1 so it signals on each event, and
        ' zeroes the timestamp clock.
        Dim openPortStatus As XLDefine.XL_Status = classArray(0).XL_OpenPort(portHandle, appName, m_xlChannelMask(0), permissionMask, 1024, XLDefine.XL_InterfaceVersion.XL_INTERFACE_VERSION, busTypeCAN)
        Dim requestChipStatus As XLDefine.XL_Status = classArray(0).XL_CanRequestChipState(portHandle, m_xlChannelMask(0))
        Dim setNotification As XLDefine.XL_Status = classArray(0).XL_SetNotification(portHandle, eventHandle, 1)
        Dim resetClock As XLDefine.XL_Status = classArray(0).XL_ResetClock(portHandle)

        'We will add permanent connections to every found hardware
        Dim rxInterfaceStruct As InterfaceInfoStruct = New InterfaceInfoStruct
        With rxInterfaceStruct
            ' The serial and article numbers come from entry 0 of the driver's channel list.
            .serialNum = driverConfig.channel(0).serialNumber
            .pn = driverConfig.channel(0).articleNumber
            .localHandle = portHandle
            .deviceInstance = 0
            .interfaceType = InterfaceTypeEnum.VECTOR_CAN_PROBE
            .isPhysicalHardware = True
            .connected = ChannelConnectionStatusEnum.CH_NOT_CONNECTED
            .numOfChannels = maxAppChannels
        End With

        For i = 0 To rxInterfaceStruct.numOfChannels - 1
            rxInterfaceStruct.myChannel = i

            ' Concatenating the enum gives its numeric value. For example, channel 0 yields that
            ' number followed by ":0.0", which connect later splits at ":" and ".". A repeated
            ' check does not re-add an existing key but still raises the event.
            Dim probeKey As String = rxInterfaceStruct.interfaceType & ":" & rxInterfaceStruct.deviceInstance & "." & i
            If Not probeTable.ContainsKey(probeKey) Then
                Dim theClass As ProbeTableValue
                theClass.usbCANInstance = classArray(i)
                theClass.appHandle = Nothing
                probeTable.Add(probeKey, theClass)
            End If

            RaiseEvent RegisterCANProbes(rxInterfaceStruct)
        Next

        Return True
    End Function


    ''' <summary>
    ''' An unknown key returns CH_NOT_CONNECTED without any driver call. A failed bitrate or
    ''' activation call also returns early, so no receive thread is started.
    ''' </summary>
    Public Overrides Function _connectToCANprobe(ByVal myHandle As Object, Optional ByVal lAppHandle As Object = Nothing, Optional baud As CANInterfaceClass.BaudRateEnum = BaudRateEnum._250kbps) As ChannelConnectionStatusEnum
        Dim connectStatus As ChannelConnectionStatusEnum = ChannelConnectionStatusEnum.CH_NOT_CONNECTED

        'Probing is over. Add the used channel to the application handle
        If probeTable.ContainsKey(myHandle) Then
            Dim rDeviceInstance As Byte = myHandle.Split(":")(1).Split(".")(0)
            Dim rChannel As Byte = myHandle.Split(":")(1).Split(".")(1)

            Dim theClass As ProbeTableValue = probeTable.Item(myHandle)

            ' The bitrate in bit/s is the one baud names. Any non-zero status returns
            ' CH_NOT_CONNECTED before the channel is activated.
            Dim bitrateStatus As XLDefine.XL_Status = m_USBCan.XL_CanSetChannelBitrate(portHandle, m_xlChannelMask(0), Choose(baud + 1, 125000, 250000, 500000, 1000000))

            If bitrateStatus Then
                Return connectStatus
            End If

            ' flags is never assigned in this class, so it keeps its default of 0.
            Dim activateStatus As XLDefine.XL_Status = m_USBCan.XL_ActivateChannel(portHandle, m_xlChannelMask(0), busTypeCAN, flags)

            If activateStatus Then
                Return connectStatus
            End If

            connectStatus = ChannelConnectionStatusEnum.CH_CONNECTED
            theClass.appHandle = lAppHandle

            'Initiate the receive thread
            rxThread = New Thread(AddressOf RX_Thread)
            rxThread.Start(myHandle)

        End If

        Return connectStatus
    End Function

    ''' <summary>
    ''' Whatever the key, if a receive thread was ever started, this tears down the thread, the
    ''' channel, the port and the driver.
    ''' </summary>
    Public Overrides Function _disconnectFromCANProbe(ByVal myHandle As Object, ByVal lAppHandle As Object) As ChannelConnectionStatusEnum
        Dim theClass As ProbeTableValue = probeTable.Item(myHandle)

        'We must kill the receive thread
        If Not rxThread Is Nothing Then
            CloseUSBInstance()
        End If

        Return ChannelConnectionStatusEnum.CH_NOT_CONNECTED
    End Function

    Private Sub RX_Thread(ByVal key As String)
        If probeTable.ContainsKey(key) Then
            If Not IsNothing(msgRxCollection) Then

                Dim lMsg As LongCANMsg

                Dim theClass As ProbeTableValue = probeTable.Item(key)

                Dim canMsg As New vxlapi_NET.XLClass.xl_event()
                Dim r As XLDefine.XL_Status = XLDefine.XL_Status.XL_SUCCESS
                Dim result As XLDefine.WaitResults


' The loop repeats until the thread is aborted. The wait result is ignored, so a 100 ms timeout
' simply leads to another drain attempt.
Loop1:
                'Wait for input from device
                result = theClass.usbCANInstance.XL_WaitForSingleObject(eventHandle, 100)

                'Receive any CAN messages present
                r = XLDefine.XL_Status.XL_SUCCESS
                ' r is reset to success first so the queue is drained until the driver reports
                ' it empty or fails, not just once per wake-up.
                While (r = XLDefine.XL_Status.XL_SUCCESS)
                    r = theClass.usbCANInstance.XL_Receive(portHandle, canMsg)
                    If r = XLDefine.XL_Status.XL_SUCCESS Then
                        ' Only receive-message events are converted; events with any other tag are
                        ' dropped.
                        If canMsg.tag = XLDefine.XL_EventTags.XL_RECEIVE_MSG Then

                            Dim dlc As Short = canMsg.tagData.can_Msg.dlc
                            ' Built as Extended; ConvertToLongCanMsg changes it to Standard when
                            ' bit 31 of the ID is clear.
                            lMsg = New LongCANMsg(dlc, Nothing, LongCANMsg.IDTypeEnum.Extended)
                            ConvertToLongCanMsg(lMsg, canMsg)
                            ' The probe key is stored as the network so consumers can tell which
                            ' probe produced the frame.
                            lMsg.m_Network = key
                            lMsg.m_TxMsg = False

                            If Not IsNothing(msgRxCollection) Then
                                ' TryAdd throws once adding is completed, so frames are skipped in
                                ' that case. If the collection stays full for 500 ms, the frame is
                                ' dropped.
                                If Not msgRxCollection.IsAddingCompleted Then
                                    msgRxCollection.TryAdd(lMsg, 500)
                                End If
                            End If
                        End If
                    End If
                End While
                GoTo Loop1
            End If

        End If
    End Sub

    Public Overrides Function TransmitMsg(ByRef lMsg As LongCANMsg, probeKey As Object) As String
        Dim canMsg As New XLClass.xl_event()
        Dim xSend As XLDefine.XL_Status

        ' Copies exactly m_bDLC data bytes into the driver event.
        For i = 0 To lMsg.m_bDLC - 1
            canMsg.tagData.can_Msg.data(i) = lMsg.m_bData(i)
        Next
        canMsg.tagData.can_Msg.dlc = lMsg.m_bDLC
        canMsg.tagData.can_Msg.id = lMsg.m_dwID
        If lMsg.m_idType = LongCANMsg.IDTypeEnum.Extended Then
            ' Sets bit 31 as the 29-bit flag, the inverse of ConvertToLongCanMsg. For example,
            ' extended &H18FF0001 is sent as &H98FF0001.
            canMsg.tagData.can_Msg.id = canMsg.tagData.can_Msg.id Or &H80000000UI
        End If
        ' Scales the time by 1000, so 1.5 becomes 1500.
        canMsg.timeStamp = CInt(lMsg.m_dblTime * 1000)
        canMsg.tag = XLDefine.XL_EventTags.XL_TRANSMIT_MSG

        If probeTable.ContainsKey(probeKey) Then
            Dim rChannel As Byte = Split(probeKey, ".")(1)
            Dim theClass As ProbeTableValue = probeTable.Item(probeKey)

            'Write the message
            xSend = m_USBCan.XL_CanTransmit(portHandle, m_xlChannelMask(0), canMsg)
        End If

        ' Always returns an empty string; the result of XL_CanTransmit is not passed back to the
        ' caller.
        Return ""
    End Function

    ''' <summary>
    ''' Returns the loop counter, which equals the DLC after copying; a DLC of 0 returns 0 and
    ''' copies nothing.
    ''' </summary>
    Private Function ConvertToLongCanMsg(ByRef lMsg As LongCANMsg, ByRef CANMsg As XLClass.xl_event) As Integer
        With lMsg
            .m_bDLC = CANMsg.tagData.can_Msg.dlc
            ' Bit 31 is the 29-bit flag in the driver's ID field. Masking it off leaves the bare
            ' identifier in m_dwID; without it the frame is an 11-bit one.
            .m_dwID = CANMsg.tagData.can_Msg.id And &H7FFFFFFF
            If (CANMsg.tagData.can_Msg.id And &H80000000UI) = 0 Then .m_idType = IDTypeEnum.Standard
            ' Divides by 1000, the inverse of TransmitMsg's scaling of m_dblTime.
            .m_dblTime = CANMsg.timeStamp / 1000.0
        End With

        Dim i As Integer
        For i = 0 To CANMsg.tagData.can_Msg.dlc - 1
            lMsg.m_bData(i) = CANMsg.tagData.can_Msg.data(i)
        Next

        Return i
    End Function

    Public Overrides Function _disconnectProbe() As Boolean
        ' Undoes the handler added in the constructor so the CANInterfaceClass no longer receives
        ' probe registrations from this instance.
        RemoveHandler RegisterCANProbes, AddressOf mCanIntObj.RegisterCANProbes
        'Handle kills
        If Not rxThread Is Nothing Then
            CloseUSBInstance()
        End If

        Return True
    End Function

    Private Sub CloseUSBInstance()
        ' The thread is stopped first so it does not keep receiving from a port that is being
        ' closed. The channel is then deactivated, the port closed and the driver closed, in that
        ' order.
        rxThread.Abort()
        m_USBCan.XL_DeactivateChannel(portHandle, m_xlChannelMask(0))
        m_USBCan.XL_ClosePort(portHandle)
        m_USBCan.XL_CloseDriver()
    End Sub
End Class
