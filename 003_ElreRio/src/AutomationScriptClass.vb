' Runs a line-based automation script on its own worker thread. Each line's <Tag> picks a command:
' send a CAN message, sleep, name or start a log, start a direct memory read on the referenced
' ECU, or define receive triggers. Triggers from OnRxMsg…EndOnRxMsg blocks are stored in
' onEventList and act only when RxMsgHandler is called with received messages; matching triggers
' send their queued messages. State-gated commands need a RunScript line and then a Version line
' of 1.0.0.0. Memory reads complete later through MemAccessOpCompleteWindow, which writes each
' returned block to the destination file and raises completion, possibly after the script thread
' has ended.
Imports System.IO
Imports TelneNix
Imports LongCanMsgLib

''' <summary>
''' One instance holds one script's triggers and at most one tracked memory read at a time. Its
''' events may be raised on the script thread or on whichever thread reports memory-access
''' completion.
''' </summary>
Public Class AutomationScriptClass

    ''' <summary>
    ''' Triggers closed by EndOnRxMsg. The script thread clears this list on RunScript and appends
    ''' on EndOnRxMsg, while RxMsgHandler reads it on the caller's thread. Entries outlive the run,
    ''' so received messages keep firing their actions until a later RunScript clears them.
    ''' </summary>
    Private onEventList As List(Of EventTriggerStruct)

    ''' <summary>
    ''' Raised by a Log Start line with the resolved log file name; acting on it is left to the
    ''' subscriber.
    ''' </summary>
    Public Event RequestStartLogging(ByVal fileName As String)
    Public Event RequestStopLogging()

    Private scriptName As String
    Public ReadOnly Property MyScriptName As String
        Get
            Return scriptName
        End Get
    End Property

    Private mFileToWrite As String
    ''' <summary>
    ''' Path of the hex output resolved by the most recent memory read line. It keeps its value
    ''' across runs and changes only when a read line resolves a new path.
    ''' </summary>
    Public ReadOnly Property DestinationFileName As String
        Get
            Return mFileToWrite
        End Get
    End Property
    ''' <summary>
    ''' Nothing leaves the script name unset. The name is passed back unchanged in every completion
    ''' and progress event, so a listener can tell scripts apart.
    ''' </summary>
    Public Sub New(Optional ByVal automationScriptName As String = Nothing)
        If IsNothing(automationScriptName) Then
            scriptName = Nothing
        Else
            scriptName = automationScriptName
        End If
        onEventList = New List(Of EventTriggerStruct)
    End Sub

    ''' <summary>
    ''' Starts as AS_SCRIPT_NOT_STARTED and is set to AS_SCRIPT_FINISHED when the thread ends.
    ''' ProcessAutomationScript only accepts a new script in one of those two states.
    ''' </summary>
    Private automationState As AUTOMATION_STATE_ENUM = AUTOMATION_STATE_ENUM.AS_SCRIPT_NOT_STARTED
    ''' <summary>
    ''' Reset to LS_NOT_STARTED at the start of each run; the Log lines check it before acting.
    ''' </summary>
    Private loggingState As LOGGING_STATE_ENUM

    Public Enum AUTOMATION_STATE_ENUM
        AS_SCRIPT_NOT_STARTED
        AS_WAITING_FOR_VERSION
        AS_TX_MSG_STARTED
        AS_TX_MSG_COMPLETED
        AS_IDLE
        AS_SCRIPT_FINISHED
        AS_ERROR
        AS_ON_EVENT
    End Enum

    Public Enum LOGGING_STATE_ENUM
        LS_NOT_STARTED
        LS_FILENAME_SET
        LS_LOGGING
        LS_STOPPED
    End Enum

    ''' <summary>
    ''' Session ID returned by InitializeMAReqSession for the read this class is tracking, with 0
    ''' meaning none. Read lines are refused while it is non-zero, and completion events carrying
    ''' any other ID are ignored.
    ''' </summary>
    Private mMAActiveID As Integer = 0

    ''' <summary>
    ''' Full path of the script file. The text before its last backslash is the folder where
    ''' relative or default read output paths are placed.
    ''' </summary>
    Private mScriptFileName As String

    Private automationScript As List(Of String)
    Private AutomationScriptThread As System.Threading.Thread
    Private mECUPartner As ECUPartner = Nothing
    ''' <summary>
    ''' Stores the inputs and starts a new worker thread, then returns True; returns False without
    ''' changing anything when the state shows a run in progress. The script list is held by
    ''' reference and read line by line as the thread goes, so the caller must not change it during
    ''' a run. lECURef is needed by memory reads and becomes Nothing again once a tracked read
    ''' completes.
    ''' </summary>
    Public Function ProcessAutomationScript(ByRef lAutomationScript As List(Of String), Optional ByVal lECURef As ECUPartner = Nothing,
                                            Optional ByVal lScriptFileName As String = Nothing) As Boolean
        If (automationState = AUTOMATION_STATE_ENUM.AS_SCRIPT_FINISHED) Or (automationState = AUTOMATION_STATE_ENUM.AS_SCRIPT_NOT_STARTED) Then
            Me.mECUPartner = lECURef
            automationScript = lAutomationScript
            mScriptFileName = lScriptFileName
            ' A new Thread is a foreground thread by default, so a running script can keep the
            ' process alive until it finishes.
            AutomationScriptThread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf Thread_AutomationScriptThread))
            AutomationScriptThread.Name = "Automation Thread"
            AutomationScriptThread.Start()
            Return True
        Else
            Return False
        End If
    End Function

    Public Event AutomationScriptComplete(ByVal scriptName As String, ByVal successful As Boolean, ByRef ecuRef As ECUPartner)
    Public Event AutomationScriptProgressUpdate(ByVal scriptName As String, progressPercentage As Single, ByRef ecuRef As ECUPartner)

    ''' <summary>
    ''' Walks the script once, top to bottom, on the worker thread. GetLineTag splits each line into
    ''' its tag and, through ByRef, leaves currentLine holding only the text after the tag. Exit For
    ''' ends the whole script, while GoTo exit_error and Continue For skip just the rest of the
    ''' current line. Every MsgBox is modal, so the script pauses until the user dismisses it.
    ''' </summary>
    Private Sub Thread_AutomationScriptThread()
        Dim lineTag As String
        ' Set True once a log or TxMsgDef line is handled; only then does the end of the run raise
        ' AutomationScriptComplete.
        Dim logRef As Boolean = False
        Dim currentLine As String

        ' Trigger being built between OnRxMsg and EndOnRxMsg. As a structure, the copy added to
        ' onEventList is separate from this variable, but both share one actions list, so OnRxMsg
        ' must create a fresh list for every block.
        Dim currentOnEventTrigger As New EventTriggerStruct
        currentOnEventTrigger.actions = New List(Of EventActionStruct)
        Dim logSessionFileName As String = ""

        loggingState = LOGGING_STATE_ENUM.LS_NOT_STARTED

        ' x is the zero-based index into the list, so the line numbers in error messages count
        ' from 0.
        For x = 0 To automationScript.Count - 1

            currentLine = automationScript(x)

            lineTag = GetLineTag(currentLine)

            Select Case (lineTag) 'what do we have to do?
                Case "RunScript"
                    ' Only takes effect from AS_SCRIPT_NOT_STARTED or AS_SCRIPT_FINISHED. It clears
                    ' triggers left from an earlier script before the version line is read.
                    If (automationState = AUTOMATION_STATE_ENUM.AS_SCRIPT_NOT_STARTED) Or (automationState = AUTOMATION_STATE_ENUM.AS_SCRIPT_FINISHED) Then
                        onEventList.Clear()
                        automationState = AUTOMATION_STATE_ENUM.AS_WAITING_FOR_VERSION
                    End If

                Case "Version"
                    ' Any other version text leaves the state waiting. Every command that checks
                    ' for AS_IDLE is then ignored, while TxMsgDef, Sleep and MemDirectReadRequest
                    ' still run.
                    If (automationState = AUTOMATION_STATE_ENUM.AS_WAITING_FOR_VERSION And currentLine = "1.0.0.0") Then
                        automationState = AUTOMATION_STATE_ENUM.AS_IDLE
                    End If

                Case "Log SaveAs Prompt"
                    If (automationState = AUTOMATION_STATE_ENUM.AS_IDLE) Then
                        If (loggingState = LOGGING_STATE_ENUM.LS_NOT_STARTED) Or (loggingState = LOGGING_STATE_ENUM.LS_STOPPED) Then
                            ' Only stores the name for a later Log Start; logging itself is not
                            ' requested here.
                            logSessionFileName = currentLine
                            ' Example: 'C:\Logs\run_:DATE:_:TIME:.txt' gets the short date in the
                            ' current culture with slashes turned into dots, and the hr-HR short
                            ' time with colons turned into dots. This keeps '/' and ':' out of the
                            ' file name parts.
                            logSessionFileName = logSessionFileName.Replace(":DATE:", DateTime.Today.ToString("d").Replace("/", "."))
                            logSessionFileName = logSessionFileName.Replace(":TIME:", TimeOfDay.ToString("t",
                            System.Globalization.CultureInfo.CreateSpecificCulture("hr-HR")).Replace(":", "."))
                            logRef = True
                        End If
                    End If

                Case "Log Start"
                    If (automationState = AUTOMATION_STATE_ENUM.AS_IDLE) Then
                        If (loggingState <> LOGGING_STATE_ENUM.LS_LOGGING) Then
                            ' Without an earlier SaveAs name, the default is the date then the
                            ' time, with no separator, in the fixed folder below plus .txt. The
                            ' name is kept, so a second Log Start in the same run reuses it.
                            If logSessionFileName = "" Then
                                logSessionFileName = "C:\SolroToUserData\" & DateTime.Today.ToString("d").Replace("/", ".") & TimeOfDay.ToString("t", _
                                                         System.Globalization.CultureInfo.CreateSpecificCulture("hr-HR")).Replace(":", ".") & ".txt"
                            End If

                            RaiseEvent RequestStartLogging(logSessionFileName)
                        End If
                        logRef = True
                    End If

                ' Text after the tag is 'channel,IDhex,DLC,byte0hex,...'. For example,
                ' '1,18FF0010,3,0A,0B,0C' sends ID 0x18FF0010 on network 1 with bytes 0A 0B 0C.
                ' Fields are split on commas and not trimmed. The message is sent at once,
                ' whatever the automation state.
                Case "TxMsgDef"
                    Dim msg As New LongCanMsg(1785)
                    Dim dataSplit As String() = currentLine.Split(",")

                    If IsNumeric(dataSplit(0)) Then
                        msg.m_Network = CInt(dataSplit(0))
                    Else
                        MsgBox("Error processing message channel in automation script.")
                        ' A bad channel, ID or length stops the whole script here, not just this
                        ' line. The run still finishes normally after the loop.
                        Exit For
                    End If

                    If IsNumeric("&h" & dataSplit(1)) Then
                        msg.m_dwID = CInt("&h" & dataSplit(1))
                    Else
                        MsgBox("Error processing message ID in automation script.")
                        Exit For
                    End If

                    If IsNumeric(dataSplit(2)) Then
                        msg.m_bDLC = CInt(dataSplit(2))
                    Else
                        MsgBox("Error processing message datalength in automation script.")
                        Exit For
                    End If

                    ' The DLC decides how many byte fields are read, so the line must carry at
                    ' least that many after the length field.
                    For i As Integer = 0 To msg.m_bDLC - 1
                        If IsNumeric("&h" & dataSplit(3 + i)) Then
                            msg.m_bData(i) = CByte("&h" & dataSplit(3 + i))
                        Else
                            MsgBox("Error processing message data in automation script.")
                            ' The message is not sent; the script goes on with its next line.
                            GoTo exit_error
                        End If
                    Next

                    NetworkMgt.TxMsgHandler(msg, mECUPartner, NetworkMgt.NetworkInfo(msg.m_Network))
                    logRef = True
                Case "Sleep"
                    ' Text after the tag must be a number of milliseconds; the script thread
                    ' blocks for that long.
                    Threading.Thread.Sleep(CInt(currentLine))

                ' Opens a trigger block. It is only allowed from AS_IDLE, so blocks cannot nest.
                ' Format is 'channel|X,IDpattern,DLC|X,bytepattern,...', where X marks a
                ' don't-care position.
                Case "OnRxMsg"

                    If (automationState = AUTOMATION_STATE_ENUM.AS_IDLE) Then
                        automationState = AUTOMATION_STATE_ENUM.AS_ON_EVENT

                        currentOnEventTrigger = New EventTriggerStruct
                        currentOnEventTrigger.eventTriggerType = ON_EVENT_ENUM.ON_RX_MSG
                        currentOnEventTrigger.actions = New List(Of EventActionStruct)

                        Dim msgTrigger As New CanMsgFilterClass
                        Dim dataSplit As String() = currentLine.Split(",")

                        ' 'X' turns the channel check off. Otherwise the field text itself is
                        ' stored and later compared with the received message's network.
                        If dataSplit(0) = "X" Then
                            msgTrigger.channelMask = False

                        Else
                            msgTrigger.channelMask = True
                            msgTrigger.channel = dataSplit(0)
                        End If

                        ' Builds the ID mask: each non-X character becomes F and each X becomes 0.
                        ' Example: pattern '18FFXX10' gives mask text 'FFFF00FF', so msgIDMask is
                        ' 0x7FFF00FF after the top bit is cleared. msgID comes from the same
                        ' pattern with X read as 0, giving 0x18FF0010.
                        Dim s1 As String = dataSplit(1)

                        For char_count As Integer = 0 To s1.Length - 1
                            If Not s1(char_count) = "X" Then
                                Mid(s1, char_count + 1, 1) = "F"
                            End If
                        Next
                        s1 = s1.Replace("X", "0")
                        'Mask
                        If IsNumeric("&h" & s1) Then
                            ' Clearing bit 31 keeps the mask within the positive Integer range of
                            ' msgIDMask. It also means bit 31 of a received ID is never compared.
                            msgTrigger.msgIDMask = (CUInt("&h" & s1) And &H7FFFFFFFUI)
                        Else
                            MsgBox("Error creating MsgIDMask filter string at " & x)
                            ' Continue For leaves the state at AS_ON_EVENT with no filter set.
                            ' Following EvActTx lines are still collected, but EndOnRxMsg drops
                            ' the block.
                            Continue For
                        End If

                        s1 = dataSplit(1).Replace("X", "0")

                        If IsNumeric("&h" & s1) Then
                            msgTrigger.msgID = CInt("&h" & s1)
                        Else
                            MsgBox("Error creating MsgID filter string at " & x)
                            Continue For
                        End If

                        ' A DLC field containing X stores mask 0, meaning any length; otherwise -1
                        ' turns the exact-length check on.
                        If dataSplit(2).Contains("X") Then
                            msgTrigger.dataLengthMask = 0
                        Else
                            msgTrigger.dataLengthMask = -1
                            msgTrigger.dataLength = CInt(dataSplit(2))
                        End If

                        ' One two-character pattern per remaining field, e.g. '0A' or 'X1'. Each
                        ' character is compared with the message byte's hex text, and Hex gives
                        ' uppercase, so hex letters here must be uppercase to match.
                        ReDim msgTrigger.data(dataSplit.Length - 3 - 1)
                        For i As Integer = 3 To dataSplit.Length - 1
                            If dataSplit(i).Length = 2 Then
                                msgTrigger.data(i - 3) = dataSplit(i)
                            Else
                                MsgBox("Msg data length in 'OnRxMsg' must be 2 characters")
                                ' Leaving here skips setting eventTrigger, so this block is also
                                ' dropped at EndOnRxMsg.
                                GoTo exit_error
                            End If
                        Next

                        currentOnEventTrigger.eventTrigger = msgTrigger

                    Else
                        MsgBox("Invalid command 'OnRxMsg' at line " & x)
                    End If

                ' Parsed like TxMsgDef, but the message is stored as a TX_MSG action on the open
                ' trigger instead of being sent. RxMsgHandler sends it each time the trigger
                ' matches. A bad channel, ID or length ends the script with the block still open,
                ' so the block is never added.
                Case "EvActTx"
                    If (automationState = AUTOMATION_STATE_ENUM.AS_ON_EVENT) Then
                        Dim msg As New LongCanMsg(1785)
                        Dim dataSplit As String() = currentLine.Split(",")

                        If IsNumeric(dataSplit(0)) Then
                            msg.m_Network = CInt(dataSplit(0))
                        Else
                            MsgBox("Error processing message channel in automation script.")
                            Exit For
                        End If

                        If IsNumeric("&h" & dataSplit(1)) Then
                            msg.m_dwID = CInt("&h" & dataSplit(1))
                        Else
                            MsgBox("Error processing message ID in automation script.")
                            Exit For
                        End If

                        If IsNumeric(dataSplit(2)) Then
                            msg.m_bDLC = CInt(dataSplit(2))
                        Else
                            MsgBox("Error processing message datalength in automation script.")
                            Exit For
                        End If

                        For i As Integer = 0 To msg.m_bDLC - 1
                            If IsNumeric("&h" & dataSplit(3 + i)) Then
                                msg.m_bData(i) = CByte("&h" & dataSplit(3 + i))
                            Else
                                MsgBox("Error processing message data in automation script.")
                                GoTo exit_error
                            End If
                        Next
                        Dim currentAction As New EventActionStruct
                        currentAction.actionType = EVENT_ACTION_ENUM.TX_MSG
                        currentAction.thingToDo = msg

                        currentOnEventTrigger.actions.Add(currentAction)

                    Else
                        MsgBox("Invalid command 'EvActTx' at line " & x & ". This command must follow an 'On....' command.")
                    End If

                Case "EndOnRxMsg"
                    If (automationState = AUTOMATION_STATE_ENUM.AS_ON_EVENT) Then
                        automationState = AUTOMATION_STATE_ENUM.AS_IDLE

                        ' A block whose OnRxMsg line could not be read has no filter and is not
                        ' added. A trigger only becomes active once it is in onEventList.
                        If Not IsNothing(currentOnEventTrigger.eventTrigger) Then
                            onEventList.Add(currentOnEventTrigger)
                        End If

                    Else
                        MsgBox("Invalid command 'EndOnRxMsg' at line " & x)
                    End If
                ' Although it must sit inside a trigger block, this line starts the read at once,
                ' exactly as MemDirectReadRequest does, and adds no action to the trigger.
                Case "EvtMemDirectReadRequest"
                    If (automationState = AUTOMATION_STATE_ENUM.AS_ON_EVENT) Then
                        If Not IsNothing(mECUPartner) And mMAActiveID = 0 Then


                            If currentLine.Contains("""") Then
                                Dim savePath As String = currentLine.Substring(currentLine.IndexOf(""""))
                                savePath = savePath.Remove(savePath.LastIndexOf(""""))
                                savePath = savePath.Trim(""""c)

                                ' Tags are filled from the referenced ECU as in
                                ' MemDirectReadRequest, so that ECU must be set before this line
                                ' is reached.
                                savePath = savePath.Replace(":TAG_ID_NUM_BASE:", CStr(Network.jGetSerialNo(mECUPartner.name) And &HFFFF))
                                savePath = savePath.Replace(":TAG_ID_NUM_FULL:", CStr(Network.jGetSerialNo(mECUPartner.name)))
                                savePath = savePath.Replace(":TAG_PN:", mECUPartner.GetECUPN)
                                savePath = savePath.Replace(":TAG_ISO_NAME:", Hex(mECUPartner.name))
                                savePath = savePath.Replace(":TAG_APP_SFT_VERSION:", mECUPartner.GetAppVersionFromSftID)

                                If savePath.Contains("\") Then 'Filename path full
                                    mFileToWrite = savePath
                                Else 'create full filename from mScriptFileName
                                    If Not IsNothing(mScriptFileName) Then
                                        Dim oldpath As String = mScriptFileName.Remove(mScriptFileName.LastIndexOf("\"))
                                        savePath = oldpath & "\" & savePath
                                        mFileToWrite = savePath
                                    End If
                                End If

                                If savePath.Contains("\") Then
                                    savePath = savePath.Remove(savePath.LastIndexOf("\"))

                                    If Not IO.Directory.Exists(savePath) Then
                                        IO.Directory.CreateDirectory(savePath)
                                    End If
                                End If

                            Else 'no filename to write to so create new generic filename
                                If Not IsNothing(mScriptFileName) Then
                                    Dim oldpath As String = mScriptFileName.Remove(mScriptFileName.LastIndexOf("\"))
                                    Dim savePath = oldpath & "\" & "temp.hex"
                                    mFileToWrite = savePath
                                End If
                            End If

                            ' An existing destination is emptied before the read starts.
                            If Not IsNothing(mFileToWrite) Then
                                If File.Exists(mFileToWrite) Then
                                    Dim bufferedWriterToSD As StreamWriter = File.CreateText(mFileToWrite)
                                    bufferedWriterToSD.Close()
                                End If
                            End If

                            Dim memAccessList As New List(Of MemAccess.MARequestStruct)

                            Dim dataOK As Boolean = True
                            Dim startBracket As Integer = 0
                            Dim endBrack As Integer = currentLine.Length
                            If currentLine.Contains("{") And currentLine.Contains("}") Then
                                startBracket = currentLine.IndexOf("{")
                                endBrack = currentLine.LastIndexOf("}")
                            End If
                            Dim dataSet As String() = currentLine.Substring(startBracket + 1, endBrack - startBracket - 1).Split(";")

                            For Each data In dataSet
                                Dim addressAndLength As String() = data.Split(",")
                                If Not addressAndLength.Length < 2 Then
                                    addressAndLength(0) = addressAndLength(0).Trim(" ").Replace("0x", "&H")
                                    addressAndLength(1) = addressAndLength(1).Trim(" ").Replace("0x", "&H")
                                    If IsNumeric(addressAndLength(0)) AndAlso IsNumeric(addressAndLength(1)) Then
                                        memAccessList.Add(ExtractAndCreateMAReadRequest(CInt(addressAndLength(0)), CInt(addressAndLength(1))))
                                    Else
                                        dataOK = False
                                        MsgBox("Format Is 'Address, Length' for type '" & lineTag & "' at line " & x & " is not correct.")
                                    End If
                                Else
                                    dataOK = False
                                    MsgBox("String format following '" & lineTag & "' at line " & x & " is not correct.")
                                End If
                            Next

                            If dataOK Then
                                AddHandler mECUPartner.ma.MemAccessOPComplete, AddressOf MemAccessOpCompleteWindow
                                ' The returned ID blocks further read lines until the handler sees
                                ' this session end.
                                mMAActiveID = mECUPartner.ma.InitializeMAReqSession(memAccessList, 2000)
                            End If

                        Else
                            MsgBox("Memory access event in '" & lineTag & "' at line " & x & " must have a referenced ECU.")
                        End If
                    Else
                        MsgBox("Invalid command 'EvtMemDirectReadRequest' at line " & x & ". This command must follow an 'On....' command.")
                    End If
                Case "MemDirectReadRequest"

                    ' A line met while an earlier line's read runs is refused, as one met after it is.
                    If Not IsNothing(mECUPartner) And mMAActiveID = 0 Then


                        ' Path is the text between the first and last double quote, e.g.
                        ' "out\:TAG_PN:.hex". Tags take values from the referenced ECU.
                        ' :TAG_ID_NUM_BASE: is the low 16 bits of the value from
                        ' Network.jGetSerialNo, :TAG_ID_NUM_FULL: is that whole value, and
                        ' :TAG_ISO_NAME: is the ECU name in hex.
                        If currentLine.Contains("""") Then
                            Dim savePath As String = currentLine.Substring(currentLine.IndexOf(""""))
                            savePath = savePath.Remove(savePath.LastIndexOf(""""))
                            savePath = savePath.Trim(""""c)

                            savePath = savePath.Replace(":TAG_ID_NUM_BASE:", CStr(Network.jGetSerialNo(mECUPartner.name) And &HFFFF))
                            savePath = savePath.Replace(":TAG_ID_NUM_FULL:", CStr(Network.jGetSerialNo(mECUPartner.name)))
                            savePath = savePath.Replace(":TAG_PN:", mECUPartner.GetECUPN)
                            savePath = savePath.Replace(":TAG_ISO_NAME:", Hex(mECUPartner.name))
                            savePath = savePath.Replace(":TAG_APP_SFT_VERSION:", mECUPartner.GetAppVersionFromSftID)

                            ' A path containing a backslash is used as given; a bare file name
                            ' goes into the script file's folder. With no script file name the
                            ' bare name is not used, and mFileToWrite keeps whatever it held
                            ' before.
                            If savePath.Contains("\") Then 'Filename path full
                                mFileToWrite = savePath
                            Else 'create full filename from mScriptFileName
                                If Not IsNothing(mScriptFileName) Then
                                    Dim oldpath As String = mScriptFileName.Remove(mScriptFileName.LastIndexOf("\"))
                                    savePath = oldpath & "\" & savePath
                                    mFileToWrite = savePath
                                End If
                            End If

                            ' Creates the target folder if it is missing. For a bare name with no
                            ' script file, savePath has no backslash and nothing is created.
                            If savePath.Contains("\") Then
                                savePath = savePath.Remove(savePath.LastIndexOf("\"))

                                If Not IO.Directory.Exists(savePath) Then
                                    IO.Directory.CreateDirectory(savePath)
                                End If
                            End If

                        Else 'no filename to write to so create new generic filename
                            If Not IsNothing(mScriptFileName) Then
                                Dim oldpath As String = mScriptFileName.Remove(mScriptFileName.LastIndexOf("\"))
                                Dim savePath = oldpath & "\" & "temp.hex"
                                mFileToWrite = savePath
                            End If
                        End If

                        ' An existing destination file is emptied before the read starts. The
                        ' completion handler then passes each returned block to the file writer in
                        ' its own call.
                        If Not IsNothing(mFileToWrite) Then
                            If File.Exists(mFileToWrite) Then
                                Dim bufferedWriterToSD As StreamWriter = File.CreateText(mFileToWrite)
                                bufferedWriterToSD.Close()
                            End If
                        End If

                        Dim memAccessList As New List(Of MemAccess.MARequestStruct)

                        Dim dataOK As Boolean = True
                        ' The address list is taken from between the first '{' and the last '}'.
                        ' For example, '{0x20001000, 16; 0x20002000, 32}' gives two read requests.
                        ' Without both braces, everything from the second character of the line on
                        ' is parsed.
                        Dim startBracket As Integer = 0
                        Dim endBrack As Integer = currentLine.Length
                        If currentLine.Contains("{") And currentLine.Contains("}") Then
                            startBracket = currentLine.IndexOf("{")
                            endBrack = currentLine.LastIndexOf("}")
                        End If
                        Dim dataSet As String() = currentLine.Substring(startBracket + 1, endBrack - startBracket - 1).Split(";")

                        For Each data In dataSet
                            Dim addressAndLength As String() = data.Split(",")
                            If Not addressAndLength.Length < 2 Then
                                ' 0x is rewritten as &H so IsNumeric and CInt accept hexadecimal;
                                ' numbers without it are read as decimal.
                                addressAndLength(0) = addressAndLength(0).Trim(" ").Replace("0x", "&H")
                                addressAndLength(1) = addressAndLength(1).Trim(" ").Replace("0x", "&H")
                                If IsNumeric(addressAndLength(0)) AndAlso IsNumeric(addressAndLength(1)) Then
                                    memAccessList.Add(ExtractAndCreateMAReadRequest(CInt(addressAndLength(0)), CInt(addressAndLength(1))))
                                Else
                                    dataOK = False
                                    MsgBox("Format Is 'Address, Length' for type '" & lineTag & "' at line " & x & " is not correct.")
                                End If
                            Else
                                dataOK = False
                                MsgBox("String format following '" & lineTag & "' at line " & x & " is not correct.")
                            End If
                        Next

                        ' One bad entry cancels the whole read, even when other entries parsed.
                        ' The handler is attached before the session starts. The returned ID
                        ' becomes mMAActiveID, which both refuses further read lines and selects
                        ' which completion events the handler acts on.
                        If dataOK Then
                            AddHandler mECUPartner.ma.MemAccessOPComplete, AddressOf MemAccessOpCompleteWindow
                            mMAActiveID = mECUPartner.ma.InitializeMAReqSession(memAccessList, 2000)
                        End If

                    Else
                        MsgBox("Memory access event in '" & lineTag & "' at line " & x & " must have a referenced ECU.")
                    End If

                ' Accepted but does nothing. Unknown tags and untagged lines, whose tag is
                ' Nothing, fall to Case Else and are skipped as well.
                Case "ApplyWrapper"

                Case Else

            End Select
exit_error:
        Next
        ' The state only becomes AS_SCRIPT_FINISHED after this one-second pause following the last
        ' line.
        Threading.Thread.Sleep(1000)
        automationState = AUTOMATION_STATE_ENUM.AS_SCRIPT_FINISHED
        ' A memory read started by the script raises its own completion later from the handler, so
        ' a listener may receive this event as well as that one.
        If logRef Then
            RaiseEvent AutomationScriptComplete(scriptName, True, mECUPartner)
        End If

    End Sub

    ''' <summary>
    ''' Returns the text between the first '&lt;' and the next '&gt;', or Nothing when either
    ''' bracket is missing. Through ByRef it also cuts the caller's line down to the trimmed text
    ''' after the first '&gt;'. Example: '&lt;Sleep&gt; 500' returns 'Sleep' and leaves line as
    ''' '500'; 'Sleep 500' returns Nothing and leaves line unchanged.
    ''' </summary>
    Private Shared Function GetLineTag(ByRef line As String) As String

        Dim lineTag As String = Nothing
        Dim strIndexF As Integer
        Dim strIndexE As Integer

        If (line.Contains("<") And line.Contains(">")) Then
            strIndexF = (line.IndexOf("<") + 1)
            lineTag = line.Substring(strIndexF)

            strIndexE = lineTag.IndexOf(">")
            lineTag = lineTag.Remove(strIndexE)

            strIndexE = line.IndexOf(">") + 1

            line = line.Substring(strIndexE)
            line = line.Trim()
        End If
        Return lineTag
    End Function

    ''' <summary>
    ''' Called with each received message. It runs, on the caller's thread and in list order, the
    ''' actions of every stored ON_RX_MSG trigger whose filter matches, so several triggers can fire
    ''' for one message. It returns True whether or not anything matched.
    ''' </summary>
    Public Function RxMsgHandler(ByRef lMsg As LongCanMsg) As Boolean
        For Each item As EventTriggerStruct In Me.onEventList
            If item.eventTriggerType = ON_EVENT_ENUM.ON_RX_MSG Then
                If CheckCANMsgFilter(lMsg, CType(item.eventTrigger, CanMsgFilterClass)) Then
                    'execute the events
                    ProcessActions(item.actions)
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Checks run in order and the first failure decides: channel when masked, exact DLC when the
    ''' mask is -1, masked ID, then each data pattern. Example: mask 0x7FFF00FF and msgID 0x18FF0010
    ''' against received ID 0x18FF3410 give 0x18FF0010 after masking, so the ID passes.
    ''' </summary>
    Private Function CheckCANMsgFilter(ByRef lMsg As LongCanMsg, ByRef filter As CanMsgFilterClass) As Boolean
        Dim success As Boolean = True
        If filter.channelMask = True AndAlso (Not (lMsg.m_Network = filter.channel)) Then
            success = False
        ElseIf filter.dataLengthMask = -1 AndAlso Not ((lMsg.m_bDLC = filter.dataLength)) Then
            success = False
        ElseIf Not ((lMsg.m_dwID And filter.msgIDMask) = filter.msgID) Then 'check id/msgmask
            success = False
        Else
            Dim currentByteFilter() As Char
            Dim currentByteMsg() As Char
            ' A filter with no data patterns passes on the channel, length and ID checks alone. A
            ' pattern at index i fails the match when i is greater than the message DLC.
            For i As Integer = 0 To filter.data.Length - 1
                If Not (lMsg.m_bDLC < i) Then
                    currentByteFilter = filter.data(i).ToCharArray 'filter data
                    ' Hex gives uppercase digits with no leading zero, so PadLeft turns 0x0A into
                    ' '0A' to line up with the two-character pattern.
                    currentByteMsg = Hex(lMsg.m_bData(i)).PadLeft(2, "0"c).ToCharArray 'count from zero
                    If Not currentByteFilter(0) = "X" Then
                        If Not currentByteFilter(0) = currentByteMsg(0) Then
                            success = False
                            Exit For
                        End If
                    End If

                    If Not currentByteFilter(1) = "X" Then
                        If Not currentByteFilter(1) = currentByteMsg(1) Then
                            success = False
                            Exit For
                        End If
                    End If
                Else
                    success = False
                    Exit For
                End If
            Next
        End If
        Return success
    End Function

    ''' <summary>
    ''' Splits a 32-bit address into its top byte as pointerExtension and its low 24 bits as
    ''' pointer. Example: 0x12345678 gives extension 0x12 and pointer 0x345678. The completion
    ''' handler joins them back into the full address.
    ''' </summary>
    Private Function ExtractAndCreateMAReadRequest(ByVal address As Integer, ByVal length As Integer) As MemAccess.MARequestStruct
        Dim newMARQ As New MemAccess.MARequestStruct
        newMARQ.command = MemAccess.MACommandByteEnum.MA_COMM_READ
        newMARQ.pointerType = TelneNix.MemAccess.MAPointerType.MA_DIRECT_ACCESS
        newMARQ.pointer = address
        newMARQ.pointerExtension = CByte((newMARQ.pointer >> 24) And &HFF)
        newMARQ.pointer = newMARQ.pointer And &HFFFFFF
        newMARQ.lengthRequested = length

        Return newMARQ
    End Function

    ''' <summary>
    ''' Built by an OnRxMsg block. channel holds the field text when channelMask is True, and
    ''' msgIDMask selects which ID bits must equal msgID. dataLengthMask is -1 to require dataLength
    ''' and 0 to ignore it. data holds two-character hex patterns, with X as don't-care.
    ''' </summary>
    Public Class CanMsgFilterClass
        Public channel As Object
        Public channelMask As Boolean
        Public msgID As Integer
        Public msgIDMask As Integer
        Public dataLength As Integer
        Public dataLengthMask As Integer
        Public data As String()
    End Class

    ''' <summary>
    ''' eventTrigger's real type depends on eventTriggerType; RxMsgHandler casts it to
    ''' CanMsgFilterClass for ON_RX_MSG. actions run in list order when the trigger fires.
    ''' </summary>
    Public Structure EventTriggerStruct
        Public eventTriggerType As ON_EVENT_ENUM
        Public eventTrigger As Object
        Public actions As List(Of EventActionStruct)
    End Structure

    ''' <summary>
    ''' thingToDo is cast back by ProcessActions according to actionType: a LongCanMsg for TX_MSG, a
    ''' MARequestStruct for MA_READ_REQ.
    ''' </summary>
    Public Structure EventActionStruct
        Public actionType As EVENT_ACTION_ENUM
        Public thingToDo As Object
    End Structure

    Public Enum ON_EVENT_ENUM
        ON_RX_MSG
        ON_TX_MSG
        ON_TIMER
        ON_MA_SESSION_COMPLETE
    End Enum

    Public Enum EVENT_ACTION_ENUM
        TX_MSG
        MA_READ_REQ
        APPLY_RDSWB_WRAPPER
    End Enum

    ''' <summary>
    ''' Runs each action in order; kinds without a Case do nothing. It always returns True.
    ''' </summary>
    Private Function ProcessActions(ByRef actionList As List(Of EventActionStruct)) As Boolean

        If actionList.Count > 0 Then 'some actions to perform, do them here.
            For i As Integer = 0 To actionList.Count - 1 'initiate all actions
                Select Case actionList(i).actionType
                    Case EVENT_ACTION_ENUM.TX_MSG
                        Dim actionMsg = CType(actionList(i).thingToDo, LongCanMsg)
                        ' Sent with whatever mECUPartner holds at that moment, which is Nothing
                        ' after a tracked read has completed.
                        NetworkMgt.TxMsgHandler(actionMsg, mECUPartner, NetworkMgt.NetworkInfo(actionMsg.m_Network))
                    Case EVENT_ACTION_ENUM.MA_READ_REQ
                        Dim req As MemAccess.MARequestStruct = CType(actionList(i).thingToDo, MemAccess.MARequestStruct)
                        If Not IsNothing(mECUPartner) Then
                            ' The returned session ID is not stored, and MemAccessOpCompleteWindow
                            ' acts only on events whose ID equals mMAActiveID.
                            AddHandler mECUPartner.ma.MemAccessOPComplete, AddressOf MemAccessOpCompleteWindow
                            mECUPartner.ma.InitializeMAReqSession(req, 2000)
                        End If
                    Case Else

                End Select
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Handles MemAccessOPComplete for the tracked read and ignores events with any other ID.
    ''' SESSION_SUCCESS marks the last block, TIMEOUT and BUSY_PARTNER end the read with a failed
    ''' completion, and any other status counts as a block in progress with a percentage update. In
    ''' every case the block in info and data is then written.
    ''' </summary>
    Private Sub MemAccessOpCompleteWindow(ByRef info As MemAccess.MARequestStruct, ByRef data() As Byte, ByVal ID As Integer, ByVal status As MemAccess.MAOpStatus)
        If (ID = mMAActiveID) Then

            Dim eof As Boolean = False

            ' On completion the handler is detached and eof is passed to the writer with this last
            ' block. Listeners get the completion event after this block is written. mECUPartner
            ' is then cleared, so later commands report a missing ECU until
            ' ProcessAutomationScript supplies one again.
            If status = MemAccess.MAOpStatus.SESSION_SUCCESS Then
                Console.WriteLine("End of File")
                RemoveHandler mECUPartner.ma.MemAccessOPComplete, AddressOf MemAccessOpCompleteWindow
                eof = True

            ElseIf status = MemAccess.MAOpStatus.TIMEOUT Or status = MemAccess.MAOpStatus.BUSY_PARTNER Then
                RemoveHandler mECUPartner.ma.MemAccessOPComplete, AddressOf MemAccessOpCompleteWindow
                RaiseEvent AutomationScriptComplete(scriptName, False, mECUPartner)
                mECUPartner = Nothing
                mMAActiveID = 0
            Else
                RaiseEvent AutomationScriptProgressUpdate(scriptName, mECUPartner.ma.GetMultiSessionCompletePercent, mECUPartner)
            End If

            Dim newLine As HexFileInfoClass.ProgramLineData = New HexFileInfoClass.ProgramLineData
            Dim progDataList As New List(Of HexFileInfoClass.ProgramLineData)

            ' Rebuilds the full address from the split request, e.g. extension 0x12 and pointer
            ' 0x345678 give 0x12345678.
            newLine.address = (CUInt(info.pointerExtension) << 24) Or info.pointer
            newLine.length = info.lengthRequested
            newLine.data = data
            progDataList.Add(newLine)

            ' In Visual Basic, comparing Nothing with String.Empty using = gives True, so nothing
            ' is written when no destination was resolved.
            If Not mFileToWrite = String.Empty Then
                ' eof is passed as True only with the SESSION_SUCCESS block.
                LoadHexFile.Make_IntelRecord_File(mFileToWrite, LoadHexFile.Reformat_Record_Data(progDataList, 16), True, eof)
            End If
            progDataList.Clear()
            ' Completion is raised once the last block and the end-of-file record are written.
            If eof Then
                RaiseEvent AutomationScriptComplete(scriptName, True, mECUPartner)
                mECUPartner = Nothing
                mMAActiveID = 0
            End If
        End If
    End Sub
End Class
