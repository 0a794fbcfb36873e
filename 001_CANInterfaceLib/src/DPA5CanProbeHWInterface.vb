
''' <summary>
''' The DPA5 adapter through its RP1210 driver DGDPA5MA.dll. Only the driver check is here yet:
''' the constructor binds RP1210_ClientConnect, and where the driver is absent it throws, so
''' CANInterfaceClass drops this interface as it does for any missing driver.
''' </summary>
Public Class DPA5CanProbeHWInterface
    Inherits HDInterfaceClass

    Private Declare Ansi Function RP1210_ClientConnect Lib "DGDPA5MA.dll" (ByVal hwndClient As IntPtr, ByVal nDeviceId As Short, ByVal fpchProtocol As String, ByVal lTxBufferSize As Integer, ByVal lRcvBufferSize As Integer, ByVal nIsAppPacketizingIncomingMsgs As Short) As Short

    Public Overrides Property InterfaceType As InterfaceTypeEnum = InterfaceTypeEnum.DPA5_RP1210_CAN_INTERFACE

    Public Sub New(ByRef msgRxColl As BlockingCollection(Of LongCANMsg), ByRef canIntClass As CANInterfaceClass, Optional ByRef stColl As BlockingCollection(Of StatusClass) = Nothing)
        Runtime.InteropServices.Marshal.Prelink(GetType(DPA5CanProbeHWInterface).GetMethod("RP1210_ClientConnect", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static))
    End Sub

    Public Overrides Sub _checkForCANProbes()
    End Sub

    Public Overrides Function TransmitMsg(ByRef lMsg As LongCANMsg, ByVal probeKey As Object) As String
        Return ""
    End Function
End Class
