' Holds the state and setup for NMEA 2000 GNSS decoding. Instance fields keep the running and
' master GPS solutions and the sequence ID that RxMsgHandler uses. Shared fields hold the PGN name
' table and one debug log writer common to all instances. The constructor builds the name table
' once, EnableDebugLogFile opens, switches or closes the log, and CloseObj flushes and releases
' it, while the enums supply the PGN numbers and the coded values that GetParsedDataFromPGN turns
' into names.
Imports System.IO

Public Class Nmea2000Class
    ''' <summary>
    ''' Built by the first constructor call and shared after that; GetPGNName returns empty text
    ''' before then.
    ''' </summary>
    Private Shared Nmea2000PGNNameTable As Hashtable
    Private currentGPSSolution As New GPSSolution
    ''' <summary>
    ''' Last absolute fix from a multi-packet 129029; delta messages add their offsets to it.
    ''' </summary>
    Private lastMasterGPSSolution As New GPSSolution
    ''' <summary>
    ''' Starts at 255 and is replaced by byte 0 of each multi-packet 129029; delta messages must
    ''' carry the same byte to be applied.
    ''' </summary>
    Private sequenceID As Byte = 255
    Private Nmea2000PGNList As New List(Of Integer)
    ''' <summary>
    ''' Shared, so enabling the log for one instance logs for all; RxMsgHandler checks it before
    ''' each log line.
    ''' </summary>
    Private Shared writeToDebugFile As Boolean
    Private Shared fWriter As StreamWriter
    Private Shared debugFilename As String

    Public Enum NMEA_2000_PGN_ENUM
        SYSTEM_TIME_PGN = 126992
        POSITION_RAPID_UPDATE_PGN = 129025
        COG_SOG_RAPID_UPDATE_PGN = 129026
        POSITION_DELTA_HP_RAPID_UPDATE_PGN = 129027
        ALTITUDE_DELTA_HP_RAPID_UPDATE_PGN = 129028
        GNSS_POSITION_DATA_PGN = 129029
        UTC_TIME_DATE_PGN = 129033

    End Enum

    ''' <summary>
    ''' Numbered 0 to 4 and decoded from the low nibble of byte 31 of 129029.
    ''' </summary>
    Public Enum TypeOfSystem 'GNSS 2
        GPS
        GLONASS
        GPS_GLONASS
        GPS_WAAS
        GPS_GLONASS_WAAS
    End Enum
    ''' <summary>
    ''' Values 0 to 8 are consecutive and Error_Mode is 20, so the numbers between have no name and
    ''' show as digits.
    ''' </summary>
    Public Enum GnssQuality
        NoGPS
        GNSS_Fix
        DGNSS_Fix
        Precise_GNSS
        RTK_Fixed_Integer
        RTK_Float
        Estimated_Mode
        Manual_Input
        Simulate_Mode
        Error_Mode = 20
    End Enum
    Public Enum GnssIntegrity
        NoIntegrityChecking
        Safe
        Caution
        Unsafe
    End Enum
    ''' <summary>
    ''' GPS is 0, GLONASS 1, ErrorType 14 and UnknownType 15, for a 4-bit field.
    ''' </summary>
    Public Enum ReferenceStationType
        GPS
        GLONASS
        ErrorType = 14
        UnknownType
    End Enum
    Public Event NewGPSSolutionAvailable(ByVal newGPSSolution As GPSSolution)

    ''' <summary>
    ''' A non-empty name that differs from the current one replaces the open log with a new file at
    ''' that path. The same name returns at once, and Nothing or an empty name turns logging off and
    ''' closes the writer.
    ''' </summary>
    Public Shared Sub EnableDebugLogFile(ByVal fileName As String, Optional ByVal paramsArray() As Object = Nothing)
        If Not IsNothing(fileName) AndAlso fileName <> Nothing Then
            If debugFilename = fileName Then
                Exit Sub
            End If
            ' The folder is everything before the last backslash.
            Dim dir = fileName.Remove(fileName.LastIndexOf("\"))
            ' Logging stays off unless every step below succeeds; a failure leaves it off and
            ' shows a message box.
            writeToDebugFile = False
            Try
                If Not Directory.Exists(dir) Then
                    Directory.CreateDirectory(dir)
                End If

                ' Closes any earlier file before the writer is replaced.
                If Not IsNothing(fWriter) Then fWriter.Close()
                fWriter = File.CreateText(fileName)
                fWriter.WriteLine("// date " & Date.Now.ToString("ddd MMM dd,yyyy  hh:mm:ss tt"))
                fWriter.WriteLine("Nmea2000 Debug")
                writeToDebugFile = True
                debugFilename = fileName
            Catch
                MsgBox("Debug file for Nmea2000 could not be created. Debug information will not be written!", MsgBoxStyle.OkOnly, "Debug Error!")
            End Try
        Else ' no file or fileName Nothing
            writeToDebugFile = False
            debugFilename = Nothing
            If Not IsNothing(fWriter) Then
                Try
                    fWriter.Flush()
                    fWriter.Close()
                    fWriter = Nothing
                Catch
                    MsgBox("Failed to flush fWriter in Nmea2000Class in CloseObj()", MsgBoxStyle.OkOnly, "File IO Error!")
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Formats one CAN frame as a text line made of t or r for sent or received, xtd or std, a
    ''' 1-based network number, the ID in 8 or 3 hex digits, the DLC, the data bytes, fixed columns,
    ''' the time stamp and an optional comment.
    ''' </summary>
    Private Shared Sub WriteCANMsgToDebugFile(ByRef lMsg As LongCanMsgLib.LongCANMsg, Optional ByVal comment As String = Nothing)
        If Not IsNothing(fWriter) Then
            Dim line As String
            If lMsg.m_TxMsg Then
                line = "t "
            Else
                line = "r "
            End If

            If lMsg.m_idType = LongCanMsgLib.LongCANMsg.IDTypeEnum.Extended Then
                line = line & "xtd "
            Else
                line = line & "std "
            End If

            line = line & (lMsg.m_Network + 1).ToString & " "
            If lMsg.m_idType = LongCanMsgLib.LongCANMsg.IDTypeEnum.Extended Then
                line = line & lMsg.m_dwID.ToString("X8")
            Else
                line = line & lMsg.m_dwID.ToString("X3")
            End If
            line = line & " " & lMsg.m_bDLC.ToString & " "
            Dim dataString As String = ""
            For i = 0 To lMsg.m_bDLC - 1
                dataString = dataString & Hex(lMsg.m_bData(i)).PadLeft(2, "0"c) & " "
            Next
            dataString = Trim(dataString)
            ' Eight bytes make 23 characters, so padding to 24 keeps the later columns aligned.
            line = line & dataString.PadRight(24) & "0   0 "
            line = line & lMsg.m_dblTime.ToString.PadLeft(7, "0"c) & "000    //... "
            If comment <> Nothing Then
                line = line & comment
            End If
            fWriter.WriteLine(line)
        End If
    End Sub
    ''' <summary>
    ''' Checks only the writer; RxMsgHandler tests writeToDebugFile before calling.
    ''' </summary>
    Private Sub WriteLineToDebugFile(ByVal line As String)
        If Not IsNothing(fWriter) Then
            fWriter.WriteLine(line)
        End If
    End Sub
    Public Sub New()
        Nmea2000PGNList.Add(CInt(NMEA_2000_PGN_ENUM.POSITION_RAPID_UPDATE_PGN))
        Nmea2000PGNList.Add(CInt(NMEA_2000_PGN_ENUM.COG_SOG_RAPID_UPDATE_PGN))
        Nmea2000PGNList.Add(CInt(NMEA_2000_PGN_ENUM.POSITION_DELTA_HP_RAPID_UPDATE_PGN))
        Nmea2000PGNList.Add(CInt(NMEA_2000_PGN_ENUM.ALTITUDE_DELTA_HP_RAPID_UPDATE_PGN))
        Nmea2000PGNList.Add(CInt(NMEA_2000_PGN_ENUM.GNSS_POSITION_DATA_PGN))


        ' Only the first instance fills the shared table; later constructors leave it untouched.
        If IsNothing(Nmea2000PGNNameTable) Then
            Nmea2000PGNNameTable = New Hashtable

            Nmea2000PGNNameTable.Add(NMEA_2000_PGN_ENUM.SYSTEM_TIME_PGN, "System Time")
            Nmea2000PGNNameTable.Add(NMEA_2000_PGN_ENUM.POSITION_RAPID_UPDATE_PGN, "Position, Rapid Update")
            Nmea2000PGNNameTable.Add(NMEA_2000_PGN_ENUM.COG_SOG_RAPID_UPDATE_PGN, "COG & SOG, Rapid Update")
            Nmea2000PGNNameTable.Add(NMEA_2000_PGN_ENUM.POSITION_DELTA_HP_RAPID_UPDATE_PGN, "Position Delta, High Precision Rapid Update")
            Nmea2000PGNNameTable.Add(NMEA_2000_PGN_ENUM.ALTITUDE_DELTA_HP_RAPID_UPDATE_PGN, "Altitude Delta, High Precision Rapid Update")
            Nmea2000PGNNameTable.Add(NMEA_2000_PGN_ENUM.GNSS_POSITION_DATA_PGN, "GNSS Position Data")
            Nmea2000PGNNameTable.Add(NMEA_2000_PGN_ENUM.UTC_TIME_DATE_PGN, "UTC Time & Date")


        End If
    End Sub
    ''' <summary>
    ''' Clears debugFilename so a later EnableDebugLogFile with the same name opens the file again
    ''' instead of returning early; writeToDebugFile is left unchanged.
    ''' </summary>
    Public Sub CloseObj()
        If Not IsNothing(fWriter) Then
            Try
                fWriter.Flush()
                fWriter.Close()
                fWriter = Nothing
                debugFilename = Nothing
            Catch
                MsgBox("Failed to flush fWriter in Nmea2000Class in CloseObj()", MsgBoxStyle.OkOnly, "File IO Error!")
            End Try
        End If
    End Sub
End Class
