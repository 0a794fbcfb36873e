''' <summary>
''' Job 5: GlobalECUProgramming.StartGlobalJ1939Update programs every matching ECU at once on PGN FFAF.
''' The test plays the ECUs' side of the conversation itself.
''' </summary>
Public Class GlobalUpdateTests
    Private ReadOnly states As New Concurrent.ConcurrentQueue(Of GlobalECUProgramming.BLState)

    Private Sub OnStatus(ByVal state As String, ByVal completeLines As Integer, ByVal totalLines As Integer, ByVal stateEnum As GlobalECUProgramming.BLState)
        states.Enqueue(stateEnum)
    End Sub

    ''' <summary>Reads one BAM the tool sends to global for the PGN and returns its data.</summary>
    Private Shared Function ReadBAM(ByVal bus As J1939TestBus, ByVal pgn As Integer) As Byte()
        Dim cm As LongCANMsg = bus.WaitFor(Function(m) m.m_dwID = &H18ECFFF9 AndAlso m.m_bData(0) = &H20)
        Assert.NotNull(cm)
        Assert.Equal(pgn, cm.m_bData(5) Or (CInt(cm.m_bData(6)) << 8) Or (CInt(cm.m_bData(7)) << 16))
        Dim data As New List(Of Byte)
        For packet As Integer = 1 To cm.m_bData(3)
            Dim dt As LongCANMsg = bus.WaitForID(&H18EBFFF9)
            Assert.Equal(CByte(packet), dt.m_bData(0))
            data.AddRange(dt.m_bData.Skip(1).Take(7))
        Next
        Return data.Take(cm.m_bData(1) Or (CInt(cm.m_bData(2)) << 8)).ToArray()
    End Function

    Private Shared Function NextCommand(ByVal bus As J1939TestBus, ByVal command As Byte, Optional ByVal timeoutMs As Integer = 8000) As Byte()
        Dim msg As LongCANMsg = bus.WaitFor(Function(m) m.GetPGN() = &HFFAF AndAlso m.GetSourceAddress() = &HF9 AndAlso m.m_bData(0) = command, timeoutMs)
        Assert.NotNull(msg)
        Return msg.m_bData.Take(msg.m_bDLC).ToArray()
    End Function

    <Fact>
    Public Sub GlobalUpdate_WaitsForItsOwnBAM_ThenErasesWritesAndSendsTheChecksum()
        NetworkMgt.SendECUInfoRequests = False
        NetworkMgt.DisplaySuccessMsgBox = False
        NetworkMgt.DisplayFailureMsgBox = False
        AddHandler GlobalECUProgramming.ProgrammingStatus, AddressOf OnStatus
        ' A debug file name without a backslash.
        Dim debugFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "global-update-debug.txt")
        Try
            GlobalECUProgramming.EnableDebugLogFile(debugFile)
            Using bus As New J1939TestBus("GLOBAL")
                bus.ClaimOwnAddress()
                Dim hex As New HexFileInfoClass With {.softwareVersion = "2.0.1", .totalByteCount = 25, .dataChecksum = &H1234ABCDUL,
                    .configStringToDataTable = New Hashtable From {{"MN", "151"}, {"Prod Fam", "3"}, {"ECU P/N", "P100"}, {"ECU Ver", "B"}}}
                Dim flash = hex.Flash
                flash.numOfRegions = 2
                flash.banksToErase = New Byte() {0, 1}
                hex.Flash = flash
                Dim segment = Enumerable.Range(1, 20).Select(Function(b) CByte(b)).ToArray()
                hex.ProgrammingData.Add(New HexFileInfoClass.ProgramLineData With {.address = &H8000UI, .length = 20UI, .data = segment})
                hex.ProgrammingData.Add(New HexFileInfoClass.ProgramLineData With {.address = &H9000UI, .length = 5UI, .data = {9, 8, 7, 6, 5}})

                Dim programmer As GlobalECUProgramming = bus.Net.globalECUProgrammer
                Assert.True(programmer.StartGlobalJ1939Update(hex))
                ' The thread would otherwise keep Mono alive on a dialog if this test fails midway.
                CType(GetType(GlobalECUProgramming).GetField("J1939LoadHexFileThread", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(programmer), Threading.Thread).IsBackground = True

                ' 1. Which ECUs and which version: "<sw>*<P/N>*<Ver>*", NAME (manufacturer 151, product family 3 above the ID), field mask.
                Dim info As Byte() = ReadBAM(bus, &HFFAF)
                Dim expected As New List(Of Byte) From {1, 4}
                expected.AddRange(Text.Encoding.ASCII.GetBytes("2.0.1*P100*B*"))
                expected.AddRange(BitConverter.GetBytes((151UL << 21) Or (3UL << 16)))
                expected.AddRange({2, 2})
                Assert.Equal(expected.ToArray(), info)

                ' 2. Only once its own BAM is complete does it wait for an ECU that needs the update.
                Assert.True(J1939TestBus.WaitUntil(Function() states.Contains(GlobalECUProgramming.BLState.VERIFYING_UPDATE_REQUIRED)))
                bus.Receive(&H18FFAF30, 2, 3, 2, 1, &HFF, &HFF, &HFF, &HFF)

                ' 3. Erase the flagged regions; 4. each segment's address and length, then its data.
                Assert.Equal(New Byte() {3, 2, 0, 0, 0, &HFF, &HFF, &HFF}, NextCommand(bus, 3))
                Assert.Equal(New Byte() {4, 20, 0, 0, 0, &H80, 0, 0}, NextCommand(bus, 4, 20000))
                Assert.Equal(New Byte() {5}.Concat(segment).ToArray(), ReadBAM(bus, &HFFAF))
                Assert.Equal(New Byte() {4, 5, 0, 0, 0, &H90, 0, 0}, NextCommand(bus, 4))
                Assert.Equal(New Byte() {5, 9, 8, 7, 6, 5}, NextCommand(bus, 5))
                ' 5. The file's checksum, LSB first.
                Assert.Equal(New Byte() {6, &HCD, &HAB, &H34, &H12}, NextCommand(bus, 6))
                Assert.True(J1939TestBus.WaitUntil(Function() states.Contains(GlobalECUProgramming.BLState.COMPLETE)))
                GlobalECUProgramming.EnableDebugLogFile(Nothing)
                Assert.Contains("Sending Program Info", IO.File.ReadAllText(debugFile))
            End Using
        Finally
            GlobalECUProgramming.EnableDebugLogFile(Nothing)
            IO.File.Delete(debugFile)
            RemoveHandler GlobalECUProgramming.ProgrammingStatus, AddressOf OnStatus
            NetworkMgt.DisplaySuccessMsgBox = True
            NetworkMgt.DisplayFailureMsgBox = True
        End Try
    End Sub
End Class
