
''' <summary>
''' Opens the IP client connections a program uses and closes every one of them on Dispose.
''' </summary>
Public Class IPConnectionManager
    Implements IDisposable

    Public Enum ProtocolTypeEnum
        ptTCP
    End Enum

    Private clients As New List(Of IPClientInterface)

    ''' <summary>
    ''' owner is the object the connections belong to; the TCP client needs nothing from it.
    ''' </summary>
    Public Sub New(ByVal owner As Object)
    End Sub

    ''' <summary>
    ''' Connects to address:port and passes on the messages whose ID is in msgIDs. Returns Nothing
    ''' when the connection cannot be made.
    ''' </summary>
    Public Function CreateClientConnection(ByVal protocol As ProtocolTypeEnum, ByVal address As IPAddress, ByVal port As Integer, ByVal msgIDs As List(Of Integer)) As IPClientInterface
        Try
            Dim client As New IPClientInterface(address, port, msgIDs)
            SyncLock clients
                clients.Add(client)
            End SyncLock
            Return client
        Catch ex As SocketException
            Return Nothing
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock clients
            For Each client As IPClientInterface In clients
                client.Dispose()
            Next
            clients.Clear()
        End SyncLock
    End Sub
End Class

''' <summary>
''' One TCP connection. A background reader raises MsgReceived with whatever one read returned,
''' which may hold several messages back to back; the receiver walks through them.
''' </summary>
Public Class IPClientInterface
    Implements IDisposable

    Public Enum ClientStatusEnum
        csBackgroundWorkerStarted
        csConnected
        csDisconnected
    End Enum

    Public Event MsgReceived(ByRef msg As IPMsgType)
    Public Event StatusChanged(ByVal status As ClientStatusEnum, ByRef client As IPClientInterface)

    Private client As TcpClient
    Private stream As NetworkStream
    Private msgIDs As List(Of Integer)
    Private reader As Thread

    Friend Sub New(ByVal address As IPAddress, ByVal port As Integer, ByVal acceptedIDs As List(Of Integer))
        client = New TcpClient()
        client.Connect(address, port)
        stream = client.GetStream()
        msgIDs = acceptedIDs
        reader = New Thread(AddressOf ReadLoop)
        reader.IsBackground = True
        reader.Name = "IP client reader"
        reader.Start()
    End Sub

    ''' <summary>Writes data to the connection; False when it is closed or broken.</summary>
    Public Function SendData(ByVal data As Byte()) As Boolean
        Try
            SyncLock stream
                stream.Write(data, 0, data.Length)
            End SyncLock
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub ReadLoop()
        Dim buffer(4095) As Byte
        Dim count As Integer
        Dim self As IPClientInterface = Me

        RaiseEvent StatusChanged(ClientStatusEnum.csBackgroundWorkerStarted, self)
        RaiseEvent StatusChanged(ClientStatusEnum.csConnected, self)
        Try
            Do
                count = stream.Read(buffer, 0, buffer.Length)
                If count = 0 Then Exit Do
                Dim msg As New IPMsgType
                msg.Count = count
                msg.data = New Byte(count - 1) {}
                Array.Copy(buffer, msg.data, count)
                If msgIDs Is Nothing OrElse msgIDs.Contains(IPInterfaceClass.GetMsgID(msg.data)) Then
                    RaiseEvent MsgReceived(msg)
                End If
            Loop
        Catch ex As Exception
            ' The connection was closed or broken.
        End Try
        RaiseEvent StatusChanged(ClientStatusEnum.csDisconnected, self)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        client.Close()
        reader.Join(1000)
    End Sub
End Class

''' <summary>The bytes one read delivered.</summary>
Public Class IPMsgType
    Public data As Byte()
    Public Count As Integer
End Class

Public Class IPInterfaceClass
    ''' <summary>
    ''' A message starts with its two-byte ID, least significant byte first; -1 when the buffer
    ''' is too short to hold one.
    ''' </summary>
    Public Shared Function GetMsgID(ByVal data As Byte()) As Integer
        If data Is Nothing OrElse data.Length < 2 Then Return -1
        Return data(0) Or (CInt(data(1)) << 8)
    End Function
End Class
