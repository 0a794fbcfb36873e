' Stand-in for the Ixxat.Vci3 driver assembly (namespaces Ixxat.Vci3, .Bal and .Bal.Can) of IXXAT
' USB-CAN interfaces, written from what 001's IXXATCanProbeHWInterface calls and nothing more. The
' device list holds one device with one CAN port; a channel opened on it carries frames to and
' from the simulated bus (stubs/SimBus) through ProbeLink while the controller's line is started.

Public Class VciServer
    Public Shared Function GetDeviceManager() As IVciDeviceManager
        Return New DeviceManager
    End Function
End Class

Public Interface IVciDeviceManager
    Function GetDeviceList() As IVciDeviceList
End Interface

''' <summary>Enumerates IVciDevice; the event assigned is signalled when the list changes.</summary>
Public Interface IVciDeviceList
    Inherits IEnumerable
    Sub AssignEvent(ByVal changeEvent As AutoResetEvent)
End Interface

Public Interface IVciDevice
    ReadOnly Property UniqueHardwareId As Object
    ReadOnly Property Description As String
    ReadOnly Property VciObjectId As Long
    Function OpenBusAccessLayer() As IBalObject
End Interface

Friend Class DeviceManager
    Implements IVciDeviceManager, IVciDeviceList

    Private changeEvent As AutoResetEvent

    Public Function GetDeviceList() As IVciDeviceList Implements IVciDeviceManager.GetDeviceList
        Return Me
    End Function

    Public Sub AssignEvent(ByVal changeEvent As AutoResetEvent) Implements IVciDeviceList.AssignEvent
        Me.changeEvent = changeEvent
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return New IVciDevice() {New Device}.GetEnumerator()
    End Function
End Class

''' <summary>The one device; its hardware ID reads "HW" and a serial number as ASCII.</summary>
Friend Class Device
    Implements IVciDevice, IBalObject, IDisposable

    Public lineStarted As Boolean
    Public filterCode As UInteger
    Public filterMask As UInteger
    Public ReadOnly clock As Stopwatch = Stopwatch.StartNew()

    Public ReadOnly Property UniqueHardwareId As Object Implements IVciDevice.UniqueHardwareId
        Get
            Return New Guid(Text.Encoding.ASCII.GetBytes("HW-SIMBUS-000001"))
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IVciDevice.Description
        Get
            Return "Simulated USB-to-CAN"
        End Get
    End Property

    Public ReadOnly Property VciObjectId As Long Implements IVciDevice.VciObjectId
        Get
            Return 1
        End Get
    End Property

    ''' <summary>The device is its own bus access layer.</summary>
    Public Function OpenBusAccessLayer() As IBalObject Implements IVciDevice.OpenBusAccessLayer
        Return Me
    End Function

    ''' <summary>Opens a channel or the controller on CAN port 0, the device's only port.</summary>
    Public Function OpenSocket(ByVal portNo As Byte, ByVal socketType As Type) As Object Implements IBalObject.OpenSocket
        If portNo <> 0 Then Throw New ArgumentOutOfRangeException(NameOf(portNo))
        If socketType Is GetType(ICanChannel) Then Return New Channel(Me)
        If socketType Is GetType(ICanControl) Then Return New Control(Me)
        Throw New NotSupportedException(socketType.Name)
    End Function

    ''' <summary>The acceptance filter applies to 11-bit IDs only.</summary>
    Friend Function Accepts(ByVal frame As BusFrame) As Boolean
        Return frame.Extended OrElse (CUInt(frame.Id) And filterMask) = (filterCode And filterMask)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        lineStarted = False
    End Sub
End Class

Namespace Bal
    Public Interface IBalObject
        Function OpenSocket(ByVal portNo As Byte, ByVal socketType As Type) As Object
    End Interface
End Namespace

Namespace Bal.Can
    Public Enum CanMsgFrameType As Byte
        Data = 0
    End Enum

    Public Enum CanBitrate
        Cia125KBit = 125
        Cia250KBit = 250
        Cia500KBit = 500
        Cia1000KBit = 1000
    End Enum

    Public Enum CanFilter As Byte
        Std = 1
    End Enum

    ''' <summary>One frame; TimeStamp counts ms since the device was opened.</summary>
    Public Structure CanMessage
        Private bytes As ULong
        Public TimeStamp As UInteger
        Public Identifier As UInteger
        Public FrameType As CanMsgFrameType
        Public DataLength As Byte
        Public SelfReceptionRequest As Boolean
        Public ExtendedFrameFormat As Boolean

        Public Property Data(ByVal index As Integer) As Byte
            Get
                Return CByte((bytes >> (8 * index)) And &HFFUL)
            End Get
            Set(ByVal value As Byte)
                bytes = (bytes And Not (&HFFUL << (8 * index))) Or (CULng(value) << (8 * index))
            End Set
        End Property

        Public Sub Clear()
            bytes = 0
            TimeStamp = 0
            Identifier = 0
            FrameType = CanMsgFrameType.Data
            DataLength = 0
            SelfReceptionRequest = False
            ExtendedFrameFormat = False
        End Sub
    End Structure

    Public Interface ICanChannel
        Sub Initialize(ByVal receiveFifoSize As UShort, ByVal transmitFifoSize As UShort, ByVal exclusive As Boolean)
        Function GetMessageReader() As ICanMessageReader
        Function GetMessageWriter() As ICanMessageWriter
        Sub Activate()
    End Interface

    Public Interface ICanMessageReader
        Property Threshold As UShort
        Sub AssignEvent(ByVal readEvent As AutoResetEvent)
        ''' <summary>False when no frame is waiting.</summary>
        Function ReadMessage(ByRef message As CanMessage) As Boolean
    End Interface

    Public Interface ICanMessageWriter
        Property Threshold As UShort
        ReadOnly Property Capacity As UShort
        Function SendMessage(ByVal message As CanMessage) As Boolean
    End Interface

    Public Interface ICanControl
        Sub InitLine(ByVal operatingMode As Byte, ByVal bitrate As CanBitrate)
        Sub SetAccFilter(ByVal filter As CanFilter, ByVal code As UInteger, ByVal mask As UInteger)
        Sub StartLine()
        Sub StopLine()
    End Interface

    ''' <summary>A channel with its reader and writer; frames pass while the device's line is started.</summary>
    Friend Class Channel
        Implements ICanChannel, ICanMessageReader, ICanMessageWriter, IDisposable

        Private ReadOnly device As Device
        Private ReadOnly received As New ConcurrentQueue(Of CanMessage)
        Private readEvent As AutoResetEvent
        Private link As ProbeLink
        Private transmitFifoSize As UShort

        Public Sub New(ByVal device As Device)
            Me.device = device
        End Sub

        ''' <summary>
        ''' In this stub, receiveFifoSize and exclusive are ignored. The receive queue grows without
        ''' limit, and any number of channels can open port 0. The VCI instead creates FIFOs of the
        ''' given sizes and grants exclusive use of the port when asked.
        ''' </summary>
        Public Sub Initialize(ByVal receiveFifoSize As UShort, ByVal transmitFifoSize As UShort, ByVal exclusive As Boolean) Implements ICanChannel.Initialize
            Me.transmitFifoSize = transmitFifoSize
        End Sub

        Public Function GetMessageReader() As ICanMessageReader Implements ICanChannel.GetMessageReader
            Return Me
        End Function

        Public Function GetMessageWriter() As ICanMessageWriter Implements ICanChannel.GetMessageWriter
            Return Me
        End Function

        Public Sub Activate() Implements ICanChannel.Activate
            If link Is Nothing Then link = New ProbeLink(AddressOf FromBus)
        End Sub

        Private Sub FromBus(ByVal frame As BusFrame)
            If Not device.lineStarted OrElse Not device.Accepts(frame) Then Return
            Dim msg As New CanMessage
            msg.Identifier = CUInt(frame.Id)
            msg.ExtendedFrameFormat = frame.Extended
            msg.DataLength = CByte(frame.Data.Length)
            For i As Integer = 0 To frame.Data.Length - 1
                msg.Data(i) = frame.Data(i)
            Next
            Queue(msg)
        End Sub

        Private Sub Queue(ByVal msg As CanMessage)
            msg.TimeStamp = CUInt(device.clock.ElapsedMilliseconds)
            received.Enqueue(msg)
            If readEvent IsNot Nothing AndAlso received.Count >= Threshold Then readEvent.Set()
        End Sub

        Public Property Threshold As UShort Implements ICanMessageReader.Threshold, ICanMessageWriter.Threshold

        Public Sub AssignEvent(ByVal readEvent As AutoResetEvent) Implements ICanMessageReader.AssignEvent
            Me.readEvent = readEvent
        End Sub

        Public Function ReadMessage(ByRef message As CanMessage) As Boolean Implements ICanMessageReader.ReadMessage
            Return received.TryDequeue(message)
        End Function

        ''' <summary>Frames go out at once, so the whole transmit FIFO is always free.</summary>
        Public ReadOnly Property Capacity As UShort Implements ICanMessageWriter.Capacity
            Get
                Return transmitFifoSize
            End Get
        End Property

        Public Function SendMessage(ByVal message As CanMessage) As Boolean Implements ICanMessageWriter.SendMessage
            If link Is Nothing OrElse Not device.lineStarted Then Return False
            Dim frame As New BusFrame
            frame.Id = CInt(message.Identifier)
            frame.Extended = message.ExtendedFrameFormat
            frame.Data = New Byte(message.DataLength - 1) {}
            For i As Integer = 0 To frame.Data.Length - 1
                frame.Data(i) = message.Data(i)
            Next
            frame.TimeMs = CInt(device.clock.ElapsedMilliseconds)
            link.Send(frame)
            If message.SelfReceptionRequest Then Queue(message)
            Return True
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If link IsNot Nothing Then link.Close()
            link = Nothing
        End Sub
    End Class

    ''' <summary>The controller: starts and stops the device's line and filters 11-bit IDs.</summary>
    Friend Class Control
        Implements ICanControl, IDisposable

        Private ReadOnly device As Device

        Public Sub New(ByVal device As Device)
            Me.device = device
        End Sub

        ''' <summary>
        ''' Empty in this stub, so the operating mode and bitrate have no effect and frames pass at
        ''' any setting. The VCI controller instead uses both to set up the CAN line before
        ''' StartLine.
        ''' </summary>
        Public Sub InitLine(ByVal operatingMode As Byte, ByVal bitrate As CanBitrate) Implements ICanControl.InitLine
        End Sub

        Public Sub SetAccFilter(ByVal filter As CanFilter, ByVal code As UInteger, ByVal mask As UInteger) Implements ICanControl.SetAccFilter
            device.filterCode = code
            device.filterMask = mask
        End Sub

        Public Sub StartLine() Implements ICanControl.StartLine
            device.lineStarted = True
        End Sub

        Public Sub StopLine() Implements ICanControl.StopLine
            device.lineStarted = False
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            StopLine()
        End Sub
    End Class
End Namespace
