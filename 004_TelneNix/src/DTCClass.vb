Imports LongCanMsgLib
Public Class DTCClass
    Private MyParent As ECUPartner
    Public Structure DTCTableElement
        Dim dtc As Hashtable
        Dim lastUpdate As Integer
    End Structure
    Public Structure DTCInfo
        Dim count As Byte
        Dim time As Integer
    End Structure
    Public Structure DTCStruct
        Dim spn As String
        Dim fmi As String
        Dim count As Byte
        Dim time As Double  '(sec)
    End Structure
    ''' <summary>
    ''' Both tables start with empty Hashtables created in the constructor; each maps a "spn.fmi"
    ''' key to a DTCStruct. Because DTCTableElement is a Structure, the two properties below return
    ''' copies, but those copies share the same Hashtable.
    ''' </summary>
    Private activeDTCTable As New DTCTableElement
    Private inactiveDTCTable As New DTCTableElement

    Public ReadOnly Property ActiveDTCs As DTCTableElement
        Get
            Return activeDTCTable
        End Get
    End Property
    Public ReadOnly Property InactiveDTCs As DTCTableElement
        Get
            Return inactiveDTCTable
        End Get
    End Property

    Public ReadOnly Property Parent As ECUPartner
        Get
            Return MyParent

        End Get
    End Property
    Public Sub New(ByRef parent As ECUPartner)
        MyParent = parent
        activeDTCTable.dtc = New Hashtable
        inactiveDTCTable.dtc = New Hashtable
    End Sub

    Public Sub CloseObj()
    End Sub


    ''' <summary>
    ''' Each DTC occupies 4 bytes after a 2-byte header. The SPN is 19 bits: byte 0, byte 1, and the
    ''' top 3 bits of byte 2. The FMI is the low 5 bits of byte 2, and the count is the low 7 bits
    ''' of byte 3. For example, dtcIndex 1 gives startIndex 6, and bytes 64,00,E3,01 give SPN
    ''' 458852, FMI 3 and count 1.
    ''' </summary>
    Public Function ExtractDTC(ByVal data() As Byte, Optional ByVal dtcIndex As Integer = 0) As DTCStruct
        Dim udt As DTCStruct = Nothing
        Dim startIndex As Integer = dtcIndex * 4 + 2
        udt.spn = CStr((CInt(data(startIndex + 2) >> 5) << 16) Or (CInt(data(startIndex + 1)) << 8) Or data(startIndex))
        udt.fmi = CStr(data(startIndex + 2) And &H1F)
        udt.count = data(startIndex + 3) And &H7F
        Return udt
    End Function
    ''' <summary>
    ''' The event is Shared, so handlers receive it from every DTCClass instance and cannot tell
    ''' which one raised it.
    ''' </summary>
    Public Shared Event DTCListUpdated()
    ''' <summary>
    ''' PGN 65226 (DM1) feeds the active table and PGN 65227 (DM2) feeds the inactive one; any other
    ''' PGN is ignored.
    ''' </summary>
    Public Sub DTCRxMsgHandler(ByVal msg As LongCANMsg)
        If (GetPGN(msg) = 65226) Then
            UpdateDTCTables(activeDTCTable, msg)
        ElseIf (GetPGN(msg) = 65227) Then
            UpdateDTCTables(inactiveDTCTable, msg)
        End If

    End Sub

    ''' <summary>
    ''' table is ByRef so that assigning table.dtc replaces the caller's Structure field rather than
    ''' a copy.
    ''' </summary>
    Private Sub UpdateDTCTables(ByRef table As DTCTableElement, ByVal msg As LongCANMsg)
        If IsNothing(table) Then
            Exit Sub
        End If
        Dim dtc As DTCStruct
        Dim oldDTCs As Hashtable
        Dim newDTCs As New Hashtable
        Dim keyString As String 'string key to the hash table containing the dtc info

        If Not IsNothing(table.dtc) Then
            oldDTCs = table.dtc
            ' The Double bound is rounded to Integer, so a DLC of 8 gives one DTC and a DLC of 14
            ' gives three.
            For j As Integer = 0 To (msg.m_bDLC - 2) / 4 - 1
                dtc = ExtractDTC(msg.m_bData, j)
                dtc.time = msg.m_dblTime
                keyString = dtc.spn & "." & dtc.fmi
                ' Duplicate keys and the "0.0" entry (SPN 0, FMI 0) are skipped.
                If Not newDTCs.ContainsKey(keyString) And keyString <> "0.0" Then
                    newDTCs.Add(keyString, dtc)
                End If

            Next
            ' The table is swapped and the event raised only when the key sets differ. If the keys
            ' are identical, the stored counts and times stay stale.
            For Each keyItem As DictionaryEntry In oldDTCs
                If Not newDTCs.ContainsKey(keyItem.Key) Then
                    table.dtc = newDTCs
                    RaiseEvent DTCListUpdated()
                    Exit Sub
                End If
            Next
            For Each keyItem As DictionaryEntry In newDTCs
                If Not oldDTCs.ContainsKey(keyItem.Key) Then
                    table.dtc = newDTCs
                    RaiseEvent DTCListUpdated()
                    Exit Sub
                End If
            Next

        End If
    End Sub


    Public Shared Function GetDM1_DM2MsgDescription(ByVal msg As LongCANMsg) As String
        Dim DTCList As String = ""
        Dim tmpPGN As Integer = GetPGN(msg)
        If (GetPGN(msg) = 65226) Then
            Dim DTCCount As Integer
            ' Data bytes 2 to 5 all zero means no DTCs. A DLC above 8 is counted as (DLC-2)/4, so
            ' 14 gives 3; otherwise the count is one.
            If msg.m_bData(2) = 0 And msg.m_bData(3) = 0 And msg.m_bData(4) = 0 And msg.m_bData(5) = 0 Then
                DTCCount = 0
            ElseIf msg.m_bDLC > 8 Then
                DTCCount = (msg.m_bDLC - 2) / 4
            Else
                DTCCount = 1
            End If
            DTCList = "DM1 - Active DTCs; Count = " & DTCCount

        ElseIf (GetPGN(msg) = 65227) Then
            Dim DTCCount As Integer
            If msg.m_bData(2) = 0 And msg.m_bData(3) = 0 And msg.m_bData(4) = 0 And msg.m_bData(5) = 0 Then
                DTCCount = 0
            ElseIf msg.m_bDLC > 8 Then
                DTCCount = (msg.m_bDLC - 2) / 4
            Else
                DTCCount = 1
            End If
            DTCList = "DM2 - Inactive DTCs; Count = " & DTCCount

        End If
        Return DTCList
    End Function


End Class
