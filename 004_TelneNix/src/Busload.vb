''' <summary>
''' Bus utilisation of one network: the bits its frames occupied on the wire during the last
''' window, against what the bit rate carries in that time. Frames are placed in time by their
''' m_dblTime (seconds).
''' </summary>
Public Class Busload
    ' Frame bits without stuffing: 29-bit frame 67 + 8 per data byte, 11-bit frame 47 + 8.
    Private Const EXTENDED_FRAME_BITS As Integer = 67
    Private Const STANDARD_FRAME_BITS As Integer = 47
    Private ReadOnly bitRate As Integer
    Private ReadOnly windowSeconds As Double
    Private ReadOnly frames As New Queue(Of KeyValuePair(Of Double, Integer))
    Private bitsInWindow As Long
    Private lockObj As New Object

    Public Sub New(ByVal baudRate As Integer, ByVal windowInSeconds As Double)
        bitRate = baudRate
        windowSeconds = windowInSeconds
    End Sub

    Public Sub ProcessMsg(ByVal lMsg As LongCANMsg)
        Dim bits As Integer = EXTENDED_FRAME_BITS
        If lMsg.m_idType = LongCANMsg.IDTypeEnum.Standard Then bits = STANDARD_FRAME_BITS
        bits += 8 * lMsg.m_bDLC
        SyncLock lockObj
            frames.Enqueue(New KeyValuePair(Of Double, Integer)(lMsg.m_dblTime, bits))
            bitsInWindow += bits
            ' Frames that ended a full window before this one no longer count.
            While frames.Peek().Key <= lMsg.m_dblTime - windowSeconds
                bitsInWindow -= frames.Dequeue().Value
            End While
        End SyncLock
    End Sub

    ''' <summary>Percentage (0-100) of the window's bit time that frames occupied.</summary>
    Public Function GetBusLoad() As Double
        SyncLock lockObj
            Return bitsInWindow * 100.0 / (bitRate * windowSeconds)
        End SyncLock
    End Function
End Class
