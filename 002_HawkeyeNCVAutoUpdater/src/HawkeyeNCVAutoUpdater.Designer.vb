<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class HawkeyeNCVAutoUpdater
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.shutdownTimer = New System.Windows.Forms.Timer(Me.components)
        Me.lbCurrentState = New System.Windows.Forms.ListBox()
        Me.pbStepProgress = New System.Windows.Forms.ProgressBar()
        Me.pbTotalProgress = New System.Windows.Forms.ProgressBar()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblStepProgressTag = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lblCANErrorCount = New System.Windows.Forms.Label()
        Me.btnSelectFile = New System.Windows.Forms.Button()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.btnLog = New System.Windows.Forms.Button()
        Me.lvNCVInfo = New System.Windows.Forms.ListView()
        Me.clmCategory = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.clmValue = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lblInstructions = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'shutdownTimer
        '
        '
        'lbCurrentState
        '
        Me.lbCurrentState.FormattingEnabled = True
        Me.lbCurrentState.Location = New System.Drawing.Point(10, 488)
        Me.lbCurrentState.Name = "lbCurrentState"
        Me.lbCurrentState.Size = New System.Drawing.Size(351, 82)
        Me.lbCurrentState.TabIndex = 0
        '
        'pbStepProgress
        '
        Me.pbStepProgress.Location = New System.Drawing.Point(10, 606)
        Me.pbStepProgress.Name = "pbStepProgress"
        Me.pbStepProgress.Size = New System.Drawing.Size(351, 38)
        Me.pbStepProgress.TabIndex = 1
        '
        'pbTotalProgress
        '
        Me.pbTotalProgress.Location = New System.Drawing.Point(10, 676)
        Me.pbTotalProgress.Name = "pbTotalProgress"
        Me.pbTotalProgress.Size = New System.Drawing.Size(351, 38)
        Me.pbTotalProgress.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(12, 657)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(97, 16)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Total Progress"
        '
        'lblStepProgressTag
        '
        Me.lblStepProgressTag.AutoSize = True
        Me.lblStepProgressTag.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStepProgressTag.Location = New System.Drawing.Point(12, 587)
        Me.lblStepProgressTag.Name = "lblStepProgressTag"
        Me.lblStepProgressTag.Size = New System.Drawing.Size(94, 16)
        Me.lblStepProgressTag.TabIndex = 4
        Me.lblStepProgressTag.Text = "Step Progress"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 472)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(53, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "State Log"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(7, 446)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(81, 16)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "CAN Errors: "
        '
        'lblCANErrorCount
        '
        Me.lblCANErrorCount.AutoSize = True
        Me.lblCANErrorCount.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCANErrorCount.Location = New System.Drawing.Point(94, 446)
        Me.lblCANErrorCount.Name = "lblCANErrorCount"
        Me.lblCANErrorCount.Size = New System.Drawing.Size(15, 16)
        Me.lblCANErrorCount.TabIndex = 8
        Me.lblCANErrorCount.Text = "0"
        '
        'btnSelectFile
        '
        Me.btnSelectFile.Location = New System.Drawing.Point(65, 267)
        Me.btnSelectFile.Name = "btnSelectFile"
        Me.btnSelectFile.Size = New System.Drawing.Size(75, 23)
        Me.btnSelectFile.TabIndex = 12
        Me.btnSelectFile.Text = "Select File"
        Me.btnSelectFile.UseVisualStyleBackColor = True
        '
        'btnUpdate
        '
        Me.btnUpdate.Enabled = False
        Me.btnUpdate.Location = New System.Drawing.Point(223, 267)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(75, 23)
        Me.btnUpdate.TabIndex = 13
        Me.btnUpdate.Text = "Update"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'btnLog
        '
        Me.btnLog.Location = New System.Drawing.Point(280, 392)
        Me.btnLog.Name = "btnLog"
        Me.btnLog.Size = New System.Drawing.Size(75, 23)
        Me.btnLog.TabIndex = 14
        Me.btnLog.Text = "Log"
        Me.btnLog.UseVisualStyleBackColor = True
        Me.btnLog.Visible = False
        '
        'lvNCVInfo
        '
        Me.lvNCVInfo.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.clmCategory, Me.clmValue})
        Me.lvNCVInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvNCVInfo.GridLines = True
        Me.lvNCVInfo.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lvNCVInfo.Location = New System.Drawing.Point(6, 21)
        Me.lvNCVInfo.Name = "lvNCVInfo"
        Me.lvNCVInfo.Scrollable = False
        Me.lvNCVInfo.Size = New System.Drawing.Size(258, 101)
        Me.lvNCVInfo.TabIndex = 15
        Me.lvNCVInfo.UseCompatibleStateImageBehavior = False
        Me.lvNCVInfo.View = System.Windows.Forms.View.Details
        '
        'clmCategory
        '
        Me.clmCategory.Width = 196
        '
        'clmValue
        '
        Me.clmValue.Text = "Value"
        Me.clmValue.Width = 55
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lvNCVInfo)
        Me.GroupBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.Location = New System.Drawing.Point(10, 305)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(271, 129)
        Me.GroupBox1.TabIndex = 16
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "NCV Info"
        '
        'lblInstructions
        '
        Me.lblInstructions.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInstructions.Location = New System.Drawing.Point(6, 18)
        Me.lblInstructions.Name = "lblInstructions"
        Me.lblInstructions.Size = New System.Drawing.Size(339, 219)
        Me.lblInstructions.TabIndex = 17
        Me.lblInstructions.Text = "Stuff....."
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.lblInstructions)
        Me.GroupBox2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox2.Location = New System.Drawing.Point(10, 12)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(351, 240)
        Me.GroupBox2.TabIndex = 18
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Instructions"
        '
        'HawkeyeNCVAutoUpdater
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(371, 726)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnLog)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.btnSelectFile)
        Me.Controls.Add(Me.lblCANErrorCount)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblStepProgressTag)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.pbTotalProgress)
        Me.Controls.Add(Me.pbStepProgress)
        Me.Controls.Add(Me.lbCurrentState)
        Me.MaximizeBox = False
        Me.Name = "HawkeyeNCVAutoUpdater"
        Me.Text = "ISOUpdater"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents shutdownTimer As System.Windows.Forms.Timer
    Friend WithEvents lbCurrentState As System.Windows.Forms.ListBox
    Friend WithEvents pbStepProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents pbTotalProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblStepProgressTag As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lblCANErrorCount As System.Windows.Forms.Label
    Friend WithEvents btnSelectFile As System.Windows.Forms.Button
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents btnLog As System.Windows.Forms.Button
    Friend WithEvents lvNCVInfo As System.Windows.Forms.ListView
    Friend WithEvents clmCategory As System.Windows.Forms.ColumnHeader
    Friend WithEvents clmValue As System.Windows.Forms.ColumnHeader
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents lblInstructions As Label
    Friend WithEvents GroupBox2 As GroupBox
End Class
