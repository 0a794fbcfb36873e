' Carries CAN-style messages over UDP, so that a peer program or the loopback address can act in
' place of a CAN probe. _checkForCANProbes announces one virtual channel through the shared
' RegisterCANProbes event. Connecting asks the user for an address and two ports, opens one
' UdpClient that sends to the peer and one bound to the receive port, and starts a receive thread.
' That thread decodes each datagram into a LongCANMsg and queues it in the BlockingCollection
' passed to the constructor. TransmitMsg encodes the same layout, sends it, and queues the sent
' message too, so the consumer sees both directions in one stream. Disconnect stops the thread and
' closes both sockets, and is called directly, after a failed connect, or from Dispose.
Option Explicit On
Option Infer Off

Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.Collections.Concurrent
Imports LongCanMsgLib

Public Class UDPClientCANClass
    Inherits HDInterfaceClass
    Implements IDisposable
    ''' <summary>
    ''' Connected to the partner address and transmit port in CreateUDPConnection, so Send needs no
    ''' endpoint argument.
    ''' </summary>
    Private txClient As UdpClient
    Private rxClient As UdpClient
    Private targetIPAddress As IPAddress
    Private rxSocketNumber As Integer
    Private txSocketNumber As Integer

    ''' <summary>
    ''' Starts as any address on the receive port; each Receive call overwrites it with the sender
    ''' of the latest datagram.
    ''' </summary>
    Private commPartnerEndPoint As IPEndPoint
    Private rxUDPThread As Thread
    ''' <summary>
    ''' Checked by the receive loop at the end of each pass and set only by Disconnect.
    ''' </summary>
    Private rxUDPThreadStop As Boolean = False
    ''' <summary>
    ''' Stays Nothing if the constructor got Nothing; received and sent messages are then not
    ''' queued.
    ''' </summary>
    Private msgRxCollection As BlockingCollection(Of LongCANMsg)
    ''' <summary>
    ''' Zero point for transmit timestamps, so sent frames carry milliseconds since this object was
    ''' constructed.
    ''' </summary>
    Private initialTime As Date

    Private mCanIntObj As CANInterfaceClass
    ''' <summary>
    ''' Copied into m_Network of every queued message, received or sent.
    ''' </summary>
    Private appHandle As Object

    Public Overrides Property InterfaceType As CANInterfaceClass.InterfaceTypeEnum = CANInterfaceClass.InterfaceTypeEnum.UDP_CAN_INTERFACE

    Public Shared Event ReceiveCANMsgs(ByRef canMsg As LongCanMsgLib.LongCANMsg, ByVal probeKey As Object)
    Public Shared Event RegisterCANProbes(ByVal newProbe As CANInterfaceClass.InterfaceInfoStruct)

    Public Sub New(ByRef msgRxColl As BlockingCollection(Of LongCanMsg), ByRef canIntClass As CANInterfaceClass)

        ' The event is Shared, so each instance adds its own handler and any instance's RaiseEvent
        ' reaches the handlers of all instances that are still subscribed; Dispose removes this
        ' one.
        AddHandler RegisterCANProbes, AddressOf canIntClass.RegisterCANProbes
        mCanIntObj = canIntClass

        If Not IsNothing(msgRxColl) Then
            msgRxCollection = msgRxColl
        End If
        initialTime = Now

    End Sub

    Public Overrides Sub _checkForCANProbes()
        ' Describes one non-physical channel that starts out not connected, with fixed text as
        ' handle and serial number.
        Dim lInfo As CANInterfaceClass.InterfaceInfoStruct
        lInfo = New CANInterfaceClass.InterfaceInfoStruct
        lInfo.interfaceType = CANInterfaceClass.InterfaceTypeEnum.UDP_CAN_INTERFACE
        lInfo.localHandle = "UDP Connection"
        lInfo.serialNum = "UDP Connection"
        lInfo.myChannel = 0
        lInfo.deviceInstance = 0
        lInfo.isPhysicalHardware = False
        lInfo.connected = CANInterfaceClass.ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        RaiseEvent RegisterCANProbes(lInfo)
    End Sub

    ''' <summary>
    ''' The baud argument is ignored.
    ''' </summary>
    Public Overrides Function _connectToCANprobe(ByVal myHandle As Object, Optional ByVal lAppHandle As Object = Nothing, Optional ByVal baud As CANInterfaceClass.BaudRateEnum = CANInterfaceClass.BaudRateEnum._250kbps) As CANInterfaceClass.ChannelConnectionStatusEnum
        Return CreateUDPConnection(myHandle, lAppHandle)
    End Function

    Friend Function CreateUDPConnection(ByRef myHandle As Object, ByVal lAppHandle As Object) As CANInterfaceClass.ChannelConnectionStatusEnum
        Dim errorDetected As Boolean = False
        Dim lIPAddress As IPAddress = IPAddress.Loopback
        Dim strIPAddress As String
        Dim rxPort As String
        Dim txPort As String
        ' InputBox returns an empty string both on Cancel and when the field is cleared, so a
        ' blank entry ends the attempt as not connected.
        strIPAddress = InputBox("Please enter the destination IP Address or leave blank to run in loopback mode", "Comm Partner IP", IPAddress.Loopback.ToString)
        If strIPAddress.Length = 0 Then
            'cancel was pressed
            Return CANInterfaceClass.ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        End If
        ' A parse failure only sets the flag; the port prompts still appear, and the final check
        ' then returns not connected.
        Try
            lIPAddress = IPAddress.Parse(strIPAddress)
        Catch ex As Exception
            MsgBox("Unable to parse IP Address.", vbOKOnly Or vbCritical, "IP Address Error")
            errorDetected = True
        End Try

        rxPort = InputBox("Please enter receiving port number.", "Rx Port", "34200")
        If rxPort.Length = 0 Then
            'cancel is pressed
            Return CANInterfaceClass.ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        End If
        If Not IsNumeric(rxPort) Then
            MsgBox("Receiving port number must be a numeric value!", vbOKOnly Or vbCritical, "Rx Port Error!")
            errorDetected = True
        End If

        txPort = InputBox("Please enter transmitting port number.", "Tx Port", "34201")
        If txPort.Length = 0 Then
            'cancel is pressed
            Return CANInterfaceClass.ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        End If
        If Not IsNumeric(txPort) Then
            MsgBox("Transmitting port number must be a numeric value!", vbOKOnly Or vbCritical, "Tx Port Error!")
            errorDetected = True
        End If

        If Not errorDetected Then
            Try
                'Attempt to create a UDPClient connection here
                txClient = New UdpClient()
                ' The strings that passed IsNumeric convert implicitly to Integer here; a value
                ' that cannot serve as a port makes a conversion or UdpClient call throw, and the
                ' Catch below handles it.
                txSocketNumber = txPort
                rxSocketNumber = rxPort
                targetIPAddress = lIPAddress

                ' If binding the receive port throws, the Catch closes the transmit client already
                ' created above.
                rxClient = New UdpClient(rxSocketNumber)

                commPartnerEndPoint = New IPEndPoint(IPAddress.Any, rxSocketNumber)

                If Not IsNothing(txClient) Then
                    ' Connect on UDP only sets the default destination and sends nothing, so
                    ' CH_CONNECTED does not show that the partner is reachable.
                    txClient.Connect(targetIPAddress, txSocketNumber)
                End If

                If Not IsNothing(rxClient) Then
                    rxUDPThreadStop = False
                    rxUDPThread = New Thread(AddressOf ReceiveUDPCommThread)
                    rxUDPThread.Start()
                End If
                appHandle = lAppHandle
                Return CANInterfaceClass.ChannelConnectionStatusEnum.CH_CONNECTED
            Catch ex As Exception
                MsgBox(ex.Message)
                ' Releases whichever socket was already created.
                Disconnect(myHandle, lAppHandle)
                Return CANInterfaceClass.ChannelConnectionStatusEnum.CH_NOT_CONNECTED
            End Try

        Else
            Return CANInterfaceClass.ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        End If
    End Function

    Public Overrides Function _disconnectFromCANProbe(ByVal myHandle As Object, ByVal lAppHandle As Object) As CANInterfaceClass.ChannelConnectionStatusEnum
        Return Disconnect(myHandle, lAppHandle)
    End Function

    Friend Function Disconnect(ByVal myHandle As Object, ByVal lAppHandle As Object) As CANInterfaceClass.ChannelConnectionStatusEnum
        ' The flag is set before the sockets close, so the exception from the blocked Receive is
        ' swallowed and the loop then exits on its Until check.
        rxUDPThreadStop = True
        If Not IsNothing(rxClient) Then
            rxClient.Close()
        End If
        If Not IsNothing(txClient) Then
            txClient.Close()
        End If
        rxClient = Nothing
        txClient = Nothing
        commPartnerEndPoint = Nothing
        If Not IsNothing(rxUDPThread) Then
            ' Join waits until the receive thread has ended before the status is returned.
            rxUDPThread.Abort()
            rxUDPThread.Join()
        End If
        ' Always reports not connected; neither argument is used.
        Return CANInterfaceClass.ChannelConnectionStatusEnum.CH_NOT_CONNECTED
    End Function

    Private Sub ReceiveUDPCommThread()
        Dim bytesReceived As Byte()
        Dim bytesIndex As Integer = 0
        Dim rxMsg As LongCANMsg
        Dim timeInMilliSec As Integer

        Do
            Try
                ' Blocks until a datagram arrives or rxClient is closed.
                bytesReceived = rxClient.Receive(commPartnerEndPoint)
                If IsNothing(bytesReceived) OrElse bytesReceived.Length < 5 Then
                    Continue Do
                End If
                ' Layout is ID in bytes 0 to 3, DLC in byte 4, DLC data bytes, one spacer, then a
                ' 4-byte timestamp; with DLC 8 that is data at 5 to 12, spacer at 13, time at 14
                ' to 17, so the length is 18 = 10 + DLC.
                Dim rxDLC As Byte = bytesReceived(4)
                'ID (4) + DLC (1) + data (DLC) + spacer (1) + timestamp (4)
                If bytesReceived.Length < 10 + CInt(rxDLC) Then
                    Continue Do
                End If
                rxMsg = New LongCANMsg(rxDLC, Nothing, LongCANMsg.IDTypeEnum.Extended)
                ' Skips the datagram if the new message has no data buffer large enough for the
                ' received DLC.
                If IsNothing(rxMsg.m_bData) OrElse rxMsg.m_bData.Length < CInt(rxDLC) Then
                    Continue Do
                End If
                ' The ID is little-endian: byte 0 is the lowest 8 bits and byte 3 the highest.
                rxMsg.m_dwID = bytesReceived(0)
                rxMsg.m_dwID += CInt(bytesReceived(1)) << 8
                rxMsg.m_dwID += CInt(bytesReceived(2)) << 16
                rxMsg.m_dwID += CInt(bytesReceived(3)) << 24

                rxMsg.m_bDLC = bytesReceived(4)
                For bytesIndex = 0 To rxMsg.m_bDLC - 1
                    rxMsg.m_bData(bytesIndex) = bytesReceived(5 + bytesIndex)
                Next bytesIndex
                ' After the loop bytesIndex equals DLC, so these reads cover 6+DLC to 9+DLC and
                ' skip the spacer at 5+DLC; with DLC 0 the loop body never runs and the time comes
                ' from bytes 6 to 9.
                timeInMilliSec = bytesReceived(5 + bytesIndex + 1)
                timeInMilliSec += CInt(bytesReceived(5 + bytesIndex + 2)) << 8
                timeInMilliSec += CInt(bytesReceived(5 + bytesIndex + 3)) << 16
                timeInMilliSec += CInt(bytesReceived(5 + bytesIndex + 4)) << 24
                ' Converts the sender's milliseconds to seconds, e.g. 1500 becomes 1.5.
                rxMsg.m_dblTime = timeInMilliSec / 1000
                rxMsg.m_TxMsg = False
                rxMsg.m_Network = appHandle

                If Not IsNothing(msgRxCollection) Then
                    If Not msgRxCollection.IsAddingCompleted Then
                        ' Waits up to 500 ms for room in a bounded collection; on timeout the
                        ' frame is dropped, as the result is not checked.
                        msgRxCollection.TryAdd(rxMsg, 500)
                    End If
                End If
            Catch ex As Exception
            End Try
        Loop Until rxUDPThreadStop
    End Sub
    Public Overrides Function TransmitMsg(ByRef lMsg As LongCANMsg, ByVal probeKey As Object) As String
        Dim bytesIndex As Integer
        ' The upper bound 9+DLC gives a length of 10+DLC, the layout the receive thread expects,
        ' and the spacer byte stays zero.
        Dim transmitByteList(8 + 1 + lMsg.m_bDLC) As Byte
        Dim timeInMilliSec As Integer

        ' Shifts bind tighter than And, so each line takes one byte of the ID, lowest first.
        transmitByteList(0) = CByte(lMsg.m_dwID And &HFF)
        transmitByteList(1) = CByte(lMsg.m_dwID >> 8 And &HFF)
        transmitByteList(2) = CByte(lMsg.m_dwID >> 16 And &HFF)
        transmitByteList(3) = CByte(lMsg.m_dwID >> 24 And &HFF)
        transmitByteList(4) = lMsg.m_bDLC
        For bytesIndex = 0 To lMsg.m_bDLC - 1
            transmitByteList(5 + bytesIndex) = lMsg.m_bData(bytesIndex)
        Next bytesIndex
        ' The elapsed Double of milliseconds is converted to Integer on assignment.
        timeInMilliSec = (Now - initialTime).TotalMilliseconds
        transmitByteList(5 + bytesIndex + 1) = CByte(timeInMilliSec And &HFF)
        transmitByteList(5 + bytesIndex + 2) = CByte(timeInMilliSec >> 8 And &HFF)
        transmitByteList(5 + bytesIndex + 3) = CByte(timeInMilliSec >> 16 And &HFF)
        transmitByteList(5 + bytesIndex + 4) = CByte(timeInMilliSec >> 24 And &HFF)
        ' The caller's message is updated in place with the send time and transmit flag before it
        ' is queued.
        lMsg.m_dblTime = timeInMilliSec / 1000
        lMsg.m_TxMsg = True
        If Not IsNothing(txClient) Then
            txClient.Send(transmitByteList, transmitByteList.Length)
            If Not IsNothing(msgRxCollection) Then
                If Not msgRxCollection.IsAddingCompleted Then
                    lMsg.m_Network = appHandle
                    ' Queues the sent message so consumers of the collection see outgoing traffic
                    ' alongside received frames.
                    msgRxCollection.TryAdd(lMsg, 500)
                End If
            End If
            Return "" 'return empty string for no errors
        Else
            ' Without a client nothing is sent or queued, yet the empty string still reports no
            ' error.
            Return ""
        End If
    End Function

    ' IDisposable
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Detaches this instance's handler from the shared event so the owner no longer
                ' receives this instance's announcements.
                RemoveHandler RegisterCANProbes, AddressOf mCanIntObj.RegisterCANProbes
                mCanIntObj = Nothing
                ' Disconnect ignores its arguments, so the vbNull values only fill the parameter
                ' list.
                Me.Disconnect(vbNull, vbNull)
                msgRxCollection = Nothing
            End If
        End If
        ' Set even when disposing is False, so a later Dispose(True) does no cleanup.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
