''' <summary>
''' Stand-in for a device, not the project's code: one simulated J1939 ECU (an NCV or a profile
''' ECU) on the simulated CAN bus, described in the README section "Simulated ECUs". It claims an
''' address, answers the software and ECU ID requests by transport protocol, serves DM14/DM15/DM16 memory access,
''' the proprietary bootloader on F1 and the global update on PGN FFAF from its own memory, and
''' prints its state changes. Frames come in through OnFrame and go out through Send; one
''' background thread handles them in order.
''' </summary>
Public Class SimulatedECU
    Public Event Send(frame As LongCANMsg)

    Public Name As ULong
    Public PreferredAddress As Byte
    Public PartNumber As String
    Public SerialNumber As String
    Public Description As String = "ECU"
    Public BootVersion As String = "1.0"
    ''' <summary>Where the application's version sits: ASCII, ending at 00 or FF, 16 bytes at most.</summary>
    Public VersionAddress As UInteger = &H200
    ''' <summary>Erase regions, {first, last address}; region i is bit i of a global erase.</summary>
    Public Regions As New List(Of UInteger())
    ''' <summary>Sparse memory: an address it does not hold reads FF.</summary>
    Public ReadOnly Memory As New Dictionary(Of UInteger, Byte)
    ''' <summary>Spatial objects by (space &lt;&lt; 24) Or object number.</summary>
    Public ReadOnly Objects As New Dictionary(Of UInteger, Byte())
    Public Address As Byte = NullAddress

    Private Const NullAddress As Byte = &HFE
    Private Const ChecksumObject As UInteger = &HC0000001UI
    Private Shared ReadOnly NameFields() As ULong = {&H1FFFFFUL, &H7FFUL << 21, 7UL << 32, &H1FUL << 35, &HFFUL << 40, &H7FUL << 49, &HFUL << 56, 7UL << 60, 1UL << 63, &H1FUL << 16}
    Private ReadOnly inbox As New BlockingCollection(Of LongCANMsg)
    Private stopped As Boolean
    Private ReadOnly claims As New Dictionary(Of Byte, ULong)
    Private lastVersion As String

    Private Class Transfer
        Public Pgn As Integer
        Public Data() As Byte
        Public Peer As Byte
        Public Packets As Integer
        Public Bam As Boolean
        Public PerCts As Integer
        Public WindowEnd As Integer
        Public After As Action
    End Class
    Private ReadOnly txQueue As New Queue(Of Transfer)
    Private tx As Transfer
    Private txDeadline As Date
    Private ReadOnly rx As New Dictionary(Of Byte, Transfer)

    Private writeFrom As Integer = -1
    Private writeSpatial As Boolean
    Private writeAddress As UInteger
    Private globalSelected As Boolean
    Private segmentAddress As UInteger
    Private segmentLength As Integer
    Private associated As Boolean
    Private inBootloader As Boolean
    Private ReadOnly bootText As New StringBuilder
    Private hexBase As UInteger
    Private hexBytes As Integer

    Public ReadOnly Property SoftwareVersion As String
        Get
            Dim sb As New StringBuilder
            For i As UInteger = 0 To 15
                Dim b As Byte = ReadMemory(VersionAddress + i, 1)(0)
                If b = 0 OrElse b = &HFF Then Exit For
                sb.Append(ChrW(b))
            Next
            Return sb.ToString
        End Get
    End Property

    ''' <summary>The 32-bit sum of the bytes the memory holds.</summary>
    Public ReadOnly Property Checksum As UInteger
        Get
            Return CUInt(Memory.Values.Sum(Function(b) CLng(b)) And &HFFFFFFFFL)
        End Get
    End Property

    Public Sub Start()
        Dim worker As New Thread(AddressOf Run) With {.IsBackground = True, .Name = "SimECU " & SerialNumber}
        worker.Start()
    End Sub

    Public Sub [Stop]()
        stopped = True
    End Sub

    ''' <summary>Takes a copy of every frame on the bus; the worker thread handles it.</summary>
    Public Sub OnFrame(frame As LongCANMsg)
        If stopped Then Return
        Dim copy As LongCANMsg = Nothing
        LongCANMsg.CopyMsg(copy, frame)
        inbox.Add(copy)
    End Sub

    Private Sub Run()
        lastVersion = SoftwareVersion
        Log("version " & lastVersion & ", checksum " & Checksum.ToString("X8"))
        Claim(PreferredAddress)
        Dim frame As LongCANMsg = Nothing
        While Not stopped
            If inbox.TryTake(frame, 100) Then
                Try
                    Handle(frame)
                Catch ex As Exception
                    Log("error: " & ex.Message)
                End Try
            End If
            If tx IsNot Nothing AndAlso Date.Now > txDeadline Then
                Log("transport to " & tx.Peer.ToString("X2") & " timed out")
                NextTransfer()
            End If
        End While
    End Sub

    Private Sub Handle(f As LongCANMsg)
        If f.m_idType <> LongCANMsg.IDTypeEnum.Extended Then Return
        Dim sa As Byte = CByte(f.m_dwID And &HFF)
        Dim ps As Byte = CByte((f.m_dwID >> 8) And &HFF)
        Dim pf As Integer = (f.m_dwID >> 16) And &HFF
        Dim d() As Byte = f.m_bData
        If pf = &HEF AndAlso ps = &HF1 AndAlso sa = &H10 Then
            If associated OrElse Address = &HF1 Then Bootloader(f)
            Return
        End If
        If pf < &HF0 AndAlso ps <> Address AndAlso ps <> &HFF Then Return
        Select Case pf
            Case &HEE
                OnClaim(sa, BitConverter.ToUInt64(d, 0))
            Case &HEA
                OnRequest(sa, ps, d(0) Or CInt(d(1)) << 8 Or CInt(d(2)) << 16)
            Case &HEC
                OnTransportControl(sa, d)
            Case &HEB
                OnTransportData(sa, d)
            Case &HD9
                OnDM14(sa, d)
            Case &HD7
                If d(0) <= 7 Then OnDM16(sa, d.Skip(1).Take(d(0)).ToArray)
            Case &HEF
                If sa = &H10 AndAlso f.m_bDLC = 1 AndAlso d(0) = &HF1 Then
                    associated = True
                    Log("bootloader: answers on F1")
                End If
            Case &HFF
                If ps = &HAF Then OnGlobalUpdate(d.Take(f.m_bDLC).ToArray)
        End Select
    End Sub

