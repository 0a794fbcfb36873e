''' <summary>
''' Reads an Intel HEX file (record types 00-05) into a HexFileInfoClass, and writes memory
''' blocks back out as Intel HEX. 002 and 003 both compile this one file against their own
''' FlashDef. Lines before the first record are the file's header, one key=value a line: every
''' pair goes into configStringToDataTable (ECU P/N, MN, FC, ...), "Software Version" also sets
''' softwareVersion and "Boot Load" = 1 asks for the boot-load command.
''' </summary>
Public Module LoadHexFile
    Public Const SOFTWARE_VERSION_KEY As String = "Software Version"
    Public Const BOOT_LOAD_KEY As String = "Boot Load"

    Public Sub ReadFileIntoList(ByVal path As String, ByVal lines As List(Of String))
        If File.Exists(path) Then
            For Each line As String In File.ReadAllLines(path)
                If line.Trim() <> "" Then lines.Add(line)
            Next
        End If
    End Sub

    ''' <summary>Parses the lines of a file; Nothing when a record is malformed or fails its checksum.</summary>
    Public Function LoadIntelHexFileToServiceToolMemory(ByVal lines As List(Of String), ByVal path As String) As HexFileInfoClass
        Dim info As New HexFileInfoClass
        info.configStringToDataTable = New Hashtable
        Dim baseAddress As UInteger = 0
        Dim regions As Array = FlashDef.GetFlashRegions
        Dim flash As HexFileInfoClass.FlashMemoryInfo = info.Flash
        flash.numOfRegions = regions.GetLength(0)
        ReDim flash.banksToErase(flash.numOfRegions - 1)
        For i As Integer = 0 To flash.numOfRegions - 1
            flash.regions(i, 0) = CInt(regions(i, 0))
            flash.regions(i, 1) = CInt(regions(i, 1))
        Next
        info.Flash = flash

        For Each rawLine As String In lines
            Dim line As String = rawLine.Trim()
            If Not line.StartsWith(":") Then
                ' Header lines count only before the first record.
                Dim pair As String() = line.Split(New Char() {"="c}, 2)
                If info.ProgrammingData.Count > 0 OrElse pair.Length <> 2 Then Return Nothing
                info.configStringToDataTable(pair(0).Trim()) = pair(1).Trim()
                Continue For
            End If
            Dim record((line.Length - 1) \ 2 - 1) As Byte
            Dim recordSum As Integer = 0
            Try
                For i As Integer = 0 To record.Length - 1
                    record(i) = Convert.ToByte(line.Substring(1 + 2 * i, 2), 16)
                    recordSum += record(i)
                Next
            Catch ex As FormatException
                Return Nothing
            End Try
            If record.Length < 5 OrElse record.Length <> record(0) + 5 OrElse (recordSum And &HFF) <> 0 Then Return Nothing
            Dim data(record(0) - 1) As Byte
            Array.Copy(record, 4, data, 0, data.Length)
            Select Case record(3)
                Case 0
                    Dim lineData As New HexFileInfoClass.ProgramLineData
                    lineData.address = baseAddress + ((CUInt(record(1)) << 8) Or record(2))
                    lineData.length = CUInt(data.Length)
                    lineData.data = data
                    info.ProgrammingData.Add(lineData)
                    info.totalByteCount += data.Length
                    For Each b As Byte In data
                        info.dataChecksum = (info.dataChecksum + b) And &HFFFFFFFFUL
                    Next
                    For i As Integer = 0 To flash.numOfRegions - 1
                        If lineData.address <= CUInt(regions(i, 1)) AndAlso lineData.address + lineData.length - 1 >= CUInt(regions(i, 0)) Then flash.banksToErase(i) = 1
                    Next
                Case 1
                    Exit For
                Case 2
                    baseAddress = ((CUInt(data(0)) << 8) Or data(1)) << 4
                Case 4
                    baseAddress = ((CUInt(data(0)) << 8) Or data(1)) << 16
                Case 3, 5
                    ' Start addresses are not programmed.
                Case Else
                    Return Nothing
            End Select
        Next

        If info.configStringToDataTable.ContainsKey(SOFTWARE_VERSION_KEY) Then info.softwareVersion = CStr(info.configStringToDataTable(SOFTWARE_VERSION_KEY))
        info.SendBLCommand = CStr(info.configStringToDataTable(BOOT_LOAD_KEY)) = "1"
        Return info
    End Function

    ''' <summary>Splits each block into records of at most recordSize bytes.</summary>
    Public Function Reformat_Record_Data(ByVal blocks As List(Of HexFileInfoClass.ProgramLineData), ByVal recordSize As Integer) As List(Of HexFileInfoClass.ProgramLineData)
        Dim records As New List(Of HexFileInfoClass.ProgramLineData)
        For Each block In blocks
            For offset As Integer = 0 To CInt(block.length) - 1 Step recordSize
                Dim record As New HexFileInfoClass.ProgramLineData
                record.address = block.address + CUInt(offset)
                record.length = CUInt(Math.Min(recordSize, CInt(block.length) - offset))
                ReDim record.data(CInt(record.length) - 1)
                Array.Copy(block.data, offset, record.data, 0, record.data.Length)
                records.Add(record)
            Next
        Next
        Return records
    End Function

    ''' <summary>
    ''' Writes the records as Intel HEX data records, each upper address half announced by an
    ''' extended linear address record, and the end-of-file record when writeEof is set.
    ''' </summary>
    Public Sub Make_IntelRecord_File(ByVal fileName As String, ByVal records As List(Of HexFileInfoClass.ProgramLineData), ByVal append As Boolean, ByVal writeEof As Boolean)
        Using writer As New StreamWriter(fileName, append)
            Dim upper As Long = -1
            For Each record In records
                If (record.address >> 16) <> upper Then
                    upper = record.address >> 16
                    writer.WriteLine(FormatRecord(0, 4, {CByte(upper >> 8), CByte(upper And &HFF)}))
                End If
                writer.WriteLine(FormatRecord(CInt(record.address And &HFFFF), 0, record.data))
            Next
            If writeEof Then writer.WriteLine(FormatRecord(0, 1, {}))
        End Using
    End Sub

    Private Function FormatRecord(ByVal address As Integer, ByVal recordType As Byte, ByVal data As Byte()) As String
        Dim bytes(3 + data.Length) As Byte
        bytes(0) = CByte(data.Length)
        bytes(1) = CByte(address >> 8)
        bytes(2) = CByte(address And &HFF)
        bytes(3) = recordType
        data.CopyTo(bytes, 4)
        Dim line As String = ":"
        Dim sum As Integer = 0
        For Each b As Byte In bytes
            line = line + b.ToString("X2")
            sum += b
        Next
        Return line + CByte((256 - (sum And &HFF)) And &HFF).ToString("X2")
    End Function
End Module
