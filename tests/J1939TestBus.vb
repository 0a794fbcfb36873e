<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Joins NetworkMgt to a test the way a program joins it to its probe: frames the stack sends
''' arrive from TransmitCANMessage, frames the test puts on the bus go in with AddReceiveMessage.
''' </summary>
Public Class J1939TestBus
    Implements IDisposable
    Public ReadOnly Key As String
    Public ReadOnly Net As Network
    Private ReadOnly sent As New BlockingCollection(Of LongCANMsg)

    Public Sub New(ByVal key As String)
        Me.Key = key
        AddHandler NetworkMgt.TransmitCANMessage, AddressOf OnTransmit
        Net = NetworkMgt.CreateNetwork(key, New CANDef.NetworkDBDef)
        ' The name 003 gives its network: manufacturer 0x97, preferred address F9, 128-132.
        Net.SetMyName(1, 151, 129, 0, 0, 0, 0, 0, True, 249, 128, 132)
    End Sub

    Private Sub OnTransmit(ByVal lMsg As LongCANMsg, ByVal networkKey As Object)
        If Not Key.Equals(networkKey) Then Return
        Dim copy As LongCANMsg = Nothing
        LongCANMsg.CopyMsg(copy, lMsg)
        sent.Add(copy)
    End Sub

    ''' <summary>Puts a frame on the bus as the probe would hand it to the stack.</summary>
    Public Sub Receive(ByVal id As Integer, ByVal ParamArray data As Byte())
        Dim msg As New LongCANMsg(data.Length) With {.m_dwID = id, .m_Network = Key, .m_dblTime = Now.TimeOfDay.TotalSeconds}
        Array.Copy(data, msg.m_bData, data.Length)
        NetworkMgt.AddReceiveMessage(msg)
    End Sub

    ''' <summary>The next frame the stack sends that matches, skipping others; Nothing on timeout.</summary>
    Public Function WaitFor(ByVal match As Func(Of LongCANMsg, Boolean), Optional ByVal timeoutMs As Integer = 8000) As LongCANMsg
        Dim deadline As Date = Now.AddMilliseconds(timeoutMs)
        Dim msg As LongCANMsg = Nothing
        While Now < deadline
            If sent.TryTake(msg, 100) AndAlso match(msg) Then Return msg
        End While
        Return Nothing
    End Function

    Public Function WaitForID(ByVal id As Integer, Optional ByVal timeoutMs As Integer = 8000) As LongCANMsg
        Return WaitFor(Function(m) m.m_dwID = id, timeoutMs)
    End Function

    ''' <summary>Claims an address on the bus for a simulated partner with the given NAME.</summary>
    Public Sub Claim(ByVal address As Byte, ByVal name As ULong)
        Receive(&H18EEFF00 Or address, BitConverter.GetBytes(name))
    End Sub

    ''' <summary>Starts the network's address claim and waits for its claim of F9.</summary>
    Public Sub ClaimOwnAddress()
        Net.StartAddressClaim()
        Assert.NotNull(WaitForID(&H18EEFFF9))
    End Sub

    Public Shared Function WaitUntil(ByVal condition As Func(Of Boolean), Optional ByVal timeoutMs As Integer = 8000) As Boolean
        Dim deadline As Date = Now.AddMilliseconds(timeoutMs)
        While Now < deadline
            If condition() Then Return True
            Threading.Thread.Sleep(20)
        End While
        Return condition()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler NetworkMgt.TransmitCANMessage, AddressOf OnTransmit
        NetworkMgt.CloseObj()
    End Sub
End Class
