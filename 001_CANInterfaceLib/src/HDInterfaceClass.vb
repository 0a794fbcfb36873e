
''' <summary>
''' Base of every probe class: CANInterfaceClass holds them in one list and calls these members
''' on each. A class overrides the ones its kind of interface supports; the others answer that
''' nothing was connected. Each subclass declares its own Shared RegisterCANProbes event.
''' </summary>
Public MustInherit Class HDInterfaceClass

    ''' <summary>Time of the last received frame, in seconds; status items carry it.</summary>
    Protected mLastRxTime As Double

    Public MustOverride Property InterfaceType As InterfaceTypeEnum

    Public MustOverride Sub _checkForCANProbes()

    Public MustOverride Function TransmitMsg(ByRef lMsg As LongCANMsg, ByVal probeKey As Object) As String

    Public Overridable Function _connectToCANprobe(ByVal myHandle As Object, Optional ByVal lAppHandle As Object = Nothing, Optional ByVal baud As BaudRateEnum = BaudRateEnum._250kbps) As ChannelConnectionStatusEnum
        Return ChannelConnectionStatusEnum.CH_NOT_CONNECTED
    End Function

    Public Overridable Function _disconnectFromCANProbe(ByVal myHandle As Object, ByVal lAppHandle As Object) As ChannelConnectionStatusEnum
        Return ChannelConnectionStatusEnum.CH_NOT_CONNECTED
    End Function

    Public Overridable Function _disconnectProbe() As Boolean
        Return True
    End Function

    Friend Overridable Function CreateIPConnection(ByRef myHandle As Object, ByVal lAppHandle As Object, ByVal ipAddress As IPAddress, ByVal port As Integer) As ChannelConnectionStatusEnum
        Return ChannelConnectionStatusEnum.CH_NOT_CONNECTED
    End Function

End Class
