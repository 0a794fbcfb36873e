Imports Updater = HawkeyeNCVAutoUpdater.ApplicationLayer
Imports HexFile = HawkeyeNCVAutoUpdater.LoadHexFile

''' <summary>002's ApplicationLayer as its form drives it, on the simulated bus with the NCVs of stubs/SimECU/ncvs.txt.</summary>
Public Class NCVUpdaterTests
    Private Shared ReadOnly Root As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..")
    Private Shared ReadOnly Firmware As String = IO.Path.Combine(Root, "002_HawkeyeNCVAutoUpdater", "example", "ncv-1.1.0.hex")

    ''' <summary>Runs the updater on the file until it reaches the state, then closes it as the form does.</summary>
    Private Shared Function Run(ByVal autoAdvance As Boolean, ByVal until As Updater.UpdaterStateEnum, ByVal check As Action(Of Updater)) As Updater
        Dim app As New Updater(Firmware, autoAdvance, Nothing, HawkeyeNCVAutoUpdater.Logger.LogLevelEnum.LL_ERROR, True)
        Try
            Assert.True(J1939TestBus.WaitUntil(Function() app.CurrentState = until, 60000), "state " & app.CurrentState.ToString())
            check(app)
        Finally
            app.CloseObj()
        End Try
        Return app
    End Function

    ''' <summary>
    ''' The scan counts three NCVs, two of them out of date; Update brings both to the file's version,
    ''' as every NCV then reports; a second run with the command line's auto start finds nothing to
    ''' update and stays at scan complete.
    ''' </summary>
    <Fact>
    Public Sub Scan_CountsNCVs_UpdateBringsEachToTheFileVersion_SecondRunFindsNoneToUpdate()
        Dim bus As New SimBus.Bus()
        Dim bench As SimECU.Bench = Nothing
        bench = SimECU.Bench.Attach(Sub(f) bus.Put(f, bench), IO.Path.Combine(Root, "stubs", "SimECU", "ncvs.txt"))
        AddHandler bus.FrameOnBus, Sub(f As LongCANMsg, o As Object) bench.OnFrame(f)
        bus.Start()
        Try
            Run(False, Updater.UpdaterStateEnum.US_DEVICE_SCAN_COMPLETE,
                Sub(app)
                    Assert.Equal(3, app.NCVCount)
                    Assert.Equal(2, app.NCVsNeedingUpdateCount)
                    app.BeginUpdate()
                    Assert.True(J1939TestBus.WaitUntil(Function() app.CurrentState = Updater.UpdaterStateEnum.US_DISCONNECTING_HDW, 60000))
                    Assert.Equal(2, app.NCVsUpdatedSuccessfully.Count)
                    Assert.Empty(app.NCVUpdateFailures)
                End Sub)
            Assert.All(bench.ECUs, Sub(ecu) Assert.Equal("1.1.0", ecu.SoftwareVersion))

            Run(True, Updater.UpdaterStateEnum.US_DEVICE_SCAN_COMPLETE,
                Sub(app)
                    Assert.Equal(0, app.NCVsNeedingUpdateCount)
                    Thread.Sleep(500)
                    Assert.Equal(Updater.UpdaterStateEnum.US_DEVICE_SCAN_COMPLETE, app.CurrentState)
                End Sub)
        Finally
            bench.Stop()
            bus.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Header lines before the first record; data records at the address set by type 02 or 04;
    ''' 03 and 05 skipped; 01 ends the file; checksum and byte count of the data; the FlashDef
    ''' regions the data touches flagged for erase.
    ''' </summary>
    <Fact>
    Public Sub HexFile_ParsesHeaderRecordsChecksumAndRegions()
        Dim info As HexFileInfoClass = HexFile.LoadIntelHexFileToServiceToolMemory(New List(Of String) From {
            "Software Version=2.0.1", "ECU P/N=NCV100", "Boot Load=1",
            ":0400000312345678E5", ":020000021000EC", ":03001000010203E7", ":020000040001F9", ":02800000AABB19",
            ":0400000512345678E3", ":00000001FF", ":02000000CCDD55"}, "test.hex")
        Assert.Equal("2.0.1", info.softwareVersion)
        Assert.Equal("NCV100", info.configStringToDataTable("ECU P/N"))
        Assert.True(info.SendBLCommand)
        Assert.Equal({&H10010UI, &H18000UI}, info.ProgrammingData.Select(Function(d) d.address))
        Assert.Equal(5, info.totalByteCount)
        Assert.Equal(CULng(1 + 2 + 3 + &HAA + &HBB), info.dataChecksum)
        ' ST10F276: 0x10010 lies in no region, 0x18000 in region 4 (18000-1FFFF).
        Assert.Equal({0, 0, 0, 0, 1, 0}, info.Flash.banksToErase.Take(6).Select(Function(b) CInt(b)))
        Assert.Equal(17, info.Flash.numOfRegions)
    End Sub

    ''' <summary>An NCV's message intervals of 1 s and 2 s have a standard deviation of 0.707 s.</summary>
    <Fact>
    Public Sub NCV_IntervalSpreadIsTheStandardDeviation()
        Dim ncv As New HawkeyeNCVAutoUpdater.NCV(Nothing)
        For Each t As Double In {1.0, 2.0, 4.0}
            Dim msg As New LongCANMsg(8)
            msg.m_dblTime = t
            ncv.AddCanMsg(msg)
        Next
        Assert.Equal(Math.Sqrt(0.5), ncv.mStdDev.GetStandardDeviation(), 9)
    End Sub

    <Theory>
    <InlineData(":03001000010203E8")>
    <InlineData(":03001000010203ZZ")>
    <InlineData(":00000006FA")>
    <InlineData(":03001000010203E7|Software Version=1.0")>
    Public Sub HexFile_InvalidIsRefused(ByVal lines As String)
        Assert.Null(HexFile.LoadIntelHexFileToServiceToolMemory(lines.Split("|"c).ToList(), "bad.hex"))
    End Sub
End Class
