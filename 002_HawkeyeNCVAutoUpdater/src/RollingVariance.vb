''' <summary>
''' Adds Welford's update to the running mean: (x − previous mean) × (x − new mean) accumulates into
''' a sum, and the deviation is sqrt(sum/(n−1)). For example, the points 2 and 4 give a sum of 2 and
''' a deviation of about 1.41.
''' </summary>
Public Class RollingVariance
    Inherits RollingAverage
    Private mPreviousAvg As Double
    Private mS As Double = 0
    Private mStdDev As Double = 0
    Public Sub New(Optional ByVal tau As ULong = ULong.MaxValue)
        MyBase.New(tau)
    End Sub

    Public Overrides Sub AddDataPoint(data As Double)
        mPreviousAvg = mAvg
        MyBase.AddDataPoint(data)
        mS += (data - mPreviousAvg) * (data - mAvg)
        If mCount > 1 Then
            ' The sample variance mS/(n-1) needs two points, so the deviation stays 0 until then.
            mStdDev = Math.Sqrt(mS / (mCount - 1))
        End If
    End Sub

    Public Function GetStandardDeviation() As Double
        Return mStdDev
    End Function
End Class
