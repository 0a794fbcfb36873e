Imports System.Drawing
Imports LongCanMsgLib
''' <summary>
''' Class used to parse the CAN message based on an input DBC file.
''' </summary>
Public Class CANParse

    ''' <summary>
    ''' Structure containing a CAN signal parsed from the DBC file.
    ''' </summary>
    Public Structure CANSignalObjectStruct
        ''' <summary>
        ''' dpStartBit and dpNumOfBits locate an optional separate fraction field; dpNumOfBits 0
        ''' means there is none.
        ''' </summary>
        Dim signalName As String : Dim numOfBits As Integer : Dim startBit As Integer : Dim dpStartBit As Integer : Dim dpNumOfBits As Integer : Dim signed As Boolean : Dim scaleFactor1 As Double : Dim offset1 As Double
        ''' <summary>
        ''' Decoded value = ((raw * scaleFactor1 + offset1) ^ exponent1 * scaleFactor2 + offset2) ^
        ''' exponent2.
        ''' </summary>
        Dim exponent1 As Double : Dim scaleFactor2 As Double : Dim offset2 As Double : Dim exponent2 As Double
        ''' <summary>
        ''' Color Enumeration, stored NumericValue(Integer) = Colors.X
        ''' </summary>
        Dim colorEnum As Hashtable
        ''' <summary>
        ''' String of units for this signal
        ''' </summary>
        Dim units As String
        ''' <summary>
        ''' Value Enumeration. Stored as NumericValue(Integer)= String
        ''' </summary>
        Dim valueEnum As Hashtable
        ''' <summary>
        ''' Flag to signify this is a 32-bit float value.
        ''' </summary>
        Dim isFloat As Boolean
        ''' <summary>
        ''' Flag to signify this signal uses Big Endian data bit indexing. Default is the index is a DBC VECTOR_Little Endian Format.
        ''' </summary>
        Dim useBigEndian As Boolean
    End Structure

    ''' <summary>
    ''' Structure containing all of the parsed signals for a specific command
    ''' </summary>
    Public Structure CommandTableObject
        ''' <summary>
        ''' Hashtable containing all of the Signal Objects. [signalName]=CANSignalobjectstruct
        ''' </summary>
        Dim signalTable As Hashtable
        ''' <summary>
        ''' String name of the command
        ''' </summary>
        Dim msgName As String
    End Structure

    ''' <summary>
    ''' Data type for the different entries in the DBC file.
    ''' </summary>
    Public Enum DBCDataType
        ''' <summary>
        ''' ProcessDBCLine stores BA_ after each BO_ line and accepts SG_ lines only while
        ''' lastCategory holds it.
        ''' </summary>
        UNKNOWN_ = 0
        BO_ = 1
        SG_ = 2
        BA_ = 3
    End Enum

    ''' <summary>
    ''' Structure containing the PGN information - sub-commands, command names, etc.
    ''' </summary>
    Public Structure PGNStruct
        ''' <summary>
        ''' String name of the PGN.
        ''' </summary>
        Dim name As String
        ''' <summary>
        ''' Numbers of command bytes used by the commands of this PGN
        ''' </summary>
        Dim numOfCmdBytes() As Integer
        ''' <summary>
        ''' Command Byte Table. Hash Table [CmdByte2+CmdByte1+CmdByte0]= CommandTableObject.
        ''' </summary>
        Dim commandByteTable As Hashtable
        ''' <summary>
        ''' Flag signifying that this PGN uses fast packet protocol
        ''' </summary>
        Dim usesFastPacket As Boolean
    End Structure

    ''' <summary>
    ''' Structure of the parsed CAN signal.
    ''' </summary>
    Public Structure ParsedSignalStruct
        ''' <summary>
        ''' String name of the PGN contained in the CAN message
        ''' </summary>
        Dim PGN As String
        ''' <summary>
        ''' Parsed signal name from the CAN signal
        ''' </summary>
        Dim signalName As String
        ''' <summary>
        ''' Parsed double value of the signal after scaling
        ''' </summary>
        Dim value As Double
        ''' <summary>
        ''' Parsed string units for the signal
        ''' </summary>
        Dim units As String
        ''' <summary>
        ''' Parsed string enumeration if it exists for that specific value within the signal number range
        ''' </summary>
        Dim valueEnum As String
        ''' <summary>
        ''' Time the message was received.
        ''' </summary>
        Dim time As Double
        ''' <summary>
        ''' Default color for this signal.
        ''' </summary>
        Dim color As System.Drawing.Color
    End Structure

    ''' <summary>
    ''' Adds a sub-message entry.  Parse the line into info required, then build the table if it doesn't exist.
    ''' </summary>
    ''' <param name="lineEntry">string containing PGN and cmd bytes</param>
    Public Sub AddMsgTableEntry(ByVal lineEntry As String)
        Dim msgParameters(50) As String
        Dim newCANSignal As New CANSignalObjectStruct
        Dim pgnNum As UInt32 = 0
        Dim index As Integer
        Dim size As Integer
        Dim commandByteArray(4) As Integer
        Dim cmdNum As UInt32 = 0
        Dim numberOfCommandBytes As Integer
        Dim msgName As String = ""
        Dim hashKey As String
        Dim destECUHandle As String
        Dim sourceECUHandle As String
        Dim newData(8) As Byte

        ' Field layout: field 0 is not read; 1 is the hex PGN; 2 and 3 are key parts; 4 is the
        ' message name; 5 is the command byte count; 6-9 are command bytes; 10 is the signal name;
        ' 11 is the bit count or "float32"; 12 is the start bit; 13 and 14 are fraction bits and
        ' fraction start bit; 15 is signed; 16-21 are scale, offset and exponent for both stages.
        ' Then come color, units, value list, size and big endian. Val ignores culture, stops at
        ' the first non-numeric character and returns 0 for an empty field.
        msgParameters = lineEntry.Split(","c)

        cmdNum = 0
        index = 1
        pgnNum = CUInt(String.Concat("&H", UCase(msgParameters(index))))

        index += 1
        If (Not (msgParameters(index) Is Nothing)) Then
            sourceECUHandle = msgParameters(index)
        Else
            sourceECUHandle = "_XXX"
        End If

        index += 1
        If (Not (msgParameters(index) Is Nothing)) Then
            destECUHandle = msgParameters(index)
        Else
            destECUHandle = "_XXX"
        End If

        index += 1
        If (Not (msgParameters(index) Is Nothing)) Then
            msgName = msgParameters(index)
        Else
            msgName = ""
        End If

        index += 1
        numberOfCommandBytes = Val(msgParameters(index))

        index += 1
        For cnt = 0 To numberOfCommandBytes - 1

            If (msgParameters(index + cnt).StartsWith("0x")) Then
                msgParameters(index + cnt) = msgParameters(index + cnt).Substring(2)
                commandByteArray(cnt) = Val(String.Concat("&H", UCase(msgParameters(index + cnt))))
            Else
                commandByteArray(cnt) = Val(msgParameters(index + cnt))
            End If
            ' Command bytes combine big-endian: 0x12 then 0x34 gives cmdNum &H1234 (4660). A "0x"
            ' prefix marks hex; otherwise the byte is decimal. More than four bytes would overflow
            ' the UInt32.
            cmdNum = (cmdNum * 256) + CUInt(commandByteArray(cnt))
        Next

        ' The command byte area always takes four fields, whatever the count.
        index = index + 4

        newCANSignal.signalName = msgParameters(index)

        index += 1
        If (IsNumeric(msgParameters(index))) Then
            newCANSignal.numOfBits = Val(msgParameters(index))
            newCANSignal.isFloat = False
        ElseIf (msgParameters(index) = "float32") Then
            newCANSignal.numOfBits = 32
            newCANSignal.isFloat = True
        Else
            MsgBox("Number of Bits must be a valid integer for 'float32'")
            Exit Sub
        End If

        index += 1
        newCANSignal.startBit = Val(msgParameters(index))

        index += 1
        newCANSignal.dpNumOfBits = Val(msgParameters(index))

        index += 1
        newCANSignal.dpStartBit = Val(msgParameters(index))

        index += 1
        ' Any nonzero value marks the signal as signed.
        newCANSignal.signed = (Val(msgParameters(index)) <> 0)

        index += 1
        newCANSignal.scaleFactor1 = Val(msgParameters(index))

        index += 1
        newCANSignal.offset1 = Val(msgParameters(index))

        index += 1
        ' Exponent fields must hold 1 for a linear signal. An empty field gives 0, and x^0 turns
        ' every decoded value into 1.
        newCANSignal.exponent1 = Val(msgParameters(index))

        index += 1
        newCANSignal.scaleFactor2 = Val(msgParameters(index))

        index += 1
        newCANSignal.offset2 = Val(msgParameters(index))

        index += 1
        newCANSignal.exponent2 = Val(msgParameters(index))

        index += 1
        newCANSignal.colorEnum = New Hashtable
        newCANSignal.colorEnum.Clear()
        If (Not (msgParameters(index) Is Nothing)) Then
            ' A quoted field starts a list that runs across the following comma fields, up to the
            ' field holding the closing quote. "N = code" keys the color by decimal N, or by hex N
            ' when N is not decimal ("1F = R" gives key 31). Duplicate keys show a message and
            ' keep the first.
            If (msgParameters(index).Contains("""")) Then
                Dim ctr = index
                Dim Line As String
                msgParameters(index) = msgParameters(index).Trim(""""c)
                Do

                    Line = msgParameters(index)
                    If (Line.Contains("=")) Then

                        Dim Val = Line.Split("="c)
                        If (Val.Length = 2) Then
                            Val(0) = Val(0).Trim(" "c)
                            Val(1) = Val(1).Trim(" "c)
                            Val(1) = Val(1).Trim(""""c)
                            Dim newColor As Color = GetColorFromDefString(Val(1))

                            If (IsNumeric(Val(0))) Then
                                If (newCANSignal.colorEnum.ContainsKey(CInt(Val(0)))) Then
                                    MsgBox("Enumeration Color " & Line & " already contains value " & CInt(Val(0)) & "in signal " & newCANSignal.signalName & "!")
                                Else
                                    newCANSignal.colorEnum.Add(CInt(Val(0)), newColor)
                                End If
                            Else
                                If (IsNumeric("&h" & Val(0))) Then
                                    If (newCANSignal.colorEnum.ContainsKey(CInt("&h" & Val(0)))) Then
                                        MsgBox("Enumeration Color " & Line & " already contains value " & CInt("&H" & Val(0)) & "in signal " & newCANSignal.signalName & "!")
                                    Else
                                        newCANSignal.colorEnum.Add(CInt("&h" & Val(0)), newColor)
                                    End If
                                Else
                                    MsgBox("Value enumerations must be in format [Num] = [Text/Enum] for signal " & newCANSignal.signalName & "!")
                                End If

                            End If
                        Else
                            MsgBox("Enumeration Color " & Line & " cannot contain more than 1 '=' for entry " & newCANSignal.signalName & "!")
                        End If
                    Else

                        Try
                            Dim newColor As System.Drawing.Color
                            newColor = GetColorFromDefString(Line.Trim(""""c))
                            ' Entries without "=" are keyed by their position in the list,
                            ' starting at 0.
                            newCANSignal.colorEnum.Add(index - ctr, newColor)
                        Catch ex As Exception
                        End Try
                    End If

                    index += 1
                Loop Until (Line.Contains(""""))
            Else
                'Figure out what color to use for this signal.
                Try
                    ' A single unquoted code is stored under key 0 and applies to every value. An
                    ' unknown code gives White.
                    Dim newColor = GetColorFromDefString(msgParameters(index))
                    newCANSignal.colorEnum.Add(0, newColor)
                    index += 1
                Catch ex As Exception

                End Try
            End If
        Else
            newCANSignal.colorEnum.Add(0, Color.White)
            index += 1
        End If

        If (Not (msgParameters(index) Is Nothing)) Then
            newCANSignal.units = msgParameters(index)
        End If

        index += 1
        ' The value list follows the same rules as the color list. An unquoted field leaves
        ' valueEnum Nothing, so decoded signals report an empty valueEnum rather than "Value Not
        ' Defined!".
        If (msgParameters(index).Contains("""")) Then

            Dim ctr = index
            Dim Line As String

            msgParameters(index) = msgParameters(index).Trim(""""c)

            newCANSignal.valueEnum = New Hashtable
            newCANSignal.valueEnum.Clear()

            Do
                Line = msgParameters(index)

                If (Line.Contains("=")) Then

                    Dim Val = Line.Split("="c)
                    If (Val.Length = 2) Then
                        Val(0) = Val(0).Trim(" "c)
                        Val(1) = Val(1).Trim(" "c)
                        Val(1) = Val(1).Trim(""""c)

                        If (IsNumeric(Val(0))) Then
                            If (newCANSignal.valueEnum.ContainsKey(CInt(Val(0)))) Then
                                MsgBox("Enumeration String " & Line & " already contains value " & CInt(Val(0)) & "in signal " & newCANSignal.signalName & "!")
                            Else
                                newCANSignal.valueEnum.Add(CInt(Val(0)), Val(1))
                            End If
                        Else
                            If (IsNumeric("&h" & Val(0))) Then
                                If (newCANSignal.valueEnum.ContainsKey(CInt("&h" & Val(0)))) Then
                                    MsgBox("Enumeration String " & Line & " already contains value " & CInt("&H" & Val(0)) & "in signal " & newCANSignal.signalName & "!")
                                Else
                                    newCANSignal.valueEnum.Add(CInt("&h" & Val(0)), Val(1))
                                End If
                            Else
                                MsgBox("Value enumerations must be in format [Num] = [Text/Enum] for signal " & newCANSignal.signalName & "!")
                            End If

                        End If
                    Else
                        MsgBox("Enumeration String " & Line & " cannot contain more than 1 '=' for entry " & newCANSignal.signalName & "!")
                    End If
                Else
                    Try
                        newCANSignal.valueEnum.Add(index - ctr, Line.Trim(""""c))
                    Catch ex As Exception

                    End Try
                End If

                index += 1
            Loop Until (Line.Contains(""""))

        Else
            index += 1
        End If

        ' Size and the big endian flag are optional trailing fields. When they are absent, size is
        ' 0 and the signal is little endian.
        If (index < msgParameters.Length) Then

            If (Not (msgParameters(index) Is Nothing)) Then
                size = Val(msgParameters(index))
            Else
                size = 0
            End If

            index += 1
        End If

        If (index < msgParameters.Length) Then

            If (Not (msgParameters(index) Is Nothing) AndAlso (msgParameters(index) <> Nothing)) Then
                If (msgParameters(index) <> 0 And msgParameters(index) <> 1) Then
                    MsgBox("Big Endian must be set to 0 or 1 for entry " & newCANSignal.signalName & "!")
                End If
                newCANSignal.useBigEndian = (Val(msgParameters(index)) <> 0)
            Else
                newCANSignal.useBigEndian = False
            End If

            index += 1
        End If

        ' Signal names must be unique across the whole database, not only within one message. A
        ' duplicate drops the line before anything is added to the PGN table.
        If (Not (signalHashTable.ContainsKey(newCANSignal.signalName))) Then
            signalHashTable.Add(newCANSignal.signalName, size)
        Else
            MsgBox("Signal name " & newCANSignal.signalName & " already exists!", vbExclamation, "ERROR!")
            Exit Sub
        End If

        Dim newCommandTable As New CommandTableObject
        Dim newPgnStruct As New PGNStruct
        Dim newHashtable As New Hashtable
        newCommandTable.signalTable = New Hashtable
        ' Example: PGN field "ef00", field 3 "A" and field 2 "B" give "EF00.A.B". PGNs from &HF000
        ' up leave out field 3, for example "FEF1.B".
        hashKey = Hex(pgnNum)
        If (pgnNum < &HF000) Then
            hashKey = hashKey & "." & destECUHandle & "." & sourceECUHandle
        Else
            hashKey = hashKey & "." & sourceECUHandle
        End If

        If (pgnHashTable.ContainsKey(hashKey)) Then
            ' PGNStruct is a value type, so this is a copy. Its commandByteTable and the
            ' signalTables inside it are Hashtables shared with the stored entry, so anything
            ' added to them lands in pgnHashTable. A resized numOfCmdBytes array exists only in
            ' this copy until it is written back.
            newPgnStruct = DirectCast(pgnHashTable(hashKey), PGNStruct)
            If (newPgnStruct.commandByteTable.ContainsKey(cmdNum)) Then

                newHashtable = newPgnStruct.commandByteTable.Item(cmdNum).signalTable

                If (newHashtable.ContainsKey(newCANSignal.signalName)) Then
                    MsgBox("Signal name " & newCANSignal.signalName & " already exists!", vbExclamation, "ERROR!")
                    Exit Sub
                End If
                pgnHashTable(hashKey).commandByteTable(cmdNum).signalTable.Add(newCANSignal.signalName, newCANSignal)
            Else
                ' Each new command byte length is recorded once per PGN, so lookups try it.
                ' Lengths already listed are not repeated.
                Dim foundCommandNumLength As Boolean = False
                For cnt As Integer = 0 To newPgnStruct.numOfCmdBytes.Length - 1
                    If (newPgnStruct.numOfCmdBytes(cnt) = numberOfCommandBytes) Then
                        foundCommandNumLength = True
                        Exit For
                    End If
                Next
                If (foundCommandNumLength = False) Then
                    ReDim Preserve newPgnStruct.numOfCmdBytes(newPgnStruct.numOfCmdBytes.Length) 'make room for new entry
                    newPgnStruct.numOfCmdBytes(newPgnStruct.numOfCmdBytes.Length - 1) = numberOfCommandBytes 'add in new command byte length
                End If

                newCommandTable.signalTable.Add(newCANSignal.signalName, newCANSignal)
                newCommandTable.msgName = msgName
                newPgnStruct.commandByteTable.Add(cmdNum, newCommandTable)
                ' Writing the copy back is what keeps a newly added command byte length. Without
                ' it, lookups would never try that length.
                pgnHashTable(hashKey) = newPgnStruct
            End If
        Else
            newPgnStruct.commandByteTable = New Hashtable
            ReDim newPgnStruct.numOfCmdBytes(0)
            newPgnStruct.numOfCmdBytes(0) = numberOfCommandBytes

            ' The first line seen for a key names both the PGN and its command table. Later lines
            ' for new commands name only their own command table.
            newPgnStruct.name = msgName
            newCommandTable.msgName = msgName
            newCommandTable.signalTable.Add(newCANSignal.signalName, newCANSignal)
            newPgnStruct.commandByteTable.Add(cmdNum, newCommandTable)
            pgnHashTable.Add(hashKey, newPgnStruct)
        End If
    End Sub

    ''' <summary>
    ''' Adds a sub-message entry.  Parse the line into info required, then build the table if it doesn't exist.
    ''' </summary>
    ''' <param name="lineEntry">string containing PGN and cmd bytes</param>
    Public Sub AddMsgTableEntryLegacy(ByVal lineEntry As String)
        Dim msgParameters(50) As String
        Dim valEnumString As String
        Dim newCANSignal As New CANSignalObjectStruct
        Dim flagStartChar As Integer
        Dim comma As Integer
        Dim index As Integer
        Dim size As Byte
        Dim commandByteArray(4) As Integer
        Dim cmdNum As UInt32 = 0
        Dim numberOfCommandBytes As Integer
        Dim msgName As String = ""
        Dim pgn As UInt32
        Dim newData(8) As Byte

        msgParameters = lineEntry.Split(","c)

        cmdNum = 0
        index = 0
        ' Legacy layout: 0 is the hex PGN; 1 is the message name; 2 is the command byte count; 3-6
        ' are command bytes; 7 is the signal name; 8 is the bit count; 9-16 are byte positions; 17
        ' is the fraction byte count; 18 is skipped; 19 is a bit offset. Then come signed, both
        ' stages, one color code, units, a quoted value list and size. isFloat and useBigEndian
        ' are never set here.
        pgn = CUInt(String.Concat("&H", UCase(msgParameters(index))))

        index += 1
        If (Not (msgParameters(index) Is Nothing)) Then
            msgName = msgParameters(index)
        Else
            msgName = ""
        End If


        index += 1
        numberOfCommandBytes = Val(msgParameters(index))


        index += 1
        For cnt = 0 To numberOfCommandBytes - 1
            If (msgParameters(index + cnt).StartsWith("0x")) Then
                msgParameters(index + cnt) = msgParameters(index + cnt).Substring(2)
                commandByteArray(cnt) = Val(String.Concat("&H", UCase(msgParameters(index + cnt))))
            Else
                commandByteArray(cnt) = Val(msgParameters(index + cnt))
            End If
            cmdNum = (cmdNum * 256) + CUInt(commandByteArray(cnt))
        Next

        index = index + 4

        newCANSignal.signalName = msgParameters(index)

        index += 1
        newCANSignal.numOfBits = Val(msgParameters(index))

        index += 1
        If (newCANSignal.numOfBits >= 8) Then
            ' The start bit is the last of the signal's byte positions times 8: 16 bits with
            ' positions 2 and 3 gives 24. Under 8 bits, the first position is used.
            newCANSignal.startBit = Val(msgParameters(index + Fix(newCANSignal.numOfBits / 8) - 1)) * 8
        Else
            newCANSignal.startBit = CUInt(Val(msgParameters(index)) * 8)
        End If

        ' Positions go into a Byte array, so each one must be 0 to 255.
        newData(0) = Val(msgParameters(index))

        index += 1
        newData(1) = Val(msgParameters(index))

        index += 1
        newData(2) = Val(msgParameters(index))

        index += 1
        newData(3) = Val(msgParameters(index))

        index += 1
        newData(4) = Val(msgParameters(index))

        index += 1
        newData(5) = Val(msgParameters(index))

        index += 1
        newData(6) = Val(msgParameters(index))

        index += 1
        newData(7) = Val(msgParameters(index))

        index += 1
        newCANSignal.dpNumOfBits = Val(msgParameters(index)) * 8
        ' With k fraction bytes, the integer part keeps 8k bits and the fraction gets the rest.
        ' dpStartBit must be computed before numOfBits shrinks. Example: 24 bits, k = 1, positions
        ' 0, 1, 2 gives a 16-bit fraction at bit 16 and an 8-bit integer part at bit 0.
        If (newCANSignal.dpNumOfBits > 0) Then
            newCANSignal.dpNumOfBits = newCANSignal.numOfBits - newCANSignal.dpNumOfBits
            newCANSignal.dpStartBit = newData(Fix(newCANSignal.numOfBits / 8) - 1) * 8
            newCANSignal.numOfBits -= newCANSignal.dpNumOfBits
            newCANSignal.startBit = newData(Fix(newCANSignal.numOfBits / 8) - 1) * 8
        End If

        index += 1
        index += 1

        ' Field 19 is added after the position-based start bit.
        newCANSignal.startBit += Val(msgParameters(index))

        index += 1
        newCANSignal.signed = (Val(msgParameters(index)) <> 0)

        index += 1
        newCANSignal.scaleFactor1 = Val(msgParameters(index))

        index += 1
        newCANSignal.offset1 = Val(msgParameters(index))

        index += 1
        newCANSignal.exponent1 = Val(msgParameters(index))

        index += 1
        newCANSignal.scaleFactor2 = Val(msgParameters(index))

        index += 1
        newCANSignal.offset2 = Val(msgParameters(index))

        index += 1
        newCANSignal.exponent2 = Val(msgParameters(index))

        index += 1
        newCANSignal.colorEnum = New Hashtable
        newCANSignal.colorEnum.Clear()
        If (Not (msgParameters(index) Is Nothing)) Then
            Dim newColor = GetColorFromDefString(msgParameters(index))
            newCANSignal.colorEnum.Add(0, newColor)
        Else

            newCANSignal.colorEnum.Add(0, Color.White)
        End If

        index += 1
        If (Not (msgParameters(index) Is Nothing)) Then
            newCANSignal.units = msgParameters(index)
        End If

        index += 1
        ' The value list is taken from the raw line, from the first quote to the last comma, so it
        ' may span commas. The character just before the last comma, the closing quote, is
        ' dropped. Entries without "=" are keyed by position.
        flagStartChar = lineEntry.IndexOf("""")
        If (flagStartChar <> -1) Then
            valEnumString = lineEntry.Substring(flagStartChar)
            valEnumString = valEnumString.Remove(0, 1)

            comma = valEnumString.LastIndexOf(",")
            If (comma <> -1) Then
                valEnumString = valEnumString.Remove(comma - 1)
            End If

            msgParameters = valEnumString.Split(","c)

            newCANSignal.valueEnum = New Hashtable
            newCANSignal.valueEnum.Clear()
            For cnt = 0 To msgParameters.Length - 1
                If (msgParameters(cnt).Contains("=")) Then

                    Dim Val = msgParameters(cnt).Split("="c)
                    If (Val.Length = 2) Then

                        Val(0) = Val(0).Trim(" "c)
                        Val(1) = Val(1).Trim(" "c)

                        If (IsNumeric(Val(0))) Then
                            If (newCANSignal.valueEnum.ContainsKey(CInt(Val(0)))) Then
                                MsgBox("Enumeration String " & msgParameters(cnt) & " already contains value " & CInt(Val(0)) & "in signal " & newCANSignal.signalName & "!")
                            Else
                                newCANSignal.valueEnum.Add(CInt(Val(0)), Val(1))
                            End If
                        Else
                            If (IsNumeric("&h" & Val(0))) Then
                                If (newCANSignal.valueEnum.ContainsKey(CInt("&h" & Val(0)))) Then
                                    MsgBox("Enumeration String " & msgParameters(cnt) & " already contains value " & CInt("&H" & Val(0)) & "in signal " & newCANSignal.signalName & "!")
                                Else
                                    newCANSignal.valueEnum.Add(CInt("&h" & Val(0)), Val(1))
                                End If
                            Else
                                MsgBox("Value enumerations must be in format [Num] = [Text/Enum] for signal " & newCANSignal.signalName & "!")
                            End If

                        End If
                    Else
                        MsgBox("Enumeration String " & msgParameters(cnt) & " cannot contain more than 1 '=' for entry " & newCANSignal.signalName & "!")

                    End If
                Else
                    Try
                        newCANSignal.valueEnum.Add(cnt, msgParameters(cnt))
                    Catch ex As Exception

                    End Try
                End If

            Next
            flagStartChar = lineEntry.LastIndexOf("""")
            ' Size is read from the text after the last quote: "",5" becomes ",5", so field 1
            ' holds 5.
            valEnumString = lineEntry.Substring(flagStartChar)
            valEnumString = valEnumString.Remove(0, 1)

            msgParameters = valEnumString.Split(","c)
            If (1 < msgParameters.Length) Then

                If (Not (msgParameters(1) Is Nothing)) Then
                    size = Val(msgParameters(1))
                Else
                    size = 0
                End If

            End If

        Else
            ' Without a quoted list, the value list field is skipped and the next field is read as
            ' size.
            index += 1

            If (index < msgParameters.Length) Then

                If (Not (msgParameters(index) Is Nothing)) Then
                    size = Val(msgParameters(index))
                Else
                    size = 0
                End If

            End If
        End If

        Dim newCommandTable As New CommandTableObject
        Dim newPgnStruct As New PGNStruct
        Dim newHashtable As New Hashtable
        newCommandTable.signalTable = New Hashtable

        If (Not (signalHashTable.ContainsKey(newCANSignal.signalName))) Then
            signalHashTable.Add(newCANSignal.signalName, size)
        Else
            MsgBox("Signal name " & newCANSignal.signalName & " already exists!", vbExclamation, "ERROR!")
            Exit Sub
        End If

        ' Legacy keys are the UInt32 PGN, the form the PARSE_DB_VERSION lookups use. The string
        ' keys from AddMsgTableEntry form a separate set.
        If (Not (pgnHashTable.ContainsKey(pgn))) Then
            newPgnStruct.commandByteTable = New Hashtable
            ReDim newPgnStruct.numOfCmdBytes(0)
            newPgnStruct.numOfCmdBytes(0) = numberOfCommandBytes

            newPgnStruct.name = msgName
            newCommandTable.msgName = msgName
            newCommandTable.signalTable.Add(newCANSignal.signalName, newCANSignal)
            newPgnStruct.commandByteTable.Add(cmdNum, newCommandTable)
            pgnHashTable.Add(pgn, newPgnStruct)
        Else
            newPgnStruct = DirectCast(pgnHashTable(pgn), PGNStruct)
            If (newPgnStruct.commandByteTable.ContainsKey(cmdNum)) Then

                newHashtable = newPgnStruct.commandByteTable.Item(cmdNum).signalTable

                If (newHashtable.ContainsKey(newCANSignal.signalName)) Then
                    MsgBox("Signal name " & newCANSignal.signalName & " already exists!", vbExclamation, "ERROR!")
                    Exit Sub
                End If
                pgnHashTable(pgn).commandByteTable(cmdNum).signalTable.Add(newCANSignal.signalName, newCANSignal)
            Else
                Dim foundCommandNumLength As Boolean = False
                For cnt As Integer = 0 To newPgnStruct.numOfCmdBytes.Length - 1
                    If (newPgnStruct.numOfCmdBytes(cnt) = numberOfCommandBytes) Then
                        foundCommandNumLength = True
                        Exit For
                    End If

                Next
                If (foundCommandNumLength = False) Then
                    ReDim Preserve newPgnStruct.numOfCmdBytes(newPgnStruct.numOfCmdBytes.Length) 'make room for new entry
                    newPgnStruct.numOfCmdBytes(newPgnStruct.numOfCmdBytes.Length - 1) = numberOfCommandBytes 'add in new command byte length
                End If

                newCommandTable.signalTable.Add(newCANSignal.signalName, newCANSignal)
                newCommandTable.msgName = msgName
                pgnHashTable(pgn).commandByteTable.Add(cmdNum, newCommandTable)
                ' The command table was already added through the shared Hashtable on the line
                ' above. This write-back stores the resized numOfCmdBytes array.
                pgnHashTable(pgn) = newPgnStruct
            End If
        End If

    End Sub

    ''' <summary>
    ''' Takes a color code (optional L/D prefix for light/dark, then G, Y, B or R) and returns the matching color.
    ''' Unknown codes return White.
    ''' </summary>
    ''' <param name="colorString">Color code</param>
    Private Function GetColorFromDefString(ByVal colorString As String) As Color
        Dim calColor As Color

        ' The match ignores case, so "lg" and "LG" give the same color.
        Select Case UCase(colorString)
            Case "LG"
                calColor = Color.LightGreen
            Case "G"
                calColor = Color.Green
            Case "DG"
                calColor = Color.DarkGreen
            Case "LY"
                calColor = Color.LightYellow
            Case "Y"
                calColor = Color.Yellow
            Case "DY"
                calColor = Color.White
            Case "LB"
                calColor = Color.LightBlue
            Case "B"
                calColor = Color.Blue
            Case "DB"
                calColor = Color.DarkBlue
            Case "LR"
                calColor = Color.Orange
            Case "R"
                calColor = Color.Red
            Case "DR"
                calColor = Color.DarkOrange
            Case Else
                calColor = Color.White
        End Select
        Return calColor
    End Function

    ''' <summary>
    ''' Returns the number of Chars found in string OrigString
    ''' </summary>
    ''' <param name="OrigString">String in which Chars is to be searched for, in turn</param>
    ''' <param name="Chars">String to search for</param>
    ''' <param name="CaseSensitive">Optional - defaults to False, if True then case-sensitive searching is done</param>
    Public Function CharCount(ByVal OrigString As String, ByVal Chars As String, Optional ByVal CaseSensitive As Boolean = False) As Long

        Dim lLen As Long
        Dim lLenC As Long
        Dim lCtr As Long
        Dim tmpChar As String

        Select Case OrigString
            Case ""
                CharCount = 0
                Exit Function
            Case Else
                lLen = Len(OrigString)
                lLenC = Len(Chars)
                Dim bComp As Byte = CByte(IIf(CaseSensitive, CompareMethod.Binary, CompareMethod.Text))

                ' Matches may overlap: "aaa" contains "aa" twice. The default text comparison
                ' ignores case.
                For lCtr = 1 To lLen - lLenC + 1
                    tmpChar = Mid(OrigString, lCtr, lLenC)
                    If StrComp(tmpChar, Chars, CType(bComp, CompareMethod)) = 0 Then
                        CharCount = CharCount + 1
                    End If
                Next lCtr
        End Select

    End Function

    ''' <summary>
    ''' Using a Parsed CAN Message, locates the database entry that matches the message's PGN, ECU and PGN name and returns the name
    ''' of the command defined for the message's command bytes.  If no definition is found, it returns an empty string,
    ''' which suggests that this CAN message's sub command information is undefined in the system, and can be skipped for decoding.
    ''' </summary>
    ''' <param name="msg">The LongCANMsg for the message being parsed.</param>
    ''' <returns>The string name of the command, or an empty string if it is unknown.</returns>
    Public Function GetPGNNameFromDB(ByRef msg As LongCANMsg) As String
        Dim hashKey As Object = Nothing
        Dim pgn As UInt32
        Dim ecuAdd, ecuSA As Integer
        Dim ecuStat As ECUPartner.ECUStatus
        Dim ecuName, sourceECUHandle As String

        Try

            If (msg.GetPGN = &HCB00) Then
                hashKey = Nothing
            End If

            If (CANDef.canDBVersion = CANDef.PARSE_DB_VERSION) Then
                ' Same search as in ParseCANMessage, but the first key keeps 18 bits of the
                ' shifted ID instead of 16. For ID &H18EF1234 both give &HEF12.
                hashKey = CUInt(Fix(msg.m_dwID >> 8) And &H3FFFF)
                If (Not (pgnHashTable.ContainsKey(hashKey))) Then
                    hashKey = CUInt(hashKey And &HFF00)

                    If (Not (pgnHashTable.ContainsKey(hashKey))) Then
                        hashKey = CUInt(Fix(msg.m_dwID And &HFFFFFF))
                    End If
                End If
            Else

                pgn = ((msg.m_dwID >> 8) And &H3FFFF)
                ecuName = Nothing
                sourceECUHandle = Nothing
                ecuSA = ((msg.m_dwID >> 0) And &HFF) 'Last byte is the SA. The lower 16 bits are the message ID, of which the first 8 of the last 16 bits is our SA
                ecuAdd = ((msg.m_dwID >> 8) And &HFF) 'Last byte is the SA. The lower 16 bits are the message ID, of which the first 8 of the last 16 bits is our SA

                'now check for DBC conditions
                'we have from the input message a pgn, ecuadd, and an ecuSA
                'all of these are included in this format
                If ((pgn And &HFFFF) < &HF000) Then
                    ' Clears the low byte so the key uses the PGN without its destination: &HEF12
                    ' becomes &HEF00.
                    pgn = (pgn And &HFF00)

                    ' Unlike ParseCANMessage, a message without a Parent gets no fallback key here
                    ' and returns "".
                    If (Information.IsNothing(msg.Parent)) Then
                        Return ""
                    End If
                    sourceECUHandle = msg.Parent.MyHandle

                    ecuStat = Nothing
                    ecuName = msg.Parent.Parent.GetECUHandleFromAddress(ecuAdd, ecuStat)
                    If (ecuStat = ECUPartner.ECUStatus.NOT_PRESENT) Then
                        ecuName = CANDef.GetECUHandleFromDatabase(ecuAdd, msg.Parent.Parent)
                    End If

                    If (Not (Information.IsNothing(sourceECUHandle)) And (Not (Information.IsNothing(ecuName)))) Then
                        hashKey = Hex(pgn) & "." & ecuName & "." & sourceECUHandle
                        If (pgnHashTable.ContainsKey(hashKey)) Then
                            GoTo startLookHere
                        End If
                    End If

                    If (Not (Information.IsNothing(sourceECUHandle))) Then
                        hashKey = Hex(pgn) & "." & "_XXX" & "." & sourceECUHandle
                        If (pgnHashTable.ContainsKey(hashKey)) Then
                            GoTo startLookHere
                        End If
                    End If
                    If (Not (Information.IsNothing(ecuName))) Then
                        hashKey = Hex(pgn) & "." & ecuName & "." & "_XXX"
                        If (pgnHashTable.ContainsKey(hashKey)) Then
                            GoTo startLookHere
                        End If
                    End If
                    hashKey = Hex(pgn) & "." & "_XXX" & "." & "_XXX"
                Else
                    If (Information.IsNothing(msg.Parent)) Then
                        Return ""
                    End If
                    sourceECUHandle = msg.Parent.MyHandle
                    If (Not (Information.IsNothing(sourceECUHandle))) Then
                        hashKey = Hex(pgn) & "." & sourceECUHandle
                        If (pgnHashTable.ContainsKey(hashKey)) Then
                            GoTo startLookHere
                        End If
                    End If
                    hashKey = Hex(pgn) & "." & "_XXX"
                End If
            End If

startLookHere:
            If (pgnHashTable.ContainsKey(hashKey)) Then
                Dim testPGN As PGNStruct
                'Now we have the PGN struct that matches the PGN. We need to verify the command bytes, if they exist.
                testPGN = Nothing
                Dim testCmd As UInt32 = 0

                testPGN = DirectCast(pgnHashTable(hashKey), PGNStruct)
                ' Uses the same command byte matching as ParseCANMessage and returns the msgName
                ' of the first command that matches.
                For byteCnt = 0 To testPGN.numOfCmdBytes.Length - 1
                    testCmd = 0
                    If (testPGN.numOfCmdBytes(byteCnt) > 0) And (msg.m_bDLC >= testPGN.numOfCmdBytes(byteCnt)) Then
                        For cmBytecnt = 0 To testPGN.numOfCmdBytes(byteCnt) - 1
                            testCmd = (testCmd * 256) + msg.m_bData(cmBytecnt)
                        Next
                    End If
                    If (testPGN.commandByteTable.Contains(testCmd)) Then
                        Return testPGN.commandByteTable.Item(testCmd).msgName
                    End If
                Next
                Return ""
            End If

            Return ""
        Catch
            If (NetworkMgt.DisplayDiagnosticMsgBox) Then
                MsgBox("Error in function 'GetPGNNameFromDB' in 'CANParse'", vbOKOnly, "Parsing Error!")
            End If
            Console.WriteLine("Error in function 'GetPGNNameFromDB' in 'CANParse'")
        End Try
        Return hashKey
    End Function

    ''' <summary>
    ''' Parse the CAN message structure under all possible PGN.Command definitions based on the CAN Message data using the Data Field. 
    ''' Check for possible PGN.Command formats from the most specific to the generic one.
    '''[PGN.ECU.NAME, PGN._XXX.NAME, PGN.ECU._XXX, PGN._XXX._XXX] for PDU1, [PGN.NAME, PGN._XXX] for PDU2
    ''' </summary>
    ''' <param name="parsedDataList">List of parsed data being populated by this function</param>
    ''' <param name="canMsgStruct_p">LongCANMsg</param>
    ''' <returns>False if the message was skipped as a single fast packet frame, otherwise True.</returns>
    Public Function ParseCANMessage(ByRef parsedDataList As List(Of ParsedSignalStruct), ByVal canMsgStruct_p As LongCANMsg) As Boolean
        Dim hashKey As Object = Nothing
        Dim pgnNum As UInt32
        Dim ecuAdd, ecuSA As Integer
        Dim ecuStat As ECUPartner.ECUStatus
        Dim ecuName, sourceECUHandle As String

        Dim parsedSigStruct As New ParsedSignalStruct

        ' True is also returned when no definition matched or an exception was swallowed. Only the
        ' fast packet skip returns False.
        ParseCANMessage = True
        Try

            'filter out multipacket data

            If (FastPacketProtocol.DoesPGNUseFastPacket(CANDef.GetPGN(canMsgStruct_p))) And (canMsgStruct_p.m_bDLC <= 8) Then
                ParseCANMessage = False
                Exit Function
            End If

            If (CANDef.canDBVersion = CANDef.PARSE_DB_VERSION) Then
                ' Keys are tried from most to least specific: bits 8-23 of the ID, then the same
                ' with its low byte cleared, then the lower 24 bits. Example: ID &H18EF1234 tries
                ' &HEF12, then &HEF00, then &HEF1234. All three must stay UInt32 to match the
                ' stored keys.
                hashKey = CUInt(Fix(canMsgStruct_p.m_dwID >> 8) And &HFFFF)
                If (Not (pgnHashTable.ContainsKey(hashKey))) Then
                    hashKey = CUInt(hashKey And &HFF00)
                    If (Not (pgnHashTable.ContainsKey(hashKey))) Then
                        hashKey = CUInt(Fix(canMsgStruct_p.m_dwID And &HFFFFFF))
                    End If
                End If

            Else 'now check for other variations based on the DBC file
                pgnNum = (CUInt(CANDef.GetPGN(canMsgStruct_p)))
                ecuName = Nothing
                sourceECUHandle = Nothing

                If (pgnNum = 129029) And (canMsgStruct_p.m_bDLC = 47) Then
                    pgnNum = 129029
                End If

                ' ecuAdd is bits 8-15 of the identifier, which for a PDU1 message is the
                ' destination address. ecuSA is the low byte, the source address.
                ecuAdd = ((canMsgStruct_p.m_dwID >> 8) And &HFF) 'Last byte is the SA. The lower 16 bits are the message ID, of which the first 8 of the last 16 bits is our SA
                ecuSA = ((canMsgStruct_p.m_dwID >> 0) And &HFF) 'Last byte is the SA. The lower 16 bits are the message ID, of which the first 8 of the last 16 bits is our SA
                'now check for DBC conditions
                'we have from the input message a pgn, ecuadd, and an ecuSA
                'all of these are included in this format
                If ((pgnNum And &HFFFF) < &HF000) Then

                    ' PDU1 PGNs try PGN.ECU.NAME, PGN._XXX.NAME, PGN.ECU._XXX and finally
                    ' PGN._XXX._XXX. The PGN part is Hex output, upper case with no leading zeros,
                    ' so stored keys must use the same form. Without a Parent, only the last form
                    ' is tried.
                    If (Not (Information.IsNothing(canMsgStruct_p.Parent))) Then

                        sourceECUHandle = canMsgStruct_p.Parent.MyHandle

                        ecuStat = Nothing
                        ' When the address is not a present partner, the handle comes from the
                        ' database instead.
                        ecuName = canMsgStruct_p.Parent.Parent.GetECUHandleFromAddress(ecuAdd, ecuStat)
                        If (ecuStat = ECUPartner.ECUStatus.NOT_PRESENT) Then
                            ecuName = CANDef.GetECUHandleFromDatabase(ecuAdd, canMsgStruct_p.Parent.Parent)
                        End If

                        If (Not (Information.IsNothing(sourceECUHandle)) And (Not (Information.IsNothing(ecuName)))) Then
                            hashKey = Hex(pgnNum) & "." & ecuName & "." & sourceECUHandle
                            If (pgnHashTable.ContainsKey(hashKey)) Then
                                GoTo startLookHere
                            End If
                        End If

                        If (Not (Information.IsNothing(sourceECUHandle))) Then
                            hashKey = Hex(pgnNum) & "." & "_XXX" & "." & sourceECUHandle
                            If (pgnHashTable.ContainsKey(hashKey)) Then
                                GoTo startLookHere
                            End If
                        End If
                        If (Not (Information.IsNothing(ecuName))) Then
                            hashKey = Hex(pgnNum) & "." & ecuName & "." & "_XXX"
                            If (pgnHashTable.ContainsKey(hashKey)) Then
                                GoTo startLookHere
                            End If
                        End If
                    End If

                    ' Set without checking, as the last fallback. The check after startLookHere
                    ' decides whether any definition exists.
                    hashKey = Hex(pgnNum) & "." & "_XXX" & "." & "_XXX"
                Else 'its a PDU2 PGN


                    ' PDU2 PGNs try PGN.NAME, then PGN._XXX.
                    If (Not (Information.IsNothing(canMsgStruct_p.Parent))) Then
                        sourceECUHandle = canMsgStruct_p.Parent.MyHandle
                        If (Not (Information.IsNothing(sourceECUHandle))) Then
                            hashKey = Hex(pgnNum) & "." & sourceECUHandle
                            If (pgnHashTable.ContainsKey(hashKey)) Then
                                GoTo startLookHere
                            End If
                        End If

                    End If
                    hashKey = Hex(pgnNum) & "." & "_XXX"

                End If

            End If
startLookHere:
            If (pgnHashTable.ContainsKey(hashKey)) Then
                'Now we have the PGN struct that matches the PGN. We need to verify the command bytes, if they exist.
                Dim testPGN As New PGNStruct
                Dim testCmd As UInt32 = 0
                Dim byteCnt As Integer
                Dim foundCmdByte As Boolean = False
                Dim tempSigInt As Integer
                Dim cmdIdx As Integer = 0
                Dim signalEnumerator As IDictionaryEnumerator
                Dim signalObject As CANSignalObjectStruct
                Dim rawSigVal As ULong
                Dim tempDouble As Double
                Dim numBits As Integer
                testPGN = DirectCast(pgnHashTable(hashKey), PGNStruct)
                ' Command byte lengths are tried in the order they were first added, and the first
                ' length whose value exists wins. The first that-many data bytes are combined
                ' big-endian: with length 2, data 01 02 gives testCmd 258. A length of 0, or a
                ' frame shorter than the length, leaves testCmd at 0. That matches the entry
                ' stored under command 0 for messages without command bytes.
                For byteCnt = 0 To testPGN.numOfCmdBytes.Length - 1
                    testCmd = 0
                    If (testPGN.numOfCmdBytes(byteCnt) > 0) And (canMsgStruct_p.m_bDLC >= testPGN.numOfCmdBytes(byteCnt)) Then
                        For cmBytecnt = 0 To testPGN.numOfCmdBytes(byteCnt) - 1
                            testCmd = (testCmd * 256) + canMsgStruct_p.m_bData(cmBytecnt)
                        Next
                    End If
                    ' Keys in commandByteTable are boxed UInt32. testCmd must stay UInt32, because
                    ' a Hashtable does not match a boxed Integer to a boxed UInt32 of the same
                    ' value.
                    If (testPGN.commandByteTable.Contains(testCmd)) Then
                        foundCmdByte = True
                        cmdIdx = testPGN.numOfCmdBytes(byteCnt)
                        Exit For
                    End If
                Next

                If (foundCmdByte) Then
                    foundCmdByte = False
                    signalEnumerator = testPGN.commandByteTable.Item(testCmd).signalTable.GetEnumerator
                    ' The enumerator walks a Hashtable, so signals are added in no defined order,
                    ' not in the order they were defined.
                    For tempSigInt = 0 To testPGN.commandByteTable.Item(testCmd).signalTable.Count - 1

                        Try
                            signalEnumerator.MoveNext()
                        Catch
                        End Try


                        signalObject = DirectCast(signalEnumerator.Value, CANSignalObjectStruct)

                        numBits = signalObject.numOfBits
                        rawSigVal = GetBitDataFromByteArray(canMsgStruct_p.m_bData, signalObject.startBit, numBits, signalObject.useBigEndian)

                        ' Float signals read the low 32 bits as a Single, using the byte order
                        ' from BitConverter. They skip sign handling, the fraction field and both
                        ' scaling stages.
                        If (signalObject.isFloat) Then
                            tempDouble = BitConverter.ToSingle(BitConverter.GetBytes(rawSigVal), 0)
                        Else
                            If (signalObject.signed = True) Then
                                Dim maxVal As Double = 0 'always unsigned int for exponent math

                                tempDouble = rawSigVal

                                ' maxVal is 2^(n-1), and raw values from it up fold into negatives:
                                ' 8 bits with raw 128 gives -128, raw 200 gives 200 - 256 = -56. With numBits outside
                                ' 1 to 64, maxVal stays 0 and subtracting 0 changes nothing.
                                If (numBits <= 64) And (numBits > 0) Then
                                    maxVal = (2 ^ (numBits - 1))
                                End If
                                If (tempDouble >= maxVal) Then
                                    tempDouble = tempDouble - (maxVal * 2)
                                End If
                            Else
                                tempDouble = rawSigVal
                            End If

                            ' The fraction field is scaled by the first stage only and added to
                            ' the magnitude of the integer part, whose sign is then reapplied. The
                            ' integer part gets no first-stage scaling here. Example: integer -3,
                            ' fraction raw 25, scaleFactor1 0.01, offset1 0, exponent1 1 gives
                            ' -3.25. The second stage then applies to the whole.
                            If (signalObject.dpNumOfBits > 0) Then
                                'must mask out the Dec portion
                                Dim tempDP As Double
                                numBits = signalObject.dpNumOfBits
                                rawSigVal = GetBitDataFromByteArray(canMsgStruct_p.m_bData, signalObject.dpStartBit, signalObject.dpNumOfBits, signalObject.useBigEndian)

                                tempDP = rawSigVal
                                'apply decimal stuff now
                                tempDP *= signalObject.scaleFactor1 'first class
                                tempDP += signalObject.offset1
                                tempDP = tempDP ^ signalObject.exponent1
                                'after applying scale/off/exp to DP, add that value to the signal
                                tempDP = tempDP + Math.Abs(tempDouble)
                                If (tempDouble < 0) Then 'if the signed # is negative
                                    tempDouble = -tempDP
                                Else
                                    tempDouble = tempDP
                                End If
                            Else
                                ' Example: raw 100 with stages (0.5, -10, 1) and (1, 0, 1) gives
                                ' 40. An exponent of 0 would turn every value into 1.
                                tempDouble *= signalObject.scaleFactor1 'first class
                                tempDouble += signalObject.offset1
                                tempDouble = tempDouble ^ signalObject.exponent1
                            End If

                            tempDouble *= signalObject.scaleFactor2 'second class
                            tempDouble += signalObject.offset2
                            tempDouble = tempDouble ^ signalObject.exponent2
                        End If

                        parsedSigStruct.value = tempDouble
                        parsedSigStruct.signalName = signalObject.signalName
                        parsedSigStruct.time = (canMsgStruct_p.m_dblTime)

                        ' cmdIdx 0 means the matched entry uses no command bytes, so the PGN
                        ' string carries no command suffix.
                        If (cmdIdx = 0) Then
                            If (CANDef.canDBVersion = CANDef.PARSE_DB_VERSION) Then
                                parsedSigStruct.PGN = Hex(hashKey)
                            Else
                                parsedSigStruct.PGN = hashKey.ToString.Split("."c)(0)
                            End If
                        Else
                            If (CANDef.canDBVersion = CANDef.PARSE_DB_VERSION) Then
                                parsedSigStruct.PGN = Hex(hashKey) & "." & Hex(testCmd)
                            Else
                                ' Rebuilds a 24-bit identifier string from the key's hex PGN, the
                                ' bits 8-15 byte and the source address. Example: "EF00" with
                                ' ecuAdd &H12 and ecuSA &H34 gives &HEF12, then &HEF1234, so
                                ' command 258 gives "EF1234.102".
                                Dim tempInt As UInt32 = CUInt(String.Concat("&H", hashKey.ToString.Split("."c)(0)))
                                tempInt = tempInt Or ecuAdd
                                tempInt = tempInt << 8
                                tempInt = tempInt Or ecuSA
                                parsedSigStruct.PGN = Hex(tempInt) & "." & Hex(testCmd)
                            End If

                        End If


                        If (Not (signalObject.units Is Nothing)) Then
                            parsedSigStruct.units = signalObject.units
                        Else
                            parsedSigStruct.units = ""
                        End If

                        If Not (signalObject.valueEnum Is Nothing) Then
                            ' CInt rounds half to even, so 2.5 looks up key 2 and 3.5 looks up key
                            ' 4. A value outside Integer range makes CInt throw. The outer Catch
                            ' then ends this message, and the signals already added are kept.
                            If (signalObject.valueEnum.ContainsKey(CInt(tempDouble))) Then
                                parsedSigStruct.valueEnum = CStr(signalObject.valueEnum.Item(CInt(tempDouble)))
                            Else
                                parsedSigStruct.valueEnum = "Value Not Defined!"
                            End If
                        Else
                            parsedSigStruct.valueEnum = ""
                        End If

                        If Not (signalObject.colorEnum Is Nothing) Then
                            ' A single color entry is the default stored under key 0 and applies
                            ' to every value. With two or more entries, the color is looked up by
                            ' value, and White is used when the value is absent.
                            If (signalObject.colorEnum.Count > 1) Then
                                If (signalObject.colorEnum.ContainsKey(CInt(tempDouble))) Then
                                    parsedSigStruct.color = signalObject.colorEnum.Item(CInt(tempDouble))
                                Else
                                    parsedSigStruct.color = Color.White
                                End If
                            Else
                                parsedSigStruct.color = signalObject.colorEnum.Item(0)
                            End If

                        Else
                            parsedSigStruct.color = Color.White
                        End If

                        ' Add stores a copy of the structure, so reusing parsedSigStruct for the
                        ' next signal leaves earlier entries unchanged. Every field is reassigned
                        ' on each pass.
                        parsedDataList.Add(parsedSigStruct)

                    Next tempSigInt

                End If

            End If
        Catch

        End Try
        Return ParseCANMessage
    End Function

    ''' <summary>
    ''' Extracts the requested bit field from a byte array.
    ''' </summary>
    ''' <param name="data">Data bytes</param>
    ''' <param name="startBit">Index of the first bit</param>
    ''' <param name="bitLength">Number of bits</param>
    ''' <param name="useBigEndian">True to merge the bytes in big endian order</param>
    ''' <returns>The bit field, or 0 if it does not fit in the data</returns>
    Public Shared Function GetBitDataFromByteArray(ByRef data() As Byte, ByVal startBit As Integer, ByVal bitLength As Integer, Optional ByVal useBigEndian As Boolean = False) As ULong
        ' Get bytes out of structure and convert to a 64-bit value
        Dim returnLong As ULong = 0
        ' bitLength must be 0 to 64, the range covered by BitLengthMask, whose entry n is 2^n - 1.
        Dim totalShift As Integer
        Dim bitShift As Integer
        Dim dataIdx As Integer
        ' Check request of start and length of bits within byte array
        If (startBit + bitLength) > (data.Length * 8) Then
            ' Returns the unset function value, 0, so a field past the end of the array decodes as
            ' 0 rather than failing.
            Exit Function
        End If

        ' Ignore the lower (Start Bit mod 8) bits of the first byte
        bitShift = startBit Mod 8
        dataIdx = Math.Floor(startBit / 8)
        totalShift = 0
        ' Example: startBit 12 reads byte 1 shifted right by 4, taking its top 4 bits.
        returnLong = (data(dataIdx) >> (bitShift And &H7))
        dataIdx += 1

        ' 8 - bitshift bits were taken from the first byte
        totalShift += 8 - bitShift

        ' While length of merged bits is less than the position in bitLength
        While (bitLength > totalShift)
            ' If using big endian, merge by putting new byte in the least significant bit (>>)
            ' Else, use regular merge by putting new byte in most significant bit(<<)
            If (useBigEndian = True) Then
                returnLong = (returnLong << 8) Or data(dataIdx)
            Else
                ' Example: bytes &H34 then &H12, start 0, length 16 gives &H1234. The big endian
                ' merge gives &H3412.
                returnLong = returnLong Or (CULng(data(dataIdx)) << totalShift)
            End If
            dataIdx += 1
            totalShift += 8
        End While

        ' Mask to keep only the requested number of bits
        returnLong = returnLong And BitLengthMask(bitLength)
        Return returnLong
    End Function

    ''' <summary>
    ''' Array which contains all of the predefined bit masks.  Used to mask out the requested number of bits for returned values.
    ''' </summary>
    ''' <remarks>increases speed in parsing messages.</remarks>
    Private Shared BitLengthMask() As ULong =
        { _
            &H0ul, _
            &H1ul, _
            &H3ul, _
            &H7ul, _
            &HFul, _
            &H1Ful, _
            &H3Ful, _
            &H7Ful, _
            &HFFul, _
            &H1FFul, _
            &H3FFul, _
            &H7FFul, _
            &HFFFul, _
            &H1FFFul, _
            &H3FFFul, _
            &H7FFFul, _
            &HFFFFul, _
            &H1FFFFul, _
            &H3FFFFul, _
            &H7FFFFul, _
            &HFFFFFul, _
            &H1FFFFFul, _
            &H3FFFFFul, _
            &H7FFFFFul, _
            &HFFFFFFul, _
            &H1FFFFFFul, _
            &H3FFFFFFul, _
            &H7FFFFFFul, _
            &HFFFFFFFul, _
            &H1FFFFFFFul, _
            &H3FFFFFFFul, _
            &H7FFFFFFFul, _
            &HFFFFFFFFul, _
            &H1FFFFFFFFul, _
            &H3FFFFFFFFul, _
            &H7FFFFFFFFul, _
            &HFFFFFFFFFul, _
            &H1FFFFFFFFFul, _
            &H3FFFFFFFFFul, _
            &H7FFFFFFFFFul, _
            &HFFFFFFFFFFul, _
            &H1FFFFFFFFFFul, _
            &H3FFFFFFFFFFul, _
            &H7FFFFFFFFFFul, _
            &HFFFFFFFFFFFul, _
            &H1FFFFFFFFFFFul, _
            &H3FFFFFFFFFFFul, _
            &H7FFFFFFFFFFFul, _
            &HFFFFFFFFFFFFul, _
            &H1FFFFFFFFFFFFul, _
            &H3FFFFFFFFFFFFul, _
            &H7FFFFFFFFFFFFul, _
            &HFFFFFFFFFFFFFul, _
            &H1FFFFFFFFFFFFFul, _
            &H3FFFFFFFFFFFFFul, _
            &H7FFFFFFFFFFFFFul, _
            &HFFFFFFFFFFFFFFul, _
            &H1FFFFFFFFFFFFFFul, _
            &H3FFFFFFFFFFFFFFul, _
            &H7FFFFFFFFFFFFFFul, _
            &HFFFFFFFFFFFFFFFul, _
            &H1FFFFFFFFFFFFFFFul, _
            &H3FFFFFFFFFFFFFFFul, _
            &H7FFFFFFFFFFFFFFFul, _
            &HFFFFFFFFFFFFFFFFul _
        }

    ''' <summary>
    ''' Used to process a line in the DBC file.  BO_ lines start a new message, SG_ lines following them add signals
    ''' to that message.  Quicker to do it as we are parsing the DBC when loading it.
    ''' </summary>
    ''' <param name="lineEntry">DBC Line</param>
    ''' <param name="lastCategory">Reference to the last category processed.  Passed by ref so it can be updated here</param>
    ''' <param name="lastPGN">Reference to the last PGN processed.  Passed by ref so it can be updated here</param>
    ''' <remarks>should typically be used for different .dbc formats, but doesn't appear that either the BO_ or SG_ or at least not the spacing between parameters are different between versions.</remarks>
    <CLSCompliant(False)>
    Public Sub ProcessDBCLine(ByVal lineEntry As String, ByRef lastCategory As DBCDataType, ByRef lastPGN As UInt32)
        ' Fields are split on single spaces, so positions depend on exact spacing. In ' SG_ Speed
        ' : 0|16@1+ (0.5,-40) [0|0] "km/h"' the name is at 2, the layout at 4, factor and offset
        ' at 5, and the unit at 7. A multiplexer marker before the colon shifts them.
        Dim splitLine() As String = lineEntry.Split(" "c)
        ' BO_ lines may have leading spaces. SG_ lines must begin with exactly one space.
        If (lineEntry.TrimStart(" "c).StartsWith("BO_ ")) Then   'BO_ starts a new message definition.
            splitLine = lineEntry.TrimStart(" "c).Split(" "c)
            Dim tempMsg As UInt32 = splitLine(1)
            Dim newPGNStruct As New PGNStruct
            newPGNStruct.name = splitLine(2).TrimEnd(":"c)
            newPGNStruct.commandByteTable = New Hashtable
            ' Each DBC message gets a single command table under command 0 with a command byte
            ' length of 0, so lookups always compute testCmd 0 for it.
            ReDim newPGNStruct.numOfCmdBytes(0)
            newPGNStruct.numOfCmdBytes(0) = 0

            Dim cmdTableinst As New CommandTableObject
            Dim newHashtable As New Hashtable
            cmdTableinst.signalTable = New Hashtable
            Dim cmdNum As UInt32 = 0
            cmdTableinst.msgName = newPGNStruct.name
            newPGNStruct.commandByteTable.Add(cmdNum, cmdTableinst)

            ' The key is the BO_ identifier as a UInt32, the same type as the keys built in
            ' PARSE_DB_VERSION mode. A key of any other integer type would never be found. A
            ' repeated identifier makes Add throw, and nothing here catches it.
            pgnHashTable.Add(tempMsg, newPGNStruct)
            ' BA_ marks a BO_ as the last block start. SG_ lines are taken only while it holds and
            ' lastPGN is nonzero, so a message with identifier 0 gets no signals.
            lastCategory = DBCDataType.BA_
            lastPGN = tempMsg
        ElseIf (lineEntry.StartsWith(" SG_ ")) Then  'SG_ follows the BO_ , internal lines pertaining to that BO_ starting line.
            If (lastCategory = DBCDataType.BA_ And (lastPGN > 0)) Then 'if the last line started a message then we are now adding signals. Otherwise it is a SG_ entry we can skip.
                Dim newPGNStruct As PGNStruct = DirectCast(pgnHashTable.Item(lastPGN), PGNStruct)
                Dim cmdNum As UInt32 = 0
                Dim newHashtable As Hashtable = newPGNStruct.commandByteTable(cmdNum).signalTable

                Dim newCANSignal As New CANSignalObjectStruct
                newCANSignal.signalName = splitLine(2) 'name
                newCANSignal.units = (splitLine(7)).Trim(Chr(34))
                Dim valueStr() As String = splitLine(5).TrimStart(Chr(40)).TrimEnd(Chr(41)).Split(","c)
                ' CDbl uses the current culture's decimal separator, unlike the Val parsing used
                ' elsewhere in this class.
                newCANSignal.scaleFactor1 = CDbl(valueStr(0))
                newCANSignal.offset1 = CDbl(valueStr(1))
                ' The exponents and the second stage are set to identity, so only factor and
                ' offset apply.
                newCANSignal.exponent1 = 1
                newCANSignal.scaleFactor2 = 1
                newCANSignal.offset2 = 0
                newCANSignal.exponent2 = 1
                valueStr = (splitLine(4)).Split("@"c)
                splitLine = valueStr(0).Split("|"c)
                newCANSignal.startBit = CInt(splitLine(0))
                newCANSignal.numOfBits = CInt(splitLine(1))

                If (newHashtable.ContainsKey(newCANSignal.signalName)) Then
                    MsgBox("Signal name " & newCANSignal.signalName & " already exists!", vbExclamation, "ERROR!")
                Else
                    ' DBC signals are not registered in signalHashTable, so GetSignalInputIDField
                    ' returns 0 for them.
                    pgnHashTable(lastPGN).commandByteTable(cmdNum).signalTable.Add(newCANSignal.signalName, newCANSignal)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Takes a parsed signal name and returns the ID field (ushort) that contains that signal.
    ''' </summary>
    ''' <param name="signal">Signal name</param>
    Public Function GetSignalInputIDField(ByVal signal As String) As Integer
        Dim inputField As Integer = 0
        ' Unknown names return 0, the same value as a signal defined with size 0.
        If (signalHashTable.ContainsKey(signal)) Then
            inputField = signalHashTable.Item(signal)
        End If

        Return inputField
    End Function

    ''' <summary>
    ''' Adds a DTC description entry.
    ''' </summary>
    ''' <param name="lineEntry">string containing ECU, DTC and description</param>
    Public Sub AddDTCDefinition(ByVal lineEntry As String)
        'C,ECU,p/m,dtc,message 
        'Output is stored as "ECU.msgWord"
        Dim totalSplitParams() As String
        Dim index As Integer = 1
        Dim keyString As String = Nothing
        Dim hexStr As String
        ' Example: "C,ENG,0x1F,5,Text" stores "Text" under "ENG.31.5". Hex codes become decimal,
        ' so 0x1F and 31 give the same key. Only field 4 is kept, so a description is cut at its
        ' first comma.
        totalSplitParams = lineEntry.Split(","c)

        If (Not (totalSplitParams(index) Is Nothing)) Then
            keyString = totalSplitParams(index)
        Else
            keyString = "_XXX"
        End If
        keyString = keyString & "."

        index += 1
        hexStr = totalSplitParams(index)
        If (hexStr.Contains("0x")) Then
            hexStr = hexStr.Replace("0x", "&H")
        End If

        If (IsNumeric(hexStr)) Then
            Dim intVal As UInt32 = CUInt(hexStr)
            keyString = keyString & intVal.ToString
            keyString = keyString & "."
            index += 1
            keyString = keyString & totalSplitParams(index)
            index += 1
            ' A repeated key keeps the first description.
            If (Not (dtcDescriptionTable.ContainsKey(keyString))) Then
                dtcDescriptionTable.Add(keyString, totalSplitParams(index))
            Else
                MsgBox("DTC " & totalSplitParams(2) & "." & totalSplitParams(3) & " already defined!")
            End If
        Else
            MsgBox("DTC " & totalSplitParams(2) & "." & totalSplitParams(3) & " is not a valid integer!")
        End If

    End Sub

    Public dtcDescriptionTable As New Hashtable

    Private pgnHashTable As New Hashtable
    Private signalHashTable As New Hashtable

    ''' <summary>
    ''' HashTable containing string name of the Signal String name = Bit index for use in getting the input value of
    ''' the signal from the database structure file.
    ''' </summary>
    ReadOnly Property SignalTable() As Hashtable
        Get
            ' Returns the live table, not a copy.
            Return signalHashTable
        End Get
    End Property

    ReadOnly Property pgnTable() As Hashtable
        Get
            ' Returns the live table, so changes made through it affect decoding.
            Return pgnHashTable
        End Get
    End Property

End Class
