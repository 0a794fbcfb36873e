Imports LongCanMsgLib.LongCanMsg
Imports System.Collections
Imports System.Collections.Concurrent
Imports UcanDotNET
Imports CANInterfaceLib.CANInterfaceClass

Public Class SysWORXXModuleClass
  Inherits CANInterfaceLib.HDInterfaceClass


  Friend WithEvents m_USBCan As USBcanServer

  ''' <summary>
  ''' Only element 0 is used. Scans set it to the same instance as m_USBCan.
  ''' </summary>
  Dim sUSBcan(1) As USBcanServer


  Private probeTable As Hashtable
  Private Structure ProbeTableValue
    Dim usbCANInstance As USBcanServer
    Dim appHandle As Object
  End Structure


  Private mCanIntObj As CANInterfaceClass

  '
  'CAN message queues
  Private msgRxCollection As BlockingCollection(Of LongCanMsgLib.LongCANMsg)

  Private msgStatusCollection As BlockingCollection(Of StatusClass)
  '   
  ' Declare receive event to report Message/Status back to upper layer
  '
  Public Shared Event ReceiveCANMsgs(ByRef canMsg As LongCanMsgLib.LongCANMsg, ByVal probeKey As Object)

  Public Shared Event RegisterCANProbes(ByVal newProbe As InterfaceInfoStruct)

  '
  'interface type is defined by default
  Public Overrides Property InterfaceType() As InterfaceTypeEnum
  ''' <summary>
  ''' Without a status collection, status items and error reports are silently skipped. Without an
  ''' RX collection, received frames are not read.
  ''' </summary>
  Public Sub New(ByRef msgRxColl As BlockingCollection(Of LongCanMsgLib.LongCANMsg), ByRef canIntClass As CANInterfaceClass _
                 , Optional ByRef stColl As BlockingCollection(Of StatusClass) = Nothing)


    InterfaceType = InterfaceTypeEnum.SYSWORXX_CAN_PROBE


    ' RegisterCANProbes is Shared, so this handler is attached for all instances until
    ' _disconnectProbe removes it.
    AddHandler RegisterCANProbes, AddressOf canIntClass.RegisterCANProbes

    mCanIntObj = canIntClass

    m_USBCan = New USBcanServer()

    probeTable = New Hashtable()

    If Not IsNothing(msgRxColl) Then
      msgRxCollection = msgRxColl
    End If

    If Not IsNothing(stColl) Then
      msgStatusCollection = stColl
    End If

    '
    'init last time
    mLastRxTime = 0

  End Sub

  Public Overrides Sub _checkForCANProbes()
    '
    'get the list of all connected can probes
    RegisterSysWORXXCANProbes(sUSBcan)

  End Sub

  ''' <summary>
  ''' Always returns True, whether or not any device was found.
  ''' </summary>
  Private Function RegisterSysWORXXCANProbes(ByRef classArray() As USBcanServer) As Boolean
    '
    'register all sysworxx can probes; only can probes with available handles are displayed
    'per channel
    Dim tResult As Byte
    Dim hwArrayIDX, myHwChannel As Byte
    Dim hwIndex As Byte
    Dim UcanDeviceHwInfo As USBcanServer.tUcanHardwareInfoEx
    Dim UcanChannel0Info, UcanChannel1Info As USBcanServer.tUcanChannelInfo

    '
    'check number of physically connected probes
    hwArrayIDX = 0
    'just in order to see which kind of physical devices are connected
    classArray(hwArrayIDX) = m_USBCan

    '
    'try all handles 
    For hwIndex = 0 To 10

      ' Tries device indices 0 to 10, eleven in all. Indices that fail init are skipped without
      ' a report.
      tResult = classArray(hwArrayIDX).InitHardware(hwIndex)
      If tResult = USBcanServer.ReturnCode.USBCAN_SUCCESSFUL Then
        tResult = classArray(hwArrayIDX).GetHardwareInfo(UcanDeviceHwInfo, UcanChannel0Info, UcanChannel1Info)

        If tResult = USBcanServer.ReturnCode.USBCAN_SUCCESSFUL Then
          'if succcessful, then INIT was successfull
          'read serial number and product code
          Dim twoChannels As Boolean
          twoChannels = USBcanServer.CheckSupportTwoChannel(UcanDeviceHwInfo)

          Dim currentProbeInfo As InterfaceInfoStruct
          currentProbeInfo = New InterfaceInfoStruct()

          '
          'Extract and copy the serial number to the probeInfo structure
          currentProbeInfo.serialNum = CType(UcanDeviceHwInfo.m_dwSerialNr, String)

          '
          'Extract and copy the product code to the probeInfo structure
          currentProbeInfo.pn = CType(UcanDeviceHwInfo.m_dwProductCode, String)

          '
          'Extract and copy the UcanHandle to the probeInfo structure
          currentProbeInfo.localHandle = CType(UcanDeviceHwInfo.m_UcanHandle, String)

          '
          'store the device instance in the structure
          currentProbeInfo.deviceInstance = CType(hwIndex, String)

          '
          'Extract and copy the interface type
          currentProbeInfo.interfaceType = InterfaceTypeEnum.SYSWORXX_CAN_PROBE

          '
          'indicate if probe is connected to PC 
          currentProbeInfo.isPhysicalHardware = True

          currentProbeInfo.connected = ChannelConnectionStatusEnum.CH_NOT_CONNECTED

          '
          'store the number of channels in current probeInfo structure
          If twoChannels Then
            currentProbeInfo.numOfChannels = 2
          Else
            currentProbeInfo.numOfChannels = 1
          End If


          '+++++++++++++++++++++++++++++++++++++++++++++++++++
          '
          Dim myKey As String

          '
          'register in according to nr of channels
          For myHwChannel = 0 To currentProbeInfo.numOfChannels - 1

            currentProbeInfo.myChannel = myHwChannel

            ' Key format is "<type>:<device index>.<channel>", e.g. "<type>:2.1". Connect,
            ' transmit and disconnect parse it back from this layout.
            myKey = CType(currentProbeInfo.interfaceType, String) + ":" + currentProbeInfo.deviceInstance + "." + CType(myHwChannel, String)

            Dim canValue As ProbeTableValue

            ' A device seen again keeps its first table entry, appHandle included, but is still
            ' reported upstream on every scan.
            If probeTable.ContainsKey(myKey) Then
              'object was previously registered
            Else
              canValue.usbCANInstance = classArray(hwArrayIDX)
              canValue.appHandle = Nothing

              probeTable.Add(myKey, canValue)
            End If

            'raise event so that the prob info is reported upstream
            RaiseEvent RegisterCANProbes(currentProbeInfo)

          Next

          ' Releases the device after the scan so that _connectToCANprobe can init it again by
          ' its index.
          tResult = classArray(hwArrayIDX).Shutdown(254, True)

        ElseIf tResult = USBcanServer.ReturnCode.USBCAN_ERR_CLIENTSTILLCONNECTED Then
        ElseIf tResult = USBcanServer.ReturnCode.USBCAN_ERR_OS_RESOURCES Then
        ElseIf tResult = USBcanServer.ReturnCode.USBCAN_ERR_PC_RESOURCES Then
        ElseIf tResult = USBcanServer.ReturnCode.USBCAN_ERR_DRIVER Then
        End If
      ElseIf tResult = USBcanServer.ReturnCode.USBCAN_ERR_PC_RESOURCES Then
      End If

    Next

    Return True

  End Function

  ''' <summary>
  ''' Rescans all devices whenever a device is plugged in, so new probes are reported upstream.
  ''' </summary>
  Private Sub USBCan_ConnectEvent() Handles m_USBCan.ConnectEvent
    '
    'register available sysworxx probes every time a hw is connected
    RegisterSysWORXXCANProbes(sUSBcan)
  End Sub

  Private Sub USBCAN_DisconnectEvent() Handles m_USBCan.DisconnectEvent
  End Sub

  Public Overrides Function _connectToCANprobe(ByVal myHandle As Object, Optional ByVal lAppHandle As Object = Nothing _
                                               , Optional ByVal baud As BaudRateEnum = BaudRateEnum._250kbps) As ChannelConnectionStatusEnum
    Dim returnval As ChannelConnectionStatusEnum
    returnval = ChannelConnectionStatusEnum.CH_NOT_CONNECTED


    '
    'check if device can be connected - only then it is listed in the hash table
    If probeTable.ContainsKey(myHandle) Then


      Dim devID, canChannel As Byte
      ' For a key "<type>:2.1" this gives devID 2 and canChannel 1.
      devID = CType(myHandle.Split(":")(1).Split(".")(0), Byte)
      canChannel = CType(myHandle.Split(":")(1).Split(".")(1), Byte)

      Dim temp As Object
      Dim canValue As ProbeTableValue
      Dim realChannel As USBcanServer.eUcanChannel
      Dim tResult As Byte

      temp = probeTable(myHandle)

      ' A missing entry yields a default struct whose usbCANInstance is Nothing.
      canValue = If(temp Is Nothing, New ProbeTableValue(), CType(temp, ProbeTableValue))

      If canChannel = 0 Then
        realChannel = USBcanServer.eUcanChannel.USBCAN_CHANNEL_CH0
      Else
        realChannel = USBcanServer.eUcanChannel.USBCAN_CHANNEL_CH1
      End If

      ' sUSBcan(0) is set only by a probe scan, so _checkForCANProbes must run before any
      ' connect. The device is initialized once for both channels; tResult stays 0 (successful)
      ' while it already is.
      If Not sUSBcan(0).IsHardwareInitialized() Then tResult = sUSBcan(0).InitHardware(devID)


      If tResult = USBcanServer.ReturnCode.USBCAN_SUCCESSFUL Then
        canValue.appHandle = lAppHandle

        AddHandler canValue.usbCANInstance.CanMsgReceivedEvent, AddressOf USBCan_ReceiveEvent

        'Add the event handler for status reporting
        AddHandler canValue.usbCANInstance.StatusEvent, AddressOf USBCan_StatusEvent

        Dim eBaud As USBcanServer.eUcanBaudrate

        Select Case baud
          Case CANInterfaceClass.BaudRateEnum._125kbps
            eBaud = USBcanServer.eUcanBaudrate.USBCAN_BAUDEX_125kBit_S
          Case CANInterfaceClass.BaudRateEnum._250kbps
            eBaud = USBcanServer.eUcanBaudrate.USBCAN_BAUDEX_250kBit_S

          Case CANInterfaceClass.BaudRateEnum._500kbps
            eBaud = USBcanServer.eUcanBaudrate.USBCAN_BAUDEX_500kBit_S

          Case CANInterfaceClass.BaudRateEnum._1Mbps
            eBaud = USBcanServer.eUcanBaudrate.USBCAN_BAUDEX_1MBit_S
          ' An unmapped baud rate falls back to 250 kbit/s, the same as the parameter default.
          Case Else
            eBaud = USBcanServer.eUcanBaudrate.USBCAN_BAUDEX_250kBit_S
        End Select

        'store the updted values to the hashtable
        probeTable(myHandle) = canValue

        tResult = canValue.usbCANInstance.InitCan(CType(realChannel, Byte), CType(eBaud, Short))

        If tResult = USBcanServer.ReturnCode.USBCAN_SUCCESSFUL Then
          returnval = ChannelConnectionStatusEnum.CH_CONNECTED

        End If

      End If

    End If

    Return returnval

  End Function

  Public Overrides Function _disconnectFromCANProbe(ByVal myHandle As Object, ByVal lAppHandle As Object) As CANInterfaceClass.ChannelConnectionStatusEnum
    Dim temp As Object
    Dim canValue As ProbeTableValue

    temp = probeTable(myHandle)

    canValue = If(temp Is Nothing, New ProbeTableValue(), CType(temp, ProbeTableValue))

    ' Shuts down using the channel number parsed from the key.
    canValue.usbCANInstance.Shutdown(CType(myHandle.Split(":")(1).Split(".")(1), Byte), False)

    Return ChannelConnectionStatusEnum.CH_NOT_CONNECTED

  End Function

  Private Sub USBCan_ReceiveEvent(ByVal deviceNumber As Byte, ByVal channel As Byte)
    Dim tResult As Byte
    Dim msgCount, iCount As Int32
    ' Buffer for five message structures per read call. The loop below repeats reads until one
    ' does not succeed, draining the pending frames.
    Dim usbCanMsg(4) As USBcanServer.tCanMsgStruct
    Dim canLongMsg As LongCanMsgLib.LongCANMsg
    Dim key As String

    ' Received frames are read only for channels whose key, with a "0" type prefix, is in
    ' probeTable.
    key = CType(InterfaceTypeEnum.SYSWORXX_CAN_PROBE, String) + ":" + CType(deviceNumber, String) + "." + CStr(channel)

    If probeTable.ContainsKey(key) AndAlso Not IsNothing(msgRxCollection) Then

      '
      'there may be more than one message, so we read in as many as we can
      tResult = 0
      iCount = 0
      msgCount = 0

      Dim temp As Object
      Dim canValue As ProbeTableValue

      temp = probeTable(key)

      canValue = If(temp Is Nothing, New ProbeTableValue(), CType(temp, ProbeTableValue))

      Do
        '
        'read all the pending messages out from the queue
        Try
          tResult = canValue.usbCANInstance.ReadCanMsg(channel, usbCanMsg, msgCount)
        Catch ex As Exception
          tResult = USBcanServer.ReturnCode.USBCAN_ERR_DRIVER
        End Try

        If tResult = USBcanServer.ReturnCode.USBCAN_SUCCESSFUL Then
          For iCount = 0 To msgCount - 1

            'generate long can msg
            'sysworxx does not have any message counter
            Dim msgLen As Byte

            msgLen = usbCanMsg(iCount).m_bDLC

            canLongMsg = New LongCanMsgLib.LongCANMsg(CInt(msgLen), Nothing, IDTypeEnum.Extended)

            'create long can message
            ConvertToLongCanMsg(canLongMsg, usbCanMsg(iCount))

            'write sender name in message
            canLongMsg.m_Network = canValue.appHandle

            'check if message is self reception 
            If (usbCanMsg(iCount).m_bFF And CType(USBcanServer.eUcanMsgFlags.USBCAN_MSG_FLAGS_SELFRECEPTION, Integer)) <> 0 Then
              ' Self-reception marks frames this adapter sent itself, so they are flagged as
              ' transmitted.
              canLongMsg.m_TxMsg = True
            Else
              canLongMsg.m_TxMsg = False
            End If

            ' Status events carry no time, so status items reuse the time of the last received
            ' frame.
            mLastRxTime = canLongMsg.m_dblTime

            ' TryAdd on a collection marked complete for adding throws, so that state is checked
            ' first.
            If Not IsNothing(msgRxCollection) AndAlso Not msgRxCollection.IsAddingCompleted Then

              ' Waits up to 500 ms for room in the queue; if none frees up, the frame is lost
              ' and reported as a status item instead.
              If Not msgRxCollection.TryAdd(canLongMsg, 500) Then
                SignalCanError("RX Frame Dropped failed", canValue)
              End If
            End If

          Next
        End If
      Loop Until tResult <> USBcanServer.ReturnCode.USBCAN_SUCCESSFUL

    Else
    End If

  End Sub

  Private Sub USBCan_StatusEvent(deviceNumber As Byte, channel As Byte)
    Dim key As String
    key = CType(InterfaceTypeEnum.SYSWORXX_CAN_PROBE, String) + ":" + CType(deviceNumber, String) + "." + CStr(channel)

    If probeTable.ContainsKey(key) AndAlso Not IsNothing(msgStatusCollection) Then

      Dim temp As Object
      Dim canValue As ProbeTableValue

      temp = probeTable(key)

      canValue = If(temp Is Nothing, New ProbeTableValue(), CType(temp, ProbeTableValue))
      '
      'get status 
      Dim msgCount As Integer = 0
      Dim canStatusStruct As USBcanServer.tStatusStruct
      Dim tResult As Byte
      '
      canStatusStruct = New USBcanServer.tStatusStruct
      Try
        tResult = canValue.usbCANInstance.GetStatus(channel, canStatusStruct)
      Catch ex As Exception
      End Try

      'Examination of CANerror
      If tResult = USBcanServer.ReturnCode.USBCAN_SUCCESSFUL Then
        Dim statusItm As StatusClass
        statusItm = Nothing

        If (canStatusStruct.m_wCanStatus And USBcanServer.eUcanChannelStatus.USBCAN_CANERR_BUSHEAVY) <> 0 Then
          statusItm = New StatusClass()
          statusItm.eMsg = "CAN Error - Bus Heavy"
          statusItm.appHandle = canValue.appHandle
          statusItm.timeStamp = mLastRxTime

          If Not IsNothing(statusItm) AndAlso Not IsNothing(msgStatusCollection) AndAlso Not msgStatusCollection.IsAddingCompleted Then
            msgStatusCollection.TryAdd(statusItm, 500)
          End If

        End If

        If (canStatusStruct.m_wCanStatus And USBcanServer.eUcanChannelStatus.USBCAN_CANERR_BUSLIGHT) <> 0 Then
          statusItm = New StatusClass()
          statusItm.eMsg = "CAN Error - Bus Light"
          statusItm.appHandle = canValue.appHandle
          statusItm.timeStamp = mLastRxTime

          If Not IsNothing(statusItm) AndAlso Not IsNothing(msgStatusCollection) AndAlso Not msgStatusCollection.IsAddingCompleted Then
            msgStatusCollection.TryAdd(statusItm, 500)
          End If

        End If

        If (canStatusStruct.m_wCanStatus And USBcanServer.eUcanChannelStatus.USBCAN_CANERR_BUSOFF) <> 0 Then
          statusItm = New StatusClass()
          statusItm.eMsg = "CAN Error - Bus Off"
          statusItm.appHandle = canValue.appHandle
          statusItm.timeStamp = mLastRxTime

          If Not IsNothing(statusItm) AndAlso Not IsNothing(msgStatusCollection) AndAlso Not msgStatusCollection.IsAddingCompleted Then
            msgStatusCollection.TryAdd(statusItm, 500)
          End If

          '
          'initiate bus reset
          m_USBCan.ResetCan(channel, CType(USBcanServer.eUcanResetFlags.USBCAN_RESET_ALL, UShort))

        End If



        ' Reports any status bits outside heavy, light and bus off in one item, with the raw
        ' status value in its text.
        If (canStatusStruct.m_wCanStatus And Not (USBcanServer.eUcanChannelStatus.USBCAN_CANERR_BUSHEAVY _
                                                 Or USBcanServer.eUcanChannelStatus.USBCAN_CANERR_BUSLIGHT _
                                                 Or USBcanServer.eUcanChannelStatus.USBCAN_CANERR_BUSOFF)) <> 0 Then
          statusItm = New StatusClass()
          statusItm.eMsg = "CAN Error - Other " + CType(canStatusStruct.m_wCanStatus, String)
          statusItm.appHandle = canValue.appHandle
          statusItm.timeStamp = mLastRxTime

          If Not IsNothing(statusItm) AndAlso Not IsNothing(msgStatusCollection) AndAlso Not msgStatusCollection.IsAddingCompleted Then
            msgStatusCollection.TryAdd(statusItm, 500)
          End If

        End If

      End If


    Else
    End If

  End Sub

  Public Overrides Function TransmitMsg(ByRef lMsg As LongCanMsgLib.LongCANMsg, ByVal probeKey As Object) As String
    Dim CANMsg(0) As USBcanServer.tCanMsgStruct
    Dim errVal As Byte

    ' Sized for the eight data bytes of a classic CAN frame (indices 0 to 7). A DLC above 8
    ' would overrun this array in the copy below.
    ReDim CANMsg(0).m_bData(7)

    '
    'populate CanMsg with expected param
    '
    For i As Integer = 0 To lMsg.m_bDLC - 1
      CANMsg(0).m_bData(i) = lMsg.m_bData(i)
    Next

    CANMsg(0).m_bDLC = CType(lMsg.m_bDLC, Byte)
    If lMsg.m_idType = IDTypeEnum.Extended Then
      CANMsg(0).m_bFF = &H80
    Else
      CANMsg(0).m_bFF = 0
    End If
    CANMsg(0).m_dwID = lMsg.m_dwID
    ' The library time field is in milliseconds and the message time in seconds, so 1.5 s
    ' becomes 1500.
    CANMsg(0).m_dwTime = CType(lMsg.m_dblTime * 1000, Int32)

    If probeTable.ContainsKey(probeKey) Then
      'get the key to the probe handle
      Dim keySplit As String() = Split(CType(probeKey, String), ".")
      Dim hwChannel As Byte
      hwChannel = CType(keySplit(1), Byte)
      Dim dummy As Integer

      If hwChannel = 0 Then
        ' Every nonzero hardware channel in the key is written on channel 1, so keys only ever
        ' carry channel 0 or 1.
        errVal = m_USBCan.WriteCanMsg(CType(0, Byte), CANMsg, dummy)
      Else
        errVal = m_USBCan.WriteCanMsg(CType(1, Byte), CANMsg, dummy)
      End If

      ' Only a return code of 0 counts as a successful write; anything else goes to the status
      ' queue.
      If errVal = USBcanServer.ReturnCode.USBCAN_SUCCESSFUL Then
      Else
        Dim tempClass As Object = probeTable(probeKey)
        Dim canValue As ProbeTableValue = If(tempClass Is Nothing, New ProbeTableValue(), CType(tempClass, ProbeTableValue))
        SignalCanError("tx failed", canValue)
        ' Writes the struct copy back, keeping the table entry in step with canValue.
        probeTable(probeKey) = canValue
      End If

      '
      'no check has been done if the message was sent
    End If

    Return ""

  End Function

  ''' <summary>
  ''' Queues msg as a status item stamped with the last RX time. Returns True even when nothing
  ''' could be queued.
  ''' </summary>
  Private Function SignalCanError(ByRef msg As String, ByRef ptValue As ProbeTableValue) As Boolean

    Dim statusItm As StatusClass

    statusItm = New StatusClass()
    statusItm.eMsg = msg
    statusItm.appHandle = ptValue.appHandle
    statusItm.timeStamp = mLastRxTime

    If Not IsNothing(statusItm) AndAlso Not IsNothing(msgStatusCollection) AndAlso Not msgStatusCollection.IsAddingCompleted Then
      msgStatusCollection.TryAdd(statusItm, 500)
    End If

    Return True

  End Function

  Private Function ConvertToLongCanMsg(ByRef lMsg As LongCanMsgLib.LongCANMsg, ByRef CANMsg As USBcanServer.tCanMsgStruct) As Integer
    Dim i As Integer

    lMsg.m_bDLC = CType(CANMsg.m_bDLC, Integer)
    lMsg.m_dwID = CANMsg.m_dwID
    ' Reverses the transmit scaling: a hardware time of 2500 ms becomes 2.5 s.
    lMsg.m_dblTime = CANMsg.m_dwTime / 1000

    If lMsg.m_dwID = 1008 Then
      CANMsg.m_bFF = CANMsg.m_bFF
    End If

    ' Bit &H80 of m_bFF is the extended ID flag, the same bit TransmitMsg sets. Messages start
    ' as Extended and drop to Standard only when this bit is clear.
    If (CANMsg.m_bFF And &H80) = 0 Then
      lMsg.m_idType = IDTypeEnum.Standard
    End If

    For i = 0 To CANMsg.m_bDLC - 1
      lMsg.m_bData(i) = (CANMsg.m_bData(i))
    Next

    ' After the loop i equals the DLC, so a 3-byte frame returns 3 and an empty frame returns 0.
    Return i

  End Function

  ''' <summary>
  ''' Detaches from the upper layer and shuts down both held instances, after which the object
  ''' cannot be reused.
  ''' </summary>
  Public Overrides Function _disconnectProbe() As Boolean

    '
    'an exception occured --> therefore we disconnect the probe
    RemoveHandler RegisterCANProbes, AddressOf mCanIntObj.RegisterCANProbes

    mCanIntObj = Nothing

    msgRxCollection = Nothing

    If Not IsNothing(m_USBCan) Then
      m_USBCan.Shutdown(254, True)
      m_USBCan = Nothing
    End If

    If Not IsNothing(sUSBcan) AndAlso Not IsNothing(sUSBcan(0)) Then
      sUSBcan(0).Shutdown(254, True)
      sUSBcan = Nothing
    End If

    Return True

  End Function

End Class
