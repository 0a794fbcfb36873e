' Stand-in for the vxlapi_NET driver assembly of Vector XL interfaces, written from what 001's
' VectorXLModuleClass calls and nothing more. The driver knows one device with one CAN channel
' (mask 1); a port activated on it carries frames to and from the simulated bus (stubs/SimBus)
' through ProbeLink. Application configs and ports live as long as the process.

Public Class XLDefine
    Public Enum XL_Status As Short
        XL_SUCCESS = 0
        XL_ERR_QUEUE_IS_EMPTY = 10
    End Enum

    Public Enum XL_BusTypes As UInteger
        XL_BUS_TYPE_CAN = 1
    End Enum

    Public Enum XL_BusCapabilities As UInteger
        XL_BUS_ACTIVE_CAP_CAN = &H10000UI
    End Enum

    Public Enum XL_EventTags As Byte
        XL_RECEIVE_MSG = 1
        XL_TRANSMIT_MSG = 10
    End Enum

    Public Enum XL_InterfaceVersion As UInteger
        XL_INTERFACE_VERSION = 3
    End Enum

    Public Enum WaitResults As Integer
        WAIT_OBJECT_0 = 0
        WAIT_TIMEOUT = 258
    End Enum
End Class

Public Class XLClass
    Public Class xl_channel_config
        Public hwType As UInteger
        Public hwIndex As UInteger
        Public hwChannel As UInteger
        Public channelMask As ULong
        Public channelBusCapabilities As UInteger
        Public serialNumber As UInteger
        Public articleNumber As UInteger
    End Class

    Public Class xl_driver_config
        Public channelCount As UInteger
        Public channel(63) As xl_channel_config

        Public Sub New()
            For i As Integer = 0 To channel.Length - 1
                channel(i) = New xl_channel_config
            Next
        End Sub
    End Class

    ''' <summary>Bit 31 of id flags a 29-bit identifier.</summary>
    Public Class xl_can_msg
        Public id As UInteger
        Public dlc As UShort
        Public data(7) As Byte
    End Class

    Public Class xl_tag_data
        Public can_Msg As New xl_can_msg
    End Class

    ''' <summary>timeStamp counts ms since the port's clock was reset.</summary>
    Public Class xl_event
        Public tag As XLDefine.XL_EventTags
        Public timeStamp As ULong
        Public tagData As New xl_tag_data
    End Class
End Class

