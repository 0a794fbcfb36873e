''' <summary>
''' Stand-in for devices: the simulated ECUs of one settings file, attached to the simulated CAN
''' bus. Frames one ECU sends reach the other ECUs and go to the bus through put; frames from the
''' bus come in through OnFrame.
''' Settings: one ECU a line, key=value pairs, # starts a comment. Keys: name (NAME, hex),
''' address (preferred, hex), pn, sn, desc, hex (Intel HEX file of the initial memory, relative
''' to the settings file), and optionally regions (erase regions, hex first-last, comma
''' separated; default one region over all memory), verat (address of the version string, hex,
''' default 200), bld (bootloader version), pcb and rev (spatial objects D0 2 and 3).
''' </summary>
Public Class Bench
    Public ReadOnly ECUs As New List(Of SimulatedECU)
    Private put As Action(Of LongCANMsg)

    ''' <summary>Loads the ECUs of the settings file and starts them: each claims its address.</summary>
    Public Shared Function Attach(put As Action(Of LongCANMsg), settingsFile As String) As Bench
        Dim bench As New Bench With {.put = put}
        bench.ECUs.AddRange(Load(settingsFile))
        For Each ecu In bench.ECUs
            AddHandler ecu.Send, Sub(frame) bench.FromECU(ecu, frame)
        Next
        For Each ecu In bench.ECUs
            ecu.Start()
        Next
        Return bench
    End Function

    ''' <summary>A frame on the bus; frames this bench put there itself are passed over.</summary>
    Public Sub OnFrame(frame As LongCANMsg)
        If frame.Parent Is Me Then Return
        For Each ecu In ECUs
            ecu.OnFrame(frame)
        Next
    End Sub

    Private Sub FromECU(source As SimulatedECU, frame As LongCANMsg)
        frame.Parent = Me
        For Each ecu In ECUs
            If ecu IsNot source Then ecu.OnFrame(frame)
        Next
        put(frame)
    End Sub

    Public Sub [Stop]()
        For Each ecu In ECUs
            ecu.Stop()
        Next
    End Sub

    Public Shared Function Load(settingsFile As String) As List(Of SimulatedECU)
        Dim result As New List(Of SimulatedECU)
        For Each line In File.ReadAllLines(settingsFile)
            line = line.Split("#"c)(0).Trim
            If line = "" Then Continue For
            Dim s As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each pair In line.Split({" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
                Dim i As Integer = pair.IndexOf("="c)
                s(pair.Substring(0, i)) = pair.Substring(i + 1)
            Next
            Dim ecu As New SimulatedECU With {.Name = Convert.ToUInt64(s("name"), 16), .PreferredAddress = Convert.ToByte(s("address"), 16), .PartNumber = s("pn"), .SerialNumber = s("sn")}
            If s.ContainsKey("desc") Then ecu.Description = s("desc")
            If s.ContainsKey("bld") Then ecu.BootVersion = s("bld")
            If s.ContainsKey("verat") Then ecu.VersionAddress = Convert.ToUInt32(s("verat"), 16)
            For Each region In If(s.ContainsKey("regions"), s("regions"), "0-FFFFFFFF").Split(","c)
                ecu.Regions.Add(region.Split("-"c).Select(Function(a) Convert.ToUInt32(a, 16)).ToArray)
            Next
            ecu.Objects(&HD0000002UI) = Encoding.ASCII.GetBytes(If(s.ContainsKey("pcb"), s("pcb"), ecu.PartNumber))
            ecu.Objects(&HD0000003UI) = Encoding.ASCII.GetBytes(If(s.ContainsKey("rev"), s("rev"), "A"))
            If s.ContainsKey("hex") Then
                Dim base, at As UInteger, data() As Byte = Nothing
                For Each record In File.ReadAllLines(Path.Combine(Path.GetDirectoryName(Path.GetFullPath(settingsFile)), s("hex")))
                    If record.StartsWith(":") AndAlso SimulatedECU.ReadHexRecord(record.Trim, base, at, data) = 0 Then
                        For i As Integer = 0 To data.Length - 1
                            ecu.Memory(at + CUInt(i)) = data(i)
                        Next
                    End If
                Next
            End If
            result.Add(ecu)
        Next
        Return result
    End Function
End Class
