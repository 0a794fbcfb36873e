''' <summary>
''' Keeps a running mean, updated as (old × (n−1) + x) / n; for example, 2 then 4 gives 3. Once the
''' count reaches tau it stops rising, so older points fade geometrically.
''' </summary>
Public Class RollingAverage
    Protected mCount As ULong = 0
    Protected mAvg As Double = 0
    Private mTau As ULong
    Public Sub New(Optional ByVal tau As ULong = ULong.MaxValue)
        mTau = tau
    End Sub
    Public Overridable Sub AddDataPoint(ByVal data As Double)
        If mCount < ULong.MaxValue AndAlso mCount < mTau Then
            mCount += 1
        End If

        mAvg = (mAvg * (mCount - 1) + data) / mCount
    End Sub
    Public Function GetAverage() As Double
        Return mAvg
    End Function
End Class