#Region "Identity"
    Private Sub Claim(ByVal newAddress As Byte)
        Address = newAddress
        SendClaim()
        Log(If(Address = NullAddress, "cannot claim an address", "claimed address " & Address.ToString("X2")))
    End Sub

    Private Sub SendClaim()
        Put(&HEE, &HFF, BitConverter.GetBytes(Name))
    End Sub

    ''' <summary>A claim for the address this ECU holds is arbitrated by NAME: the lower wins.</summary>
    Private Sub OnClaim(sa As Byte, theirName As ULong)
        If theirName = Name Then Return
        claims(sa) = theirName
        If sa <> Address Then Return
        If theirName > Name Then
            SendClaim()
        ElseIf (Name >> 63) = 1 Then
            Claim(Enumerable.Range(128, 120).Select(Function(a) CByte(a)).FirstOrDefault(Function(a) Not claims.ContainsKey(a)))
        Else
            Claim(NullAddress)
        End If
    End Sub

    Private Sub OnRequest(sa As Byte, ps As Byte, pgn As Integer)
        Dim dest As Byte = If(ps = &HFF, CByte(&HFF), sa)
        ' Requests for any other PGN go unanswered here. A J1939 ECU answers a request sent to its
        ' own address for a PGN it does not support with a NACK on the acknowledgment PGN.
        Select Case pgn
            Case &HEE00
                SendClaim()
            Case &HFEDA
                ' Byte 0 is the field count; the application version is APP's third field.
                SendLong(pgn, Encoding.ASCII.GetBytes(ChrW(2) & "APP," & PartNumber & "," & SoftwareVersion & "*BLD," & PartNumber & "," & BootVersion & "*"), dest)
            Case &HFDC5
                SendLong(pgn, Encoding.ASCII.GetBytes("P" & PartNumber & "*" & SerialNumber & "*SIM*" & Description & "*"), dest)
        End Select
    End Sub
#End Region

#Region "Transport protocol"
    Private Sub SendLong(pgn As Integer, data() As Byte, dest As Byte, Optional after As Action = Nothing)
        txQueue.Enqueue(New Transfer With {.Pgn = pgn, .Data = data, .Peer = dest, .Packets = (data.Length + 6) \ 7, .After = after})
        If tx Is Nothing Then NextTransfer()
    End Sub

    ''' <summary>Starts the next queued send: one connection at a time, BAM to global at once.</summary>
    Private Sub NextTransfer()
        tx = Nothing
        While tx Is Nothing AndAlso txQueue.Count > 0
            Dim t As Transfer = txQueue.Dequeue()
            Put(&HEC, t.Peer, TransportCommand(If(t.Peer = &HFF, &H20, &H10), t, &HFF))
            If t.Peer = &HFF Then
                For p As Integer = 1 To t.Packets
                    Thread.Sleep(50)
                    SendPacket(t, p)
                Next
                If t.After IsNot Nothing Then t.After()
            Else
                tx = t
                txDeadline = Date.Now.AddMilliseconds(1250)
            End If
        End While
    End Sub

    Private Shared Function TransportCommand(command As Byte, t As Transfer, b4 As Byte) As Byte()
        Return {command, CByte(t.Data.Length And &HFF), CByte(t.Data.Length >> 8), CByte(t.Packets), b4, CByte(t.Pgn And &HFF), CByte((t.Pgn >> 8) And &HFF), CByte(t.Pgn >> 16)}
    End Function

    Private Sub SendPacket(t As Transfer, p As Integer)
        Dim frame(7) As Byte
        frame(0) = CByte(p)
        For i As Integer = 0 To 6
            Dim pos As Integer = (p - 1) * 7 + i
            frame(i + 1) = If(pos < t.Data.Length, t.Data(pos), CByte(&HFF))
        Next
        Put(&HEB, t.Peer, frame)
    End Sub

    Private Sub OnTransportControl(sa As Byte, d() As Byte)
        Dim pgn As Integer = d(5) Or CInt(d(6)) << 8 Or CInt(d(7)) << 16
        Select Case d(0)
            Case &H10, &H20 ' RTS to this ECU, BAM to all
                Dim r As New Transfer With {.Pgn = pgn, .Peer = sa, .Data = New Byte((d(1) Or CInt(d(2)) << 8) - 1) {}, .Packets = d(3), .Bam = d(0) = &H20, .PerCts = d(4)}
                ' In this stub, an incoming transfer has no timeout. It ends only on its last
                ' packet, an abort, or a new RTS or BAM from the same source, which replaces it.
                ' J1939 receivers give up a connection when packets or CTS stop arriving in time.
                rx(sa) = r
                If Not r.Bam Then SendCts(r, 1)
            Case &H11 ' CTS: send the packets asked for
                If tx Is Nothing OrElse sa <> tx.Peer OrElse pgn <> tx.Pgn Then Return
                For p As Integer = d(2) To Math.Min(CInt(d(2)) + d(1) - 1, tx.Packets)
                    SendPacket(tx, p)
                Next
                txDeadline = Date.Now.AddMilliseconds(1250)
            Case &H13 ' end of message acknowledged
                If tx Is Nothing OrElse sa <> tx.Peer OrElse pgn <> tx.Pgn Then Return
                If tx.After IsNot Nothing Then tx.After()
                NextTransfer()
            Case &HFF ' abort
                rx.Remove(sa)
                If tx IsNot Nothing AndAlso sa = tx.Peer Then NextTransfer()
        End Select
    End Sub

    Private Sub SendCts(r As Transfer, nextPacket As Integer)
        Dim count As Integer = Math.Min(r.Packets - nextPacket + 1, If(r.PerCts = 0, 255, r.PerCts))
        r.WindowEnd = nextPacket + count - 1
        Put(&HEC, r.Peer, {&H11, CByte(count), CByte(nextPacket), &HFF, &HFF, CByte(r.Pgn And &HFF), CByte((r.Pgn >> 8) And &HFF), CByte(r.Pgn >> 16)})
    End Sub

    Private Sub OnTransportData(sa As Byte, d() As Byte)
        Dim r As Transfer = Nothing
        If Not rx.TryGetValue(sa, r) Then Return
        For i As Integer = 0 To 6
            Dim pos As Integer = (d(0) - 1) * 7 + i
            If pos >= 0 AndAlso pos < r.Data.Length Then r.Data(pos) = d(i + 1)
        Next
        If d(0) >= r.Packets Then
            rx.Remove(sa)
            If Not r.Bam Then Put(&HEC, sa, TransportCommand(&H13, r, &HFF))
            If r.Pgn = &HD700 Then OnDM16(sa, r.Data.Skip(1).ToArray)
            If r.Pgn = &HFFAF Then OnGlobalUpdate(r.Data)
        ElseIf Not r.Bam AndAlso d(0) = r.WindowEnd Then
            SendCts(r, d(0) + 1)
        End If
    End Sub
