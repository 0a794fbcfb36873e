Option Explicit On
Option Strict Off
Option Infer Off
Imports System.Collections.Concurrent
Imports LongCanMsgLib

Public Module NetworkMgt

    '**********************************************************************************
    'These variables are used to pass CAN Messages between the Network Layer and
    'higher levels of the EvlaZo.NET software. Messages are received on a received
    'message callback from a interface component. These messages are passed through
    'the network layer. If there is a software connection then the messages are buffered
    'into the concurrent collection CANRxMsgs. When the threads moves onto the application layer
    'messages are written to this layer as objects that fill in the CANMsgRxEvent
    'This event then must be responded to on by calling routine and the contents of
    'the event objects must be written to the appropriate objects on receipt.
    'Likewise when sending messages a CanMsgTxEvent is thrown by routines in this
    'layer that passes the LongMsg object to be transmitted. The Network routines handles
    'writing this object onto the interface and propogating it through the system.
    Private canRxMsgs As BlockingCollection(Of LongCANMsg) 'collection for raw msgs coming in
    Private displayMsgCollectionPtr As BlockingCollection(Of LongCANMsg) = Nothing 'pointer to a collection being displayed
    Public Event CanMsgRxEvent(ByRef lMsg As LongCANMsg)
    Public Event TransmitCANMessage(lMsg As LongCANMsg, networkKey As Object)
    '***********************************************************************************

    '**********************************************************************************
    'Variables coming in through the command line
    Private networkTable As New Collections.Hashtable
    Private initialized As Boolean = False
    Private tpBamTimeOverride As Boolean = False
    Private maTimeOverride As Boolean = False
    Private suppressSuccessMsgs As Boolean = False
    Private suppressFailureMsgs As Boolean = False
    Private suppressDiagnosticMsgs As Boolean = True
    Private sendSft_ECUID_Requests As Boolean = True
    Private sendPropECU_CalRequests As Boolean = True
    Private RxConsumingThread As Threading.Thread
    Private RxConsumingThreadStop As Boolean = False
    '**********************************************************************************

    '***********************************************************************************************************************************
    'Interface to network layer functions
    Public Function RegisterRxMsgCallback(ByRef ptr As BlockingCollection(Of LongCANMsg)) As Boolean
        ' Only the first registration is accepted; later calls return False and keep the first
        ' collection.
        If IsNothing(displayMsgCollectionPtr) Then
            displayMsgCollectionPtr = ptr
            Return True
        Else
            Return False
        End If
    End Function
    Public ReadOnly Property NetworkCount As Integer
        Get
            Return networkTable.Count
        End Get
    End Property
    Public ReadOnly Property NetworkInfo(ByVal key As Object) As Network
        Get
            ' Hashtable.ContainsKey throws on a Nothing key, so Nothing is checked first and
            ' returns Nothing.
            If Not IsNothing(key) AndAlso networkTable.ContainsKey(key) Then
                Return CType(networkTable.Item(key), Network)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property Networks() As Collections.Hashtable
        Get
            Return networkTable
        End Get
    End Property
    Public WriteOnly Property FuncInstance(ByVal key As Object) As Byte
        Set(ByVal value As Byte)
            ' An unknown key is ignored silently. The call below is late-bound because the
            ' Hashtable holds Object.
            If Not networkTable.ContainsKey(key) Then Return
            networkTable.Item(key).jSetFuncInst(value)
        End Set
    End Property
    Public Property DisplaySuccessMsgBox As Boolean
        Get
            ' These properties invert the suppress flags. Diagnostic message boxes start off, and
            ' success and failure boxes start on.
            Return Not suppressSuccessMsgs
        End Get
        Set(ByVal value As Boolean)
            suppressSuccessMsgs = Not value
        End Set
    End Property
    Public Property DisplayFailureMsgBox As Boolean
        Get
            Return Not suppressFailureMsgs
        End Get
        Set(ByVal value As Boolean)
            suppressFailureMsgs = Not value
        End Set
    End Property
    Public Property DisplayDiagnosticMsgBox As Boolean
        Get
            Return Not suppressDiagnosticMsgs
        End Get
        Set(ByVal value As Boolean)
            suppressDiagnosticMsgs = Not value
        End Set
    End Property
    Public Property SendECUInfoRequests As Boolean
        Get
            Return sendSft_ECUID_Requests
        End Get
        Set(ByVal value As Boolean)
            sendSft_ECUID_Requests = value
        End Set
    End Property
    Public Property SendPropECUCalRequests As Boolean
        Get
            Return sendPropECU_CalRequests
        End Get
        Set(ByVal value As Boolean)
            sendPropECU_CalRequests = value
        End Set
    End Property
    Public Property TpBamTimeOverrideProp() As Boolean
        Get
            Return tpBamTimeOverride
        End Get
        Set(ByVal value As Boolean)
            tpBamTimeOverride = value
        End Set
    End Property
    Public Property MaTimeOverrideProp() As Boolean
        Get
            Return maTimeOverride
        End Get
        Set(ByVal value As Boolean)
            maTimeOverride = value
        End Set
    End Property

    ''' <summary>
    ''' Safe to call repeatedly. CreateNetwork calls it on every success, so the first network
    ''' created starts the receive thread, once the thread stopped by CloseObj has ended.
    ''' </summary>
    Public Sub Initialize()
        If initialized Then Return
        initialized = True
        If Not IsNothing(RxConsumingThread) Then RxConsumingThread.Join()
        canRxMsgs = New BlockingCollection(Of LongCANMsg) 'initialize concurrent queue
        RxConsumingThreadStop = False
        RxConsumingThread = New Threading.Thread(AddressOf CanRxMsgConsumingThread)
        RxConsumingThread.Name = "Raven TP TX Thread"
        RxConsumingThread.Start() 'start the tp thread
    End Sub
    Public Function CreateNetwork(ByVal key As Object, Optional ByVal networkID As CANDef.NetworkDBDef = Nothing, Optional ByRef status As NetworkMgtResponseEnum = NetworkMgtResponseEnum.NETWORK_KEY_ALREADY_EXISTS, Optional ByVal baudBPS As Integer = 250000) As Network
        ' An existing key is left untouched; the caller gets Nothing and
        ' NETWORK_KEY_ALREADY_EXISTS.
        If networkTable.ContainsKey(key) Then
            'already exists so leave it like it was
            status = NetworkMgtResponseEnum.NETWORK_KEY_ALREADY_EXISTS
            Return Nothing
        End If
        'netwok does not exist so we'll try to create it
        Dim network As New Network(key, networkID.networkDescription, networkID.networkHandle, baudBPS)
        Try
            ' The network is stored before the status is set. If Add throws, the status becomes
            ' UNKNOWN_NETWORK_ERROR and Nothing is returned.
            networkTable.Add(key, network) 'add the network to our table of networks
            If IsNothing(networkID) Then
                status = NetworkMgtResponseEnum.NETWORK_CREATED_WITHOUT_ID
            Else
                status = NetworkMgtResponseEnum.NETWORK_CREATED_WITH_ID
            End If
            Initialize()
            Return network
        Catch ex As Exception
            status = NetworkMgtResponseEnum.UNKNOWN_NETWORK_ERROR
            Return Nothing
        End Try
    End Function
    Public Function AddReceiveMessage(ByRef lMsg As LongCANMsg, Optional ByRef status As MessageStatus = Nothing) As Boolean
        AddReceiveMessage = False
        ' Messages arriving before Initialize or after CloseObj are dropped with
        ' COLLECTION_NOT_AVAILABLE, and the function returns False.
        If Not IsNothing(canRxMsgs) AndAlso Not canRxMsgs.IsAddingCompleted Then
            'The collection has been created and we are still putting new messages into it so add the message
            Try
                ' Add throws if CompleteAdding runs between the check above and this call; the
                ' Catch turns that into COLLECTION_NOT_AVAILABLE.
                canRxMsgs.Add(lMsg) 'add message to the collection
                Return True 'message was added to collection
            Catch ex As Exception
                If Not IsNothing(status) Then status.errorState = MessageStatus.ERROR_STATE_ENUM.COLLECTION_NOT_AVAILABLE
                If DisplayDiagnosticMsgBox Then MsgBox("Incoming message could not be added to NetworkMgt blocking collection!! Please close and restart this program!", MsgBoxStyle.Critical, "Application Error!")
            End Try
        Else
            If Not IsNothing(status) Then status.errorState = MessageStatus.ERROR_STATE_ENUM.COLLECTION_NOT_AVAILABLE
            If DisplayDiagnosticMsgBox Then MsgBox("Incoming message could not be added to blocking collection because collection does not exist or is complete!")
        End If
    End Function
    Private Function RxMsgHandler(ByRef lMsg As LongCANMsg, Optional ByRef status As MessageStatus = Nothing) As LongCANMsg
        'Pass this message on to the network level where it is parsed and RX message completed
        'return flag is whether there is another RX message on stack to be cleared by the link layer
        RxMsgHandler = Nothing
        'At this layer we'll parse the network and send to the appropriate network
        Dim networkKey As Object = lMsg.m_Network
        ' An unknown network key leaves the result Nothing and reports INVALID_NETWORK_KEY, which
        ' also ends any follow-up chain.
        If networkTable.ContainsKey(networkKey) Then
            Dim network As Network = CType(networkTable.Item(networkKey), Network)
            RxMsgHandler = network.ProcessNewMsg(lMsg, Nothing)
            Return RxMsgHandler
        End If

        If Not IsNothing(status) Then status.errorState = MessageStatus.ERROR_STATE_ENUM.INVALID_NETWORK_KEY
    End Function
    ''' <summary>
    ''' Routing is tried in order: the tECU's network, then the message's own Parent.Parent network,
    ''' then networkID. The first one that applies decides the result, even if it fails. m_TxMsg is
    ''' set even when nothing is sent.
    ''' </summary>
    Public Function TxMsgHandler(ByRef lMsg As LongCANMsg, Optional ByRef tECU As ECUPartner = Nothing, Optional ByRef networkID As Network = Nothing, Optional ByRef status As MessageStatus = Nothing) As Boolean
        'This routine takes a message sent from either the UI or the application layer and processes it for sending to the appropriate network
        TxMsgHandler = False

        'Set the TX flag on this message
        lMsg.m_TxMsg = True

        'If we have a destination ECU then use this ECU's network protocol to send the message
        If Not IsNothing(tECU) AndAlso Not IsNothing(tECU.Parent) Then
            ' A source address above 0 is taken as already filled in, so AssignSourceAddress is
            ' skipped and the message still sends.
            If lMsg.GetSourceAddress > 0 Then
                TxMsgHandler = True
            ElseIf AssignSourceAddress(lMsg, tECU.Parent.MyAddress, status) Then
                TxMsgHandler = True
            End If

            If TxMsgHandler Then
                CANDef.SetDestAddress(lMsg, tECU.address)
                If Not IsNothing(status) Then status.errorState = MessageStatus.ERROR_STATE_ENUM.MESSAGE_TX_OK
                ' More than 8 data bytes does not fit one CAN frame, so only the first transport
                ' frame goes out here. The TP session sends the rest.
                If (lMsg.m_bDLC > 8) Then
                    'We will send the initial TP frame from here. Future frames will be sent from the TP thread
                    'or if ACKing a BAM from the Msg process event within CAN RX Conusming Thread
                    If tECU.Parent.tp.InitializeTXTPSession(lMsg, Nothing) = 0 Then
                        TxMsgHandler = False
                        If Not IsNothing(status) Then status.errorState = MessageStatus.ERROR_STATE_ENUM.TP_TX_FAILURE
                    End If
                Else
                    ' Single-frame messages are only raised as an event with the network key; the
                    ' subscriber writes them to the interface.
                    RaiseEvent TransmitCANMessage(lMsg, tECU.Parent.Key)
                End If
            End If

            Return TxMsgHandler
        End If

        'Try to fill add a destination and send the message if the parents info on the LongCANMsg is complete and we have a valid message source
        If Not IsNothing(lMsg.Parent) AndAlso Not IsNothing(lMsg.Parent.Parent) Then
            'Fill in the source address first and check to see if it's valid before setting it
            If AssignSourceAddress(lMsg, lMsg.Parent.Parent.MyAddress, status) Then
                ' The destination comes from the message's parent ECU, and the source from that
                ' ECU's network.
                CANDef.SetDestAddress(lMsg, lMsg.Parent.address)
                TxMsgHandler = True
                If Not IsNothing(status) Then status.errorState = MessageStatus.ERROR_STATE_ENUM.MESSAGE_TX_OK
                If (lMsg.m_bDLC > 8) Then
                    'We will send the initial TP frame from here. Future frames will be sent from the TP thread
                    'or if ACKing a BAM from the Msg process event within CAN RX Conusming Thread
                    If lMsg.Parent.Parent.tp.InitializeTXTPSession(lMsg, lMsg.Parent.Parent) = False Then
                        TxMsgHandler = False
                        If Not IsNothing(status) Then status.errorState = MessageStatus.ERROR_STATE_ENUM.TP_TX_FAILURE
                    End If
                Else
                    RaiseEvent TransmitCANMessage(lMsg, lMsg.Parent.Parent.Key)
                End If
            End If

            Return TxMsgHandler
        End If

        ' With only a network given, no destination address is set, so whatever the message
        ' already holds is sent.
        If Not IsNothing(networkID) Then
            If AssignSourceAddress(lMsg, networkID.MyAddress, status) Then
                TxMsgHandler = True
                If Not IsNothing(status) Then status.errorState = MessageStatus.ERROR_STATE_ENUM.MESSAGE_TX_OK
                If (lMsg.m_bDLC > 8) Then
                    'We will send the initial TP frame from here. Future frames will be sent from the TP thread
                    'or if ACKing a BAM from the Msg process event within CAN RX Conusming Thread
                    If networkID.tp.InitializeTXTPSession(lMsg, networkID) = 0 Then
                        TxMsgHandler = False
                        If Not IsNothing(status) Then status.errorState = MessageStatus.ERROR_STATE_ENUM.TP_TX_FAILURE
                    End If
                Else
                    RaiseEvent TransmitCANMessage(lMsg, networkID.Key)
                End If
            End If
        Else
            If Not IsNothing(status) Then status.errorState = MessageStatus.ERROR_STATE_ENUM.INVALID_NETWORK_KEY
        End If

    End Function
    Public Function AssignSourceAddress(ByRef lMsg As LongCANMsg, ByVal myAddress As Byte, Optional ByRef status As MessageStatus = Nothing) As Boolean
        AssignSourceAddress = True
        ' Only a source address of 0 counts as unset. Any other preset source is kept and the
        ' function returns True.
        If CANDef.GetSourceAddress(lMsg) = 0 Then
            Select Case CANDef.GetPGN(lMsg)
                ' PGN 59904 (Request) and 60928 (Address Claimed) get the source address even when
                ' it is 254, the J1939 null address, because a node with no claimed address may
                ' still send these two. Every other PGN is refused while this node's address is
                ' 254.
                Case CANDef.PGN_REQUEST_ID, CANDef.ADDRESS_CLAIM_ID 'Request or address claimed so source address is null and we ignore what's preloaded in Msg
                    CANDef.SetSourceAddress(lMsg, myAddress)
                Case Else
                    If myAddress <> Network.InvalidAddress Then
                        CANDef.SetSourceAddress(lMsg, myAddress)
                    Else
                        If Not IsNothing(status) Then status.errorState = MessageStatus.ERROR_STATE_ENUM.MY_ADDRESS_INVALID
                        AssignSourceAddress = False
                    End If
            End Select
        End If
    End Function
    Public Function StartAddressClaim(ByVal networkKey As Object) As NetworkMgtResponseEnum
        If networkTable.ContainsKey(networkKey) Then
            networkTable.Item(networkKey).StartAddressClaim()
            Return NetworkMgtResponseEnum.OK
        End If

        Return NetworkMgtResponseEnum.NETWORK_KEY_DOES_NOT_EXIST
    End Function
    Public Function LoadMyECUName(ByVal networkKey As Object, Optional ByVal fileName As String = Nothing) As NetworkMgtResponseEnum
        If networkTable.ContainsKey(networkKey) Then
            networkTable.Item(networkKey).LoadMyNAME(fileName)
            Return NetworkMgtResponseEnum.OK
        End If

        Return NetworkMgtResponseEnum.NETWORK_KEY_DOES_NOT_EXIST
    End Function

    Private Sub CanRxMsgConsumingThread()
        'Takes the received CAN messages from the collection and passes them on for processing

        Dim i As Integer = 0

        ' Only a placeholder; TryTake overwrites msg with the dequeued item.
        Dim msg As New LongCANMsg(i, Nothing, 1)

        Do 'if not stopped by an external variable set during a shutdown

            If Not IsNothing(canRxMsgs) Then

                Try

                    'If we successfully dqueue a message then process it
                    If canRxMsgs.TryTake(msg, 250) Then
                        ProcessNewMsg(msg)
                    End If

                Catch ex As Exception
                    If DisplayDiagnosticMsgBox Then MsgBox("Error Processing Msg in CanRxMsgConsumingThread() in 'NetworkMgt.vb!'", MsgBoxStyle.OkOnly, "Msg Processing Error!")
                End Try
            Else
                ' After CloseObj sets the collection to Nothing, this branch runs, so the stop
                ' flag is seen within about a second.
                Threading.Thread.Sleep(1000) 'Wait for CAN Rx Collection to get created
            End If

        Loop Until RxConsumingThreadStop

    End Sub
    Public Sub ProcessNewMsg(ByRef lMsg As LongCANMsg)

        'Pass this message on to the network level where it is parsed and RX message completed
        'return flag is whether there is another RX message on stack to be cleared by the link layer
        Dim moreflag As LongCANMsg = Nothing
        moreflag = RxMsgHandler(lMsg)

        'At this layer we'll parse the network and send to the appropriate network
        If IsNothing(lMsg.Parent) Then
            Console.WriteLine("NULL Parent")
        End If

        ' Raised even when the network key was not found and nothing was processed.
        RaiseEvent CanMsgRxEvent(lMsg)

        'For messages that require multiple passes thrught the event handler handle those here
        Do While (Not IsNothing(moreflag) AndAlso moreflag.m_dwID <> 0)
            ' The follow-up inherits network and timestamp so RxMsgHandler routes it to the same
            ' network as the frame that produced it.
            moreflag.m_Network = lMsg.m_Network
            moreflag.m_dblTime = lMsg.m_dblTime
            lMsg = moreflag
            moreflag = Nothing

            moreflag = RxMsgHandler(lMsg)
            RaiseEvent CanMsgRxEvent(lMsg)
        Loop

    End Sub
    Public Sub CloseObj()

        ' Networks are disposed before the receive collection is completed and before the table is
        ' cleared.
        For Each de As DictionaryEntry In networkTable
            de.Value.Dispose()
        Next

        'Stop the parsing thread
        Try
            If Not IsNothing(canRxMsgs) Then canRxMsgs.CompleteAdding()

            ' The thread is not joined. It exits on its next loop check, within 250 ms or 1 s.
            RxConsumingThreadStop = True
        Catch ex As Exception

        End Try

        'Null out the Rx message collection
        canRxMsgs = Nothing

        networkTable.Clear()
        ' Resetting this lets a later Initialize create a new collection and start a fresh thread.
        initialized = False
    End Sub
    '***********************************************************************************************************************************

    '***********************************************************************************************************************************
    'Return codes from function calls
    Public Enum NetworkMgtResponseEnum
        ''' <summary>
        ''' This is value 0, the default, which CreateNetwork also uses as its status default.
        ''' </summary>
        NETWORK_KEY_ALREADY_EXISTS
        UNKNOWN_NETWORK_ERROR
        NETWORK_CREATED_WITHOUT_ID
        NETWORK_CREATED_WITH_ID
        NETWORK_KEY_DOES_NOT_EXIST
        OK
    End Enum
    '***********************************************************************************************************************************

End Module
