' Wraps several CAN interface back ends behind one object. It keeps a table of detected probe
' channels and moves messages between them and the application on three background threads. The
' constructor starts the receive, transmit and status threads, then builds one interface object
' per back end, skipping any whose construction throws. Back ends report channels through
' RegisterCANProbes, and the caller connects a channel by its table key and may give its own
' application handle for it. Outgoing messages are translated from that handle back to the table
' key and queued for the transmit thread, while received messages are matched by table key and
' status reports by application handle. Dispose disconnects the back ends, then closes each queue
' and stops its thread.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading
Imports LongCanMsgLib

Public Class CANInterfaceClass
    Implements IDisposable

    ''' <summary>
    ''' Maps each table key (interface type number, colon, device instance, dot, channel) to that
    ''' channel's InterfaceInfoStruct. Because the struct is stored by value, connect and disconnect
    ''' calls must write updated copies back.
    ''' </summary>
    Private probeTable As Hashtable
    ''' <summary>
    ''' Maps the same table key to the handle the application uses for that channel. It starts as
    ''' the key itself, is replaced on connect, and is searched in reverse by
    ''' GetLocalHandleFromAppHandle.
    ''' </summary>
    Private probeLocalToAppTable As Hashtable

    ''' <summary>
    ''' Filled by the interface objects given it in the constructor and drained by
    ''' Thread_MsgRxThread.
    ''' </summary>
    Private rxMsgCollection As BlockingCollection(Of LongCANMsg)
    ''' <summary>
    ''' Filled only by AddTxMsgToHwdQueue, with the network field already turned into a table key,
    ''' and drained by Thread_MsgTxThread.
    ''' </summary>
    Private txMsgCollection As BlockingCollection(Of LongCANMsg)
    Private statusCollection As BlockingCollection(Of StatusClass)

    Private MsgRxThread As Thread
    Private MsgTxThread As Thread
    Private StatusThread As Thread
    ''' <summary>
    ''' Each loop checks its flag only after a take returns or times out, so a set flag stops its
    ''' thread within about one timeout.
    ''' </summary>
    Private killMsgRxThread As Boolean
    Private killMsgTxThread As Boolean
    Private killStatusThread As Boolean
    ''' <summary>
    ''' Set when any connect reports CH_CONNECTED; only DisconnectAllHardwareProbes clears it.
    ''' </summary>
    Private connectedToHardware As Boolean

    ''' <summary>
    ''' Holds one interface object per back end that constructed; the loops below pick entries by
    ''' comparing InterfaceType.
    ''' </summary>
    Friend WithEvents canProbe As List(Of HDInterfaceClass)
    ''' <summary>
    ''' Shared, so one log file serves every instance. The last constructor given a usable directory
    ''' replaces it, and any instance's Dispose closes it for all.
    ''' </summary>
    Private Shared fWriter As StreamWriter

    Public Class StatusClass
        Public eMsg As String
        ''' <summary>
        ''' Thread_StatusThread maps this application handle back to a table key to find the probe.
        ''' </summary>
        Public appHandle As Object ' CAN chanel handle
        Public timeStamp As Double

        Public Sub New()

        End Sub
    End Class


    ''' <summary>
    ''' Each member's numeric value is the first part of every table key and is parsed back by the
    ''' Split calls below, so reordering members changes the keys.
    ''' </summary>
    Public Enum InterfaceTypeEnum
        SYSWORXX_CAN_PROBE
        VECTOR_CAN_PROBE
        KVASER_CAN_PROBE
        IXXAT_CAN_PROBE
        DPA5_RP1210_CAN_INTERFACE
        STLINK_VSET_CAN_INTERFACE
        UDP_CAN_INTERFACE
        TCP_CAN_INTERFACE
        NO_INTERFACE
    End Enum

    Public Enum HWConnectionStatusEnum
        HW_FOUND
        HW_INITIALIZED
        HW_DISCONNECTED
        HW_CONNECTED
        HW_ERROR
        HW_STATUS_UPDATE
        HW_UNABLE_TO_CREATE_VIRTUAL_CONNECTION
    End Enum

    Public Enum ChannelConnectionStatusEnum
        CH_CONNECTED
        CH_NOT_CONNECTED
        CH_HANDLE_NOT_AVAILABLE
    End Enum

    Public Enum BaudRateEnum
        _125kbps
        _250kbps
        _500kbps
        _1Mbps
    End Enum

    ''' <summary>
    ''' Copied by value out of probeTable; a change reaches the table only when written back with
    ''' probeTable.Item(key) = probe.
    ''' </summary>
    Public Structure InterfaceInfoStruct
        Dim numOfChannels As Integer
        Dim serialNum As String
        Dim pn As String
        Dim localHandle As String
        Dim appHandle As String
        Dim interfaceType As InterfaceTypeEnum
        Dim deviceInstance As String
        Dim myChannel As Integer
        Dim connected As ChannelConnectionStatusEnum
        Dim isPhysicalHardware As Boolean
    End Structure

    ''' <summary>
    ''' Raised on Thread_MsgRxThread, so handlers run on that background thread, not on the
    ''' caller's.
    ''' </summary>
    Public Event RxCANMsg(ByRef canMsg As LongCANMsg, ByVal probe As InterfaceInfoStruct)
    Public Event TxCANMsg(ByRef canMsg As LongCANMsg, ByVal probe As InterfaceInfoStruct)
    ''' <summary>
    ''' Raised on Thread_StatusThread, a background thread.
    ''' </summary>
    Public Event StatusMsg(ByRef statusInfo As StatusClass, ByVal probe As InterfaceInfoStruct)
    Public Event CANConnectionStatusChange(ByRef probeTable As Hashtable, ByVal status As HWConnectionStatusEnum)
    Public Event SpecificConnectionStatusChange(ByVal probe As InterfaceInfoStruct, ByVal status As HWConnectionStatusEnum)

    Public ReadOnly Property AnyHardwareRunning() As Boolean
        Get
            Return connectedToHardware
        End Get
    End Property

    ''' <summary>
    ''' Does nothing when no log writer was created, so logging is optional; each line is prefixed
    ''' with the local time to the millisecond.
    ''' </summary>
    Friend Shared Sub WriteLineToDebugFile(ByVal line As String)
        ' do we have a valid writer...
        If Not IsNothing(fWriter) Then
            ' prepend the current timestamp...
            line = line.Insert(0, DateTime.Now.ToString("ddd MMM dd,yyyy  hh:mm:ss:fff tt") + " :  ")
            ' write the line...
            fWriter.WriteLine(line)
        End If
    End Sub

    ''' <summary>
    ''' A Nothing or empty logDir skips logging. Failures to create the directory or the file are
    ''' swallowed, leaving fWriter unset, and construction carries on.
    ''' </summary>
    Public Sub New(Optional ByVal logDir As String = Nothing)

        ' attempt to create the debug writer...
        If Not IsNothing(logDir) Then
            If logDir <> Nothing Then
                ' is there a final slash on the directory?
                If Not logDir.EndsWith("\") Then logDir = logDir & "\"
                ' does the debug directory exist?
                If Not Directory.Exists(logDir) Then
                    Try
                        ' no, attempt to create...
                        Directory.CreateDirectory(logDir)
                    Catch ex As Exception

                    End Try
                End If
                ' created/existed ok, attempt to create debug file...
                If Directory.Exists(logDir) Then
                    Try
                        ' The timestamp in the name, to the second, gives each run its own file.
                        fWriter = File.CreateText(logDir & "Log_CANInterfaceLib_" & DateTime.Now.ToString("MM_dd_yyyy_HH_mm_ss") & ".drst")
                    Catch ex As Exception

                    End Try
                End If
            End If
        End If

        probeTable = New Hashtable
        probeLocalToAppTable = New Hashtable
        canProbe = New List(Of HDInterfaceClass)
        rxMsgCollection = New BlockingCollection(Of LongCANMsg)
        txMsgCollection = New BlockingCollection(Of LongCANMsg)
        statusCollection = New BlockingCollection(Of StatusClass)
        killMsgRxThread = False
        killMsgTxThread = False
        killStatusThread = False
        connectedToHardware = False
        ' The threads start before any interface object exists; the queues they read were created
        ' above, so the loops simply wait on empty queues.
        MsgRxThread = New Thread(AddressOf Thread_MsgRxThread)
        MsgRxThread.Name = "CAN Hardware RX Thread"
        MsgRxThread.Start()
        MsgTxThread = New Thread(AddressOf Thread_MsgTxThread)
        MsgTxThread.Name = "CAN Hardware TX Thread"
        MsgTxThread.Start()
        StatusThread = New Thread(AddressOf Thread_StatusThread)
        StatusThread.Name = "CAN Status Thread"
        StatusThread.Start()
        ' Each back end is tried separately, so a missing driver library drops only that back end;
        ' its failure is printed and logged and the constructor goes on.
        Try
            canProbe.Add(New SysWORXXModuleClass(rxMsgCollection, Me, statusCollection))
            WriteLineToDebugFile("UCanDotNet.dll loaded successfully!")
        Catch ex As Exception
            Console.WriteLine("No SysWORXX USB DLL Exists")
            WriteLineToDebugFile("UCanDotNet.dll could not be loaded due to exception: " & ex.Message)
        End Try
        Try
            canProbe.Add(New DPA5CanProbeHWInterface(rxMsgCollection, Me, statusCollection))
        Catch ex As Exception
            Console.WriteLine("No Dearborn Group DPA5 USB DLL Exists, DGDPA5MA.dll")
            WriteLineToDebugFile("DGDPA5MA.dll could not be loaded due to execption: " & ex.Message)
        End Try
        Try
            canProbe.Add(New STLINKCanProbeHWInterface(rxMsgCollection, Me, statusCollection))
        Catch ex As Exception
            Console.WriteLine("No STLINK VSET BRIDGE USB DLL Exists, STLinkUSBDriver.dll")
            WriteLineToDebugFile("STLinkUSBDriver.dll could not be loaded due to execption: " & ex.Message)
        End Try
        Try
            canProbe.Add(New IXXATCanProbeHWInterface(rxMsgCollection, Me, statusCollection))
        Catch ex As Exception
            Console.WriteLine("No IXXAT USB DLL Exists, Ixxat.Vci3")
            WriteLineToDebugFile("Ixxat.Vci3 could not be loaded due to exception: " & ex.Message)
        End Try
        Try
            canProbe.Add(New VectorXLModuleClass(rxMsgCollection, Me, statusCollection))
        Catch ex As Exception
            Console.WriteLine("No Vector XL DLL Exists, vxlapi_NET")
            WriteLineToDebugFile("vxlapi_NET could not be loaded due to exception: " & ex.Message)
        End Try
        ' The UDP and TCP interfaces are added without a guard and are not given the status queue.
        canProbe.Add(New UDPClientCANClass(rxMsgCollection, Me))
        canProbe.Add(New TCPClientCANClass(rxMsgCollection, Me))
    End Sub

    ''' <summary>
    ''' Asks every back end to look for its devices; found channels enter probeTable only through
    ''' RegisterCANProbes.
    ''' </summary>
    Public Sub CheckForCANProbes()

        For Each hw As HDInterfaceClass In canProbe
            If Not IsNothing(hw) Then hw._checkForCANProbes()
        Next

    End Sub

    Private Sub Thread_MsgRxThread()
        Dim msgCnt As ULong = 0
        Dim msg As LongCANMsg = Nothing

        WriteLineToDebugFile("CAN RX Thread Started")

        Do
            If IsNothing(rxMsgCollection) Then
                Thread.Sleep(1000)
            Else
                Try
                    ' The one second timeout lets the loop see killMsgRxThread even when no
                    ' messages arrive.
                    If rxMsgCollection.TryTake(msg, 1000) Then
                        msgCnt += 1

                        ' The network field must already hold a table key here. A key not in
                        ' probeTable reaches handlers as a default InterfaceInfoStruct.
                        RaiseEvent RxCANMsg(msg, probeTable.Item(msg.m_Network))
                    End If
                Catch ex As Exception
                    WriteLineToDebugFile("CAN RX Thread Exception: " & ex.Message)
                End Try
            End If

        Loop While Not killMsgRxThread

        WriteLineToDebugFile("CAN RX Thread Stopped after " & msgCnt & " messages sent")
    End Sub

    Private Sub Thread_MsgTxThread()
        Dim msgCnt As ULong = 0
        ' This first instance is only a placeholder; TryTake overwrites msg with each queued
        ' message.
        Dim msg As New LongCANMsg(8, Nothing, LongCANMsg.IDTypeEnum.EXTENDED)
        Dim probe As InterfaceInfoStruct

        WriteLineToDebugFile("CAN TX Thread Started")

        Do
            If Not IsNothing(txMsgCollection) Then
                Try
                    If txMsgCollection.TryTake(msg, 500) Then
                        msgCnt += 1
                        ' AddTxMsgToHwdQueue already turned m_Network into a table key, so it
                        ' indexes probeTable directly.
                        probe = probeTable.Item(msg.m_Network)

                        ' Every back end whose InterfaceType matches the probe's type is handed
                        ' the message.
                        For Each hw As HDInterfaceClass In canProbe
                            If probe.interfaceType = hw.InterfaceType Then
                                hw.TransmitMsg(msg, msg.m_Network)
                            End If
                        Next
                    End If
                Catch ex As Exception
                    WriteLineToDebugFile("CAN TX Thread Exception: " & ex.Message)
                End Try
            Else
                Thread.Sleep(100)
            End If
        Loop While Not killMsgTxThread

        WriteLineToDebugFile("CAN TX Thread Stopped after " & msgCnt & " messages sent")
    End Sub

    Private Sub Thread_StatusThread()
        Dim status As New StatusClass

        WriteLineToDebugFile("CAN Status Thread Started")

        Do
            If IsNothing(statusCollection) Then
                Thread.Sleep(1000)
            Else
                Try
                    If statusCollection.TryTake(status, 1000) Then
                        ' The status carries the application handle, which is mapped back to the
                        ' table key and then to the probe. An unknown handle gives a Nothing key,
                        ' which Hashtable indexing rejects with an exception that the catch logs.
                        RaiseEvent StatusMsg(status, probeTable.Item(GetLocalHandleFromAppHandle(status.appHandle)))

                    End If
                Catch ex As Exception
                    WriteLineToDebugFile("CAN Status Thread Exception: " & ex.Message)
                End Try
            End If
        Loop While Not killStatusThread

        WriteLineToDebugFile("CAN Status Thread Stopped")
    End Sub

    ''' <summary>
    ''' Queues a fresh message filled from lMsg by LongCANMsg.CopyMsg, so the object the caller
    ''' passed is not the one on the queue. Returns False, after logging, when Add throws, for
    ''' example once Dispose has closed the queue.
    ''' </summary>
    Public Function AddTxMsgToHwdQueue(ByRef lMsg As LongCANMsg) As Boolean
        Dim localMsg As New LongCANMsg(8, Nothing, LongCANMsg.IDTypeEnum.EXTENDED)
        LongCANMsg.CopyMsg(localMsg, lMsg)

        Try
            ' The caller addresses by application handle. An unknown handle becomes Nothing, and
            ' the table lookup in Thread_MsgTxThread then throws and is logged there.
            localMsg.m_Network = GetLocalHandleFromAppHandle(localMsg.m_Network)
            txMsgCollection.Add(localMsg)

            Return True
        Catch ex As Exception
            WriteLineToDebugFile("Message could not be added to hardware que due to exception: " & ex.Message)

            Return False
        End Try
    End Function

    ' Call this subroutine when a CAN probe(s) has been detected.  
    ' The wrapper will create a corresponding entry in its probeTable
    ' The AppHandle, NetHandle, DAqChannel, Baud can be updated 
    '  when the client application decides to connect to this probe
    ' Note: this will ONLY add a new entry to the probeTable if this 
    '       newProbe is unique in terms of serial number and number of channels

    Public Sub RegisterCANProbes(ByVal newProbe As InterfaceInfoStruct)
        ' Worked example: SYSWORXX_CAN_PROBE (value 0), device instance "1" and channel 0 give the
        ' key "0:1.0". The enum joins the string as its number.
        Dim key As String = newProbe.interfaceType & ":" & newProbe.deviceInstance & "." & newProbe.myChannel
        Dim probe As InterfaceInfoStruct
        Dim item As DictionaryEntry

        If probeTable.Count > 0 Then
            For Each item In probeTable

                ' retrieve individual probes in the probe table
                probe = item.Value

                ' Equals on the struct compares every field, so an entry differing in any field,
                ' even connected or appHandle, is not treated as a duplicate.
                If newProbe.Equals(probe) Then
                    Exit Sub
                End If
            Next
        End If

        probe = newProbe
        Try
            ' Hashtable.Add throws when the key already exists, so a channel registered again with
            ' different field values is logged as an error and the stored entry is kept.
            probeTable.Add(key, probe)
            probeLocalToAppTable.Add(key, key) ' On Register, we don't have an app handle, make the key also the app handle
            Console.WriteLine("CAN Probe Registered -> " & key & " -> SN: " & newProbe.serialNum)
            WriteLineToDebugFile("CAN Probe Registered -> " & key & " -> SN: " & newProbe.serialNum)
        Catch ex As Exception
            Console.WriteLine("Error registering CAN probe -> " & key & " -> SN: " & newProbe.serialNum)
            WriteLineToDebugFile("Error registering CAN probe -> " & key & " -> SN: " & newProbe.serialNum & " due to exception: " & ex.Message)
        End Try
        ' Raised after a new entry and after a failed add alike; only an exact duplicate returns
        ' above without raising it.
        RaiseEvent CANConnectionStatusChange(probeTable, HWConnectionStatusEnum.HW_FOUND)
    End Sub

    ' call this subroutine with the proper key, baud, and client application handle to initialize
    '  and connect to a CAN Probe in the Probe Table.
    ' NOTE, the key must reside in the CAN Probe Table before this can happen.

    Public Function ConnectToCANProbe(ByVal key As Object, Optional ByVal lAppHandle As Object = Nothing, Optional ByVal baud As BaudRateEnum = BaudRateEnum._250kbps) As ChannelConnectionStatusEnum
        Dim probe As InterfaceInfoStruct
        Dim result As ChannelConnectionStatusEnum = ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        Dim type As InterfaceTypeEnum

        Try
            ' key must be a string whose text before the first colon is the interface type number.
            ' It is converted to the enum late bound, and any other form throws into the catch
            ' below.
            type = key.Split(":")(0) ' First tuple in string

            ' does the caller want to use the key handle, or their own access handle?
            If IsNothing(lAppHandle) Then lAppHandle = key

            ' does the handle exist in the table?
            If Not probeTable.ContainsKey(key) Then
                ' no, please use the defined rxHandle for this probe...
                result = ChannelConnectionStatusEnum.CH_HANDLE_NOT_AVAILABLE
            ElseIf (probeLocalToAppTable.ContainsKey(key) And probeTable.ContainsKey(key)) Then
                ' yep, connect to hardware...
                probeLocalToAppTable(key) = lAppHandle

                ' The mapping is set before the back end is asked, so status reports arriving
                ' during the connect already map back to this key. Every back end of the type is
                ' asked, and the last one's answer is kept.
                For Each hw As HDInterfaceClass In canProbe
                    If type = hw.InterfaceType Then
                        result = hw._connectToCANprobe(key, lAppHandle, baud)
                    End If
                Next
            End If
        Catch ex As Exception
            MsgBox("Error trying to connect to probe in CANHardwareClass!  " & ex.ToString())
            WriteLineToDebugFile("Error trying to connect to probe in CANHardwareClass!  " & ex.Message)
        End Try

        ' Only a success changes the flag; a failed connect leaves it as it was.
        If result = ChannelConnectionStatusEnum.CH_CONNECTED Then
            connectedToHardware = True
        End If


        ' update the connection status...
        probe = probeTable.Item(key)
        ' Runs even after an error or for an unknown key; for an unknown key the lookup gives a
        ' default struct, which the guarded write below discards.
        probe.appHandle = lAppHandle
        probe.connected = result
        If probeTable.ContainsKey(key) Then probeTable.Item(key) = probe

        ' all registered clients who want status change results...
        RaiseEvent CANConnectionStatusChange(probeTable, HWConnectionStatusEnum.HW_STATUS_UPDATE)

        Return result
    End Function

    ''' <summary>
    ''' Tries channel 0 of each physical probe at the default baud rate, stopping at the first that
    ''' connects, in Hashtable order rather than registration order. key is set only on success.
    ''' Otherwise the last attempt's result is returned, or CH_NOT_CONNECTED if nothing was tried.
    ''' </summary>
    Public Function ConnectToFirstAvailableHardwareProbe(ByRef key As Object, Optional ByVal lAppHandle As Object = Nothing) As ChannelConnectionStatusEnum
        Dim item As DictionaryEntry
        Dim probe As InterfaceInfoStruct

        Dim result As ChannelConnectionStatusEnum = ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        ' ConnectToCANProbe writes each tried entry back into probeTable, so a copy is walked.
        For Each item In CType(probeTable.Clone(), Hashtable)
            probe = item.Value
            If (probe.isPhysicalHardware = True) Then
                If probe.myChannel = 0 Then
                    result = ConnectToCANProbe(item.Key, lAppHandle)
                    If result = ChannelConnectionStatusEnum.CH_CONNECTED Then
                        key = item.Key
                        Exit For
                    End If
                End If
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Like ConnectToCANProbe, but only for entries that are not physical hardware, passing the
    ''' address and port (default 34200) to CreateIPConnection. For a physical entry the result
    ''' stays CH_NOT_CONNECTED and is still written into its connected field below. Unlike
    ''' ConnectToCANProbe, this does not store lAppHandle in the struct's appHandle field.
    ''' </summary>
    Public Function ConnectToVirtualProbe(ByRef key As Object, Optional ByVal lAppHandle As Object = Nothing, Optional ByVal ipAddr As Net.IPAddress = Nothing, Optional ByVal port As Integer = 34200) As ChannelConnectionStatusEnum
        Dim probe As InterfaceInfoStruct
        Dim result As ChannelConnectionStatusEnum = ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        Dim type As InterfaceTypeEnum

        Try
            type = key.Split(":")(0) ' First tuple in string

            ' does the caller want to use the key handle, or their own access handle?
            If IsNothing(lAppHandle) Then lAppHandle = key

            ' does the handle exist in the table?
            If Not probeTable.ContainsKey(key) Then
                ' no, please use the defined rxHandle for this probe...
                result = ChannelConnectionStatusEnum.CH_HANDLE_NOT_AVAILABLE
            ElseIf (probeLocalToAppTable.ContainsKey(key) And probeTable.ContainsKey(key)) Then
                ' yep, connect to hardware...
                probe = probeTable.Item(key)
                If Not probe.isPhysicalHardware Then

                    probeLocalToAppTable(key) = lAppHandle

                    ' Every interface class of the key's type is asked. The result is the value
                    ' returned by the last of them in canProbe.
                    For Each virt As HDInterfaceClass In canProbe
                        If type = virt.InterfaceType Then result = virt.CreateIPConnection(key, lAppHandle, ipAddr, port)
                    Next
                End If
            End If
        Catch ex As Exception
            MsgBox("Error trying to connect to probe in CANHardwareClass!  " & ex.ToString())
            WriteLineToDebugFile("Error trying to connect to probe in CANHardwareClass!  " & ex.Message)
        End Try

        If result = ChannelConnectionStatusEnum.CH_CONNECTED Then
            connectedToHardware = True
        End If


        ' update the connection status...
        probe = probeTable.Item(key)
        probe.connected = result
        If probeTable.ContainsKey(key) Then probeTable.Item(key) = probe

        RaiseEvent CANConnectionStatusChange(probeTable, HWConnectionStatusEnum.HW_STATUS_UPDATE)

        Return result
    End Function


    ''' <summary>
    ''' Walks the application handles, not the keys, and returns the table key of the first handle
    ''' whose text before a colon equals the type's number. Order follows the Hashtable, so with
    ''' several channels of one type any of them may be returned. A caller-chosen handle matches
    ''' only if it also starts with that number and a colon.
    ''' </summary>
    Public Function GetLocalHandleFromInterfaceType(ByVal interfaceType As CANInterfaceClass.InterfaceTypeEnum) As Object
        Dim item As DictionaryEntry
        Dim key As String

        For Each item In probeLocalToAppTable
            Console.WriteLine("Interface " + item.Value)
            key = item.Value
            If key.Split(":")(0) = CStr(interfaceType) Then
                Return item.Key
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Reverse lookup from application handle to table key: ContainsValue uses Equals, then the
    ''' loop compares text forms, and any miss returns Nothing. Example: after
    ''' ConnectToCANProbe("0:1.0", "left"), passing "left" returns "0:1.0"; before any connect, a
    ''' key maps to itself.
    ''' </summary>
    Public Function GetLocalHandleFromAppHandle(ByVal appHandle As Object) As Object
        Dim item As DictionaryEntry
        Dim key As String

        If probeLocalToAppTable.ContainsValue(appHandle) Then
            For Each item In probeLocalToAppTable
                key = item.Value
                If key = CStr(appHandle) Then
                    Return item.Key
                End If
            Next
            Return Nothing
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Asks every back end of the key's type to disconnect and stores the last answer as the
    ''' entry's connected state; an unknown key gives CH_HANDLE_NOT_AVAILABLE. The entry in
    ''' probeLocalToAppTable is left unchanged.
    ''' </summary>
    Public Function DisconnectFromCANProbe(ByRef key As Object, Optional ByVal lAppHandle As Object = Nothing) As ChannelConnectionStatusEnum
        Dim result As ChannelConnectionStatusEnum = ChannelConnectionStatusEnum.CH_NOT_CONNECTED
        ' Read before the Try. A key missing from the table gives a default struct, which is not
        ' written back below.
        Dim probe As InterfaceInfoStruct = probeTable.Item(key)
        Dim type As InterfaceTypeEnum

        Try
            type = key.Split(":")(0) ' First tuple in string

            ' does the caller want to use the key handle, or their own access handle?
            If IsNothing(lAppHandle) Then lAppHandle = key

            If probeTable.ContainsKey(key) Then
                For Each hw As HDInterfaceClass In canProbe
                    If type = hw.InterfaceType Then
                        probe.connected = hw._disconnectFromCANProbe(key, lAppHandle)
                        result = probe.connected
                    End If

                Next ' Disconnect from each CAN interface type
            Else
                result = ChannelConnectionStatusEnum.CH_HANDLE_NOT_AVAILABLE
            End If
        Catch ex As Exception
            MsgBox("Error trying to disconnect from probe in CANHardwareClass!  " & ex.ToString())
            WriteLineToDebugFile("Error trying to disconnect from probe in CANHardwareClass!  " & ex.ToString)
        End Try

        ' After an exception, result is still CH_NOT_CONNECTED, and that is the value stored.
        probe.connected = result
        If probeTable.ContainsKey(key) Then probeTable.Item(key) = probe

        RaiseEvent CANConnectionStatusChange(probeTable, HWConnectionStatusEnum.HW_STATUS_UPDATE)

        Return result
    End Function

    ''' <summary>
    ''' Takes an application handle, not a table key. If it maps to a registered channel,
    ''' SpecificConnectionStatusChange is raised with that channel's stored struct, on whatever
    ''' thread called this.
    ''' </summary>
    Public Sub UpdateConnectionStatus(ByVal appHandle As Object, ByVal status As HWConnectionStatusEnum)

        appHandle = GetLocalHandleFromAppHandle(appHandle)
        If Not IsNothing(probeTable) Then
            If probeTable.ContainsKey(appHandle) Then
                Dim probe As InterfaceInfoStruct = probeTable.Item(appHandle)
                RaiseEvent SpecificConnectionStatusChange(probe, status)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Each disconnect writes back into probeTable, which invalidates the running enumerator, so
    ''' the scan starts over after every disconnect. The loop ends once a full pass finds no
    ''' physical probe marked CH_CONNECTED.
    ''' </summary>
    Public Sub DisconnectAllHardwareProbes()
        Dim item As DictionaryEntry
        Dim HardwareProbeRemaining As Boolean
        Dim probe As InterfaceInfoStruct

        Try
            ' Disconnect all physical hardware before exiting the application
            Do
                ' Remove compilation warning, 
                '  there will be an exit condition to this loop
                HardwareProbeRemaining = False
                For Each item In probeTable
                    probe = item.Value
                    If probe.isPhysicalHardware = True Then
                        If probe.connected = ChannelConnectionStatusEnum.CH_CONNECTED Then
                            DisconnectFromCANProbe(item.Key)
                            HardwareProbeRemaining = True
                            ' Start the disconnect loop over
                            '  The collection has been modified, so we can exit for loop
                            '  and reshuffle
                            Exit For
                        End If
                    End If
                Next
            Loop While HardwareProbeRemaining

            ' Cleared only when the loop completes without an exception.
            connectedToHardware = False
        Catch ex As Exception
            Console.WriteLine("There has to be a better way!")
            WriteLineToDebugFile("Error trying to disconnect from all probes exception: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Reports the state last stored by a connect or disconnect call, without asking the hardware;
    ''' an unknown key gives CH_HANDLE_NOT_AVAILABLE.
    ''' </summary>
    Public Function GetProbeConnectionStatus(ByRef key As Object, Optional ByVal lAppHandle As Object = Nothing) As ChannelConnectionStatusEnum
        Dim result As ChannelConnectionStatusEnum = ChannelConnectionStatusEnum.CH_HANDLE_NOT_AVAILABLE
        Dim probe As InterfaceInfoStruct
        Dim type As InterfaceTypeEnum
        Try
            type = key.Split(":")(0) ' First tuple in string

            ' does the caller want to use the key handle, or their own access handle?
            If IsNothing(lAppHandle) Then lAppHandle = key
            If probeTable.ContainsKey(key) Then
                probe = probeTable.Item(key)
                result = probe.connected
            End If

        Catch ex As Exception
            MsgBox("Error trying to get connection status in CANHardwareClass!  " & ex.ToString())
        End Try

        Return result
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Back ends are disconnected first, then the table is dropped, then each queue is closed
        ' and its thread joined. Join blocks until that thread's loop sees its kill flag.
        If Not Me.disposedValue Then
            If Not IsNothing(canProbe) Then
                For Each virt As HDInterfaceClass In canProbe
                    If Not IsNothing(virt) Then virt._disconnectProbe()
                    ' UDP and TCP back ends have their own Dispose, called after their disconnect.
                    If virt.GetType() Is GetType(UDPClientCANClass) Then
                        CType(virt, UDPClientCANClass).Dispose()
                    End If
                    If virt.GetType() Is GetType(TCPClientCANClass) Then
                        CType(virt, TCPClientCANClass).Dispose()
                    End If
                    virt = Nothing
                Next
                canProbe = Nothing
            End If
            ' The threads still run until joined below; a lookup they make on the dropped table
            ' throws, and that thread's catch logs it.
            probeTable = Nothing
            If disposing Then
                'dispose of CAN thread objects
                rxMsgCollection.CompleteAdding()
                rxMsgCollection.Dispose()
                killMsgRxThread = True
                MsgRxThread.Join()
                MsgRxThread = Nothing

                txMsgCollection.CompleteAdding()
                txMsgCollection.Dispose()
                killMsgTxThread = True
                MsgTxThread.Join()
                MsgTxThread = Nothing

                statusCollection.CompleteAdding()
                statusCollection.Dispose()
                killStatusThread = True
                StatusThread.Join()
                StatusThread = Nothing
            End If

            ' first, dispose of the debug log file if it exists...
            If Not IsNothing(fWriter) Then
                ' the writer is created, dispose of it...
                fWriter.Flush()
                fWriter.Close()
                fWriter = Nothing
            End If
        End If
        ' Set outside the block, so a second Dispose call does nothing.
        Me.disposedValue = True
    End Sub
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
