
''' <summary>
''' The DPA5 adapter through its RP1210 driver DGDPA5MA.dll. A scan connects a client to each
''' RP1210 device ID that takes one and registers its CAN channel 1, key "4:device.1". A connected
''' channel has its own RP1210 client: frames go out with RP1210_SendMessage, and a background
''' thread reads them with RP1210_ReadMessage. An RP1210 CAN message is the type (0 for an 11-bit
''' ID, 1 for a 29-bit ID), the ID most significant byte first, then the data; a read one starts
''' with a 4-byte time stamp, most significant byte first, taken here as milliseconds.
''' </summary>
Public Class DPA5CanProbeHWInterface
    Inherits HDInterfaceClass

    Private Declare Ansi Function RP1210_ClientConnect Lib "DGDPA5MA.dll" (ByVal hwndClient As IntPtr, ByVal nDeviceId As Short, ByVal fpchProtocol As String, ByVal lTxBufferSize As Integer, ByVal lRcvBufferSize As Integer, ByVal nIsAppPacketizingIncomingMsgs As Short) As Short
    Private Declare Ansi Function RP1210_ClientDisconnect Lib "DGDPA5MA.dll" (ByVal nClientID As Short) As Short
    Private Declare Ansi Function RP1210_SendMessage Lib "DGDPA5MA.dll" (ByVal nClientID As Short, ByVal fpchClientMessage As Byte(), ByVal nMessageSize As Short, ByVal nNotifyStatusOnTx As Short, ByVal nBlockOnSend As Short) As Short
    Private Declare Ansi Function RP1210_ReadMessage Lib "DGDPA5MA.dll" (ByVal nClientID As Short, ByVal fpchAPIMessage As Byte(), ByVal nBufferSize As Short, ByVal nBlockOnRead As Short) As Short
    Private Declare Ansi Function RP1210_SendCommand Lib "DGDPA5MA.dll" (ByVal nCommandNumber As Short, ByVal nClientID As Short, ByVal fpchClientCommand As Byte(), ByVal nMessageSize As Short) As Short

    ''' <summary>RP1210 client IDs are 0-127; a return of 128 or more is an error code.</summary>
    Private Const RP1210_FIRST_ERROR As Short = 128
    Private Const RP1210_Set_All_Filters_States_to_Pass As Short = 3
    Private Const CAN_CHANNEL As Integer = 1

    Public Shared Event RegisterCANProbes(ByVal newProbe As InterfaceInfoStruct)

    Public Overrides Property InterfaceType As InterfaceTypeEnum = InterfaceTypeEnum.DPA5_RP1210_CAN_INTERFACE

    ''' <summary>A registered channel; clientID is -1 while it is not connected.</summary>
    Private Class Channel
        Public clientID As Short = -1
        Public appHandle As Object
        Public reader As Thread
        Public reading As Boolean
    End Class

    Private probeTable As New Hashtable
    Private mCanIntObj As CANInterfaceClass
    Private msgRxCollection As BlockingCollection(Of LongCANMsg)

    ''' <summary>
    ''' Binds every RP1210 call first: where the driver is absent this throws, and CANInterfaceClass
    ''' drops this interface as it does for any missing driver.
    ''' </summary>
    Public Sub New(ByRef msgRxColl As BlockingCollection(Of LongCANMsg), ByRef canIntClass As CANInterfaceClass, Optional ByRef stColl As BlockingCollection(Of StatusClass) = Nothing)
        Runtime.InteropServices.Marshal.PrelinkAll(GetType(DPA5CanProbeHWInterface))
        AddHandler RegisterCANProbes, AddressOf canIntClass.RegisterCANProbes
        mCanIntObj = canIntClass
        msgRxCollection = msgRxColl
    End Sub

    Public Overrides Sub _checkForCANProbes()
        Dim client As Short
        Dim key As String

        For device As Short = 1 To 10
            key = CStr(InterfaceType) & ":" & device & "." & CAN_CHANNEL
            If Not probeTable.ContainsKey(key) Then
                ' A device that takes a client is there; the scan lets the client go again.
                client = RP1210_ClientConnect(IntPtr.Zero, device, "CAN", 0, 0, 0)
                If client < 0 OrElse client >= RP1210_FIRST_ERROR Then Continue For
                RP1210_ClientDisconnect(client)
                probeTable.Add(key, New Channel)
            End If

            Dim probeInfo As New InterfaceInfoStruct
            probeInfo.serialNum = "DPA5 " & device
            probeInfo.localHandle = key
            probeInfo.deviceInstance = CStr(device)
            probeInfo.interfaceType = InterfaceTypeEnum.DPA5_RP1210_CAN_INTERFACE
            probeInfo.isPhysicalHardware = True
            probeInfo.connected = ChannelConnectionStatusEnum.CH_NOT_CONNECTED
            probeInfo.numOfChannels = 1
            probeInfo.myChannel = CAN_CHANNEL
            RaiseEvent RegisterCANProbes(probeInfo)
        Next
    End Sub

    Public Overrides Function _connectToCANprobe(ByVal myHandle As Object, Optional ByVal lAppHandle As Object = Nothing, Optional ByVal baud As BaudRateEnum = BaudRateEnum._250kbps) As ChannelConnectionStatusEnum
        Dim ch As Channel = probeTable(myHandle)
        If ch Is Nothing Then Return ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        If ch.clientID >= 0 Then Return ChannelConnectionStatusEnum.CH_CONNECTED

        Dim device As Short = CShort(CStr(myHandle).Split(":")(1).Split(".")(0))
        Dim client As Short = RP1210_ClientConnect(IntPtr.Zero, device, "CAN:Baud=" & {"125", "250", "500", "1000"}(baud), 0, 0, 0)
        If client < 0 OrElse client >= RP1210_FIRST_ERROR Then Return ChannelConnectionStatusEnum.CH_NOT_CONNECTED

        ' An RP1210 client gets no message until its filters let them pass.
        If RP1210_SendCommand(RP1210_Set_All_Filters_States_to_Pass, client, New Byte() {}, 0) <> 0 Then
            RP1210_ClientDisconnect(client)
            Return ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        End If

        ch.clientID = client
        ch.appHandle = lAppHandle
        ch.reading = True
        ch.reader = New Thread(AddressOf ReadMessages)
        ch.reader.Name = CStr(myHandle)
        ch.reader.IsBackground = True
        ch.reader.Start(ch)
        Return ChannelConnectionStatusEnum.CH_CONNECTED
    End Function

    ''' <summary>Reads the channel's messages into the RX queue until the channel is disconnected.</summary>
    Private Sub ReadMessages(ByVal channelObject As Object)
        Dim ch As Channel = channelObject
        Dim message(16) As Byte
        Dim length, idLength As Integer
        Dim lMsg As LongCANMsg

        Do While ch.reading
            length = RP1210_ReadMessage(ch.clientID, message, CShort(message.Length), 0)
            If length <= 0 Then
                Thread.Sleep(1)
                Continue Do
            End If

            If message(4) = 1 Then
                idLength = 4
                lMsg = New LongCANMsg(length - 5 - idLength, Nothing, LongCANMsg.IDTypeEnum.Extended)
            Else
                idLength = 2
                lMsg = New LongCANMsg(length - 5 - idLength, Nothing, LongCANMsg.IDTypeEnum.Standard)
            End If
            For i As Integer = 0 To idLength - 1
                lMsg.m_dwID = (lMsg.m_dwID << 8) Or message(5 + i)
            Next
            Array.Copy(message, 5 + idLength, lMsg.m_bData, 0, lMsg.m_bDLC)
            lMsg.m_dblTime = ((CLng(message(0)) << 24) Or (CLng(message(1)) << 16) Or (CLng(message(2)) << 8) Or message(3)) / 1000
            lMsg.m_Network = ch.appHandle
            mLastRxTime = lMsg.m_dblTime

            If Not IsNothing(msgRxCollection) AndAlso Not msgRxCollection.IsAddingCompleted Then
                msgRxCollection.TryAdd(lMsg, 500)
            End If
        Loop
    End Sub

    Public Overrides Function TransmitMsg(ByRef lMsg As LongCANMsg, ByVal probeKey As Object) As String
        Dim ch As Channel = probeTable(probeKey)
        If ch Is Nothing OrElse ch.clientID < 0 Then Return "FAIL: DPA5 channel not connected"

        Dim idLength As Integer = 2
        If lMsg.m_idType = LongCANMsg.IDTypeEnum.Extended Then idLength = 4
        Dim message(idLength + lMsg.m_bDLC) As Byte
        If idLength = 4 Then message(0) = 1
        For i As Integer = 1 To idLength
            message(i) = (lMsg.m_dwID >> (8 * (idLength - i))) And &HFF
        Next
        Array.Copy(lMsg.m_bData, 0, message, idLength + 1, lMsg.m_bDLC)

        Dim result As Short = RP1210_SendMessage(ch.clientID, message, CShort(message.Length), 0, 0)
        If result <> 0 Then Return "FAIL: DPA5 RP1210_SendMessage error " & result
        Return ""
    End Function

    Public Overrides Function _disconnectFromCANProbe(ByVal myHandle As Object, ByVal lAppHandle As Object) As ChannelConnectionStatusEnum
        Dim ch As Channel = probeTable(myHandle)
        If ch IsNot Nothing AndAlso ch.clientID >= 0 Then
            ch.reading = False
            ch.reader.Join()
            RP1210_ClientDisconnect(ch.clientID)
            ch.clientID = -1
        End If
        Return ChannelConnectionStatusEnum.CH_NOT_CONNECTED
    End Function

    ''' <summary>Disconnects every channel and detaches from the upper layer.</summary>
    Public Overrides Function _disconnectProbe() As Boolean
        For Each key As Object In probeTable.Keys
            _disconnectFromCANProbe(key, Nothing)
        Next
        RemoveHandler RegisterCANProbes, AddressOf mCanIntObj.RegisterCANProbes
        msgRxCollection = Nothing
        Return True
    End Function
End Class