#End Region

#Region "Memory access: DM14 request, DM15 response, DM16 data"
    Private Sub OnDM14(sa As Byte, d() As Byte)
        Dim length As Integer = ((CInt(d(1)) And &HE0) << 3) Or d(0)
        Dim command As Integer = (d(1) >> 1) And 7
        Dim spatial As Boolean = (d(1) And &H10) <> 0
        Dim pointer As UInteger = d(2) Or CUInt(d(3)) << 8 Or CUInt(d(4)) << 16 Or CUInt(d(5)) << 24
        Select Case command
            Case 0 ' erase length regions from the one holding the pointer
                DM15(sa, 0, length)
                Dim first As Integer = Regions.FindIndex(Function(r) pointer >= r(0) AndAlso pointer <= r(1))
                If first < 0 Then
                    Log("erase: no region at " & pointer.ToString("X"))
                    DM15(sa, 5, length)
                    Return
                End If
                For i As Integer = first To Math.Min(first + length, Regions.Count) - 1
                    EraseRegion(i)
                Next
                DM15(sa, 4, length)
            Case 1 ' read
                DM15(sa, 0, length)
                Dim data() As Byte = If(spatial, ReadObject(pointer), ReadMemory(pointer, length))
                If data.Length <= 7 Then
                    Dim frame(7) As Byte
                    frame(0) = CByte(data.Length)
                    For i As Integer = 1 To 7
                        frame(i) = If(i <= data.Length, data(i - 1), CByte(&HFF))
                    Next
                    Put(&HD7, sa, frame)
                    DM15(sa, 4, data.Length)
                Else
                    SendLong(&HD700, New Byte() {&HFF}.Concat(data).ToArray, sa, Sub() DM15(sa, 4, data.Length))
                End If
            Case 2 ' write: the data follows in DM16
                writeFrom = sa
                writeSpatial = spatial
                writeAddress = pointer
                DM15(sa, 0, length)
            Case 6 ' boot-load: NAME and address stay
                DM15(sa, 0, length)
                inBootloader = True
                Log("boot-load: bootloader running")
                DM15(sa, 4, length)
        End Select
    End Sub

    ''' <summary>DM15: status 0 proceed, 4 operation complete, 5 failed; seed FFFF, no key.</summary>
    Private Sub DM15(sa As Byte, status As Integer, length As Integer)
        Put(&HD8, sa, {CByte(length And &HFF), CByte(((length >> 3) And &HE0) Or (status << 1) Or 1), &HFF, &HFF, &HFF, &HFF, &HFF, &HFF})
    End Sub

    Private Sub OnDM16(sa As Byte, data() As Byte)
        If sa <> writeFrom Then Return
        writeFrom = -1
        If writeSpatial AndAlso writeAddress = ChecksumObject Then
            Dim written As UInteger = BitConverter.ToUInt32(data, 0)
            Log("checksum written " & written.ToString("X8") & ", memory sums to " & Checksum.ToString("X8") & If(written = Checksum, ": match", ": MISMATCH"))
        ElseIf writeSpatial Then
            Objects(writeAddress) = data
            Log("object " & writeAddress.ToString("X8") & " written, " & data.Length & " bytes")
        Else
            WriteMemory(writeAddress, data, "")
        End If
        DM15(sa, 4, data.Length)
    End Sub

    Private Function ReadObject(key As UInteger) As Byte()
        If key = ChecksumObject Then Return BitConverter.GetBytes(Checksum)
        Dim value() As Byte = Nothing
        Return If(Objects.TryGetValue(key, value), value, New Byte() {})
    End Function

    Public Function ReadMemory(start As UInteger, length As Integer) As Byte()
        Dim data(length - 1) As Byte
        For i As Integer = 0 To length - 1
            If Not Memory.TryGetValue(start + CUInt(i), data(i)) Then data(i) = &HFF
        Next
        Return data
    End Function

    Private Sub WriteMemory(start As UInteger, data() As Byte, logPrefix As String)
        For i As Integer = 0 To data.Length - 1
            Memory(start + CUInt(i)) = data(i)
        Next
        Log(logPrefix & "wrote " & data.Length & " bytes at " & start.ToString("X"))
        CheckVersion()
    End Sub

    Private Sub EraseRegion(index As Integer)
        Dim r() As UInteger = Regions(index)
        For Each a In Memory.Keys.Where(Function(k) k >= r(0) AndAlso k <= r(1)).ToList()
            Memory.Remove(a)
        Next
        Log("erased " & r(0).ToString("X") & "-" & r(1).ToString("X"))
        CheckVersion()
    End Sub

    Private Sub CheckVersion()
        If SoftwareVersion = lastVersion Then Return
        lastVersion = SoftwareVersion
        Log("version now " & If(lastVersion = "", "(none)", lastVersion))
    End Sub
#End Region

#Region "Global update, PGN FFAF"
    Private Sub OnGlobalUpdate(d() As Byte)
        Select Case d(0)
            Case 1 ' "<version>*<ECU P/N>*<ECU Ver>*", NAME, field mask
                Dim nameAt As Integer = 2
                For stars As Integer = 1 To 3
                    nameAt = Array.IndexOf(d, CByte(AscW("*"c)), nameAt) + 1
                Next
                Dim fields() As String = Encoding.ASCII.GetString(d, 2, nameAt - 2).Split("*"c)
                Dim matches As Boolean = NameMatches(BitConverter.ToUInt64(d, nameAt), d(nameAt + 8) Or CInt(d(nameAt + 9)) << 8) AndAlso (fields(1) = "" OrElse fields(1) = PartNumber)
                globalSelected = matches AndAlso fields(0) <> SoftwareVersion
                Log("global update to " & fields(0) & If(globalSelected, ": needed", If(matches, ": up to date", ": not for this ECU")))
                If globalSelected Then Put(&HFF, &HAF, {2, 3, 2, 1})
            Case 2
                If globalSelected AndAlso d(1) = 1 Then
                    inBootloader = True
                    Log("global: bootloader running")
                End If
            Case 3
                If Not globalSelected Then Return
                Dim mask As UInteger = BitConverter.ToUInt32(d, 1)
                For i As Integer = 0 To Math.Min(31, Regions.Count - 1)
                    If ((mask >> i) And 1UI) = 1 Then EraseRegion(i)
                Next
            Case 4
                segmentLength = d(1) Or CInt(d(2)) << 8
                segmentAddress = BitConverter.ToUInt32(d, 4)
            Case 5
                If Not globalSelected Then Return
                WriteMemory(segmentAddress, d.Skip(1).Take(segmentLength).ToArray, "global: ")
            Case 6
                If Not globalSelected Then Return
                Dim sent As UInteger = BitConverter.ToUInt32(d, 1)
                Log("global: checksum " & sent.ToString("X8") & ", memory sums to " & Checksum.ToString("X8") & If(sent = Checksum, ": match", ": MISMATCH"))
                globalSelected = False
                inBootloader = False
        End Select
    End Sub

    ''' <summary>Compares the NAME fields whose bit is set in the mask; bit 15 is the whole NAME.</summary>
    Private Function NameMatches(theirName As ULong, mask As Integer) As Boolean
        Dim m As ULong = If((mask And &H8000) <> 0, ULong.MaxValue, 0UL)
        For i As Integer = 0 To NameFields.Length - 1
            If ((mask >> i) And 1) = 1 Then m = m Or NameFields(i)
        Next
        Return (theirName And m) = (Name And m)
    End Function
