' Stand-in for the UcanDotNET driver assembly of the SysWORXX USB-CAN module, written from what
' 001's SysWORXXModuleClass calls and nothing more. It presents one device (index 0) with one
' channel, whose frames go to and come from the simulated bus (stubs/SimBus) through ProbeLink.

Public Class USBcanServer

    Public Enum ReturnCode As Byte
        USBCAN_SUCCESSFUL = 0
        USBCAN_ERR_CLIENTSTILLCONNECTED = 1
        USBCAN_ERR_OS_RESOURCES = 2
        USBCAN_ERR_PC_RESOURCES = 3
        USBCAN_ERR_DRIVER = 4
    End Enum

    Public Enum eUcanChannel As Byte
        USBCAN_CHANNEL_CH0 = 0
        USBCAN_CHANNEL_CH1 = 1
    End Enum

    ''' <summary>The bit rate in kbit/s.</summary>
    Public Enum eUcanBaudrate As Short
        USBCAN_BAUDEX_125kBit_S = 125
        USBCAN_BAUDEX_250kBit_S = 250
        USBCAN_BAUDEX_500kBit_S = 500
        USBCAN_BAUDEX_1MBit_S = 1000
    End Enum

    Public Enum eUcanMsgFlags As Byte
        USBCAN_MSG_FLAGS_SELFRECEPTION = &H40
    End Enum

    Public Enum eUcanChannelStatus As UShort
        USBCAN_CANERR_BUSLIGHT = &H1
        USBCAN_CANERR_BUSHEAVY = &H2
        USBCAN_CANERR_BUSOFF = &H4
    End Enum

    Public Enum eUcanResetFlags As UShort
        USBCAN_RESET_ALL = 0
    End Enum

    Public Structure tUcanHardwareInfoEx
        Public m_dwSerialNr As Integer
        Public m_dwProductCode As Integer
        Public m_UcanHandle As Byte
    End Structure

    ''' <summary>Nothing of it is read by the caller.</summary>
    Public Class tUcanChannelInfo
    End Class

    ''' <summary>m_bFF bit 7 flags a 29-bit ID; m_dwTime is in ms.</summary>
    Public Structure tCanMsgStruct
        Public m_dwID As Integer
        Public m_bFF As Byte
        Public m_bDLC As Byte
        Public m_bData() As Byte
        Public m_dwTime As Integer
    End Structure

    Public Structure tStatusStruct
        Public m_wCanStatus As UShort
    End Structure

    Public Event ConnectEvent()
    Public Event DisconnectEvent()
    Public Event CanMsgReceivedEvent(ByVal device As Byte, ByVal channel As Byte)
    Public Event StatusEvent(ByVal device As Byte, ByVal channel As Byte)

    Private Const DeviceIndex As Byte = 0
    Private Const ProductCode As Integer = &H1101
    Private Const TwoChannelProductCode As Integer = &H1102
    Private Const ErrNoHardware As Byte = &H5
    Private Const ErrNotInitialized As Byte = &H6
    Private Const WarnNoData As Byte = &H40

    Private hardwareOpen As Boolean
    Private link As ProbeLink
    Private ReadOnly received As New ConcurrentQueue(Of tCanMsgStruct)
    Private ReadOnly clock As New Stopwatch

    ''' <summary>Refuses a device this instance has already initialized, as the driver does.</summary>
    Public Function InitHardware(ByVal deviceNr As Byte) As Byte
        If deviceNr <> DeviceIndex OrElse hardwareOpen Then Return ErrNoHardware
        hardwareOpen = True
        clock.Restart()
        Return ReturnCode.USBCAN_SUCCESSFUL
    End Function

    Public Function IsHardwareInitialized() As Boolean
        Return hardwareOpen
    End Function

    Public Function GetHardwareInfo(ByRef hwInfo As tUcanHardwareInfoEx, ByRef channel0 As tUcanChannelInfo, ByRef channel1 As tUcanChannelInfo) As Byte
        If Not hardwareOpen Then Return ErrNotInitialized
        ' The serial number and product code are fixed values. The product code is not the
        ' two-channel one, so CheckSupportTwoChannel returns False for this device and channel1 is
        ' never used.
        hwInfo.m_dwSerialNr = 10001
        hwInfo.m_dwProductCode = ProductCode
        hwInfo.m_UcanHandle = DeviceIndex
        Return ReturnCode.USBCAN_SUCCESSFUL
    End Function

    Public Shared Function CheckSupportTwoChannel(ByVal hwInfo As tUcanHardwareInfoEx) As Boolean
        Return hwInfo.m_dwProductCode = TwoChannelProductCode
    End Function

    ''' <summary>Opens channel 0 onto the bus; the bit rate has no meaning on the simulated bus.</summary>
    Public Function InitCan(ByVal channel As Byte, ByVal baudrate As Short) As Byte
        If Not hardwareOpen OrElse channel <> eUcanChannel.USBCAN_CHANNEL_CH0 Then Return ErrNotInitialized
        If link Is Nothing Then link = New ProbeLink(AddressOf FromBus)
        Return ReturnCode.USBCAN_SUCCESSFUL
    End Function

    Private Sub FromBus(ByVal frame As BusFrame)
        Queue(frame.Id, If(frame.Extended, &H80, 0), frame.Data)
    End Sub

    Private Sub Queue(ByVal id As Integer, ByVal flags As Byte, ByVal data As Byte())
        Dim msg As New tCanMsgStruct
        msg.m_dwID = id
        msg.m_bFF = flags
        msg.m_bDLC = CByte(data.Length)
        msg.m_bData = New Byte(7) {}
        data.CopyTo(msg.m_bData, 0)
        msg.m_dwTime = CInt(clock.ElapsedMilliseconds)
        received.Enqueue(msg)
        RaiseEvent CanMsgReceivedEvent(DeviceIndex, eUcanChannel.USBCAN_CHANNEL_CH0)
    End Sub

    ''' <summary>Takes up to msgs.Length received frames; a warning once none are left.</summary>
    Public Function ReadCanMsg(ByVal channel As Byte, ByRef msgs() As tCanMsgStruct, ByRef count As Int32) As Byte
        count = 0
        Dim msg As tCanMsgStruct
        Do While count < msgs.Length AndAlso received.TryDequeue(msg)
            msgs(count) = msg
            count += 1
        Loop
        Return If(count > 0, ReturnCode.USBCAN_SUCCESSFUL, WarnNoData)
    End Function

    Public Function WriteCanMsg(ByVal channel As Byte, ByVal msgs() As tCanMsgStruct, ByRef count As Integer) As Byte
        If link Is Nothing OrElse channel <> eUcanChannel.USBCAN_CHANNEL_CH0 Then Return ErrNotInitialized
        count = 0
        For Each msg As tCanMsgStruct In msgs
            Dim frame As New BusFrame
            frame.Id = msg.m_dwID
            frame.Extended = (msg.m_bFF And &H80) <> 0
            frame.Data = New Byte(msg.m_bDLC - 1) {}
            Array.Copy(msg.m_bData, frame.Data, msg.m_bDLC)
            frame.TimeMs = CInt(clock.ElapsedMilliseconds)
            link.Send(frame)
            If (msg.m_bFF And eUcanMsgFlags.USBCAN_MSG_FLAGS_SELFRECEPTION) <> 0 Then Queue(msg.m_dwID, msg.m_bFF, frame.Data)
            count += 1
        Next
        Return ReturnCode.USBCAN_SUCCESSFUL
    End Function

    ''' <summary>The simulated bus has no error states.</summary>
    Public Function GetStatus(ByVal channel As Byte, ByRef status As tStatusStruct) As Byte
        status.m_wCanStatus = 0
        Return ReturnCode.USBCAN_SUCCESSFUL
    End Function

    Public Function ResetCan(ByVal channel As Byte, ByVal flags As UShort) As Byte
        ' This stub ignores the channel and flags and only reports success. Received frames stay
        ' queued. The real driver's reset acts on the channel's CAN controller.
        Return ReturnCode.USBCAN_SUCCESSFUL
    End Function

    ''' <summary>Closes the channel (254: all channels); releaseHardware also gives the device up.</summary>
    Public Function Shutdown(ByVal channel As Byte, ByVal releaseHardware As Boolean) As Byte
        If link IsNot Nothing AndAlso (channel = 254 OrElse channel = eUcanChannel.USBCAN_CHANNEL_CH0) Then
            link.Close()
            link = Nothing
        End If
        If releaseHardware Then hardwareOpen = False
        Return ReturnCode.USBCAN_SUCCESSFUL
    End Function

End Class
