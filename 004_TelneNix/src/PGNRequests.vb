Imports LongCanMsgLib

'''<summary> 
'''Keeps track of who is requesting what PGNs (including non-broadcast). 
'''It also automatically responds to requests for address claim and PGN 0xFEDA
'''</summary>
Public Class PGNRequests

    ''' <summary>
    ''' The SWID and ECU ID request builders below put these PGNs in data bytes 0 to 2, low byte
    ''' first, which is the order GetRequestedPGN reads back.
    ''' </summary>
    Public Const ECUID_PGN_REQUEST = 64965
    Public Const SWID_PGN_REQUEST = 65242

    '''<summary> 
    '''Stores each PGN that needs to be monitored along with the network address from which the accepted request came.
    '''</summary>
    Structure PGNReqStruct
        Public propReq As Boolean 'Just for some grouping
        Public pgn As Integer 'PGN number
        Public pgn16bitOnly As Boolean 'If the PGN is a P1 or PDU1 with destination address
        Public multiplexor As Integer 'The multiplexor number (byte 9). Not assigned if no multiplexing or a multiplexor number byte isn't needed
        Public multiplexByteCount As Integer 'The byte number that contains the multiplexor.
        Public sourceECU As ECUPartner 'The ECU to or from which the requested PGN is directed. If Nothing, is being requested by this network
    End Structure

    Private myParent As ECUPartner
    Private myPgnReqTable As New List(Of PGNReqStruct)
    Public appSoftwareVersion As String 'Also the maximum length of what a SWID PGN can contain. (This plus Machine DB plus BOOT is 200 bytes)
    Public machDBSoftwareVersion As String
    Public bootLdrSoftwareVersion As String
    Public pgnSoftwareVersionCount As Integer

    Shared Event PGNRxCallback(ByVal lMsg As LongCANMsg)
    ReadOnly Property Parent As ECUPartner
        Get
            Return Me.myParent
        End Get
    End Property
    Sub New(ByRef parent As ECUPartner)
        Me.myParent = parent
    End Sub
    Sub Initialize()
    End Sub
    ''' <summary>
    ''' First answers request-PGN messages, then raises PGNRxCallback at most once, for the first
    ''' table entry that matches.
    ''' </summary>
    Sub PGNReqMsgHandler(ByVal lMsg As LongCANMsg, Optional ByRef status As MessageStatus = Nothing)

        If (GetPGN(lMsg) = PGN_REQUEST_ID) Then 'Request PGN
            ' GetRequestedPGN reads data bytes 0 to 2, so shorter requests are skipped here.
            If lMsg.m_bDLC > 2 Then 'Must have at least 3 bytes of data
                'Have to find out if the requested PGN from the message...
                Dim rqPGN As Integer
                rqPGN = GetRequestedPGN(lMsg)
                If (rqPGN = ADDRESS_CLAIM_ID) Then 'Address claim
                    ' Every partner in the network's address table is flagged before our own claim
                    ' goes out.
                    Dim tblEnumerator As IDictionaryEnumerator = Me.Parent.Parent.MyAddressToECUPartnerTable.GetEnumerator()
                    While tblEnumerator.MoveNext
                        Dim de As DictionaryEntry = CType(tblEnumerator.Current, DictionaryEntry)
                        Dim ecuTmp As ECUPartner = CType(de.Value, ECUPartner)
                        ecuTmp.ResetAddrClaim = True
                    End While
                    'Send out an address claim
                    Me.Parent.Parent.SendMyAddressClaim()
                ElseIf (rqPGN = PGNRequests.SWID_PGN_REQUEST) Then
                    ' Replies only when addressed to this network's own address or to the global
                    ' address 255.
                    If CType(lMsg.Parent.Parent, Network).MyAddress = lMsg.GetDestAddress() Or lMsg.GetDestAddress = 255 Then
                        'Reply with my software version
                        Dim softID As New LongCANMsg(255)
                        SetMsgPriority(softID, PRIORITY_DEF.PRIORITY_6)
                        SetPGN(softID, PGNRequests.SWID_PGN_REQUEST)
                        softID.m_bData(0) = 1
                        Dim swIdString As String = "APP,," & My.Application.Info.Version.ToString() & "*"
                        Dim swIdChars() As Char = swIdString.ToCharArray()
                        For charIdx As Integer = 0 To swIdChars.Length - 1
                            softID.m_bData(1 + charIdx) = AscW(swIdChars(charIdx))
                        Next
                        softID.m_bDLC = swIdChars.Length + 1
                        NetworkMgt.TxMsgHandler(softID, , Me.Parent.Parent)
                    End If
                End If
            End If
        End If

        'loop through the table to check for pgn's registered with a source or not

        If Me.myPgnReqTable.Count > 0 Then
            For Each req As PGNReqStruct In Me.myPgnReqTable

                Dim incomingPGN As Integer

                ' For 16-bit-only entries the received PGN is masked to its low 16 bits, so
                ' 0x1FEDA compares as 0xFEDA.
                If req.pgn16bitOnly Then
                    incomingPGN = GetPGN(lMsg) And 65535
                Else
                    incomingPGN = GetPGN(lMsg)
                End If

                If req.pgn = incomingPGN Then

                    ' Entries with propReq set never raise the callback here.
                    If req.propReq = False Then

                        ' Both branches raise the same event and leave the loop, so one message
                        ' raises at most one event.
                        If IsNothing(req.sourceECU) Then 'Just a nonspecific request from the local network
                            'Should just send it out to the local network...
                            RaiseEvent PGNRxCallback(lMsg)
                            Exit For

                        Else 'Requested PGN from another node on the network

                            'Send the callback
                            RaiseEvent PGNRxCallback(lMsg)
                            Exit For 'Found what we're looking for. Time to exit the loop
                        End If
                    End If 'propReq=False
                End If 'pgnReqTable matches!
            Next
        End If 'Count

    End Sub


    '''<summary> 
    '''Add message to the list of messages that we are monitoring for on the network
    '''</summary>
    Sub Add_PGN_Request_To_Table(ByVal myReq As PGNReqStruct)
        If Not IsNothing(Me.myPgnReqTable) Then
            ' Contains compares every field of the structure, so only exact duplicates are kept
            ' out, and removal needs an entry equal in every field.
            If Not Me.myPgnReqTable.Contains(myReq) Then
                Me.myPgnReqTable.Add(myReq)
            End If
        End If
    End Sub


    '''<summary> 
    '''Remove message to the list of messages that we are monitoring for on the network
    '''</summary>
    Sub Remove_PGN_Request_From_Table(ByVal myReq As PGNReqStruct)
        If Not IsNothing(Me.myPgnReqTable) Then
            If Me.myPgnReqTable.Count > 0 Then
                If Me.myPgnReqTable.Contains(myReq) Then
                    Me.myPgnReqTable.Remove(myReq)
                End If
            End If
        End If
    End Sub

    '''<summary> 
    '''Get PGN from received message. Returns PGN that was requested.
    '''</summary>
    Shared Function GetRequestedPGN(ByVal lMsg As LongCanMsg) As Integer
        ' Little-endian: data bytes DA FE 00 give 0x00FEDA, which is 65242.
        GetRequestedPGN = lMsg.m_bData(0)
        GetRequestedPGN = GetRequestedPGN Or (CInt(lMsg.m_bData(1)) << 8)
        GetRequestedPGN = GetRequestedPGN Or (CInt(lMsg.m_bData(2)) << 16)
    End Function

    Sub CreateSoftwareIDPGNRequestMsg(ByRef myTxMsg As LongCanMsg)
        'Should be (DA FE 00)
        myTxMsg.m_bDLC = 3
        myTxMsg.m_bData(0) = &HDA
        myTxMsg.m_bData(1) = &HFE
        myTxMsg.m_bData(2) = &H0 'Destination address
        myTxMsg.m_dwID = &H18EA9000
    End Sub

    Sub CreateECUIDPGNRequestMsg(ByRef myTxMsg As LongCanMsg)
        'Should be (C5 FD 00)
        myTxMsg.m_bDLC = 3
        myTxMsg.m_bData(0) = &HC5
        myTxMsg.m_bData(1) = &HFD
        myTxMsg.m_bData(2) = &H0 'Destination address
        myTxMsg.m_dwID = &H18EA9000
    End Sub

    Sub CloseObj()
    End Sub

End Class