#End Region

#Region "Proprietary bootloader on F1"
    ''' <summary>ASCII commands and Intel HEX lines from 18EFF110; answers on 18EF10F1, byte 0 only.</summary>
    Private Sub Bootloader(f As LongCANMsg)
        For i As Integer = 0 To f.m_bDLC - 1
            If f.m_bData(i) <> 0 Then bootText.Append(ChrW(f.m_bData(i)))
        Next
        Dim text As String = bootText.ToString
        If text.StartsWith("<") Then
            Dim last As Integer = text.IndexOf(">"c)
            If last < 0 Then Return
            bootText.Clear()
            Select Case text.Substring(0, last + 1)
                Case "<Start>"
                    BootReply(If(inBootloader, &HD1, &HD0))
                    If Not inBootloader Then Log("bootloader: started")
                    inBootloader = True
                Case "<Erase>"
                    For i As Integer = 0 To Regions.Count - 1
                        EraseRegion(i)
                    Next
                    BootReply(&HD2)
                Case "<Program>"
                    hexBase = 0
                    hexBytes = 0
                    BootReply(&HD3)
                Case "<Reset>"
                    Log("bootloader: reset after " & hexBytes & " bytes programmed")
                    inBootloader = False
                    associated = False
                    SendClaim()
            End Select
        ElseIf text.StartsWith(":") Then
            Dim last As Integer = text.IndexOf(vbLf)
            If last < 0 Then Return
            bootText.Clear()
            Dim at As UInteger, data() As Byte = Nothing
            Dim type As Integer = ReadHexRecord(text.Substring(0, last).Trim, hexBase, at, data)
            If type = 0 Then
                For i As Integer = 0 To data.Length - 1
                    Memory(at + CUInt(i)) = data(i)
                Next
                hexBytes += data.Length
            End If
            If type = 1 Then
                Log("bootloader: programmed " & hexBytes & " bytes")
                CheckVersion()
            End If
            BootReply(If(type = 1, &HD5, &HD4))
        Else
            bootText.Clear()
        End If
    End Sub

    Private Sub BootReply(code As Byte)
        Dim frame As New LongCANMsg(1) With {.m_dwID = &H18EF10F1, .m_dblTime = Date.Now.TimeOfDay.TotalSeconds}
        frame.m_bData(0) = code
        RaiseEvent Send(frame)
    End Sub
#End Region

    ''' <summary>
    ''' Reads one Intel HEX record and returns its type. A data record (00) gives its address and
    ''' bytes; 02 and 04 move the base address.
    ''' </summary>
    Public Shared Function ReadHexRecord(line As String, ByRef base As UInteger, ByRef at As UInteger, ByRef data() As Byte) As Integer
        ' Every pair of hex digits after the colon becomes a byte. The record's last byte, which
        ' Intel HEX defines as a checksum over the record, is never compared here, so a damaged
        ' line is used as it stands. Record types other than 02 and 04 leave base unchanged.
        Dim bytes() As Byte = Enumerable.Range(0, (line.Length - 1) \ 2).Select(Function(i) Convert.ToByte(line.Substring(1 + 2 * i, 2), 16)).ToArray
        data = bytes.Skip(4).Take(bytes(0)).ToArray
        at = base + (CUInt(bytes(1)) << 8 Or bytes(2))
        If bytes(3) = 2 Then base = (CUInt(data(0)) << 8 Or data(1)) << 4
        If bytes(3) = 4 Then base = (CUInt(data(0)) << 8 Or data(1)) << 16
        Return bytes(3)
    End Function

    ''' <summary>Puts a frame from this ECU's address: priority 6, PDU format pf, specific ps.</summary>
    Private Sub Put(pf As Integer, ps As Byte, data() As Byte)
        Dim frame As New LongCANMsg(data.Length) With {.m_dwID = &H18000000 Or (pf << 16) Or (CInt(ps) << 8) Or Address, .m_dblTime = Date.Now.TimeOfDay.TotalSeconds}
        Array.Copy(data, frame.m_bData, data.Length)
        RaiseEvent Send(frame)
    End Sub

    Private Sub Log(text As String)
        Console.WriteLine("[{0} {1} @{2:X2}] {3}", Description, SerialNumber, Address, text)
    End Sub
End Class
