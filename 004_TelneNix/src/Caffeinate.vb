''' <summary>
''' Wraps the Windows SetThreadExecutionState call: caffeinate keeps the system and display awake
''' continuously, and decaffeinate passes ES_CONTINUOUS alone to clear that request. Both return the
''' prior state, and the private constructor blocks instances.
''' </summary>
Public Class Caffeinate
    Private Sub New()
    End Sub

    Public Enum EXECUTION_STATE As Integer
        ES_CONTINUOUS = &H80000000
        ES_DISPLAY_REQUIRED = &H2
        ES_SYSTEM_REQUIRED = &H1
    End Enum

    Private Declare Function SetThreadExecutionState Lib "kernel32" (ByVal esFlags As Caffeinate.EXECUTION_STATE) As Caffeinate.EXECUTION_STATE

    Public Shared Function caffeinate() As EXECUTION_STATE
        Return SetThreadExecutionState(EXECUTION_STATE.ES_SYSTEM_REQUIRED Or EXECUTION_STATE.ES_CONTINUOUS Or EXECUTION_STATE.ES_DISPLAY_REQUIRED)
    End Function

    Public Shared Function decaffeinate() As EXECUTION_STATE
        Return SetThreadExecutionState(EXECUTION_STATE.ES_CONTINUOUS)
    End Function
End Class
