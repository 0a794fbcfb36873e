Imports System.IO
Imports LongCanMsgLib


''' <summary>
''' Rebuilds fast-packet messages from their frames. Only one partial message is kept per id, with
''' priority ignored, so frames of two messages on the same id cannot be interleaved.
''' </summary>
Public Class FastPacketProtocol
    ' This class will handle all incoming and outgoing large data that uses Fast Packet Format
    Private myParent As ECUPartner      ' a pointer to our owner
    ''' <summary>
    ''' Keyed by the CAN id masked to its low 26 bits. An entry exists only while a message is
    ''' partly received.
    ''' </summary>
    Private fpCurrentCommHash As Hashtable = New Hashtable ' table of the current msgInfo    ' remember that the J1939 can only send a 1785 byte msg at one time

    ' Event that will return a fully assembled Large Data Msg
    ' When a new complete Msg comes in from the network
    Public Event FPMsgReceived(canMsg As LongCANMsg)

    ' Properties
    ReadOnly Property Parent() As ECUPartner
        Get
            Return myParent
        End Get
    End Property
    ''' <summary>
    ''' Shared by every instance. The constructor adds to it each time an instance is created.
    ''' </summary>
    Private Shared fpPGNList As New List(Of Integer)   ' the list of PGNs that use Fast Packet format
    Shared ReadOnly Property DoesPGNUseFastPacket(ByVal pgn As Integer) As Boolean
        Get
            If fpPGNList.Contains(pgn) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' PGNs already in the list are ignored.
    ''' </summary>
    Shared WriteOnly Property AddPGNToFastPacketTable() As Integer
        Set(ByVal value As Integer)
            Try
                If fpPGNList.Contains(value) = False Then
                    fpPGNList.Add(value)
                End If
            Catch ex As Exception
                ' oh well
            End Try
        End Set
    End Property

    ' can data
    ' Fast Packet parsed information
    Private Class fpMsg
        Public canMsg As LongCANMsg     ' this is our dynamic structure with up to 1785 bytes
        Public dataLength As Integer    ' show how many bytes to expect in this Msg
        Public dataIndex As Integer     ' next byte should be dynamic index
        Public state As StateEnum       ' the current state of processing Fast Packet Msg
        Public sequenceCounter As Byte  ' the current state return value of the incoming FP Msgs
        Public frameCounter As Byte     ' the frame counter to see which CAN data frame we are on
        Public destAddr As Byte         ' the destination address of us
        Public sourceAddr As Byte       ' the source of us
        Public timer As Integer
        ''' <summary>
        ''' The buffer is sized to the announced length. FPMsgHandler passes byte 1 of frame 0, so a
        ''' message here holds at most 255 bytes.
        ''' </summary>
        Public Sub New(Optional dataLength As Integer = 1785)
            canMsg = New LongCANMsg(dataLength)
        End Sub
    End Class


    Private Enum StateEnum  ' the current state of processing Fast Packet Msg
        INACTIVE = 0        ' we are not processing any Fast Packet Msg
        INITIALIZED         ' we are processing a Fast Packet Msg
        TRANSFERRING_DATA   ' we are transferring data in a Fast Packet Msg
        COMPLETE
    End Enum

    ' Debug Write Data to file stuff
    Private Shared writeToDebugFile As Boolean
    Private Shared fWriter As StreamWriter
    Private Shared debugFilename As String
    Public Shared Sub EnableDebugLogFile(ByVal fileName As String, Optional ByVal paramsArray() As Object = Nothing)
        ' In VB, comparing a string to Nothing treats Nothing as "". An empty name therefore takes
        ' the closing branch, the same as Nothing.
        If IsNothing(fileName) = False AndAlso fileName <> Nothing Then
            ' If the same file is already open, keep writing to it rather than truncating it.
            If debugFilename = fileName Then Exit Sub

            ' Only backslash separators are recognised when finding the folder to create.
            Dim sepIndex As Integer = fileName.LastIndexOf("\")
            Dim p As String = ""
            If sepIndex >= 0 Then p = fileName.Remove(sepIndex)
            ' Logging stays off unless both the open and the header write succeed. File.CreateText
            ' overwrites an existing file.
            writeToDebugFile = False
            Try
                If p <> "" AndAlso Directory.Exists(p) = False Then Directory.CreateDirectory(p)

                If IsNothing(fWriter) = False Then fWriter.Close()
                fWriter = File.CreateText(fileName)

                fWriter.WriteLine("// date " & DateTime.Now().ToString("ddd MMM dd,yyyy  hh:mm:ss tt"))
                fWriter.WriteLine("Fast-Packet Protocol Debug")

                writeToDebugFile = True
                debugFilename = fileName
            Catch
                MsgBox("Debug file for FastPacketProtocol could not be created. " & _
                       "Debug information will not be written!", , "Debug Error!")
            End Try

        Else
            writeToDebugFile = False
            debugFilename = Nothing
            If IsNothing(fWriter) = False Then
                Try
                    fWriter.Flush()
                    fWriter.Close()
                    fWriter = Nothing
                Catch
                    MsgBox("Failed to flush fWriter in Fast-Packet Protocol in CloseObj()", , "File IO Error!")
                End Try
            End If
        End If

    End Sub
    ''' <summary>
    ''' Writes one line per frame: direction (t/r), id type, network, id in hex (8 digits extended,
    ''' 3 standard), DLC, data bytes, time and comment. It writes whenever the writer is open;
    ''' callers check writeToDebugFile.
    ''' </summary>
    Private Shared Sub WriteCANMsgToDebugFile(ByRef lMsg As LongCANMsg, Optional ByVal comment As String = Nothing)
        If IsNothing(fWriter) = False Then
            Dim s As String

            If lMsg.m_TxMsg = True Then
                s = "t "
            Else
                s = "r "
            End If

            If lMsg.m_idType = LongCANMsg.IDTypeEnum.Extended Then
                s &= "xtd "
            Else
                s &= "std "
            End If
            s &= lMsg.m_Network.ToString & " "

            If lMsg.m_idType = LongCANMsg.IDTypeEnum.Extended Then
                s &= lMsg.m_dwID.ToString("X8")
            Else
                s &= lMsg.m_dwID.ToString("X3")
            End If
            s &= " " & lMsg.m_bDLC.ToString & " "


            Dim q As String = ""
            For i As Integer = 0 To lMsg.m_bDLC - 1
                q &= Hex(lMsg.m_bData(i)).PadLeft(2, "0"c) & " "
            Next
            q = Trim(q)
            ' Eight data bytes take 23 characters, so padding to 24 keeps the later columns
            ' aligned.
            s &= q.PadRight(24)

            s &= "0   0 "

            ' Time is scaled by 1000 and padded to 7 digits; e.g. 1.5 becomes 0001500, then 000.
            s &= (lMsg.m_dblTime * 1000).ToString.PadLeft(7, "0"c) & "000    //... "

            If comment <> Nothing Then
                s &= comment
            End If

            fWriter.WriteLine(s)
        End If
    End Sub

    Private Sub WriteLineToDebugFile(ByVal line As String)
        If IsNothing(fWriter) = False Then
            fWriter.WriteLine(line)
        End If
    End Sub

    ' End Debug Data dilema

    Sub New(ByRef parent As ECUPartner)
        myParent = parent

        fpPGNList.Add(&H1F805) ' 129029 ' GNSS Position Data
        fpPGNList.Add(&H1FA02) ' 129538 ' GNSS Satellites in view
        fpPGNList.Add(&H1FA04) ' 129540 ' GNSS Satellites in View
        fpPGNList.Add(&H1FA05) ' 129541 ' GNSS PRN Numbers
        fpPGNList.Add(&H1FA06) ' 129542 ' GNSS Differential correction
        fpPGNList.Add(&H1FA08) ' 129544 ' GNSS Almanac data
        fpPGNList.Add(&H1FA0A) ' 129546 ' GNSS Pseudorange Noise Statistics
        fpPGNList.Add(&H1FA0B) ' 129547 ' GNSS Pseudorange Error Statistics
        fpPGNList.Add(&H1FA14) ' 129556 ' GNSS Differential GPS Correction Parameters - no docs
        fpPGNList.Add(&H1FF9F) ' 130975 ' JoystickSteering Wheel Cal Or Zero

    End Sub

    ''' <summary>
    ''' The writer is shared, so closing it here ends logging for every instance.
    ''' </summary>
    Public Sub CloseObj()
        ' This will be called when the ECU is being killed
        If IsNothing(fWriter) = False Then
            Try
                fWriter.Flush()
                fWriter.Close()
                fWriter = Nothing
                debugFilename = Nothing
            Catch
                MsgBox("Failed to flush fWriter in Fast-Packet Protocol in CloseObj()", , "File IO Error!")
            End Try
        End If
    End Sub

    ' This is the main method that will Assemble Fast Packet Msgs into one large block
    ' This will process the (already heavily filtered msg) byte and process the Msg into the
    ' complex Fast Packet Msg and return a complete LongCanMsg when it is fully loaded.  
    ' Nothing if not already loaded with the previous msgs.
    '
    Public Function FPMsgHandler(ByRef lMsg As LongCANMsg) As LongCANMsg

        Dim canMsg As LongCANMsg = Nothing
        ' Only frames of listed PGNs with at most 8 data bytes are assembled. Anything else
        ' returns Nothing.
        If fpPGNList.Contains(CANDef.GetPGN(lMsg)) And lMsg.m_bDLC <= 8 Then
            ' Fast Packet Protocol for this Msg

            Dim msgSequenceCounter As Byte = (lMsg.m_bData(0) And &HE0) >> 5
            ' Byte 0 holds a 3-bit sequence number and a 5-bit frame number; e.g. 0x45 gives
            ' sequence 2, frame 5.
            Dim msgFrameCounter As Byte = lMsg.m_bData(0) And &H1F
            Dim fpm As fpMsg
            ' Masking drops the 3 priority bits of the 29-bit id, so frames are matched on PGN and
            ' addresses only.
            Dim id As Integer = lMsg.m_dwID And &H3FFFFFF
            If fpCurrentCommHash.ContainsKey(id) Then
                ' This Msg pair is already in the hash table
                If writeToDebugFile Then
                    WriteCANMsgToDebugFile(lMsg, "Seq: " & msgSequenceCounter & ", Frame: " & msgFrameCounter)
                End If

                ' Frames must arrive in strict order with the same sequence number. Any gap,
                ' repeat or sequence change discards the partial message, and the current frame is
                ' not used to start a new one.
                fpm = fpCurrentCommHash(id)
                ' ensure sequence counter is correct
                If fpm.sequenceCounter = msgSequenceCounter Then
                    ' ensure frame counter is correct
                    If msgFrameCounter = fpm.frameCounter + 1 Then
                        ' save current frame number
                        fpm.frameCounter = msgFrameCounter

                        ' This is a good sequence of this Msg so far
                        ' copy over the next 7 bytes of data
                        For i As Integer = 1 To lMsg.m_bDLC - 1
                            ' Later frames carry up to 7 data bytes in bytes 1..7. Copying stops
                            ' at dataLength, so padding in the last frame is ignored. Example: a
                            ' 20-byte message takes 6 bytes from frame 0 and 7 each from frames 1
                            ' and 2.
                            fpm.canMsg.m_bData(fpm.dataIndex) = lMsg.m_bData(i)
                            fpm.dataIndex += 1
                            If fpm.dataIndex >= fpm.dataLength Then
                                ' we are done copying the data
                                canMsg = New LongCANMsg(fpm.dataLength)
                                LongCANMsg.CopyMsg(canMsg, fpm.canMsg)
                                If writeToDebugFile Then
                                    WriteCANMsgToDebugFile(canMsg, "Complete Msg Received")
                                End If
                                ' Handlers run before FPMsgHandler returns, and the same object is
                                ' also returned.
                                RaiseEvent FPMsgReceived(canMsg)

                                fpm = Nothing
                                ' Removing the entry lets the next frame 0 on this id start a new
                                ' message.
                                fpCurrentCommHash.Remove(id)
                                Exit For
                            End If
                        Next
                    Else
                        ' Oh no!  There was a problem with the frame count for this msg
                        ' We messed up the counter
                        Console.WriteLine("Frame-count error: Msg Frame = " & msgFrameCounter & _
                                          ", Last Frame = " & fpm.frameCounter & ", Byte 0 = " & Hex(lMsg.m_bData(0)))
                        If writeToDebugFile Then
                            WriteLineToDebugFile("Frame-count error: Msg Frame = " & msgFrameCounter & _
                                                 ", Last Frame = " & fpm.frameCounter & ", Byte 0 = " & Hex(lMsg.m_bData(0)))
                        End If
                        ' The remaining frames of this message find no entry and are dropped
                        ' because they are not frame 0.
                        fpCurrentCommHash.Remove(id)
                    End If
                Else
                    ' Oh no!  There was a problem with the sequence counter for this msg
                    ' We missed a msg on the bus and got out of sequence
                    Console.WriteLine("Sequence Error: Msg Seq = " & msgSequenceCounter & _
                                      ", Last Seq = " & fpm.sequenceCounter & ", Byte 0 = " & Hex(lMsg.m_bData(0)))
                    If writeToDebugFile Then
                        WriteLineToDebugFile("Sequence Error: Msg Seq = " & msgSequenceCounter & _
                                             ", Last Seq = " & fpm.sequenceCounter & ", Byte 0 = " & Hex(lMsg.m_bData(0)))
                    End If
                    fpCurrentCommHash.Remove(id)
                End If
            Else
                ' This is not in the hash table yet

                If msgFrameCounter = 0 Then
                    ' create a new msg
                    If writeToDebugFile Then
                        WriteCANMsgToDebugFile(lMsg, "Seq: " & msgSequenceCounter & ", Frame: " & msgFrameCounter & _
                                               "  NEW MSG!")
                    End If
                    ' Frame 0 carries the total length in byte 1 and the first 6 data bytes in
                    ' bytes 2..7.
                    fpm = New fpMsg(lMsg.m_bData(1))
                    fpm.canMsg.m_dwID = lMsg.m_dwID
                    fpm.canMsg.m_Network = lMsg.m_Network
                    fpm.canMsg.m_bDLC = lMsg.m_bData(1)
                    fpm.dataIndex = 0    ' dynamic index that increases as we go
                    fpm.sequenceCounter = msgSequenceCounter
                    fpm.frameCounter = msgFrameCounter
                    fpm.dataLength = lMsg.m_bData(1)        ' this remains constant  (might change to a short in the future)
                    fpm.state = StateEnum.TRANSFERRING_DATA ' transferring data

                    ' This is the First msg of the Msg Pair
                    ' Process the rest of the Msg's Data and set up data to accept incoming data
                    For i As Integer = 2 To lMsg.m_bDLC - 1
                        fpm.canMsg.m_bData(fpm.dataIndex) = lMsg.m_bData(i)
                        fpm.dataIndex += 1
                        If fpm.dataIndex >= fpm.dataLength Then
                            ' we are done copying the data already
                            ' this Msg only took one frame
                            canMsg = New LongCANMsg(fpm.dataIndex)
                            LongCANMsg.CopyMsg(canMsg, fpm.canMsg)
                            If writeToDebugFile Then
                                WriteCANMsgToDebugFile(canMsg, "Complete Msg Received")
                            End If
                            RaiseEvent FPMsgReceived(canMsg)
                            fpm = Nothing
                            Exit For
                        End If
                    Next
                    ' A message of 6 bytes or fewer completes inside frame 0 and is never stored.
                    If fpm IsNot Nothing AndAlso fpm.dataIndex < fpm.dataLength Then
                        ' there are more frames coning so save this information above
                        fpCurrentCommHash.Add(id, fpm)
                    End If

                Else
                    ' This is an error.. probably incorrectly received frame number
                    If writeToDebugFile And lMsg.m_bDLC < 9 Then
                        ' A frame with no stored entry that is not frame 0 is dropped; it is only
                        ' logged.
                        WriteCANMsgToDebugFile(lMsg, "Seq: " & msgSequenceCounter & ", Frame: " & msgFrameCounter & _
                                               "  NEW MSG! but Frame should be 0.. ERROR!")
                    End If

                End If
            End If
        End If

        ' Nothing unless this frame completed a message.
        Return canMsg

    End Function

End Class