Public Class XLDriver
    Private Const Failed As XLDefine.XL_Status = CType(255, XLDefine.XL_Status)
    Private Const DeviceHwType As UInteger = 57
    Private Const DeviceChannelMask As ULong = 1

    Private Class Port
        Public mask As ULong
        Public received As New ConcurrentQueue(Of XLClass.xl_event)
        Public notification As AutoResetEvent
        Public link As ProbeLink
        Public clock As Stopwatch = Stopwatch.StartNew()
    End Class

    Private Shared ReadOnly applConfigs As New Dictionary(Of String, UInteger())
    Private Shared ReadOnly ports As New ConcurrentDictionary(Of Integer, Port)
    Private Shared ReadOnly notifications As New ConcurrentDictionary(Of Integer, AutoResetEvent)
    Private Shared lastHandle As Integer

    ''' <summary>
    ''' Nothing is loaded or opened here and both calls only report success. In the Vector XL
    ''' library, XL_OpenDriver must succeed before any other call.
    ''' </summary>
    Public Function XL_OpenDriver() As XLDefine.XL_Status
        Return XLDefine.XL_Status.XL_SUCCESS
    End Function

    Public Function XL_CloseDriver() As XLDefine.XL_Status
        Return XLDefine.XL_Status.XL_SUCCESS
    End Function

    Public Function XL_GetDriverConfig(ByRef config As XLClass.xl_driver_config) As XLDefine.XL_Status
        config.channelCount = 1
        With config.channel(0)
            .hwType = DeviceHwType
            .hwIndex = 0
            .hwChannel = 0
            .channelMask = DeviceChannelMask
            .channelBusCapabilities = XLDefine.XL_BusCapabilities.XL_BUS_ACTIVE_CAP_CAN
            .serialNumber = 20001
            .articleNumber = 7100
        End With
        Return XLDefine.XL_Status.XL_SUCCESS
    End Function

    ''' <summary>Fails until XL_SetApplConfig has assigned this application channel.</summary>
    Public Function XL_GetApplConfig(ByVal appName As String, ByVal appChannel As UInteger, ByRef hwType As UInteger, ByRef hwIndex As UInteger, ByRef hwChannel As UInteger, ByVal busType As XLDefine.XL_BusTypes) As XLDefine.XL_Status
        Dim hw As UInteger() = Nothing
        SyncLock applConfigs
            If Not applConfigs.TryGetValue(appName & "/" & appChannel, hw) Then Return Failed
        End SyncLock
        hwType = hw(0)
        hwIndex = hw(1)
        hwChannel = hw(2)
        Return XLDefine.XL_Status.XL_SUCCESS
    End Function

    Public Function XL_SetApplConfig(ByVal appName As String, ByVal appChannel As UInteger, ByVal hwType As UInteger, ByVal hwIndex As UInteger, ByVal hwChannel As UInteger, ByVal busType As XLDefine.XL_BusTypes) As XLDefine.XL_Status
        SyncLock applConfigs
            applConfigs(appName & "/" & appChannel) = New UInteger() {hwType, hwIndex, hwChannel}
        End SyncLock
        Return XLDefine.XL_Status.XL_SUCCESS
    End Function

    Public Function XL_GetChannelMask(ByVal hwType As UInteger, ByVal hwIndex As Integer, ByVal hwChannel As Integer) As ULong
        Return If(hwType = DeviceHwType AndAlso hwIndex = 0 AndAlso hwChannel = 0, DeviceChannelMask, 0UL)
    End Function

    ''' <summary>
    ''' rxQueueSize is ignored, so a port's receive queue has no size limit here and never overruns.
    ''' The library gives each port a receive queue of that fixed size.
    ''' </summary>
    Public Function XL_OpenPort(ByRef portHandle As Integer, ByVal appName As String, ByVal accessMask As ULong, ByRef permissionMask As ULong, ByVal rxQueueSize As UInteger, ByVal version As XLDefine.XL_InterfaceVersion, ByVal busType As XLDefine.XL_BusTypes) As XLDefine.XL_Status
        If (accessMask And DeviceChannelMask) = 0 Then Return Failed
        Dim p As New Port
        p.mask = accessMask And DeviceChannelMask
        portHandle = Interlocked.Increment(lastHandle)
        ports(portHandle) = p
        permissionMask = p.mask
        Return XLDefine.XL_Status.XL_SUCCESS
    End Function

    Private Function Find(ByVal portHandle As Integer) As Port
        Dim p As Port = Nothing
        ports.TryGetValue(portHandle, p)
        Return p
    End Function

    ''' <summary>
    ''' This stub only checks that the port exists. In the library the call also places a chip-state
    ''' event in the port's receive queue, and this stub never produces one.
    ''' </summary>
    Public Function XL_CanRequestChipState(ByVal portHandle As Integer, ByVal accessMask As ULong) As XLDefine.XL_Status
        Return If(Find(portHandle) Is Nothing, Failed, XLDefine.XL_Status.XL_SUCCESS)
    End Function

    ''' <summary>eventHandle is signalled when queueLevel events are waiting.</summary>
    Public Function XL_SetNotification(ByVal portHandle As Integer, ByRef eventHandle As Integer, ByVal queueLevel As Integer) As XLDefine.XL_Status
        ' queueLevel is ignored: every frame the port receives sets the event. The handle is only
        ' a key for XL_WaitForSingleObject here, not an operating-system event handle.
        Dim p As Port = Find(portHandle)
        If p Is Nothing Then Return Failed
        p.notification = New AutoResetEvent(False)
        eventHandle = Interlocked.Increment(lastHandle)
        notifications(eventHandle) = p.notification
        Return XLDefine.XL_Status.XL_SUCCESS
    End Function

    Public Function XL_ResetClock(ByVal portHandle As Integer) As XLDefine.XL_Status
        Dim p As Port = Find(portHandle)
        If p Is Nothing Then Return Failed
        p.clock.Restart()
        Return XLDefine.XL_Status.XL_SUCCESS
    End Function

    ''' <summary>The bit rate has no meaning on the simulated bus.</summary>
    Public Function XL_CanSetChannelBitrate(ByVal portHandle As Integer, ByVal accessMask As ULong, ByVal bitrate As UInteger) As XLDefine.XL_Status
        Return If(Find(portHandle) Is Nothing, Failed, XLDefine.XL_Status.XL_SUCCESS)
    End Function

    ''' <summary>
    ''' busType and flags are ignored, so an activation flag that asks for a clock reset has no
    ''' effect here. Only XL_ResetClock restarts the port's clock.
    ''' </summary>
    Public Function XL_ActivateChannel(ByVal portHandle As Integer, ByVal accessMask As ULong, ByVal busType As XLDefine.XL_BusTypes, ByVal flags As UInteger) As XLDefine.XL_Status
        Dim p As Port = Find(portHandle)
        If p Is Nothing OrElse (accessMask And p.mask) = 0 Then Return Failed
        If p.link Is Nothing Then
            p.link = New ProbeLink(Sub(frame As BusFrame)
                                       Dim ev As New XLClass.xl_event
                                       ev.tag = XLDefine.XL_EventTags.XL_RECEIVE_MSG
                                       ev.timeStamp = CULng(p.clock.ElapsedMilliseconds)
                                       ev.tagData.can_Msg.id = CUInt(frame.Id) Or If(frame.Extended, &H80000000UI, 0UI)
                                       ev.tagData.can_Msg.dlc = CUShort(frame.Data.Length)
                                       frame.Data.CopyTo(ev.tagData.can_Msg.data, 0)
                                       p.received.Enqueue(ev)
                                       If p.notification IsNot Nothing Then p.notification.Set()
                                   End Sub)
        End If
        Return XLDefine.XL_Status.XL_SUCCESS
    End Function

    Public Function XL_WaitForSingleObject(ByVal eventHandle As Integer, ByVal timeoutMs As Integer) As XLDefine.WaitResults
        Dim notification As AutoResetEvent = Nothing
        If notifications.TryGetValue(eventHandle, notification) AndAlso notification.WaitOne(timeoutMs) Then Return XLDefine.WaitResults.WAIT_OBJECT_0
        Return XLDefine.WaitResults.WAIT_TIMEOUT
    End Function

    Public Function XL_Receive(ByVal portHandle As Integer, ByRef xlEvent As XLClass.xl_event) As XLDefine.XL_Status
        Dim p As Port = Find(portHandle)
        If p Is Nothing Then Return Failed
        Return If(p.received.TryDequeue(xlEvent), XLDefine.XL_Status.XL_SUCCESS, XLDefine.XL_Status.XL_ERR_QUEUE_IS_EMPTY)
    End Function

    Public Function XL_CanTransmit(ByVal portHandle As Integer, ByVal accessMask As ULong, ByVal xlEvent As XLClass.xl_event) As XLDefine.XL_Status
        Dim p As Port = Find(portHandle)
        If p Is Nothing OrElse p.link Is Nothing Then Return Failed
        Dim frame As New BusFrame
        frame.Id = CInt(xlEvent.tagData.can_Msg.id And &H7FFFFFFFUI)
        frame.Extended = (xlEvent.tagData.can_Msg.id And &H80000000UI) <> 0
        frame.Data = New Byte(xlEvent.tagData.can_Msg.dlc - 1) {}
        Array.Copy(xlEvent.tagData.can_Msg.data, frame.Data, frame.Data.Length)
        frame.TimeMs = CInt(p.clock.ElapsedMilliseconds)
        p.link.Send(frame)
        Return XLDefine.XL_Status.XL_SUCCESS
    End Function

    Public Function XL_DeactivateChannel(ByVal portHandle As Integer, ByVal accessMask As ULong) As XLDefine.XL_Status
        Dim p As Port = Find(portHandle)
        If p Is Nothing Then Return Failed
        If p.link IsNot Nothing Then p.link.Close()
        p.link = Nothing
        Return XLDefine.XL_Status.XL_SUCCESS
    End Function

    Public Function XL_ClosePort(ByVal portHandle As Integer) As XLDefine.XL_Status
        Dim p As Port = Nothing
        If Not ports.TryRemove(portHandle, p) Then Return Failed
        If p.link IsNot Nothing Then p.link.Close()
        Return XLDefine.XL_Status.XL_SUCCESS
    End Function
End Class
