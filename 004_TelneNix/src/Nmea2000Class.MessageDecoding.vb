' Decodes NMEA 2000 GNSS messages from assembled CAN messages in two ways. RxMsgHandler keeps a
' running position fix. A multi-packet GNSS Position Data message (129029) sets absolute time,
' latitude, longitude and altitude, stores its sequence ID and copies the fix into
' lastMasterGPSSolution. Position Delta (129027) and Altitude Delta (129028) messages with the
' same sequence ID then add their offsets to that master copy, while COG/SOG (129026) updates
' course and speed. GetParsedDataFromPGN reads no instance state and turns one message into named,
' scaled signal entries for display. GetPGNName looks up a readable name in the shared table that
' the constructor builds.
Imports System.Drawing
Imports LongCanMsgLib

Partial Public Class Nmea2000Class

    ''' <summary>
    ''' Updates currentGPSSolution from one received message, chosen by its PGN; 129025 and PGNs
    ''' without a case change nothing and raise no event. The 129027 and 129028 cases are only
    ''' meaningful after a multi-packet 129029 has set sequenceID and lastMasterGPSSolution, because
    ''' their values are offsets from that master fix.
    ''' </summary>
    Public Sub RxMsgHandler(ByRef lMsg As LongCANMsg)

        ' One accumulator is reused by every field below, so each field resets it to 0 before its
        ' byte loop.
        Dim bigIntVal As Double = 0

        Select Case CANDef.GetPGN(lMsg)
            Case NMEA_2000_PGN_ENUM.POSITION_RAPID_UPDATE_PGN
                '129025

            Case NMEA_2000_PGN_ENUM.COG_SOG_RAPID_UPDATE_PGN
                '129026
                'Leading Bit (0:COG Reference)
                'COG: 2 = x * 10^-4 * (180/pi)
                'SOG: 2 = x * 10^-2
                bigIntVal = 0

                ' Joins bytes 2 and 3 little-endian into an unsigned 16-bit raw course; e.g. bytes
                ' 0x10, 0x7A give 0x7A10 = 31248.
                For i = 0 To 1 'byte 2-3
                    bigIntVal += CType(lMsg.m_bData(2 + i), ULong) << (i * 8)
                Next
                ' Raw units are 1e-4 radian, so 31248 becomes 3.1248 rad, about 179.04 degrees.
                currentGPSSolution.cog = (CDbl(bigIntVal) * Math.Pow(10, -4)) * 180 / Math.PI
                bigIntVal = 0

                For i = 0 To 1 'byte 4-5
                    bigIntVal += CType(lMsg.m_bData(4 + i), ULong) << (i * 8)
                Next
                ' Raw speed is in 0.01 steps, e.g. 250 gives 2.5; GetParsedDataFromPGN labels the
                ' same value m/s.
                currentGPSSolution.sog = CDbl(bigIntVal) * Math.Pow(10, -2)
                If writeToDebugFile Then
                    WriteLineToDebugFile("Lat: " & CStr(currentGPSSolution.latDeg) & ", Lon: " & CStr(currentGPSSolution.lonDeg) & ", COG: " & CStr(currentGPSSolution.cog) & ", SOG: " & CStr(currentGPSSolution.sog) & ", Alt: " & CStr(currentGPSSolution.altitude) & ", Time: " & currentGPSSolution.time.ToString("MM/dd/yyyy hh:mm:ss.fff tt") & ", PGN: " & Hex(CANDef.GetPGN(lMsg)) & ", TS: " & CStr(lMsg.m_dblTime))
                End If
                ' Latitude, longitude and altitude are sent as left by earlier messages; only
                ' course and speed change here.
                RaiseEvent NewGPSSolutionAvailable(currentGPSSolution)

            Case NMEA_2000_PGN_ENUM.POSITION_DELTA_HP_RAPID_UPDATE_PGN
                '129027
                If lMsg.m_bData(0) = sequenceID Then
                    ' Byte 1 counts 5 ms steps after the master time, e.g. 20 gives 100 ms, so the
                    ' offset spans 0 to 1275 ms.
                    currentGPSSolution.time = lastMasterGPSSolution.time.AddMilliseconds(lMsg.m_bData(1) * 5)

                    bigIntVal = 0
                    ' Bytes 2-4 form an unsigned 24-bit raw latitude offset.
                    For i = 0 To 2 'Delta Latitude: byte 2-4
                        bigIntVal += CType(lMsg.m_bData(2 + i), ULong) << (i * 8)
                    Next
                    ' Reinterprets the 24-bit value as two's complement: at or above 2^23 it wraps
                    ' negative, e.g. 0xFFFFFF = 16777215 becomes -1.
                    If bigIntVal >= 8388608 Then bigIntVal -= 16777216
                    ' Raw units are 1e-5 arc-second, and dividing by 3600 turns seconds into
                    ' degrees, so -1 becomes about -2.78e-9 degrees.
                    bigIntVal = bigIntVal * (Math.Pow(10, -5))
                    bigIntVal /= 3600 ' delta lat in degrees
                    ' The offset is added to the master latitude, not the previous current value,
                    ' so successive deltas do not accumulate.
                    currentGPSSolution.latDeg = lastMasterGPSSolution.latDeg + bigIntVal

                    bigIntVal = 0
                    For i = 0 To 2 'Delta Longitude: byte 5-7
                        bigIntVal += CType(lMsg.m_bData(5 + i), ULong) << (i * 8)
                    Next
                    ' Same 24-bit sign rule and arc-second scaling as the latitude delta.
                    If bigIntVal >= 8388608 Then bigIntVal -= 16777216
                    bigIntVal = bigIntVal * (Math.Pow(10, -5))
                    bigIntVal /= 3600 ' delta lon in degrees
                    currentGPSSolution.lonDeg = lastMasterGPSSolution.lonDeg + bigIntVal

                    If writeToDebugFile Then
                        WriteLineToDebugFile("Lat: " & CStr(currentGPSSolution.latDeg) & ", Lon: " & CStr(currentGPSSolution.lonDeg) & ", COG: " & CStr(currentGPSSolution.cog) & ", SOG: " & CStr(currentGPSSolution.sog) & ", Alt: " & CStr(currentGPSSolution.altitude) & ", Time: " & currentGPSSolution.time.ToString("MM/dd/yyyy hh:mm:ss.fff tt") & ", PGN: " & Hex(CANDef.GetPGN(lMsg)) & ", TS: " & CStr(lMsg.m_dblTime))
                    End If
                Else
                    ' A mismatched message leaves position and time untouched and is only logged.
                    If writeToDebugFile Then
                        WriteLineToDebugFile("Incorrect Sequence ID: Actual = " & CStr(lMsg.m_bData(0)) & " , Expected = " & CStr(sequenceID))
                    End If
                End If
                ' Raised whether or not the sequence ID matched, so listeners can receive an
                ' unchanged solution.
                RaiseEvent NewGPSSolutionAvailable(currentGPSSolution)
            Case NMEA_2000_PGN_ENUM.ALTITUDE_DELTA_HP_RAPID_UPDATE_PGN
                '129028
                If lMsg.m_bData(0) = sequenceID Then
                    ' Same 5 ms time step as 129027, counted from the master time.
                    currentGPSSolution.time = lastMasterGPSSolution.time.AddMilliseconds(lMsg.m_bData(1) * 5)
                    ' Low nibble of byte 2 selects the fix method; the high nibble is not read.
                    currentGPSSolution.method = CType(lMsg.m_bData(2) And &HF, GPSSolution.GNSS_METHOD_ENUM)

                    bigIntVal = 0
                    ' Course sits one byte later than in 129026, at bytes 3-4, with the same 1e-4
                    ' radian scale.
                    For i = 0 To 1 'COG: byte 3-4
                        bigIntVal += CType(lMsg.m_bData(3 + i), ULong) << (i * 8)
                    Next
                    currentGPSSolution.cog = (CDbl(bigIntVal) * Math.Pow(10, -4)) * 180 / Math.PI

                    bigIntVal = 0
                    For i = 0 To 2 'Delta Altitude: byte 5-7
                        bigIntVal += CType(lMsg.m_bData(5 + i), ULong) << (i * 8)
                    Next
                    ' 24-bit two's complement, then 1e-3 scaling; e.g. 0xFFFC18 = 16776216 becomes
                    ' -1000, giving -1.0 added to the master altitude.
                    If bigIntVal >= 8388608 Then bigIntVal -= 16777216
                    bigIntVal = bigIntVal * (Math.Pow(10, -3))
                    currentGPSSolution.altitude = lastMasterGPSSolution.altitude + bigIntVal

                    If writeToDebugFile Then
                        WriteLineToDebugFile("Lat: " & CStr(currentGPSSolution.latDeg) & ", Lon: " & CStr(currentGPSSolution.lonDeg) & ", COG: " & CStr(currentGPSSolution.cog) & ", SOG: " & CStr(currentGPSSolution.sog) & ", Alt: " & CStr(currentGPSSolution.altitude) & ", Time: " & currentGPSSolution.time.ToString("MM/dd/yyyy hh:mm:ss.fff tt") & ", PGN: " & Hex(CANDef.GetPGN(lMsg)) & ", TS: " & CStr(lMsg.m_dblTime))
                    End If
                Else
                    If writeToDebugFile Then
                        WriteLineToDebugFile("Incorrect Sequence ID: Actual = " & CStr(lMsg.m_bData(0)) & " , Expected = " & CStr(sequenceID))
                    End If
                End If
                RaiseEvent NewGPSSolutionAvailable(currentGPSSolution)
            Case NMEA_2000_PGN_ENUM.GNSS_POSITION_DATA_PGN
                '129029

                If lMsg.m_bDLC > 8 Then
                    'multi-packet
                    sequenceID = lMsg.m_bData(0)
                    ' Bytes 1-2 give days since the epoch, little-endian.
                    Dim daysSinceJan1_1970 As Integer = lMsg.m_bData(1) + (CType(lMsg.m_bData(2), Integer) << 8)
                    Dim timeOfDay As Integer = 0
                    ' Bytes 3-6 give time of day in 1e-4 s steps; e.g. 360000000 means 36000 s,
                    ' ten hours.
                    For i = 0 To 3 'Time Of Day: byte 3-6
                        timeOfDay += CType(lMsg.m_bData(3 + i), Integer) << (i * 8)
                    Next

                    ' The raw count is scaled to seconds before the date helper adds it.
                    currentGPSSolution.time = GetDateFromPositionDate_Time(daysSinceJan1_1970, timeOfDay * (Math.Pow(10, -4)))

                    bigIntVal = 0
                    ' Eight bytes are summed into a Double; values at or above 2^63 are then moved
                    ' down by 2^64 to recover the signed latitude in 1e-16 degree units.
                    For i = 0 To 7 'Latitude: byte 7-14
                        bigIntVal += CType(lMsg.m_bData(7 + i), ULong) << (i * 8)
                    Next
                    If bigIntVal >= Math.Pow(2, 63) Then bigIntVal -= Math.Pow(2, 64)
                    ' E.g. raw 4.5e17 gives 45.0 degrees.
                    currentGPSSolution.latDeg = bigIntVal * (Math.Pow(10, -16)) ' lat in degrees
                    bigIntVal = 0

                    For i = 0 To 7 'Longitude: byte 15-22
                        bigIntVal += CType(lMsg.m_bData(15 + i), ULong) << (i * 8)
                    Next
                    If bigIntVal >= Math.Pow(2, 63) Then bigIntVal -= Math.Pow(2, 64)
                    currentGPSSolution.lonDeg = bigIntVal * (Math.Pow(10, -16)) ' long in degrees

                    bigIntVal = 0
                    For i = 0 To 7 'Altitude: byte 23-30 NOTE: always signed in GNSS Position Data PGN
                        bigIntVal += CType(lMsg.m_bData(23 + i), ULong) << (i * 8)
                    Next
                    If bigIntVal >= Math.Pow(2, 63) Then bigIntVal -= Math.Pow(2, 64)

                    ' Same signed 64-bit rule with 1e-6 scaling, so raw 12500000 gives 12.5.
                    currentGPSSolution.altitude = bigIntVal * (Math.Pow(10, -6))
                    ' Copies the new fix into the master so later deltas use it as their base; cog
                    ' and sog are whatever the last 129026 or 129028 left in currentGPSSolution.
                    lastMasterGPSSolution.latDeg = currentGPSSolution.latDeg
                    lastMasterGPSSolution.lonDeg = currentGPSSolution.lonDeg
                    lastMasterGPSSolution.altitude = currentGPSSolution.altitude
                    lastMasterGPSSolution.cog = currentGPSSolution.cog
                    lastMasterGPSSolution.sog = currentGPSSolution.sog
                    lastMasterGPSSolution.time = currentGPSSolution.time

                    If writeToDebugFile Then
                        WriteLineToDebugFile("Lat: " & CStr(currentGPSSolution.latDeg) & ", Lon: " & CStr(currentGPSSolution.lonDeg) & ", COG: " & CStr(currentGPSSolution.cog) & ", SOG: " & CStr(currentGPSSolution.sog) & ", Alt: " & CStr(currentGPSSolution.altitude) & ", Time: " & currentGPSSolution.time.ToString("MM/dd/yyyy hh:mm:ss.fff tt") & ", PGN: " & Hex(CANDef.GetPGN(lMsg)) & ", TS: " & CStr(lMsg.m_dblTime))
                    End If
                    RaiseEvent NewGPSSolutionAvailable(currentGPSSolution)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Adds whole days, then fractional seconds, to the epoch tick count; e.g. days 1 and timeOfDay
    ''' 3600.5 give one day, one hour and half a second past it, with Unspecified DateTimeKind.
    ''' </summary>
    Private Shared Function GetDateFromPositionDate_Time(ByVal daysSinceJan1_1970 As Integer, ByVal timeOfDay As Double) As Date
        Dim myDate As Date = New DateTime(621355968000000000) 'jan 1, 1970
        myDate = myDate.AddDays(daysSinceJan1_1970)
        myDate = myDate.AddSeconds(timeOfDay)
        Return myDate
    End Function

    ''' <summary>
    ''' Returns the readable name for a PGN, or an empty string when the number is unknown or no
    ''' instance has yet been constructed to build the shared table.
    ''' </summary>
    Public Shared Function GetPGNName(ByVal pgn As UInt32) As String
        Dim res As String = ""
        ' Converts to the enum so the Hashtable key equals the enum keys the constructor stores; a
        ' boxed number of another type would not match.
        Dim locPGN As NMEA_2000_PGN_ENUM = pgn
        If Not IsNothing(Nmea2000PGNNameTable) Then
            If Nmea2000PGNNameTable.ContainsKey(locPGN) Then
                res = Nmea2000PGNNameTable(locPGN)
            End If
        End If
        Return res
    End Function

    ''' <summary>
    ''' Appends one entry per decoded signal to parsedDataList and returns True for each PGN in the
    ''' Select. SYSTEM_TIME and POSITION_RAPID_UPDATE add nothing but still return True, as does a
    ''' 129029 of 8 bytes or fewer. Unknown PGNs and any exception return False, possibly after some
    ''' entries were already added.
    ''' </summary>
    Public Shared Function GetParsedDataFromPGN(ByRef parsedDataList As List(Of CANParse.ParsedSignalStruct), ByVal lMsg As LongCANMsg) As Boolean
        Dim result As Boolean = True

        Try
            Dim locPGN As Integer = CANDef.GetPGN(lMsg)

            Select Case locPGN
                Case NMEA_2000_PGN_ENUM.SYSTEM_TIME_PGN
                Case NMEA_2000_PGN_ENUM.POSITION_RAPID_UPDATE_PGN
                Case NMEA_2000_PGN_ENUM.COG_SOG_RAPID_UPDATE_PGN
                    ' One variable is filled and added repeatedly, and only the fields that differ
                    ' are reassigned, so values such as units stay in the variable for the next
                    ' entry unless overwritten.
                    Dim locParsedSignalStruct As New CANParse.ParsedSignalStruct
                    locParsedSignalStruct.color = Color.Bisque
                    locParsedSignalStruct.time = lMsg.m_dblTime
                    locParsedSignalStruct.PGN = Hex(locPGN)

                    locParsedSignalStruct.signalName = "Sequence ID"
                    locParsedSignalStruct.value = lMsg.m_bData(0)
                    parsedDataList.Add(locParsedSignalStruct)

                    'Leading Bit (0:COG Reference)
                    'COG: 2
                    locParsedSignalStruct.signalName = "COG"
                    ' BitConverter reads bytes 2-3 in the platform byte order, little-endian on
                    ' common hosts; raw 15708 is 1.5708 rad, about 90 degrees.
                    locParsedSignalStruct.value = BitConverter.ToUInt16(lMsg.m_bData, 2) / 10000 * (180 / Math.PI)
                    locParsedSignalStruct.units = "deg"
                    parsedDataList.Add(locParsedSignalStruct)

                    'SOG: 2
                    locParsedSignalStruct = New CANParse.ParsedSignalStruct
                    locParsedSignalStruct.signalName = "SOG"
                    ' Raw speed in 0.01 steps, e.g. 1234 gives 12.34.
                    locParsedSignalStruct.value = BitConverter.ToUInt16(lMsg.m_bData, 4) / 100
                    locParsedSignalStruct.units = "m/s"
                    parsedDataList.Add(locParsedSignalStruct)
                Case NMEA_2000_PGN_ENUM.POSITION_DELTA_HP_RAPID_UPDATE_PGN
                    Dim locParsedSignalStruct As New CANParse.ParsedSignalStruct
                    locParsedSignalStruct.color = Color.Aqua
                    locParsedSignalStruct.time = lMsg.m_dblTime
                    locParsedSignalStruct.PGN = Hex(locPGN)

                    locParsedSignalStruct.signalName = "Sequence ID"
                    locParsedSignalStruct.value = lMsg.m_bData(0)
                    parsedDataList.Add(locParsedSignalStruct)

                    locParsedSignalStruct.signalName = "Delta Time"
                    locParsedSignalStruct.units = "ms"
                    ' Five milliseconds per count, as in RxMsgHandler.
                    locParsedSignalStruct.value = lMsg.m_bData(1) * 5
                    parsedDataList.Add(locParsedSignalStruct)

                    'Delta Latitude: 4
                    locParsedSignalStruct.signalName = "Delta Latitude"
                    ' Puts the three delta bytes in the top 24 bits of an Int32 so that the top
                    ' bit of byte 4 becomes the sign bit; e.g. bytes FF FF FF give 0xFFFFFF00 =
                    ' -256.
                    Dim temp As Int32 = CType(lMsg.m_bData(4), Int32) << 24
                    temp = temp Or (CType(lMsg.m_bData(3), Int32) << 16)
                    temp = temp Or (CType(lMsg.m_bData(2), Int32) << 8)
                    ' Dividing by 256 shifts the bytes back with the sign kept, so -256 becomes
                    ' -1; it is exact because the low byte is zero.
                    temp = temp / 256
                    ' Units stay arc-seconds in 1e-5 steps, whereas RxMsgHandler converts to
                    ' degrees.
                    locParsedSignalStruct.value = temp * 1.0E-5
                    locParsedSignalStruct.units = "sec"
                    parsedDataList.Add(locParsedSignalStruct)

                    'Delta Longitude: 4
                    locParsedSignalStruct.signalName = "Delta Longitude"
                    locParsedSignalStruct.units = "sec"
                    temp = CType(lMsg.m_bData(7), Int32) << 24
                    temp = temp Or (CType(lMsg.m_bData(6), Int32) << 16)
                    temp = temp Or (CType(lMsg.m_bData(5), Int32) << 8)
                    temp = temp / 256
                    locParsedSignalStruct.value = temp * 1.0E-5
                    parsedDataList.Add(locParsedSignalStruct)
                Case NMEA_2000_PGN_ENUM.ALTITUDE_DELTA_HP_RAPID_UPDATE_PGN
                    Dim locParsedSignalStruct As New CANParse.ParsedSignalStruct
                    locParsedSignalStruct.color = Color.Beige
                    locParsedSignalStruct.time = lMsg.m_dblTime
                    locParsedSignalStruct.PGN = Hex(locPGN)

                    locParsedSignalStruct.signalName = "Sequence ID"
                    locParsedSignalStruct.value = lMsg.m_bData(0)
                    parsedDataList.Add(locParsedSignalStruct)

                    locParsedSignalStruct.signalName = "Delta Time"
                    locParsedSignalStruct.units = "ms"
                    locParsedSignalStruct.value = lMsg.m_bData(1) * 5
                    parsedDataList.Add(locParsedSignalStruct)

                    'GNSS Quality: 4 bits
                    locParsedSignalStruct.signalName = "GNSS Quality"
                    locParsedSignalStruct.units = "-"
                    ' Low nibble of byte 2; e.g. 4 shows as RTK_Fixed_Integer, and a number
                    ' outside the enum shows as digits.
                    locParsedSignalStruct.value = lMsg.m_bData(2) And &HF
                    locParsedSignalStruct.valueEnum = CType(locParsedSignalStruct.value, GnssQuality).ToString
                    parsedDataList.Add(locParsedSignalStruct)

                    'COG: 2
                    locParsedSignalStruct.signalName = "COG"
                    ' Course is at bytes 3-4, one byte later than in 129026.
                    locParsedSignalStruct.value = BitConverter.ToUInt16(lMsg.m_bData, 3) / 10000 * (180 / Math.PI)
                    locParsedSignalStruct.units = "deg"
                    parsedDataList.Add(locParsedSignalStruct)

                    'Delta Altitude: 4
                    locParsedSignalStruct.signalName = "Delta Altitude"
                    ' Same top-24-bit sign step on bytes 5-7, then scaled by 1e-3.
                    Dim temp As Int32 = CType(lMsg.m_bData(7), Int32) << 24
                    temp = temp Or (CType(lMsg.m_bData(6), Int32) << 16)
                    temp = temp Or (CType(lMsg.m_bData(5), Int32) << 8)
                    temp = temp / 256
                    locParsedSignalStruct.value = temp * 1.0E-3
                    locParsedSignalStruct.units = "m"
                    parsedDataList.Add(locParsedSignalStruct)

                Case NMEA_2000_PGN_ENUM.GNSS_POSITION_DATA_PGN ' 129029
                    If lMsg.m_bDLC > 8 Then
                        Dim locParsedSignalStruct As New CANParse.ParsedSignalStruct
                        locParsedSignalStruct.color = Color.BurlyWood
                        locParsedSignalStruct.time = lMsg.m_dblTime
                        locParsedSignalStruct.PGN = Hex(locPGN)

                        locParsedSignalStruct.signalName = "Sequence ID"
                        locParsedSignalStruct.value = lMsg.m_bData(0)
                        parsedDataList.Add(locParsedSignalStruct)

                        locParsedSignalStruct.signalName = "Date/Time"
                        locParsedSignalStruct.units = "UTC"
                        ' Bytes 1-2 hold days and bytes 3-6 hold time of day, both read by
                        ' BitConverter in the platform byte order.
                        Dim daysSinceJan1_1970 As Integer = BitConverter.ToUInt16(lMsg.m_bData, 1)
                        Dim timeOfDay As Integer = BitConverter.ToUInt32(lMsg.m_bData, 3) ' Units of 1e-4 seconds
                        Dim date_time As New Date(1970, 1, 1)
                        date_time = date_time.AddDays(daysSinceJan1_1970)
                        ' Same epoch, days and 1e-4 second scaling as
                        ' GetDateFromPositionDate_Time, done inline; the full date/time text goes
                        ' in valueEnum and value is set to 0.
                        date_time = date_time.AddSeconds(timeOfDay / (Math.Pow(10, 4)))
                        locParsedSignalStruct.value = 0
                        locParsedSignalStruct.valueEnum = date_time.ToString("F")
                        parsedDataList.Add(locParsedSignalStruct)

                        locParsedSignalStruct.signalName = "Latitude"
                        locParsedSignalStruct.units = "deg"
                        ' The signed 64-bit reads at offsets 7, 15 and 23 match the layout
                        ' RxMsgHandler uses.
                        locParsedSignalStruct.value = BitConverter.ToInt64(lMsg.m_bData, 7) * (Math.Pow(10, -16)) 'Units of 1e-16 
                        ' Cleared so the date text from the previous entry does not stay in the
                        ' variable.
                        locParsedSignalStruct.valueEnum = ""
                        parsedDataList.Add(locParsedSignalStruct)

                        locParsedSignalStruct.signalName = "Longitude"
                        locParsedSignalStruct.units = "deg"
                        locParsedSignalStruct.value = BitConverter.ToInt64(lMsg.m_bData, 15) * (Math.Pow(10, -16)) 'Units of 1e-16 
                        parsedDataList.Add(locParsedSignalStruct)

                        locParsedSignalStruct.signalName = "Altitude"
                        locParsedSignalStruct.units = "m"
                        locParsedSignalStruct.value = BitConverter.ToInt64(lMsg.m_bData, 23) * (Math.Pow(10, -6)) 'Units of 1e-6
                        parsedDataList.Add(locParsedSignalStruct)

                        locParsedSignalStruct.signalName = "Type Of System"
                        locParsedSignalStruct.units = "-"
                        ' Byte 31 packs two nibbles, the low one for system type and the high one
                        ' for fix quality; e.g. 0x21 gives GLONASS and DGNSS_Fix.
                        locParsedSignalStruct.value = lMsg.m_bData(31) And &HF
                        locParsedSignalStruct.valueEnum = CType(locParsedSignalStruct.value, TypeOfSystem).ToString
                        parsedDataList.Add(locParsedSignalStruct)

                        locParsedSignalStruct.signalName = "GNSS Quality"
                        locParsedSignalStruct.units = "-"
                        locParsedSignalStruct.value = (lMsg.m_bData(31) And &HF0) >> 4
                        locParsedSignalStruct.valueEnum = CType(locParsedSignalStruct.value, GnssQuality).ToString
                        parsedDataList.Add(locParsedSignalStruct)


                        locParsedSignalStruct.signalName = "GNSS Integrity"
                        locParsedSignalStruct.units = "-"
                        ' Only the low two bits of byte 32 are read, matching the four
                        ' GnssIntegrity values.
                        locParsedSignalStruct.value = lMsg.m_bData(32) And &H3
                        locParsedSignalStruct.valueEnum = CType(locParsedSignalStruct.value, GnssIntegrity).ToString
                        parsedDataList.Add(locParsedSignalStruct)

                        locParsedSignalStruct.signalName = "Number Of SV's"
                        locParsedSignalStruct.units = "-"
                        locParsedSignalStruct.value = lMsg.m_bData(33)
                        locParsedSignalStruct.valueEnum = ""
                        parsedDataList.Add(locParsedSignalStruct)

                        locParsedSignalStruct.signalName = "HDOP"
                        locParsedSignalStruct.units = "-"
                        ' Signed 16-bit in 0.01 steps, e.g. 150 gives 1.5.
                        locParsedSignalStruct.value = BitConverter.ToInt16(lMsg.m_bData, 34) * (Math.Pow(10, -2)) 'Units of 1e-2
                        parsedDataList.Add(locParsedSignalStruct)

                        locParsedSignalStruct.signalName = "PDOP"
                        locParsedSignalStruct.units = "-"
                        locParsedSignalStruct.value = BitConverter.ToInt16(lMsg.m_bData, 36) * (Math.Pow(10, -2)) 'Units of 1e-2
                        parsedDataList.Add(locParsedSignalStruct)

                        locParsedSignalStruct.signalName = "Geoidal Separation"
                        locParsedSignalStruct.units = "m"
                        ' Signed 32-bit at bytes 38-41 in 0.01 steps.
                        locParsedSignalStruct.value = BitConverter.ToInt32(lMsg.m_bData, 38) * (Math.Pow(10, -2)) 'Units of 1e-2
                        parsedDataList.Add(locParsedSignalStruct)

                        locParsedSignalStruct.signalName = "Number Of Reference Stations"
                        locParsedSignalStruct.units = "-"
                        locParsedSignalStruct.value = lMsg.m_bData(42)
                        parsedDataList.Add(locParsedSignalStruct)

                        locParsedSignalStruct.signalName = "Reference Station Type"
                        locParsedSignalStruct.units = "-"
                        locParsedSignalStruct.value = lMsg.m_bData(43) And &HF
                        locParsedSignalStruct.valueEnum = CType(locParsedSignalStruct.value, ReferenceStationType).ToString
                        parsedDataList.Add(locParsedSignalStruct)

                        locParsedSignalStruct.signalName = "Reference Station ID"
                        locParsedSignalStruct.units = "-"
                        ' Station ID takes 12 bits, with the high nibble of byte 43 as its low
                        ' bits and byte 44 above them; e.g. bytes 0x5F, 0x01 give type 15
                        ' (UnknownType) and ID 5 Or 16 = 21.
                        locParsedSignalStruct.value = ((lMsg.m_bData(43) >> 4) And &HF) Or (CInt(lMsg.m_bData(44)) << 4)
                        locParsedSignalStruct.valueEnum = ""
                        parsedDataList.Add(locParsedSignalStruct)

                        locParsedSignalStruct.signalName = "Age of DGNSS Corrections"
                        locParsedSignalStruct.units = "sec"
                        ' Unsigned 16-bit at bytes 45-46 in 0.01 s steps.
                        locParsedSignalStruct.value = BitConverter.ToUInt16(lMsg.m_bData, 45) * (Math.Pow(10, -2)) 'Units of 1e-2
                        parsedDataList.Add(locParsedSignalStruct)

                    End If

                ' Single-frame layout with days at bytes 0-1 and time at bytes 2-5; the Date
                ' returned by the helper becomes text on assignment to valueEnum, and only
                ' signalName and valueEnum are set.
                Case NMEA_2000_PGN_ENUM.UTC_TIME_DATE_PGN
                    Dim locParsedSignalStruct As New CANParse.ParsedSignalStruct
                    locParsedSignalStruct.signalName = "Date/Time"
                    Dim daysSinceJan1_1970 As Integer = lMsg.m_bData(0) + (CType(lMsg.m_bData(1), Integer) << 8)

                    Dim timeOfDay As Integer = 0
                    For i = 0 To 3 'Time Of Day: byte 2-5
                        timeOfDay += CType(lMsg.m_bData(2 + i), Integer) << (i * 8)
                    Next
                    locParsedSignalStruct.valueEnum = GetDateFromPositionDate_Time(daysSinceJan1_1970, timeOfDay * (Math.Pow(10, -4)))
                    parsedDataList.Add(locParsedSignalStruct)

                Case Else
                    ' Unknown PGNs add nothing and return False.
                    result = False

            End Select
        Catch
            ' Any failure, such as reading past the end of a short m_bData, is reported on the
            ' console and makes the result False.
            Console.WriteLine("Parsing error in Nmea2000 GetParsedDataFromPGN()")
            result = False
        End Try

        Return result
    End Function

End Class
