Imports LongCanMsgLib
''' <summary>
''' Module to hold database definitions
''' </summary>
''' <remarks></remarks>
Public Module CANDef

    'Global Variables
    Public canDBVersion As String
    ''' <summary>
    ''' This is a field, not a Const. CSV files whose version equals it take the legacy-format
    ''' branch, while "3" and "4" take the other.
    ''' </summary>
    Public PARSE_DB_VERSION As String = "2.1"
    ''' <summary>
    ''' Event to inform all interested parties that a new
    ''' PGN table has been loaded.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event NewDBLoaded()
    ''' <summary>
    ''' Holds one ECU_DEF row. name carries the NAME fields given in the file, and nameMask marks
    ''' which bits of a device NAME are compared.
    ''' </summary>
    Public Structure ECUInfoStruct
        Dim ecuHandle As String
        Dim preferredAddress As Byte
        Dim networkHandle As String
        Dim productFamily As String
        Dim description As String
        <CLSCompliant(False)> Public nameMask As ULong
        <CLSCompliant(False)> Public name As ULong
    End Structure
    ''' <summary>
    ''' Networks used in the Database are stored here
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure NetworkDBDef
        Dim networkHandle As String           '1
        Dim networkDescription As String        '2
    End Structure
    Private proprietaryAddressTable As New ElriLorDef      'Proprietary Address Table

    ''' <summary>
    ''' PF 0xFE and 0xFD are 240 or more, so these are PDU2 PGNs and SetDestAddress leaves their low
    ''' byte alone.
    ''' </summary>
    Public Const SFT_PGN_ID As Integer = &HFEDA
    Public Const ECU_PGN_ID As Integer = &HFDC5
    ''' <summary>
    ''' These and the TP constants below have PF under 240, so they are PDU1 PGNs with PS zero, and
    ''' the destination is set separately with SetDestAddress.
    ''' </summary>
    Public Const ADDRESS_CLAIM_ID As Integer = &HEE00
    Public Const PGN_REQUEST_ID As Integer = &HEA00
    Public Enum PRIORITY_DEF
        PRIORITY_0 = &H0
        PRIORITY_1 = &H1
        PRIORITY_2 = &H2
        PRIORITY_3 = &H3
        PRIORITY_4 = &H4
        PRIORITY_5 = &H5
        PRIORITY_6 = &H6
        PRIORITY_7 = &H7
    End Enum
    <CLSCompliant(False)> Public Const TP_CM As UShort = &HEC00
    <CLSCompliant(False)> Public Const TP_DT As UShort = &HEB00

    Public msgDef As CANParse
    Public networkDatabase As New List(Of NetworkDBDef)

    Public ecuDefDatabase As New List(Of ECUInfoStruct)
    Public propPIDTable As Hashtable

    '--------------------------------------------------------------------------------------'
    'Return the PGN of the message coded in the msgid:										'
    '																						'
    '	if PDUF < 240	     PDUS = Don't care to PDU-1 format									'
    '	if PDUF => 240		PDUS= group extension to PDU-2 format									'
    'Shifted 8 to the right to removed Priority part of message							'
    '--------------------------------------------------------------------------------------'
    <System.Runtime.CompilerServices.Extension>
    Public Function GetPGN(ByRef lMsg As LongCANMsg) As Integer
        'If the PDU format is less than 240, then PDF-1
        If ((lMsg.m_dwID >> 8) And &HFFFF) < &HF000 Then
            ' With PF below 240 (PDU1), PS is a destination address, so it is zeroed. Only the
            ' data page bits and PF remain, and the priority bits are dropped: 0x18EAFF00 gives
            ' 0xEA00.
            Return ((lMsg.m_dwID >> 8) And &H3FF00)
        Else
            ' With PDU2, the PS byte is a group extension and stays in the PGN: 0x18FEDA00 gives
            ' 0xFEDA.
            Return ((lMsg.m_dwID >> 8) And &H3FFFF)
        End If

    End Function

    '--------------------------------------------------------------------------------------'
    'Return the PGN of the message coded in the msgid. This function is similar to the GetPGN
    'except that this will ALWAYS return a PGN of the PDUF-1 format, ignoring the rules defined
    'in the standard. If the PDUF is < 240, then the message already is in that format. If the
    'PDUF is >= 240, then the PGN must be adjusted to reflect a PDUF-1 format.
    'Shifted 8 to the right to removed Priority part of message				
    '--------------------------------------------------------------------------------------'
    Public Function GetDestSpecPGN(ByRef lMsg As LongCANMsg) As Integer
        ' The PS byte is zeroed whatever PF is: 0x18FEDA00 gives 0xFE00.
        Return ((lMsg.m_dwID >> 8) And &H3FF00)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function GetSourceAddress(ByRef lMsg As LongCANMsg) As Byte
        ' The source address is the low byte of the ID in both PDU formats.
        Return (lMsg.m_dwID And &HFF)
    End Function

    '--------------------------------------------------------------------------------------'
    'DA address is only valid if message is PDU1 format.								'
    'PDU format 1										'
    '	if PDUF < 240 then PDU 1 format can exist												'
    '	if PDUF >= 240 then PDU 2 format can exists 												'
    '--------------------------------------------------------------------------------------'
    <System.Runtime.CompilerServices.Extension>
    Public Function GetDestAddress(ByRef lMsg As LongCANMsg) As Byte
        'A PDU 2 format message has no destination address, so it is sent to the global address
        If (lMsg.m_dwID And &HF00000) = &HF00000 Then
            ' The mask tests the upper nibble of PF, which is F exactly when PF is 240 or more;
            ' 0x18FEDA00 returns 0xFF.
            Return &HFF 'Global Address
        Else
            ' PDU1: the PS byte is the destination, so 0x18EA2100 gives 0x21.
            Return ((lMsg.m_dwID >> 8) And &HFF)
        End If
    End Function

    Public Function GetPDUF(ByRef lMsg As LongCANMsg) As Byte
        If ((lMsg.m_dwID >> 8) And &HFFFF) < &H3F000 Then
            ' Returns the PF byte, bits 16-23 of the ID: 0x18FEDA00 gives 0xFE.
            Return (lMsg.m_dwID >> 16) And &HFF
        Else
            Return &HFF
        End If
    End Function

    '////////////////////////////////////////////////////////////////////////////////////////
    'This function places the respective priority in a constructed message.
    '////////////////////////////////////////////////////////////////////////////////////////
    Public Sub SetMsgPriority(ByRef lMsg As LongCANMsg, ByVal priority As PRIORITY_DEF)
        '*********************  Changed for J1939/21 ID code
        lMsg.m_dwID = ((lMsg.m_dwID And &HE3FFFFFF) Or priority << 26)
    End Sub

    '////////////////////////////////////////////////////////////////////////////////////////
    'This function sets the destination address of the message provided.
    '////////////////////////////////////////////////////////////////////////////////////////
    Public Sub SetDestAddress(ByRef lMsg As LongCANMsg, ByVal destAddr As Byte)
        ' When PF is 240 or more (PGN bits 12-15 all set), the PS byte is a group extension, not a
        ' destination, so the ID is left unchanged. Otherwise 0x18EA0000 with destAddr 0x21 gives
        ' 0x18EA2100.
        If (GetPGN(lMsg) And &HF000) = &HF000 Then Exit Sub
        lMsg.m_dwID = (lMsg.m_dwID And &HFFFF00FF) Or (CInt(destAddr) << 8)
    End Sub

    '////////////////////////////////////////////////////////////////////////////////////////
    'This function loads the pgn field within a message.
    ' note: if the pgn < f000 then leave the pdu2 format
    ' else jues use the six bytes from the pgn and keep truncated to pdu2 format.
    <System.Runtime.CompilerServices.Extension>
    Public Sub SetPGN(ByRef lMsg As LongCANMsg, ByVal pgn As Integer)
        If (GetPGN(lMsg) And &HF000) = &HF000 Then
            ' The branch follows the format already in lMsg, not the format of the new pgn. For
            ' PDU2, bits 8-25 are replaced, group extension included: 0x18FEDA21 with pgn 0xFECA
            ' becomes 0x18FECA21.
            lMsg.m_dwID = (lMsg.m_dwID And &HFC0000FF) Or (pgn << 8)
        Else
            ' For PDU1, only bits 16-25 are cleared, so the destination byte stays and the low
            ' byte of pgn is ORed into it. With pgn 0xEA00, 0x18EC2100 becomes 0x18EA2100.
            lMsg.m_dwID = (lMsg.m_dwID And &HFC00FFFF) Or (pgn << 8)
        End If
    End Sub
    '/////////////////////////////////////////////////////////////////////////////////////
    'This function loads the Source address field within a message.
    <System.Runtime.CompilerServices.Extension>
    Public Sub SetSourceAddress(ByRef lMsg As LongCANMsg, ByVal sourceAddr As Byte)
        lMsg.m_dwID = (lMsg.m_dwID And &HFFFFFF00) Or sourceAddr
    End Sub
    ''' <summary>
    ''' Common database file loader. This will parse database files int he
    ''' respective global definition seen above in the CANDef module.  The
    ''' possible formats of the messages are CSV format and DBC
    ''' format.  If DBC, each line is passed to the DBC line parser instead.
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <returns>Full name of file if successful, else "1"</returns>
    ''' <remarks></remarks>
    Public Function LoadDatabaseFile(ByVal fileName As String) As String
        Dim streamReader As System.IO.StreamReader = Nothing
        Dim lineEntry As String
        Dim fileType As String
        Dim fileIO As Boolean = False
        Try
            streamReader = New System.IO.StreamReader(New System.IO.FileStream(fileName, IO.FileMode.Open, _
                System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite))
            fileIO = True
        Catch
            MsgBox("PGN Database " & fileName & " failed to open", MsgBoxStyle.Information)
            Return "1"
        End Try
        ' The lists are cleared only after the file has opened, so a failed open keeps the
        ' previously loaded networks and ECUs.
        ecuDefDatabase.Clear()
        networkDatabase.Clear()
        'We did not fail opening the database file.
        If fileIO Then
            ' The extension match is exact and case-sensitive. Any other extension, such as "CSV",
            ' parses nothing, yet the lists are already cleared, NewDBLoaded still fires and
            ' fileName is returned.
            fileType = fileName.Substring(fileName.LastIndexOf(".") + 1)
            If fileType = "csv" Then
                Do
                    lineEntry = streamReader.ReadLine
                    If lineEntry.Contains("Version") Then
                        ' The version is the second comma field of the first line, e.g.
                        ' "Version,4" gives "4". The loop ends after that line, because it either
                        ' contains "Version" or the load is aborted.
                        canDBVersion = lineEntry.Split(",")(1)
                        If canDBVersion = "4" Or (canDBVersion = "3") Then
                            'Versions 3 and 4 are accepted
                        ElseIf canDBVersion <> PARSE_DB_VERSION Then
                            MsgBox("Your database file is using an old format.  Please " _
                                & "select a different database or update your current one.", MsgBoxStyle.Exclamation)
                            'Abort the load
                            streamReader.Close()
                            Return "1"
                        End If
                    Else
                        MsgBox("Your database file is using an old format.  Please " _
                            & "select a different database or update your current one.", MsgBoxStyle.Exclamation)
                        'Abort the load
                        streamReader.Close()
                        Return "1"
                    End If
                Loop While Not lineEntry.Contains("Version") And (Not lineEntry.Contains("PGN") And lineEntry IsNot Nothing)
                'MsgDEf is new. Reset it
                msgDef = New CANParse
                ' Only version 2.1 takes this path; 3 and 4 take the Else branch. This path has no
                ' NET_DEF handling, so networkDatabase stays empty and ECU_DEF rows are accepted
                ' only with network "_XXX".
                If canDBVersion = PARSE_DB_VERSION Then
                    Do
                        lineEntry = streamReader.ReadLine
                        If lineEntry.Contains("ECU_DEF") Then
                            If Not AddECUDBEntry(lineEntry) Then
                                ' A rejected ECU_DEF row ends the whole load with Nothing and
                                ' without NewDBLoaded. Rows added before it stay in the lists.
                                Return Nothing
                            End If
                        ElseIf lineEntry.Contains("SIG_DEF") Then
                            msgDef.AddMsgTableEntry(lineEntry)
                        ElseIf lineEntry.Contains("DTC_DEF") Then
                            msgDef.AddDTCDefinition(lineEntry)
                        End If
                    Loop Until streamReader.EndOfStream Or lineEntry.Contains("PGN")
                    If lineEntry.Contains("PGN") Then
                        ' After the line containing "PGN", every remaining line up to end of file
                        ' goes to the legacy parser, blank lines skipped.
                        lineEntry = streamReader.ReadLine

                        'Read until end of file, run legacy AddMsgTableEntry
                        While lineEntry IsNot Nothing
                            If lineEntry <> "" Then msgDef.AddMsgTableEntryLegacy(lineEntry)
                            lineEntry = streamReader.ReadLine
                        End While
                    End If
                Else
                    Do
                        lineEntry = streamReader.ReadLine
                        ' Rows are handled in file order, and ECU_DEF checks only the networks
                        ' loaded so far, so a NET_DEF row must come before any ECU_DEF row that
                        ' names it.
                        If lineEntry.Contains("NET_DEF") Then
                            If Not AddNetworkDBEntry(lineEntry) Then
                                Return Nothing
                            End If
                        ElseIf lineEntry.Contains("ECU_DEF") Then
                            If Not AddECUDBEntry(lineEntry) Then
                                Return Nothing
                            End If
                        ElseIf lineEntry.Contains("SIG_DEF") Then
                            msgDef.AddMsgTableEntry(lineEntry)
                        ElseIf lineEntry.Contains("DTC_DEF") Then
                            msgDef.AddDTCDefinition(lineEntry)
                        ElseIf lineEntry.Contains("PP_DEF") Then
                            ' The result is ignored, so a bad PP_DEF row shows a message but does
                            ' not stop the load.
                            AddPropPIDEntry(lineEntry)
                        End If
                    Loop Until (streamReader.EndOfStream)
                End If
            ElseIf fileType = "dbc" Then
                ' DBC keys are the UInt32 identifiers that the PARSE_DB_VERSION lookups build.
                msgDef = New CANParse
                canDBVersion = PARSE_DB_VERSION
                ' mode and count are declared outside the loop so the same variables are passed
                ' for every line. Blank lines are skipped before parsing.
                Dim mode As CANParse.DBCDataType = CANParse.DBCDataType.UNKNOWN_
                Dim count As UInteger = 0
                While True
                    lineEntry = streamReader.ReadLine
                    If IsNothing(lineEntry) Then Exit While
                    If lineEntry = "" Then Continue While
                    msgDef.ProcessDBCLine(lineEntry, mode, count)
                End While
            End If
            streamReader.Close()
            'Raise the event for NewDBLoaded
            RaiseEvent NewDBLoaded()
        Else
            Return "1"
        End If
        Return fileName
    End Function

    ''' <summary>
    ''' Field layout: 0 tag, 1 ECU handle, 2 network handle, 3 preferred address, 4-11 NAME fields,
    ''' 12 arbitrary address (version 4 only), then the description. Returns False on a duplicate
    ''' handle or an unknown network, which aborts the load.
    ''' </summary>
    Private Function AddECUDBEntry(ByVal lineEntry As String) As Boolean
        Dim ECUDef() As String
        Dim CurrentECUInfo As New ECUInfoStruct
        Dim arrayEntry As Integer = 1
        Dim fileName As String = ""

        CurrentECUInfo.nameMask = &H0
        ECUDef = lineEntry.Split(",")
        CurrentECUInfo.ecuHandle = ECUDef(arrayEntry)
        For Each ecuEntry As ECUInfoStruct In ecuDefDatabase
            If ecuEntry.ecuHandle = CurrentECUInfo.ecuHandle Then
                MsgBox("ECU '" & CurrentECUInfo.ecuHandle & "' has already been defined!", , "Database Error!")
                Return False
            End If
        Next
        arrayEntry += 1
        CurrentECUInfo.networkHandle = Nothing
        ' In Visual Basic an empty string compares equal to Nothing, so this test and every other
        ' "<> Nothing" test here skip empty CSV fields as well as missing ones.
        If ECUDef(arrayEntry) <> Nothing Then
            ' "_XXX" is accepted without a NET_DEF row. Any other handle must already be in
            ' networkDatabase.
            If ECUDef(arrayEntry) = "_XXX" Then
                CurrentECUInfo.networkHandle = ECUDef(arrayEntry)
            Else
                For Each networkEntry As NetworkDBDef In networkDatabase
                    If networkEntry.networkHandle = ECUDef(arrayEntry) Then
                        CurrentECUInfo.networkHandle = ECUDef(arrayEntry)
                        Exit For
                    End If
                Next
            End If
        End If
        arrayEntry += 1
        If ECUDef(arrayEntry).Contains("0x") Then
            ' "0x1A" becomes "&H1A" and converts to 26. A decimal string converts directly, and
            ' anything else gives address 0.
            CurrentECUInfo.preferredAddress = ("&H" & ECUDef(arrayEntry).Remove(0, 2))
        ElseIf IsNumeric(ECUDef(arrayEntry)) Then
            CurrentECUInfo.preferredAddress = ECUDef(arrayEntry)
        Else
            CurrentECUInfo.preferredAddress = &H0
        End If
        arrayEntry += 1
        ' networkHandle is still Nothing when field 2 is empty or names no loaded network.
        If CurrentECUInfo.networkHandle = Nothing Then
            MsgBox("Network " & ECUDef(arrayEntry) & " for ecu " & CurrentECUInfo.ecuHandle & " has not been defined!", , "Database Error!")
            Return False
        End If
        If ECUDef(arrayEntry) <> Nothing Then
            ' Each present NAME field goes into name, and the same setter is given an all-ones
            ' value for nameMask, so nameMask marks which fields the file supplied.
            Network.jSetManfCode(CurrentECUInfo.name, CInt(ECUDef(arrayEntry)))
            Network.jSetManfCode(CurrentECUInfo.nameMask, &H7FFFFFFF)
        End If
        arrayEntry += 1
        If ECUDef(arrayEntry) <> Nothing Then
            Network.jSetFuncCode(CurrentECUInfo.name, CInt(ECUDef(arrayEntry)))
            Network.jSetFuncCode(CurrentECUInfo.nameMask, &HFF)
        End If
        arrayEntry += 1
        ' The product family is kept as text, outside name, and compared separately during lookup.
        CurrentECUInfo.productFamily = ECUDef(arrayEntry)
        arrayEntry += 1
        If ECUDef(arrayEntry) <> Nothing Then
            Network.jSetIndGroup(CurrentECUInfo.name, CInt(ECUDef(arrayEntry)))
            Network.jSetIndGroup(CurrentECUInfo.nameMask, &HFF)
        End If
        arrayEntry += 1
        If ECUDef(arrayEntry) <> Nothing Then
            Network.jSetFuncInst(CurrentECUInfo.name, CInt(ECUDef(arrayEntry)))
            Network.jSetFuncInst(CurrentECUInfo.nameMask, &HFF)
        End If
        arrayEntry += 1
        If ECUDef(arrayEntry) <> Nothing Then
            Network.jSetVehSys(CurrentECUInfo.name, CInt(ECUDef(arrayEntry)))
            Network.jSetVehSys(CurrentECUInfo.nameMask, &HFF)
        End If
        arrayEntry += 1
        If ECUDef(arrayEntry) <> Nothing Then
            Network.jSetVehSysInst(CurrentECUInfo.name, CInt(ECUDef(arrayEntry)))
            Network.jSetVehSysInst(CurrentECUInfo.nameMask, &HFF)
        End If
        arrayEntry += 1
        If ECUDef(arrayEntry) <> Nothing Then
            Network.jSetECUInst(CurrentECUInfo.name, CInt(ECUDef(arrayEntry)))
            Network.jSetECUInst(CurrentECUInfo.nameMask, &HFF)
        End If
        arrayEntry += 1
        'Database version 4 enables the use of the arbitrary address.
        'The arbitrary address is defined in the last 16 bits of the NAME.
        If canDBVersion = "4" Then
            If ECUDef(arrayEntry) <> Nothing Then
                ' Field 12 replaces the low 16 bits of name, e.g. "4660" sets them to 0x1234, and
                ' those bits are added to nameMask.
                CurrentECUInfo.name = CurrentECUInfo.name And &HFFFFFFFFFFFF0000UL
                CurrentECUInfo.name = CurrentECUInfo.name Or (CUInt(ECUDef(arrayEntry)) And &HFFFFUL)
                CurrentECUInfo.nameMask = CurrentECUInfo.nameMask Or &HFFFFUL
            End If
            arrayEntry += 1
        End If
        ' The description is field 12 for versions other than 4 and field 13 for version 4.
        CurrentECUInfo.description = ECUDef(arrayEntry)
        ecuDefDatabase.Add(CurrentECUInfo)
        Return True
    End Function

    ''' <summary>
    ''' Field 1 is the handle and field 2 the description. A duplicate handle returns False, which
    ''' aborts the load.
    ''' </summary>
    Private Function AddNetworkDBEntry(ByVal lineEntry As String) As Boolean
        Dim networkDef() As String
        Dim currentNetworkInfo As New NetworkDBDef
        Dim arrayEntry As Integer = 1
        Dim fileName As String = ""

        networkDef = lineEntry.Split(",")
        currentNetworkInfo.networkHandle = networkDef(arrayEntry)
        For Each networkEntry As NetworkDBDef In networkDatabase
            If networkEntry.networkHandle = currentNetworkInfo.networkHandle Then
                MsgBox("Network '" & networkEntry.networkHandle & "' has already been defined!", , "Database Error!")
                Return False
            End If
        Next
        arrayEntry += 1
        currentNetworkInfo.networkDescription = networkDef(arrayEntry)
        arrayEntry += 1
        networkDatabase.Add(currentNetworkInfo)
        Return True
    End Function

    ''' <summary>
    ''' Field 1 is the address and field 2 the PID. Returns False only for an unreadable address.
    ''' Duplicate addresses and bad PIDs show a message, return True and add nothing.
    ''' </summary>
    Private Function AddPropPIDEntry(ByVal lineEntry As String) As Boolean
        Dim propPIDDef() As String = lineEntry.Split(",")
        Dim preferredAddress As Byte

        If propPIDDef(1).Contains("0x") Then
            propPIDDef(1) = propPIDDef(1).Remove(0, 2)
            preferredAddress = ("&H" & propPIDDef(1))
        ElseIf IsNumeric(propPIDDef(1)) Then
            preferredAddress = (propPIDDef(1))
        Else
            MsgBox(lineEntry & " does not contain a valid address")
            Return False
        End If

        ' Created on the first PP_DEF row; it stays Nothing if the file has none.
        If IsNothing(propPIDTable) Then
            propPIDTable = New Hashtable
        End If

        ' The first definition for an address wins.
        If propPIDTable.ContainsKey(preferredAddress) Then
            MsgBox("PID table already contains address " & Hex(preferredAddress))
            Return True
        End If

        If propPIDDef(2).Length <> 3 Then
            MsgBox("PID must be 3 characters long")
            Return True
        End If

        If IsNumeric(propPIDDef(2)) Then
            ' Stored as text so leading zeros, as in "007", are kept.
            Dim nextPID As String = propPIDDef(2)
            ' Keys are boxed Byte values, and a Hashtable matches a boxed Byte only against
            ' another Byte, so lookups must pass the address as a Byte, not an Integer.
            propPIDTable.Add(preferredAddress, nextPID)
        Else
            MsgBox("PID value " & propPIDDef(2) & " is not numeric!")
            Return True
        End If
        Return True
    End Function

    ''' <summary>
    ''' lECU.Parent must not be Nothing. The network filter applies only when the parent handle is a
    ''' loaded network; otherwise entries from every network are considered. name 0 matches by
    ''' preferred address, any other name by NAME. The first match in file order wins, and Nothing
    ''' means no match.
    ''' </summary>
    Public Function GetECUHandleFromDatabase(ByVal lECU As ECUPartner) As String
        Dim eHandle As String = Nothing
        Dim networkInDB As Boolean = False
        If Not IsNothing(lECU.Parent.MyHandle) Then
            For Each nwEntry In networkDatabase
                If nwEntry.networkHandle = lECU.Parent.MyHandle Then
                    networkInDB = True
                    Exit For
                End If
            Next
        End If
        If Not networkInDB Then
            'This is the old version without any Parent net specified
            If lECU.name = 0 Then
                For Each ecuEntry In ecuDefDatabase
                    If ecuEntry.preferredAddress = lECU.address Then
                        eHandle = ecuEntry.ecuHandle
                        Exit For
                    End If
                Next
            Else
                'Only devices with manufacturer code 151 are also matched by their product family
                For Each ecuEntry In ecuDefDatabase
                    ' Entries with a zero nameMask never match by NAME. Otherwise every masked bit
                    ' of lECU.name must equal entry.name.
                    If ecuEntry.nameMask <> 0 And (lECU.name And ecuEntry.nameMask) = ecuEntry.name Then 'Reversed sequence of bivwise AND
                        ' With manufacturer code 151 and a product family in the entry, the
                        ' product family must also be equal. A mismatch moves on to the next entry
                        ' instead of ending the search.
                        If (Network.jGetManfCode(lECU.name) = Network.RAVEN_MC And ecuEntry.productFamily <> Nothing) And ecuEntry.productFamily <> Nothing Then
                            If Network.jGetProdFam(lECU.name) = ecuEntry.productFamily Then
                                eHandle = ecuEntry.ecuHandle
                                Exit For
                            End If
                        Else
                            eHandle = ecuEntry.ecuHandle
                            Exit For
                        End If
                    End If
                Next
            End If
        Else
            'This is the new version that checks for the Parent Network
            If lECU.name = 0 Then
                For Each ecuEntry In ecuDefDatabase
                    If (ecuEntry.preferredAddress = lECU.address) And lECU.Parent.MyHandle = ecuEntry.networkHandle Then
                        eHandle = ecuEntry.ecuHandle
                        Exit For
                    End If
                Next
            Else
                For Each ecuEntry In ecuDefDatabase
                    ' Same NAME rule as above, and the entry's network must also equal the
                    ' parent's handle.
                    If (ecuEntry.nameMask <> 0) And (lECU.name And ecuEntry.nameMask) = ecuEntry.name And lECU.Parent.MyHandle = ecuEntry.networkHandle Then 'Reversed sequence of bivwise AND
                        If (Network.jGetManfCode(lECU.name) = Network.RAVEN_MC And ecuEntry.productFamily <> Nothing) And ecuEntry.productFamily <> Nothing Then
                            If Network.jGetProdFam(lECU.name) = ecuEntry.productFamily Then
                                eHandle = ecuEntry.ecuHandle
                                Exit For
                            End If
                        Else
                            eHandle = ecuEntry.ecuHandle
                            Exit For
                        End If
                    End If
                Next
            End If
        End If
        Return eHandle
    End Function

    ''' <summary>
    ''' Uses the same matching rules as GetECUHandleFromDatabase but returns the description.
    ''' </summary>
    Public Function GetECUDescriptionFromDatabase(ByVal lECU As ECUPartner) As String
        Dim description As String = Nothing
        Dim networkInDB As Boolean = False
        If Not IsNothing(lECU.Parent.MyHandle) Then
            For Each nwEntry In networkDatabase
                If nwEntry.networkHandle = lECU.Parent.MyHandle Then
                    networkInDB = True
                    Exit For
                End If
            Next
        End If
        If Not networkInDB Then
            'This is the old version without any Parent Net Specified
            If lECU.name = 0 Then
                For Each ecuEntry In ecuDefDatabase
                    If ecuEntry.preferredAddress = lECU.address Then
                        description = ecuEntry.description
                        Exit For
                    End If
                Next
            Else
                For Each ecuEntry In ecuDefDatabase
                    If ecuEntry.nameMask <> 0 And (lECU.name And ecuEntry.nameMask) = ecuEntry.name Then 'Reversed sequence of bivwise AND
                        If (Network.jGetManfCode(lECU.name) = Network.RAVEN_MC And ecuEntry.productFamily <> Nothing) And ecuEntry.productFamily <> Nothing Then
                            If Network.jGetProdFam(lECU.name) = ecuEntry.productFamily Then
                                description = ecuEntry.description
                                Exit For
                            End If
                        Else
                            description = ecuEntry.description
                            Exit For
                        End If
                    End If
                Next
            End If
        Else
            'This is the new version with the Parent Net Specified
            If lECU.name = 0 Then
                For Each ecuEntry In ecuDefDatabase
                    If (ecuEntry.preferredAddress = lECU.address) And lECU.Parent.MyHandle = ecuEntry.networkHandle Then
                        description = ecuEntry.description
                        Exit For
                    End If
                Next
            Else
                For Each ecuEntry In ecuDefDatabase
                    If ecuEntry.nameMask <> 0 And (lECU.name And ecuEntry.nameMask) = ecuEntry.name And lECU.Parent.MyHandle = ecuEntry.networkHandle Then 'Reversed sequence of bivwise AND
                        If (Network.jGetManfCode(lECU.name) = Network.RAVEN_MC And ecuEntry.productFamily <> Nothing) And ecuEntry.productFamily <> Nothing Then
                            If Network.jGetProdFam(lECU.name) = ecuEntry.productFamily Then
                                description = ecuEntry.description
                                Exit For
                            End If
                        Else
                            description = ecuEntry.description
                            Exit For
                        End If
                    End If
                Next
            End If
        End If

        'If ECU Description is not found and address has not been claimed, we can use the OEM proprietary table
        'OEM proprietary addresses are only defined for 0-59 and 240-255
        If (description = Nothing) And (lECU.addressClaimed = False) Then
            ' An empty description also equals Nothing here, so an entry with an empty description
            ' falls back to proprietaryAddressTable as well. The fallback is used only while lECU.addressClaimed
            ' is False.
            description = proprietaryAddressTable.GetDescriptionFromElriLor(lECU.address)
        End If
        Return description
    End Function

    <CLSCompliant(False)>
    Public Function GetECUHandleFromDatabase(ByVal address As Byte, Optional ByVal networkID As Network = Nothing) As String
        Dim eHandle As String = Nothing
        Dim networkInDB As Boolean = False
        If Not IsNothing(networkID) Then
            For Each nwEntry In networkDatabase
                If nwEntry.networkHandle = networkID.MyHandle Then
                    networkInDB = True
                    Exit For
                End If
            Next
        End If
        If Not networkInDB Then
            'This is the old version without any Parent net specified
            For Each ecuEntry In ecuDefDatabase
                If ecuEntry.preferredAddress = address Then
                    eHandle = ecuEntry.ecuHandle
                    Exit For
                End If
            Next
        Else
            'This is the new version that looks for the Parent Net
            For Each ecuEntry In ecuDefDatabase
                If (ecuEntry.preferredAddress = address) And networkID.MyHandle = ecuEntry.networkHandle Then
                    eHandle = ecuEntry.ecuHandle
                    Exit For
                End If
            Next
        End If
        Return eHandle
    End Function
End Module
