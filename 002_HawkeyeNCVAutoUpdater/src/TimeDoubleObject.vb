''' <summary>
''' Pairs a numeric value with the timestamp it belongs to.
''' </summary>
Public Class TimeDoubleObject
    Public time As Double
    Public value As Double
    Public Sub New(ByVal time As Double, ByVal value As Double)
        Me.time = time
        Me.value = value
    End Sub
End Class
