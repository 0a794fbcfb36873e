''' <summary>
''' One CAN frame, or one reassembled multi-packet message of up to 1785 bytes, as it passes
''' between the probe classes and the J1939 stack. The J1939 field functions of CANDef
''' (GetPGN, SetPGN, GetSourceAddress, ...) also serve as its methods.
''' </summary>
Public Class LongCANMsg
    Public Enum IDTypeEnum
        Standard = 0
        Extended = 1
    End Enum
    Public m_dwID As Integer
    Public m_bDLC As Integer
    Public m_bData As Byte()
    ''' <summary>Receive or transmit time in seconds.</summary>
    Public m_dblTime As Double
    ''' <summary>The network or probe key the frame belongs to.</summary>
    Public m_Network As Object
    Public m_idType As IDTypeEnum
    Public m_TxMsg As Boolean
    Public MyEString As String
    Public Parent As Object
    Public Sub New(ByVal length As Integer, Optional ByVal parent As Object = Nothing, Optional ByVal idType As IDTypeEnum = IDTypeEnum.Extended)
        m_bDLC = length
        m_bData = New Byte(Math.Max(length, 8) - 1) {}
        Me.Parent = parent
        m_idType = idType
    End Sub
    ''' <summary>Copies src into dest, destination first; dest is created when it is Nothing.</summary>
    Public Shared Sub CopyMsg(ByRef dest As LongCANMsg, ByVal src As LongCANMsg)
        If dest Is Nothing Then dest = New LongCANMsg(src.m_bData.Length)
        dest.m_dwID = src.m_dwID
        dest.m_bDLC = src.m_bDLC
        Array.Copy(src.m_bData, dest.m_bData, Math.Min(src.m_bData.Length, dest.m_bData.Length))
        dest.m_dblTime = src.m_dblTime
        dest.m_Network = src.m_Network
        dest.m_idType = src.m_idType
        dest.m_TxMsg = src.m_TxMsg
        dest.MyEString = src.MyEString
        dest.Parent = src.Parent
    End Sub
    ''' <summary>Copies src into this message.</summary>
    Public Sub SaveMsg(ByVal src As LongCANMsg)
        CopyMsg(Me, src)
    End Sub
End Class
