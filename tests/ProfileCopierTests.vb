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

    ''' <summary>Waits for the end of the run, closes it as the form does and checks that it succeeded.</summary>
    Private Sub WaitThenClose(ByVal closeObj As Action)
        Try
            Assert.True(finished.Wait(60000))
        Finally
            ' A run that failed waits in its error message box: closing it lets the run end.
            For Each box As Form In Application.OpenForms.Cast(Of Form).ToArray()
                box.BeginInvoke(Sub() box.Close())
            Next
            closeObj()
        End Try
        Assert.True(succeeded)
    End Sub

    ''' <summary>Runs Get Profile with the script text; the reader is returned closed, as the form leaves it.</summary>
    Private Function GetProfile(ByVal script As String) As ElreRio.MemoryReaderApplicationLayer
        Dim scriptFile As String = IO.Path.Combine(folder, "script.txt")
        IO.File.WriteAllText(scriptFile, script)
        Dim ok As Boolean
        Dim reader As New ElreRio.MemoryReaderApplicationLayer(scriptFile, ok)
        AddHandler reader.OperationComplete, Sub() Finish(True)
        AddHandler reader.ShutDownOnError, Sub() Finish(False)
        WaitThenClose(AddressOf reader.CloseObj)
        Return reader
    End Function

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
        IO.File.WriteAllLines(file, If(configStrings, {"ECU P/N=PRF200"}, {}).Concat(IO.File.ReadAllLines(RepoFile("stubs", "SimECU", "profile.hex"))))
        Dim ok As Boolean
        Dim writer As New ElreRio.UpdaterApplicationLayer(file, ok)
        AddHandler writer.OperationComplete, Sub() Finish(True)
        AddHandler writer.ShutDownOnError, Sub() Finish(False)
        WaitThenClose(AddressOf writer.CloseObj)

        For Each pair In ReadHex(file)
            Assert.Equal(pair.Value, ecu.ReadMemory(pair.Key, 1)(0))
        Next
        ' A DM14 write to the ECU, or the bootloader's "<Erase>" command.
        Assert.Equal(configStrings, framesOnBus.Any(Function(f) f.m_dwID = &H18D922F9 AndAlso (f.m_bData(1) >> 1 And 7) = 2))
        Assert.Equal(Not configStrings, framesOnBus.Any(Function(f) f.m_dwID = &H18EFF110 AndAlso f.m_bData(1) = AscW("E"c)))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If bench IsNot Nothing Then bench.Stop()
        bus.Stop()
        Environment.SetEnvironmentVariable("SIMBUS_PROBE_PORT", Nothing)
        IO.Directory.Delete(folder, True)
    End Sub
End Class
