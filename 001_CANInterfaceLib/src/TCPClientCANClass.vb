' Bridges CAN traffic over a TCP client connection for the CAN interface layer by framing each CAN
' message as a 12-byte header plus data bytes. _checkForCANProbes registers one virtual channel
' with the owning CANInterfaceClass through shared events. _connectToCANprobe asks the user for an
' address and port, then opens the client through IPConnectionManager. Received frames are split
' out of each TCP message in ReceiveComm and pushed into the shared BlockingCollection.
' TransmitMsg encodes the same layout, and client status changes are passed back as connection
' status events.
Imports LongCanMsgLib
Imports IPConnectionLib
Imports System.Collections.Concurrent
Imports System.Net


Public Class TCPClientCANClass
    Inherits HDInterfaceClass
    Implements IDisposable

    ''' <summary>
    ''' Declared but not raised by any code in this class; received frames travel through
    ''' msgRxCollection instead.
    ''' </summary>
    Shared Event ReceiveCANMsgs(ByRef canMsg As LongCANMsg, ByVal probeKey As Object)
    ''' <summary>
    ''' These events are Shared, so a handler added by one instance stays attached until Dispose
    ''' removes it.
    ''' </summary>
    Shared Event RegisterCANProbes(ByVal newProbe As CANInterfaceClass.InterfaceInfoStruct)
    Shared Event UpdateConnectionStatus(appHandle As Object, status As CANInterfaceClass.HWConnectionStatusEnum)

    Private mMsgCount As Integer = 0

    Private targetIPAddress As IPAddress
    Private targetPortNumber As Integer

    ''' <summary>
    ''' Queue shared with the caller; both received frames and echoed transmitted frames are added
    ''' to it.
    ''' </summary>
    Private msgRxCollection As BlockingCollection(Of LongCANMsg)

    Private cm As IPConnectionManager
    ''' <summary>
    ''' WithEvents binds ReceiveComm and StatusChangedEvent to whatever client this field holds, so
    ''' assigning Nothing also detaches them.
    ''' </summary>
    Private WithEvents tcpClient As IPClientInterface

    Private mCanIntObj As CANInterfaceClass
    ''' <summary>
    ''' Kept from the connect call and stamped on every queued message and status event, so
    ''' consumers can tell which connection a frame belongs to.
    ''' </summary>
    Private appHandle As Object

    Public Overrides Property InterfaceType As CANInterfaceClass.InterfaceTypeEnum = CANInterfaceClass.InterfaceTypeEnum.TCP_CAN_INTERFACE

    Public Sub New(ByRef msgRxColl As BlockingCollection(Of LongCANMsg), _
                   ByRef canIntClass As CANInterfaceClass)

        ' Wires the shared events to this owner; Dispose removes exactly these two handlers using
        ' mCanIntObj.
        AddHandler RegisterCANProbes, AddressOf canIntClass.RegisterCANProbes
        AddHandler UpdateConnectionStatus, AddressOf canIntClass.UpdateConnectionStatus

        mCanIntObj = canIntClass

        cm = New IPConnectionManager(Nothing)

        ' When no collection is supplied the field stays Nothing, and received frames are then
        ' parsed but dropped.
        If Not IsNothing(msgRxColl) Then msgRxCollection = msgRxColl

    End Sub

    ''' <summary>
    ''' Always reports a single non-physical channel, numbered 0, starting in the not-connected
    ''' state; the real link is only made later by _connectToCANprobe.
    ''' </summary>
    Public Overrides Sub _checkForCANProbes()

        'Tell the Client what CAN channels we have available
        Dim newProbe As New CANInterfaceClass.InterfaceInfoStruct
        newProbe.interfaceType = CANInterfaceClass.InterfaceTypeEnum.TCP_CAN_INTERFACE

        newProbe.localHandle = "TCP Connection"
        newProbe.serialNum = "TCP Connection"
        newProbe.myChannel = 0

        newProbe.deviceInstance = 0
        newProbe.isPhysicalHardware = False

        newProbe.connected = CANInterfaceClass.ChannelConnectionStatusEnum.CH_NOT_CONNECTED

        RaiseEvent RegisterCANProbes(newProbe)

    End Sub    'CheckForCANProbes

    Public Overrides Function _connectToCANprobe(ByVal key As Object, _
                                                 Optional ByVal lAppHandle As Object = Nothing, _
                                                 Optional ByVal baud As CANInterfaceClass.BaudRateEnum = CANInterfaceClass.BaudRateEnum._250kbps) _
                                                 As CANInterfaceClass.ChannelConnectionStatusEnum

        ' The baud argument is ignored because the TCP link has no bus speed to set.
        Return CreateIPConnection(key, lAppHandle)

    End Function    'ConnectToCANprobe

    Private Overloads Function CreateIPConnection(ByRef myHandle As Object, _
                                        ByVal lAppHandle As Object) _
                                               As CANInterfaceClass.ChannelConnectionStatusEnum

        Dim ipConnectionError As Boolean = False
        Dim serverAddress As IPAddress = IPAddress.Loopback

        ' InputBox returns an empty string on Cancel, which the next line treats as an abort.
        Dim tempStr As String = InputBox("Please enter the server IP Address", _
                                         "Comm Partner IP", _
                                         "127.0.0.1")

        If tempStr.Length = 0 Then Return CANInterfaceClass.ChannelConnectionStatusEnum.CH_NOT_CONNECTED

        ' A bad address only sets the error flag, so the port prompt still appears and both
        ' problems can be reported before giving up.
        Try
            serverAddress = IPAddress.Parse(tempStr)
        Catch ex As Exception
            MsgBox("Unable to parse IP Address.", MsgBoxStyle.Critical, "IP Address Error")
            ipConnectionError = True
        End Try

        tempStr = InputBox("Please enter port number for service.", _
                           "Port", _
                           "34200")

        If tempStr.Length = 0 Then Return CANInterfaceClass.ChannelConnectionStatusEnum.CH_NOT_CONNECTED

        ' Val is only evaluated after IsNumeric passes; for example "34200" passes the range check
        ' and is then converted with CInt below.
        If Not IsNumeric(tempStr) OrElse Val(tempStr) < IPEndPoint.MinPort OrElse Val(tempStr) > IPEndPoint.MaxPort Then
            MsgBox("Port number must be a numeric value from 0 to 65535!", MsgBoxStyle.Critical, "Port Error!")
            ipConnectionError = True
        End If

        If Not ipConnectionError Then
            Return CreateIPConnection(myHandle, lAppHandle, serverAddress, CInt(tempStr))
        Else : Return CANInterfaceClass.ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        End If

    End Function


    ''' <summary>
    ''' Returns CH_CONNECTED as soon as the manager hands back a client object; the actual link
    ''' state arrives later through StatusChangedEvent.
    ''' </summary>
    Friend Overloads Overrides Function CreateIPConnection(ByRef myHandle As Object, _
                                                 ByVal lAppHandle As Object, _
                                                 ByVal ipAddress As IPAddress, _
                                                 ByVal port As Integer) _
                                                        As CANInterfaceClass.ChannelConnectionStatusEnum

        Dim ipConnectionError As Boolean = False


        Try

            targetIPAddress = ipAddress

            targetPortNumber = port
            Dim tempList As New List(Of Integer)

            ' The only ID in this list is 20, the same message ID that ReceiveComm parses and
            ' TransmitMsg writes in byte 0.
            tempList.Add(20)

            tcpClient = cm.CreateClientConnection(IPConnectionManager.ProtocolTypeEnum.ptTCP, _
                                                  targetIPAddress, _
                                                  targetPortNumber, _
                                                  tempList)

            If IsNothing(tcpClient) Then Return CANInterfaceClass.ChannelConnectionStatusEnum.CH_NOT_CONNECTED

            ' Set only on success, so a failed attempt leaves the previous handle in place.
            appHandle = lAppHandle

            Return CANInterfaceClass.ChannelConnectionStatusEnum.CH_CONNECTED

        Catch ex As Exception

            MsgBox(ex.Message)

            Return CANInterfaceClass.ChannelConnectionStatusEnum.CH_NOT_CONNECTED

        End Try

    End Function    'CreateIPConnection


    Public Overrides Function _disconnectFromCANProbe(ByVal myHandle As Object, ByVal lAppHandle As Object) As CANInterfaceClass.ChannelConnectionStatusEnum
        Return Disconnect(myHandle, lAppHandle)
    End Function

    Friend Function Disconnect(ByVal myHandle As Object, ByVal lAppHandle As Object) As CANInterfaceClass.ChannelConnectionStatusEnum

        ' Disposing and clearing the client detaches its WithEvents handlers, so a later
        ' TransmitMsg sends nothing.
        If Not IsNothing(tcpClient) Then tcpClient.Dispose()
        tcpClient = Nothing

        Return CANInterfaceClass.ChannelConnectionStatusEnum.CH_NOT_CONNECTED

    End Function


    ''' <summary>
    ''' One TCP message may carry several back-to-back frames, each 12 header bytes followed by DLC
    ''' data bytes; frames are walked in order by moving startRxDataIndex forward.
    ''' </summary>
    Private Sub ReceiveComm(ByRef msg As IPMsgType) Handles tcpClient.MsgReceived

        Dim startRxDataIndex As Integer = 0
        Dim tempBytes(1) As Byte
        Dim tempMsg As LongCANMsg

        'Can Msg
        'Count 
        '   0   0x14    msgID
        '   1   0x00    spare (for CH_PROBE_NO command)
        '   2   0xXX    CH_PROBE_NO CH_PROBE_NO = LocalCANCHHandle & "." & ProbeNo.ToString
        '   3   0x0D    DLC MSB is 1 for extended identifier
        '   4   0x20    timestamp bits 0-7
        '   5   0x11    timestamp bits 8-15
        '   6   0xFE    timestamp bits 16-23
        '   7   0x18    timestamp bits 24-31
        '   8   0x12    ID bits 0-7
        '   9   0x34    ID bits 8-15
        '   10  0x56    ID bits 15-23
        '   11  0x78    ID bits 24-31

        Select Case IPInterfaceClass.GetMsgID(msg.data)

            Case 20

                If msg.Count > 10 Then 'At least one message there

                    'have to loop through connection because there might be multiple messages in the current compiled message
                    Do

                        ' Stops as soon as fewer than 12 header bytes remain at the current
                        ' offset, checked against both the reported count and the buffer length.
                        If msg.Count < startRxDataIndex + 12 OrElse msg.data.Length < startRxDataIndex + 12 Then Exit Do

                        ' Only the low nibble is the length, so DLC ranges from 0 to 15; bit 7 of
                        ' the same byte marks an extended identifier.
                        Dim lDLC As Integer = msg.data(startRxDataIndex + 3) And &HF

                        ' A frame whose data bytes run past the received data is not queued, but
                        ' the offset logic below still runs.
                        If Not (msg.Count < lDLC + 12 + startRxDataIndex) AndAlso Not (msg.data.Length < lDLC + 12 + startRxDataIndex) Then
                            tempMsg = New LongCANMsg(lDLC, Nothing, LongCANMsg.IDTypeEnum.Extended)
                            If (msg.data(startRxDataIndex + 3) And &H80) Then
                                tempMsg.m_idType = LongCANMsg.IDTypeEnum.Extended
                            Else : tempMsg.m_idType = LongCANMsg.IDTypeEnum.Standard
                            End If
                            tempMsg.m_TxMsg = False
                            tempMsg.m_Network = appHandle
                            tempMsg.m_bDLC = lDLC
                            ' Little-endian millisecond count converted to seconds; for example
                            ' bytes DC 05 00 00 give 1500 ms, which becomes 1.5.
                            tempMsg.m_dblTime = (CInt(msg.data(startRxDataIndex + 7)) << 24) _
                                                    + (CInt(msg.data(startRxDataIndex + 6)) << 16) _
                                                    + (CInt(msg.data(startRxDataIndex + 5)) << 8) _
                                                    + msg.data(startRxDataIndex + 4)
                            tempMsg.m_dblTime /= 1000
                            tempMsg.m_dwID = (CInt(msg.data(startRxDataIndex + 11)) << 24) _
                                                    + (CInt(msg.data(startRxDataIndex + 10)) << 16) _
                                                    + (CInt(msg.data(startRxDataIndex + 9)) << 8) _
                                                    + msg.data(startRxDataIndex + 8)

                            For cnt = 0 To lDLC - 1
                                tempMsg.m_bData(cnt) = msg.data(startRxDataIndex + cnt + 12)
                            Next

                            'Add Msg to Rx Collection
                            If Not IsNothing(msgRxCollection) Then
                                ' Waits up to 500 ms for room and silently drops the frame if the
                                ' collection is full or has been marked complete.
                                If Not msgRxCollection.IsAddingCompleted Then msgRxCollection.TryAdd(tempMsg, 500)
                            End If


                        End If
                        'Else don't parse the message

                        If Not (msg.Count < lDLC + 14 + startRxDataIndex) AndAlso Not (msg.data.Length < lDLC + 14 + startRxDataIndex) Then
                            ' Advances to the next frame and reads its two ID bytes only when at
                            ' least two bytes follow this one; for example a DLC of 8 at offset 0
                            ' moves the offset to 20.
                            startRxDataIndex += lDLC + 12
                            tempBytes(0) = msg.data(startRxDataIndex + 0)
                            tempBytes(1) = msg.data(startRxDataIndex + 1)
                        Else
                            ' When fewer than two bytes remain, the ID bytes are zeroed rather
                            ' than read past the data, and the loop condition is tested against
                            ' those zeros.
                            tempBytes(0) = 0
                            tempBytes(1) = 0
                        End If

                    Loop While IPInterfaceClass.GetMsgID(tempBytes) = 20

                End If

        End Select

    End Sub


    Private Sub StatusChangedEvent(ByVal status As IPClientInterface.ClientStatusEnum, _
                         ByRef client As IPClientInterface) Handles tcpClient.StatusChanged

        ' A started background worker is treated the same as a finished connection; any status
        ' other than these and csDisconnected is reported as a failure to create the virtual
        ' connection.
        If status = IPClientInterface.ClientStatusEnum.csBackgroundWorkerStarted Or _
            status = IPClientInterface.ClientStatusEnum.csConnected Then
            'Is connected now!
            RaiseEvent UpdateConnectionStatus(appHandle, CANInterfaceClass.HWConnectionStatusEnum.HW_CONNECTED)
        ElseIf status = IPClientInterface.ClientStatusEnum.csDisconnected Then
            RaiseEvent UpdateConnectionStatus(appHandle, CANInterfaceClass.HWConnectionStatusEnum.HW_DISCONNECTED)
        Else
            RaiseEvent UpdateConnectionStatus(appHandle, CANInterfaceClass.HWConnectionStatusEnum.HW_UNABLE_TO_CREATE_VIRTUAL_CONNECTION)
        End If

    End Sub


    ''' <summary>
    ''' Always returns an empty string, whether the send succeeds, fails or throws; failures show up
    ''' only on the console or not at all.
    ''' </summary>
    Public Overrides Function TransmitMsg(ByRef lMsg As LongCANMsg, ByVal probeKey As Object) As String

        ' The send time is stamped as seconds since midnight; for example 12:00:00.250 gives
        ' 43200.25, which is sent as 43200250 ms in bytes 4 to 7.
        lMsg.m_dblTime = DateTime.Now.TimeOfDay.TotalMilliseconds / 1000
        lMsg.m_TxMsg = True

        Try

            If Not IsNothing(tcpClient) Then

                ' The upper bound DLC+11 gives DLC+12 bytes: the 12-byte header followed by the
                ' data bytes.
                Dim txBuffer(lMsg.m_bDLC + 11) As Byte
                txBuffer(0) = 20
                txBuffer(1) = 0
                ' The probe number is the text after the first dot in probeKey; a key without a
                ' dot throws and lands in the Catch.
                txBuffer(2) = Split(probeKey, ".")(1)
                Dim dlcByte As Byte = 0
                If lMsg.m_idType = LongCANMsg.IDTypeEnum.Extended Then dlcByte = &H80
                ' Adds the extended flag in bit 7 above the length, mirroring how ReceiveComm
                ' reads byte 3.
                txBuffer(3) = CByte(lMsg.m_bDLC And &HFF) + dlcByte

                Dim timestamp As Integer = lMsg.m_dblTime * 1000
                txBuffer(4) = timestamp And &HFF
                txBuffer(5) = timestamp >> 8 And &HFF
                txBuffer(6) = timestamp >> 16 And &HFF
                txBuffer(7) = timestamp >> 24 And &HFF
                txBuffer(8) = lMsg.m_dwID And &HFF
                txBuffer(9) = lMsg.m_dwID >> 8 And &HFF
                txBuffer(10) = lMsg.m_dwID >> 16 And &HFF
                txBuffer(11) = lMsg.m_dwID >> 24 And &HFF

                For cnt = 0 To lMsg.m_bDLC - 1

                    txBuffer(cnt + 12) = lMsg.m_bData(cnt)

                Next

                If Not tcpClient.SendData(txBuffer) Then

                    Console.WriteLine("TCPClientCANClass TransmitMsg Failure")
                    Return ""

                End If

                lMsg.m_Network = appHandle
                ' Only after a successful send is the transmitted message queued with m_TxMsg set,
                ' so consumers see their own frames alongside received ones.
                msgRxCollection.TryAdd(lMsg, 500)
            End If
        Catch ex As Exception

            Return ""

        End Try


        Return ""

    End Function    'transmitMsg


#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' Handlers come off before disconnecting, so status changes raised while the
                ' client closes no longer reach mCanIntObj.
                RemoveHandler RegisterCANProbes, AddressOf mCanIntObj.RegisterCANProbes
                RemoveHandler UpdateConnectionStatus, AddressOf mCanIntObj.UpdateConnectionStatus
                mCanIntObj = Nothing

                ' Disconnect ignores both arguments, so vbNull only fills the parameter slots.
                Disconnect(vbNull, vbNull)

                If Not IsNothing(cm) Then
                    cm.Dispose()
                    cm = Nothing
                End If

                ' Only the reference is dropped; the collection itself belongs to the caller and
                ' is not completed here.
                msgRxCollection = Nothing
            End If
        End If
        ' Set even when disposing is False, so a later Dispose(True) releases nothing.
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
