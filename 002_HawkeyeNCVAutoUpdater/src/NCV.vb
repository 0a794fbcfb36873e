' Builds timing statistics for one ECU from its stream of CAN messages. The gap between
' consecutive message timestamps feeds a running average, a running standard deviation, and the
' largest and smallest gaps with the time each occurred. Messages with PGN 61184 are decoded
' further: a first byte of &HA1 sets the tip spacing, nozzle index and nozzle position, and a
' first byte of &H11 appends a switch status event. Initialize resets all of this and runs from
' the constructor.
Imports LongCanMsgLib
Imports TelneNix

Public Class NCV
    Private mECUReference As ECUPartner
    Public ReadOnly Property ECU() As ECUPartner
        Get
            Return mECUReference
        End Get
    End Property
    Public Sub New(ByRef ecuRef As ECUPartner)
        mECUReference = ecuRef
        Me.Initialize()
    End Sub
    Public Sub Initialize()
        updated = False
        mAvgTime = New RollingAverage()
        mStdDev = New RollingVariance()
        mMaxTime = New TimeDoubleObject(0, 0)
        ' The minimum starts at Double.MaxValue so the first gap always replaces it.
        mMinTime = New TimeDoubleObject(0, Double.MaxValue)
        mLastTimeStamp = 0
        mTipSpacingMm = 0
        ' Integer.MaxValue stays until a test pulse response arrives.
        mNozzleIndex = Integer.MaxValue
        mSwitchStatusEvt = New List(Of TimeDoubleObject)
    End Sub
    Public updated As Boolean
    Public mStdDev As RollingVariance
    Public mMaxTime, mMinTime As TimeDoubleObject
    Public mAvgTime As RollingAverage
    Private mLastTimeStamp As Double
    Public mTipSpacingMm As Single
    Public mNozzleIndex As Integer
    Public mNozzlePositionMm As Single
    Public mSwitchStatusEvt As List(Of TimeDoubleObject)
    Public Sub AddCanMsg(ByVal msg As LongCANMsg)
        ' A message only records its timestamp until a previous one exists, and a stored timestamp
        ' of 0 counts as none. For example, messages at 1.00 and 1.25 give a gap of 0.25.
        If mLastTimeStamp > 0 Then
            Dim dblTimeDelta As Double = msg.m_dblTime - mLastTimeStamp
            mAvgTime.AddDataPoint(dblTimeDelta)
            mStdDev.AddDataPoint(dblTimeDelta)
            If (dblTimeDelta > mMaxTime.value) Then
                mMaxTime.value = dblTimeDelta
                mMaxTime.time = msg.m_dblTime
            End If
            If (dblTimeDelta < mMinTime.value) Then
                mMinTime.value = dblTimeDelta
                mMinTime.time = msg.m_dblTime
            End If
        End If
        mLastTimeStamp = msg.m_dblTime

        If msg.GetPGN = 61184 Then 'EF00
            'This is an NCV message. 
            If msg.m_bData(0) = &HA1 Then
                'Test pulse response 
                Dim tempUL As ULong
                ' Reads the 24 bits starting at bit 8, held in tenths of a millimetre, so a raw
                ' 1234 becomes 123.4.
                tempUL = CANParse.GetBitDataFromByteArray(msg.m_bData, 8, 24, False)
                mTipSpacingMm = CSng(tempUL) / 10
                mNozzleIndex = CType(msg.m_bData(4), Integer)
                tempUL = CANParse.GetBitDataFromByteArray(msg.m_bData, 40, 24, False)
                mNozzlePositionMm = CSng(tempUL) / 10
            ElseIf msg.m_bData(0) = &H11 Then
                ' Only the low two bits of byte 1 are kept, so 0x07 is stored as 3.
                Dim status As New TimeDoubleObject(msg.m_dblTime, msg.m_bData(1) And &H3)
                mSwitchStatusEvt.Add(status)
            End If
        End If
    End Sub
End Class
