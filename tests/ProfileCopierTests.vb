''' <summary>
''' 003's two jobs as frmMain drives them: Get Profile (MemoryReaderApplicationLayer with a profile
''' script) and Load Profile (UpdaterApplicationLayer with a hex file), against simulated profile
''' ECUs on an in-process bus. The bus and the driver stand-ins use their own ports here, so a bus
''' program left running elsewhere stays apart.
''' </summary>
Public Class ProfileCopierTests
    Implements IDisposable
    Private Const ProbePort As Integer = 34232
    Private ReadOnly bus As New SimBus.Bus(34231, 34230, 34230, ProbePort)
    Private ReadOnly framesOnBus As New ConcurrentBag(Of LongCANMsg)
    Private ReadOnly finished As New ManualResetEventSlim
    Private ReadOnly folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "profile-" & Guid.NewGuid.ToString("N"))).FullName
    Private bench As SimECU.Bench
    Private succeeded As Boolean

    Public Sub New()
        Environment.SetEnvironmentVariable("SIMBUS_PROBE_PORT", CStr(ProbePort))
        ' The programs run with the ID requests on; other test classes turn them off.
        NetworkMgt.SendECUInfoRequests = True
        AddHandler bus.FrameOnBus, Sub(f As LongCANMsg, o As Object) framesOnBus.Add(f)
        bus.Start()
    End Sub

    Private Shared Function RepoFile(ByVal ParamArray parts As String()) As String
        Return IO.Path.Combine({AppDomain.CurrentDomain.BaseDirectory, "..", ".."}.Concat(parts).ToArray())
    End Function

    ''' <summary>Puts the ECUs of a stubs/SimECU settings file on the bus and returns the first.</summary>
    Private Function AttachECU(ByVal settings As String) As SimECU.SimulatedECU
        bench = SimECU.Bench.Attach(Sub(f) bus.Put(f, bench), RepoFile("stubs", "SimECU", settings))
        AddHandler bus.FrameOnBus, Sub(f As LongCANMsg, o As Object) bench.OnFrame(f)
        Return bench.ECUs(0)
    End Function

    Private Sub Finish(ByVal success As Boolean)
        succeeded = success
        finished.Set()
    End Sub

    ''' <summary>Closes the message boxes open now; True when there was one.</summary>
    Private Shared Function CloseBoxes() As Boolean
        Dim boxes As Form() = Application.OpenForms.Cast(Of Form).ToArray()
        For Each box As Form In boxes
            Try
                box.BeginInvoke(Sub() box.Close())
            Catch ex As Exception
            End Try
        Next
        Return boxes.Length > 0
    End Function

    ''' <summary>Waits until the condition holds, closing each message box the run shows on the way.</summary>
    Private Shared Function WaitClosingBoxes(ByVal condition As Func(Of Boolean), ByVal timeoutMs As Integer) As Boolean
        Return J1939TestBus.WaitUntil(Function()
                                          CloseBoxes()
                                          Return condition()
                                      End Function, timeoutMs)
    End Function

    ''' <summary>
    ''' Waits for the end of the run (with boxes, closing each message box the run shows on the way),
    ''' closes it as the form does and returns whether it succeeded.
    ''' </summary>
    Private Function WaitThenClose(ByVal closeObj As Action, Optional ByVal boxes As Boolean = False) As Boolean
        Try
            Assert.True(If(boxes, WaitClosingBoxes(Function() finished.IsSet, 60000), finished.Wait(60000)))
        Finally
            ' A run that failed waits in its error message box: closing it lets the run end.
            CloseBoxes()
            closeObj()
        End Try
        Return succeeded
    End Function

    ''' <summary>Runs Get Profile with the script text; the reader is returned closed, as the form leaves it.</summary>
    Private Function GetProfile(ByVal script As String, Optional ByVal boxes As Boolean = False) As ElreRio.MemoryReaderApplicationLayer
        Dim scriptFile As String = IO.Path.Combine(folder, "script.txt")
        IO.File.WriteAllText(scriptFile, script)
        Dim ok As Boolean
        Dim reader As New ElreRio.MemoryReaderApplicationLayer(scriptFile, ok)
        AddHandler reader.OperationComplete, Sub() Finish(True)
        AddHandler reader.ShutDownOnError, Sub() Finish(False)
        Assert.True(WaitThenClose(AddressOf reader.CloseObj, boxes))
        Return reader
    End Function

    ''' <summary>Runs Load Profile with the file's lines; returns whether it succeeded.</summary>
    Private Function LoadProfile(ByVal lines As IEnumerable(Of String), Optional ByVal boxes As Boolean = False) As Boolean
        Dim file As String = IO.Path.Combine(folder, "copy.hex")
        IO.File.WriteAllLines(file, lines)
        Dim ok As Boolean
        Dim writer As New ElreRio.UpdaterApplicationLayer(file, ok)
        AddHandler writer.OperationComplete, Sub() Finish(True)
        AddHandler writer.ShutDownOnError, Sub() Finish(False)
        Return WaitThenClose(AddressOf writer.CloseObj, boxes)
    End Function

    ''' <summary>Runs a script on the instance without an ECU until it reports completion.</summary>
    Private Shared Sub RunScript(ByVal script As ElreRio.AutomationScriptClass, ByVal ParamArray lines As String())
        Dim done As New ManualResetEventSlim
        Dim onDone As ElreRio.AutomationScriptClass.AutomationScriptCompleteEventHandler = Sub(n As String, ok As Boolean, ByRef ecu As ECUPartner) done.Set()
        AddHandler script.AutomationScriptComplete, onDone
        Assert.True(script.ProcessAutomationScript(lines.ToList()))
        Assert.True(WaitClosingBoxes(Function() done.IsSet, 10000))
        RemoveHandler script.AutomationScriptComplete, onDone
    End Sub

    ''' <summary>Memory as an Intel HEX file holds it: address to byte, from its data records.</summary>
    Private Shared Function ReadHex(ByVal file As String) As Dictionary(Of UInteger, Byte)
        Dim lines As New List(Of String)
        ElreRio.LoadHexFile.ReadFileIntoList(file, lines)
        Dim info As HexFileInfoClass = ElreRio.LoadHexFile.LoadIntelHexFileToServiceToolMemory(lines, file)
        Assert.Equal(":00000001FF", lines.Last)
        Dim memory As New Dictionary(Of UInteger, Byte)
        For Each record In info.ProgrammingData
            For i As Integer = 0 To CInt(record.length) - 1
                memory.Add(record.address + CUInt(i), record.data(i))
            Next
        Next
        Return memory
    End Function

    ''' <summary>The example script reads the profile region 1000-1FFF into a file named by the ECU's part and NAME.</summary>
    <Fact>
    Public Sub GetProfile_WritesTheECUsBytesToTheFileTheScriptNames()
        Dim ecu = AttachECU("profile.txt")
        Dim reader = GetProfile(IO.File.ReadAllText(RepoFile("003_ElreRio", "example-profile.txt")))

        Assert.Equal("PRF200", reader.ECUPartnerPN)
        Assert.Equal("2001", reader.ECUPartnerSN)
        Dim written As String = IO.Path.Combine(folder, "profile-PRF200-8193.hex")
        Assert.Equal(written, reader.FilenameWritten.Replace("\", "/"))
        Dim memory = ReadHex(written)
        Assert.Equal(Enumerable.Range(&H1000, &H1000).Select(Function(a) CUInt(a)), memory.Keys)
        Assert.Equal(ecu.ReadMemory(&H1000, &H1000), memory.Values)
    End Sub

    ''' <summary>
    ''' Ranges split at ";", addresses and lengths in hex (0x) or decimal, and the other name tags:
    ''' the file holds exactly the two ranges; Log SaveAs Prompt and Log Start write the traffic.
    ''' </summary>
    <Fact>
    Public Sub GetProfile_ReadsEachRangeOfTheScriptFillsTheNameTagsAndLogsTheTraffic()
        Dim ecu = AttachECU("profile.txt")
        Dim log As String = IO.Path.Combine(folder, "logs", "traffic.txt")
        GetProfile("<RunScript>" & vbLf & "<Version> 1.0.0.0" & vbLf & "<Log SaveAs Prompt> " & log & vbLf & "<Log Start>" & vbLf &
                   "<MemDirectReadRequest> "":TAG_ISO_NAME:_:TAG_ID_NUM_FULL:.hex"" {0x0, 4; 4112, 0x0B}")

        Dim memory = ReadHex(IO.Path.Combine(folder, "8000820008A02001_8193.hex"))
        Assert.Equal({0UI, 1UI, 2UI, 3UI}.Concat(Enumerable.Range(&H1010, 11).Select(Function(a) CUInt(a))), memory.Keys)
        Assert.Equal(ecu.ReadMemory(0, 4).Concat(ecu.ReadMemory(&H1010, 11)), memory.Values)
        ' The script's log, in a folder the run creates: the DM14 read request sent and the DM16 data received.
        Dim logLines As String() = IO.File.ReadAllLines(log)
        Assert.Contains(logLines, Function(l) l.StartsWith("t xtd 1 18D921F9 8 04 03 00 00"))
        Assert.Contains(logLines, Function(l) l.StartsWith("r xtd 1 18D7F921 8 04 " & BitConverter.ToString(ecu.ReadMemory(0, 4)).Replace("-", " ")))
    End Sub

    ''' <summary>
    ''' Load Profile writes the file into the blank ECU: by J1939 memory access (DM14) when the file
    ''' has config strings, otherwise by the proprietary bootloader (commands to F1 from 10). The J1939
    ''' path needs kernel32's SetThreadExecutionState (libkernel32.so beside the tests).
    ''' </summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub LoadProfile_WritesTheFileIntoTheECU_ByEachPath(ByVal configStrings As Boolean)
        Dim ecu = AttachECU("profile-blank.txt")
        Dim file As String = IO.Path.Combine(folder, "copy.hex")
        Assert.True(LoadProfile(If(configStrings, {"ECU P/N=PRF200"}, {}).Concat(IO.File.ReadAllLines(RepoFile("stubs", "SimECU", "profile.hex")))))

        For Each pair In ReadHex(file)
            Assert.Equal(pair.Value, ecu.ReadMemory(pair.Key, 1)(0))
        Next
        ' A DM14 write to the ECU, or the bootloader's "<Erase>" command.
        Assert.Equal(configStrings, framesOnBus.Any(Function(f) f.m_dwID = &H18D922F9 AndAlso (f.m_bData(1) >> 1 And 7) = 2))
        Assert.Equal(Not configStrings, framesOnBus.Any(Function(f) f.m_dwID = &H18EFF110 AndAlso f.m_bData(1) = AscW("E"c)))
    End Sub

    ''' <summary>A file whose records cannot be read (a checksum off by one) ends Load Profile before it connects: nothing is sent.</summary>
    <Fact>
    Public Sub LoadProfile_UnreadableFileFailsBeforeConnecting()
        AttachECU("profile-blank.txt")
        Assert.False(LoadProfile({":10000000202122232425262728292A2B2C2D2E2F79", ":00000001FF"}))
        Assert.DoesNotContain(framesOnBus, Function(f) (f.m_dwID And &HFF) = &HF9)
    End Sub

    ''' <summary>The proprietary bootloader refuses a file with a record type above 05 (here after the end record): Load Profile fails.</summary>
    <Fact>
    Public Sub LoadProfile_RecordTypeAboveFiveFailsTheProprietaryPath()
        AttachECU("profile-blank.txt")
        Assert.False(LoadProfile(IO.File.ReadAllLines(RepoFile("stubs", "SimECU", "profile.hex")).Concat({":00000006FA"}), True))
    End Sub

    ''' <summary>A TxMsgDef line with a data byte that is not hex is not sent; the read goes on.</summary>
    <Fact>
    Public Sub GetProfile_TxMsgDefWithABadDataByteIsNotSent()
        AttachECU("profile.txt")
        GetProfile("<RunScript>" & vbLf & "<Version> 1.0.0.0" & vbLf & "<TxMsgDef> 1,18FF59F9,2,11,ZZ" & vbLf &
                   "<MemDirectReadRequest> ""a.hex"" {0x1000, 4}", True)
        Assert.DoesNotContain(framesOnBus, Function(f) f.m_dwID = &H18FF59F9)
    End Sub

    ''' <summary>A second read line met while the first read runs is refused: the first read's file holds its bytes.</summary>
    <Fact>
    Public Sub GetProfile_SecondReadLineKeepsTheFirstRead()
        Dim ecu = AttachECU("profile.txt")
        GetProfile("<RunScript>" & vbLf & "<Version> 1.0.0.0" & vbLf & "<MemDirectReadRequest> ""a.hex"" {0x1000, 0x40}" & vbLf &
                   "<MemDirectReadRequest> ""b.hex"" {0x0, 4}", True)
        Assert.Equal(ecu.ReadMemory(&H1000, &H40), ReadHex(IO.Path.Combine(folder, "a.hex")).Values)
    End Sub

    ''' <summary>A second script on the same instance runs its commands: its Log Start asks for logging again.</summary>
    <Fact>
    Public Sub Script_SecondRunOnTheSameInstanceRunsItsCommands()
        Dim script As New ElreRio.AutomationScriptClass()
        Dim starts As Integer = 0
        AddHandler script.RequestStartLogging, Sub(f) Interlocked.Increment(starts)
        RunScript(script, "<RunScript>", "<Version> 1.0.0.0", "<Log Start>")
        RunScript(script, "<RunScript>", "<Version> 1.0.0.0", "<Log Start>")
        Assert.Equal(2, starts)
    End Sub

    ''' <summary>An OnRxMsg block whose ID is not hex adds no trigger, so received frames are checked without error.</summary>
    <Fact>
    Public Sub Script_OnRxMsgBlockWithABadIDAddsNoTrigger()
        Dim script As New ElreRio.AutomationScriptClass()
        RunScript(script, "<RunScript>", "<Version> 1.0.0.0", "<OnRxMsg> X,18FFZZ5A,8,5A", "<EndOnRxMsg>", "<Log Start>")
        Assert.True(script.RxMsgHandler(New LongCANMsg(8)))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If bench IsNot Nothing Then bench.Stop()
        bus.Stop()
        Environment.SetEnvironmentVariable("SIMBUS_PROBE_PORT", Nothing)
        IO.Directory.Delete(folder, True)
    End Sub
End Class
