' Provides a Windows Forms front end for an ApplicationLayer object that scans NCVs and loads new
' firmware into them, showing its state history, progress bars and result counts. Command-line
' arguments may build the ApplicationLayer at load, and choosing a file replaces it with a new
' one. The layer reports back through its UpdateGUI and ShutDownOnError events. Each UI helper
' checks InvokeRequired and re-invokes itself on the form's thread, so it can be called from any
' thread. Closing always goes through shutdownTimer, so Close runs from a timer tick instead of
' from inside an event callback.
Imports Raven.Common.NetStandard.Applications
Imports System.IO
Imports System.Windows.Forms.ListViewItem

Public Class HawkeyeNCVAutoUpdater

    ''' <summary>
    ''' Handlers are attached with AddHandler and must be removed before the object is replaced or
    ''' closed, or an old instance could keep driving this form.
    ''' </summary>
    Dim WithEvents app As ApplicationLayer
    ''' <summary>
    ''' Holds the state seen on the previous UpdateUI call, so state-change work runs once per
    ''' transition instead of on every progress event.
    ''' </summary>
    Dim prevState As ApplicationLayer.UpdaterStateEnum
    Dim ncvsRequiringUpdate As Integer
    ''' <summary>
    ''' These delegates match the helper signatures below, so each helper can pass itself to Invoke
    ''' with its own arguments.
    ''' </summary>
    Delegate Sub UpdatelbStateCallback()
    Delegate Sub UpdateListViewSubItemCallback(ByRef lv As ListView, ByVal itemIndex As Integer, ByVal subItemIndex As Integer, ByVal text As String)
    Delegate Sub UpdateObjectTextCallback(ByRef label As Object, ByVal text As String)
    Delegate Sub UpdateObjectEnabledCallback(ByRef obj As Object, ByVal enabled As Boolean)
    Delegate Sub UpdateStatusBarCallback(ByRef pb As ProgressBar, ByVal statusBarVal As Integer, ByVal statusBarMax As Integer)
    Delegate Sub ShutdownCallback
    ''' <summary>
    ''' Handlers are detached before CloseObj, so events raised while the layer shuts down no longer
    ''' reach a closing form.
    ''' </summary>
    Private Sub ProductionISOUpdaterMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If Not IsNothing(app) Then
            RemoveHandler app.UpdateGUI, AddressOf UpdateUI
            RemoveHandler app.ShutDownOnError, AddressOf Shutdown
            app.CloseObj()
        End If
    End Sub

    Private Sub ProductionISOUpdaterMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Me.Text = "ISOUpdater " + String.Format("v{0}.{1}.{2}.{3}", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build, My.Application.Info.Version.Revision)
        Dim cmdLineArgs As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Application.CommandLineArgs
        lblInstructions.Text = "1. Connect supported CAN Probe to your computer and NCV bus." & vbCrLf &
                               "2. Make sure machine is powered up and ENGINE IS RUNNING." & vbCrLf &
                               "3. Click 'Select File' to select the firmware to load." & vbCrLf &
                               "4. Software will automatically establish connection with probe and determine how many NCVs require an update." & vbCrLf &
                               "5. After approximately 30 seconds, the 'Update' button will be available. After you verify the total NCV count and NCVs requiring software update click the 'Update' button to begin." & vbCrLf &
                               "6. Updating 72 NCVs will take approximately an hour." & vbCrLf &
                               "7. After updates are complete please check the results in the table. If any update failures have occurred, please close the program and repeat the process." & vbCrLf &
                               "8. Once all NCVs have been updated, please cycle power to the system."

        ' Row order matters: UpdateUI writes to rows 0 to 3 by index, and column 1 holds each
        ' value.
        Dim lvi As New ListViewItem("Total NCVs")
        lvi.SubItems.Add("?")
        lvNCVInfo.Items.Add(lvi)
        lvi = New ListViewItem("NCVs Requiring Update")
        lvi.SubItems.Add("0")
        lvNCVInfo.Items.Add(lvi)
        lvi = New ListViewItem("NCV Successful Updates")
        lvi.SubItems.Add("0")
        lvNCVInfo.Items.Add(lvi)
        lvi = New ListViewItem("NCV Failed Updates")
        lvi.SubItems.Add("0")
        lvNCVInfo.Items.Add(lvi)

        Dim testMode As Boolean = False
        Dim defaultTestMode As Boolean

        ' Argument 1 equal to 1 turns on test mode; any other value leaves it off.
        If cmdLineArgs.Count > 1 Then
            If cmdLineArgs(1) = 1 Then testMode = True
        End If


        ' Argument layout is 0 for the file, 1 for the test flag, 2 for the log path and 3 for the
        ' log level as an integer; fewer arguments fall back to LL_ERROR and no log path.
        If cmdLineArgs.Count = 4 Then
            app = New ApplicationLayer(cmdLineArgs(0), testMode, cmdLineArgs(2), CInt(cmdLineArgs(3)), True)
        ElseIf cmdLineArgs.Count = 3 Then
            app = New ApplicationLayer(cmdLineArgs(0), testMode, cmdLineArgs(2), Logger.LogLevelEnum.LL_ERROR, True)
        ElseIf cmdLineArgs.Count = 2 Then
            app = New ApplicationLayer(cmdLineArgs(0), testMode, Nothing, Logger.LogLevelEnum.LL_ERROR, False)
        ElseIf cmdLineArgs.Count = 1 Then
            ' With one argument, defaultTestMode is passed; it is never assigned, so it is False.
            app = New ApplicationLayer(cmdLineArgs(0), defaultTestMode, Nothing, Logger.LogLevelEnum.LL_ERROR, False)
        Else
        End If

        ' With no arguments app stays Nothing, and the form waits for Select File.
        If Not IsNothing(app) Then
            AddHandler app.UpdateGUI, AddressOf UpdateUI
            AddHandler app.ShutDownOnError, AddressOf Shutdown
        End If
    End Sub
    ''' <summary>
    ''' Handler for ShutDownOnError; it forwards to ShutdownFunc.
    ''' </summary>
    Private Sub Shutdown()
        ShutdownFunc()
    End Sub
    ''' <summary>
    ''' Enabling the timer instead of calling Close defers the close to the next tick on the UI
    ''' thread.
    ''' </summary>
    Public Sub ShutdownFunc()
        If Me.InvokeRequired Then
            Dim d As New ShutdownCallback(AddressOf ShutdownFunc)
            Me.Invoke(d)
        Else
            shutdownTimer.Enabled = True
        End If
    End Sub
    Public Sub UpdateUI()

        'Check if the state has changed
        If prevState <> app.CurrentState Then
            UpdatelbState() 'Update listbox
            'NCVs require update
            If app.CurrentState = ApplicationLayer.UpdaterStateEnum.US_DEVICE_SCAN_COMPLETE Then
                ' The total NCV count is written only when the scan completes.
                UpdateListViewSubItem(lvNCVInfo, 0, 1, app.NCVCount)
                ' Zero NCVs needing an update ends the program. Otherwise Update becomes
                ' clickable, and every other state disables it, so it works only in
                ' US_DEVICE_SCAN_COMPLETE.
                If app.NCVsNeedingUpdateCount = 0 Then
                    NoDevicesToUpdate()
                Else
                    UpdateObjectEnabled(btnUpdate, True)
                End If
            Else
                UpdateObjectEnabled(btnUpdate, False)
            End If

            ' Entering US_DISCONNECTING_HDW is taken as the end of programming and triggers the
            ' result message.
            If app.CurrentState = ApplicationLayer.UpdaterStateEnum.US_DISCONNECTING_HDW Then
                ProgrammingComplete()
            End If
        End If

        ' Recorded after the checks above, so the next call sees this state as already handled.
        prevState = app.CurrentState 'Update the prev state var


        'Update ProgressBar Values
        UpdateStatusBar(pbStepProgress, app.thisStepProgress, app.thisStepProgressMax)
        ' Total progress is a percentage, so its maximum is fixed at 100.
        UpdateStatusBar(pbTotalProgress, app.totalProcessProgress, 100)

        'Update CAN Error Counter
        UpdateObjectText(lblCANErrorCount, app.CanErrorCount)
        ' Counts are Integers converted to String by the parameter type; rows 1 to 3 refresh on
        ' every call.
        UpdateListViewSubItem(lvNCVInfo, 1, 1, app.NCVsNeedingUpdateCount)
        UpdateListViewSubItem(lvNCVInfo, 2, 1, app.NCVsUpdatedSuccessfully.Count)
        UpdateListViewSubItem(lvNCVInfo, 3, 1, app.NCVUpdateFailures.Count)
    End Sub

    ''' <summary>
    ''' When the maximum changes, Value is reset to 0 first, so it is never above the new Maximum,
    ''' which ProgressBar rejects.
    ''' </summary>
    Sub UpdateStatusBar(ByRef pb As ProgressBar, ByVal statusBarVal As Integer, ByVal statusBarMax As Integer)
        If (pb.InvokeRequired) Then
            Dim d As New UpdateStatusBarCallback(AddressOf UpdateStatusBar)
            Invoke(d, pb, statusBarVal, statusBarMax)
        Else
            If pb.Maximum <> statusBarMax Then 'Dynamically change max statusbar val
                pb.Value = 0
                pb.Maximum = statusBarMax
            End If

            ' Clamps overshoot, for example 120 against a maximum of 100 is shown as 100.
            If statusBarVal > pb.Maximum Then 'Make sure statusBarVal doesn't go outside of the max statusbar val
                statusBarVal = pb.Maximum
            End If

            'Update Graphic w/ new value 
            pb.Value = statusBarVal
            pb.Refresh()
        End If
    End Sub
    Public Sub UpdateListViewSubItem(ByRef lv As ListView, ByVal itemIndex As Integer, ByVal subItemIndex As Integer, ByVal text As String)
        If lv.InvokeRequired Then
            Dim d As New UpdateListViewSubItemCallback(AddressOf UpdateListViewSubItem)
            Invoke(d, lv, itemIndex, subItemIndex, text)
        Else
            ' Indices outside the list or row are ignored silently instead of throwing.
            If lv.Items.Count > itemIndex Then
                If lv.Items(itemIndex).SubItems.Count > subItemIndex Then
                    lv.Items(itemIndex).SubItems(subItemIndex).Text = text
                End If
            End If
        End If
    End Sub


    Private Sub NoDevicesToUpdate()
        MsgBox("All NCVs are already using software version " + app.NewAppVersion + ". Updater will close automatically.", vbOKOnly, "SUCCESS")
        ShutdownFunc()
    End Sub

    ''' <summary>
    ''' The failure count picks the message, for example 3 failures gives "3 were not updated to
    ''' ..." under WARNING; zero gives SUCCESS.
    ''' </summary>
    Private Sub ProgrammingComplete()
        If app.NCVUpdateFailures.Count > 0 Then
            MsgBox(app.NCVUpdateFailures.Count & " were not updated to " + app.NewAppVersion + ". Please run this application again. Updater will close automatically.", vbOKOnly, "WARNING")
        Else
            MsgBox("All NCVs have been updated to " + app.NewAppVersion + ". Updater will close automatically. Please cycle power to the system.", vbOKOnly, "SUCCESS")
        End If

        ShutdownFunc()
    End Sub
    ''' <summary>
    ''' Appends the description of each new state, building a visible history of transitions.
    ''' </summary>
    Sub UpdatelbState()
        If lbCurrentState.InvokeRequired Then
            Dim d As New UpdatelbStateCallback(AddressOf UpdatelbState)
            Invoke(d)
        Else
            lbCurrentState.Items.Add(app.UpdaterStateString(app.CurrentState))
            lbCurrentState.SelectedIndex = lbCurrentState.Items.Count - 1 'Scroll to last item
        End If
    End Sub

    ''' <summary>
    ''' The Object parameter is late bound, so any control with InvokeRequired and Text is accepted.
    ''' </summary>
    Sub UpdateObjectText(ByRef label As Object, ByVal text As String)
        If (label.InvokeRequired) Then
            Dim d As New UpdateObjectTextCallback(AddressOf UpdateObjectText)
            Invoke(d, label, text)
        Else
            label.Text = text
        End If
    End Sub
    ''' <summary>
    ''' Late bound like UpdateObjectText, so any control with an Enabled property works.
    ''' </summary>
    Sub UpdateObjectEnabled(ByRef obj As Object, ByVal enabled As Boolean)
        If (obj.InvokeRequired) Then
            Dim d As New UpdateObjectEnabledCallback(AddressOf UpdateObjectEnabled)
            Invoke(d, obj, enabled)
        Else
            obj.Enabled = enabled
        End If
    End Sub


    ''' <summary>
    ''' The timer disables itself before Close, so Close runs only once.
    ''' </summary>
    Private Sub shutdownTimer_Tick(sender As Object, e As EventArgs) Handles shutdownTimer.Tick
        shutdownTimer.Enabled = False
        Me.Close()
    End Sub

    Private Sub btnSelectFile_Click(sender As Object, e As EventArgs) Handles btnSelectFile.Click
        Dim ofd As New OpenFileDialog
        Dim fileResult As DialogResult
        ofd.Filter = "Hex Files(*.hex;.*H86)|*.hex;*.H86|txt files(*.txt)|*.txt|All files(*.*)|*.*"
        fileResult = ofd.ShowDialog()
        If fileResult = Windows.Forms.DialogResult.OK Then
            Dim runScan As Boolean = True
            ' Disabling the button allows only one file selection per run of the form.
            btnSelectFile.Enabled = False
            ' The log folder sits beside the chosen file, for example C:\fw\ncv.hex gives
            ' C:\fw\Logs\.
            Dim logPath As String = ofd.FileName.Substring(0, ofd.FileName.LastIndexOf(Path.DirectorySeparatorChar) + 1)
            logPath += "Logs\"
            ' An updater started from the command line is closed as FormClosing closes it.
            If Not IsNothing(app) Then
                RemoveHandler app.UpdateGUI, AddressOf UpdateUI
                RemoveHandler app.ShutDownOnError, AddressOf Shutdown
                app.CloseObj()
            End If
            ' A file chosen here always runs with test mode off and verbose logging.
            app = New ApplicationLayer(ofd.FileName, False, logPath, Logger.LogLevelEnum.LL_VERBOSE, False)    'init new app object with new NCV file

            If Not IsNothing(app) Then
                AddHandler app.UpdateGUI, AddressOf UpdateUI
                AddHandler app.ShutDownOnError, AddressOf Shutdown
            End If
        End If
    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        If Not IsNothing(app) Then
            ' Progress and results then arrive through UpdateGUI events into UpdateUI.
            app.BeginUpdate()       'this should start the update process
        End If
    End Sub

    Private Sub btnLog_Click(sender As Object, e As EventArgs) Handles btnLog.Click
    End Sub

End Class
