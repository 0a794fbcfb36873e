''' <summary>
''' Runs one of two ECU jobs at a time: reading a profile into a text file through
''' MemoryReaderApplicationLayer, or writing a hex or text file through UpdaterApplicationLayer. A
''' button click creates the layer object, which then raises UpdateGUI, OperationComplete and
''' ShutDownOnError. The handlers check InvokeRequired or call Me.Invoke so that controls are
''' touched only on the UI thread. Both jobs share progressReport and the single progress bar.
''' Success or error enables the mrObjectShutdown timer, whose tick closes and clears the active
''' layer and re-enables both buttons.
''' </summary>
Public Class frmMain

    Public Delegate Sub UpdateMRStateCallback()
    Public Delegate Sub UpdateProgressBarCallback()
    Public Delegate Sub MROperationCompleteCallback(ByVal invokeNeeded As Boolean)
    Public Delegate Sub ShutdownCallback(ByVal invokeNeeded As Boolean)
    Public Delegate Sub UpdateMWStateCallback()
    Public Delegate Sub MWOperationCompleteCallback()
    ''' <summary>
    ''' While this is not Nothing a read is in progress, and btnGetProfile_Click will not start
    ''' another.
    ''' </summary>
    Private WithEvents mMemReader As MemoryReaderApplicationLayer = Nothing
    Private prevStateMR As MemoryReaderApplicationLayer.MemoryReaderStateEnum
    Private WithEvents mMemWriter As UpdaterApplicationLayer = Nothing
    Private prevStateUAL As UpdaterApplicationLayer.UpdaterStateEnum
    ''' <summary>
    ''' Holds the last progress value from whichever layer is active, so an UpdateGUI event that
    ''' carries no change skips the progress bar update.
    ''' </summary>
    Dim progressReport As Single

    Private Sub btnGetProfile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnGetProfile.Click
        lbInfo.Items.Clear()
        pbInfo.Value = 0
        If IsNothing(mMemReader) Then
            Dim fd As New OpenFileDialog
            fd.Filter = "Text Files (*.txt)|*.txt|All files (*.*)|*.*"
            fd.FilterIndex = 1
            fd.RestoreDirectory = True

            If fd.ShowDialog() = DialogResult.OK Then
                Dim filename As String
                Dim successReading As Boolean
                ' Both buttons stay disabled until the mrObjectShutdown tick, which keeps a read
                ' and a write from overlapping.
                btnGetProfile.Enabled = False
                btnLoadProfile.Enabled = False
                filename = fd.FileName
                mMemReader = New MemoryReaderApplicationLayer(filename, successReading)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles the error event of both layers and passes True because the event may not be raised
    ''' on the UI thread.
    ''' </summary>
    Private Sub Shutdown() Handles mMemReader.ShutDownOnError, mMemWriter.ShutDownOnError
        ShutdownFunc(True)
    End Sub

    Public Sub ShutdownFunc(ByVal invokeNeeded As Boolean)
        If invokeNeeded Then
            Dim d As New ShutdownCallback(AddressOf ShutdownFunc)
            ' Re-enters on the UI thread with False, so the call takes the message box branch.
            ' Invoke is synchronous, so the raising thread waits until the box is dismissed.
            Me.Invoke(d, New Object() {False})
        Else
            MsgBox("A critical error has occurred. Please close the program, cycle power to the ECU and try again", vbCritical, "Critial Error!")
            ' Closing is left to the timer tick rather than done here, so the layer object is not
            ' closed from inside its own event.
            mrObjectShutdown.Enabled = True
        End If
    End Sub

    Private Sub MROpComplete() Handles mMemReader.OperationComplete
        MROperationComplete(True)
    End Sub

    Public Sub MROperationComplete(ByVal invokeNeeded As Boolean)
        If invokeNeeded Then
            Dim d As New MROperationCompleteCallback(AddressOf MROperationComplete)
            Me.Invoke(d, New Object() {False})
        Else
            MsgBox("Profile Successfully Read From ECU: " & mMemReader.ECUPartnerPN & " with SN: " & mMemReader.ECUPartnerSN & vbCrLf & "File Written: " & mMemReader.FilenameWritten, vbOKOnly, "Success!")
            mrObjectShutdown.Enabled = True
        End If
    End Sub

    Public Sub UpdateUI_Reader() Handles mMemReader.UpdateGUI
        ' A list entry is added only when the state changes, so repeated UpdateGUI events in the
        ' same state add nothing.
        If prevStateMR <> mMemReader.mrState Then
            prevStateMR = mMemReader.mrState
            UpdateMRState()
        End If
        If progressReport <> mMemReader.Progress Then
            progressReport = mMemReader.Progress
            UpdateProgressBarState()
        End If
    End Sub

    Public Sub UpdateMRState()
        If lbInfo.InvokeRequired Then
            Dim d As New UpdateMRStateCallback(AddressOf UpdateMRState)
            Me.Invoke(d)
        Else
            ' The state enum's integer value is used as the index into the layer's string table.
            lbInfo.Items.Add(mMemReader.MRStateString(CInt(mMemReader.mrState)))
        End If
    End Sub

    Public Sub UpdateProgressBarState()
        If pbInfo.InvokeRequired Then
            Dim d As New UpdateProgressBarCallback(AddressOf UpdateProgressBarState)
            Me.Invoke(d)
        Else
            ' Scales progress by 10 to fit the 0 to 1000 bar. For example, a progress of 42.5
            ' gives a bar value of 425.
            pbInfo.Value = CInt(progressReport * 10)
        End If
    End Sub

    ''' <summary>
    ''' Closes and releases whichever layer is still active when the form closes.
    ''' </summary>
    Private Sub frmMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If Not IsNothing(mMemReader) Then
            mMemReader.CloseObj()
            mMemReader = Nothing
        End If
        If Not IsNothing(mMemWriter) Then
            mMemWriter.CloseObj()
            mMemWriter = Nothing
        End If
    End Sub

    Private Sub mrObjectShutdown_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles mrObjectShutdown.Tick
        ' The timer is switched off first so the cleanup runs once per enable.
        mrObjectShutdown.Enabled = False
        If Not IsNothing(mMemReader) Then
            mMemReader.CloseObj()
            mMemReader = Nothing
        End If
        If Not IsNothing(mMemWriter) Then
            mMemWriter.CloseObj()
            mMemWriter = Nothing
        End If
        btnLoadProfile.Enabled = True
        btnGetProfile.Enabled = True
    End Sub

    ''' <summary>
    ''' Re-enables only the buttons and does not close mMemWriter. A finished write is cleaned up by
    ''' the mrObjectShutdown timer instead.
    ''' </summary>
    Private Sub updaterObjectShutdown_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles updaterObjectShutdown.Tick
        btnLoadProfile.Enabled = True
        btnGetProfile.Enabled = True
    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' A maximum of 1000 matches the ×10 scaling done in UpdateProgressBarState.
        pbInfo.Maximum = 1000
        pbInfo.Value = 0
        pbInfo.Minimum = 0
    End Sub

    Private Sub btnLoadProfile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnLoadProfile.Click
        lbInfo.Items.Clear()
        pbInfo.Value = 0
        If IsNothing(mMemWriter) Then
            Dim fd As New OpenFileDialog
            fd.Filter = "Hex Files(*.hex;.*H86)|*.hex;*.H86|txt files(*.txt)|*.txt|All files(*.*)|*.*"
            fd.FilterIndex = 1
            fd.RestoreDirectory = True

            If fd.ShowDialog() = DialogResult.OK Then
                Dim filename As String
                Dim successReading As Boolean
                btnGetProfile.Enabled = False
                btnLoadProfile.Enabled = False
                filename = fd.FileName
                mMemWriter = New UpdaterApplicationLayer(filename, successReading)
            End If
        End If
    End Sub

    Public Sub UpdateUI_Writer() Handles mMemWriter.UpdateGUI
        ' The writer keeps its own previous state, separate from prevStateMR, so each job's list
        ' entries are tracked independently.
        If prevStateUAL <> mMemWriter.updaterState Then
            prevStateUAL = mMemWriter.updaterState
            UpdateMWState()
        End If
        If progressReport <> mMemWriter.Progress Then
            progressReport = mMemWriter.Progress
            UpdateProgressBarState()
        End If
    End Sub

    Public Sub UpdateMWState()
        If lbInfo.InvokeRequired Then
            Dim d As New UpdateMWStateCallback(AddressOf UpdateMWState)
            Me.Invoke(d)
        Else
            lbInfo.Items.Add(mMemWriter.UpdaterStateString(CInt(mMemWriter.updaterState)))
        End If
    End Sub

    Private Sub MWOpComplete() Handles mMemWriter.OperationComplete
        MWOperationComplete(True)
    End Sub

    ''' <summary>
    ''' The delegate takes no arguments, so the call made through Invoke uses the default of False
    ''' and shows the message box on the UI thread.
    ''' </summary>
    Public Sub MWOperationComplete(Optional invokeNeeded As Boolean = False)
        If invokeNeeded Then
            Dim d As New MWOperationCompleteCallback(AddressOf MWOperationComplete)
            Me.Invoke(d)
        Else
            MsgBox("Profile Successfully Written To ECU: " & mMemWriter.ECU.GetECUPN & " with SN: " & mMemWriter.ECU.GetECUSN, vbOKOnly, "Success!")
            ' Uses the same cleanup timer as the reader, which closes mMemWriter and re-enables
            ' the buttons.
            mrObjectShutdown.Enabled = True
        End If
    End Sub

End Class
