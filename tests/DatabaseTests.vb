''' <summary>Job 1: CSV and DBC databases (CANDef.LoadDatabaseFile) and the decoding of received frames.</summary>
Public Class DatabaseTests
    Private ReadOnly received As New Concurrent.ConcurrentQueue(Of LongCANMsg)

    ' A file under tests/data; it must exist, since a failed open shows a message box.
    Private Shared Function DataFile(ByVal name As String) As String
        Dim path As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "data", name))
        Assert.True(IO.File.Exists(path), path)
        Return path
    End Function

    Private Sub OnRx(ByRef lMsg As LongCANMsg)
        received.Enqueue(lMsg)
    End Sub

    ''' <summary>The next frame with this ID that the stack has processed and raised to its callers.</summary>
    Private Function Processed(ByVal id As Integer) As LongCANMsg
        Assert.True(J1939TestBus.WaitUntil(Function() received.Any(Function(m) m.m_dwID = id)))
        Return received.First(Function(m) m.m_dwID = id)
    End Function

    Private Shared Function Decode(ByVal msg As LongCANMsg) As Dictionary(Of String, CANParse.ParsedSignalStruct)
        Dim signals As New List(Of CANParse.ParsedSignalStruct)
        Assert.True(CANDef.msgDef.ParseCANMessage(signals, msg))
        Return signals.ToDictionary(Function(s) s.signalName)
    End Function

    <Fact>
    Public Sub CsvDatabase_NamesThePartner_DecodesItsSignals_ElseUsesProprietaryNames()
        NetworkMgt.SendECUInfoRequests = False
        Dim file As String = DataFile("telnenix.csv")
        Assert.Equal(file, CANDef.LoadDatabaseFile(file))
        AddHandler NetworkMgt.CanMsgRxEvent, AddressOf OnRx
        Try
            Using bus As New J1939TestBus("DB")
                ' The ECU claims 0x30 with manufacturer 151: the database knows it by NAME (its row prefers 0x31).
                bus.Claim(&H30, (151UL << 21) Or 5UL)
                Assert.True(J1939TestBus.WaitUntil(Function() bus.Net.GetECUHandleFromAddress(&H30) = "ENG"))
                Dim engine As ECUPartner = bus.Net.MyAddressToECUPartnerTable(CByte(&H30))
                Assert.Equal("Test engine", engine.MyDescription)

                ' Speed 16 bits LE (0.5, -10), Temp 8 bits signed, Hours 24 bits big-endian.
                bus.Receive(&H18FEF130, &H64, 0, &H80, 1, 2, 3, &HFF, &HFF)
                Dim msg As LongCANMsg = Processed(&H18FEF130)
                Dim signals = Decode(msg)
                Assert.Equal(40.0, signals("Speed").value)
                Assert.Equal("km/h", signals("Speed").units)
                Assert.Equal(-128.0, signals("Temp").value)
                Assert.Equal(66051.0, signals("Hours").value)
                Assert.Equal("FEF1", signals("Hours").PGN)
                Assert.Equal("Engine", CANDef.msgDef.GetPGNNameFromDB(msg))
                Assert.Equal("Oil pressure low", CANDef.msgDef.dtcDescriptionTable("ENG.100.3"))

                ' An address that never claimed and that the database lacks takes its proprietary name.
                bus.Receive(&H18FEF120, 1, 2, 3, 4, 5, 6, 7, 8)
                Processed(&H18FEF120)
                Dim other As ECUPartner = bus.Net.MyAddressToECUPartnerTable(CByte(&H20))
                Assert.NotNull(other.MyDescription)
                Assert.Equal(New ElriLorDef().GetDescriptionFromElriLor(&H20), other.MyDescription)
            End Using
        Finally
            RemoveHandler NetworkMgt.CanMsgRxEvent, AddressOf OnRx
        End Try
    End Sub

    <Fact>
    Public Sub DbcDatabase_DecodesSignalsByStartAndLength()
        Dim file As String = DataFile("telnenix.dbc")
        Assert.Equal(file, CANDef.LoadDatabaseFile(file))
        Dim msg As New LongCANMsg(8) With {.m_dwID = &H18FEF100}
        msg.m_bData = New Byte() {&HAA, 0, &H19, &HFF, &HFF, &HFF, &HFF, &HFF}
        Dim signals = Decode(msg)
        Assert.Equal(45.0, signals("Load").value)
        Assert.Equal(25.0, signals("WheelSpeed").value)
        Assert.Equal("km/h", signals("WheelSpeed").units)
        Assert.Equal("CCVS", CANDef.msgDef.GetPGNNameFromDB(msg))
        ' A BO_ line may start with spaces.
        msg.m_dwID = &H18FEF200
        Assert.Equal(12.5, Decode(msg)("Fuel").value)
    End Sub

    <Fact>
    Public Sub CsvVersion21_LegacyRowsAfterTheHeader_AndAFileWithoutOne()
        Dim file As String = DataFile("telnenix-2.1.csv")
        Assert.Equal(file, CANDef.LoadDatabaseFile(file))
        Dim msg As New LongCANMsg(8) With {.m_dwID = &H18FEF300}
        msg.m_bData = New Byte() {1, 50, 0, 0, 0, 0, 0, 0}
        Assert.Equal("Drive", Decode(msg)("Gear").valueEnum)
        ' The size after a quoted value list is read.
        Assert.Equal(7, CANDef.msgDef.GetSignalInputIDField("Gear"))
        ' A blank line drops none of the rows after it.
        msg.m_dwID = &H18FEF400
        Assert.Equal(50.0, Decode(msg)("Fuel").value)

        file = DataFile("telnenix-2.1-nopgn.csv")
        Assert.Equal(file, CANDef.LoadDatabaseFile(file))
        Assert.Equal("Oil pressure low", CANDef.msgDef.dtcDescriptionTable("ENG.100.3"))
    End Sub
End Class
