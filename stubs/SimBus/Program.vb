
''' <summary>
''' Starts the simulated bus with the ports of App.config and prints every frame on it. Each argument
''' is a settings file of simulated ECUs (stubs/SimECU) to put on the bus.
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        Dim settings = ConfigurationManager.AppSettings
        Dim bus As New Bus(CInt(settings("UdpListenPort")), CInt(settings("UdpSendPort")), CInt(settings("TcpPort")), CInt(settings("ProbePort")))
        AddHandler bus.FrameOnBus, Sub(frame As LongCANMsg, origin As Object)
                                       Console.WriteLine("{0,10:F3} {1:X8} [{2}] {3}  from {4}", frame.m_dblTime, frame.m_dwID, frame.m_bDLC,
                                                         BitConverter.ToString(frame.m_bData, 0, frame.m_bDLC),
                                                         If(TypeOf origin Is TcpClient, "TCP " & CType(origin, TcpClient).Client.RemoteEndPoint.ToString(),
                                                            If(TypeOf origin Is UdpClient, "UDP interface", "probe " & origin.ToString())))
                                   End Sub
        bus.Start()
        For Each settingsFile In args
            Dim bench As SimECU.Bench = Nothing
            ' The bench marks its frames as its own (Parent) before they reach the bus, also those its
            ' ECUs send while it starts.
            bench = SimECU.Bench.Attach(Sub(frame) bus.Put(frame, frame.Parent), settingsFile)
            AddHandler bus.FrameOnBus, Sub(frame As LongCANMsg, origin As Object) bench.OnFrame(frame)
        Next
        Console.WriteLine("SimBus: UDP in {0}, out {1}; TCP 127.0.0.1:{2}; probes UDP {3}. Ctrl+C stops.",
                          settings("UdpListenPort"), settings("UdpSendPort"), settings("TcpPort"), settings("ProbePort"))
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
