<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.btnGetProfile = New System.Windows.Forms.Button()
        Me.btnLoadProfile = New System.Windows.Forms.Button()
        Me.lbInfo = New System.Windows.Forms.ListBox()
        Me.pbInfo = New System.Windows.Forms.ProgressBar()
        Me.mrObjectShutdown = New System.Windows.Forms.Timer(Me.components)
        Me.updaterObjectShutdown = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'btnGetProfile
        '
        Me.btnGetProfile.Location = New System.Drawing.Point(3, 12)
        Me.btnGetProfile.Name = "btnGetProfile"
        Me.btnGetProfile.Size = New System.Drawing.Size(106, 51)
        Me.btnGetProfile.TabIndex = 0
        Me.btnGetProfile.Text = "Get Profile"
        Me.btnGetProfile.UseVisualStyleBackColor = True
        '
        'btnLoadProfile
        '
        Me.btnLoadProfile.Location = New System.Drawing.Point(115, 12)
        Me.btnLoadProfile.Name = "btnLoadProfile"
        Me.btnLoadProfile.Size = New System.Drawing.Size(106, 51)
        Me.btnLoadProfile.TabIndex = 1
        Me.btnLoadProfile.Text = "Load Profile"
        Me.btnLoadProfile.UseVisualStyleBackColor = True
        '
        'lbInfo
        '
        Me.lbInfo.FormattingEnabled = True
        Me.lbInfo.Location = New System.Drawing.Point(3, 69)
        Me.lbInfo.Name = "lbInfo"
        Me.lbInfo.Size = New System.Drawing.Size(218, 160)
        Me.lbInfo.TabIndex = 2
        '
        'pbInfo
        '
        Me.pbInfo.Location = New System.Drawing.Point(3, 236)
        Me.pbInfo.Name = "pbInfo"
        Me.pbInfo.Size = New System.Drawing.Size(218, 34)
        Me.pbInfo.TabIndex = 3
        '
        'mrObjectShutdown
        '
        Me.mrObjectShutdown.Interval = 500
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(225, 282)
        Me.Controls.Add(Me.pbInfo)
        Me.Controls.Add(Me.lbInfo)
        Me.Controls.Add(Me.btnLoadProfile)
        Me.Controls.Add(Me.btnGetProfile)
        Me.Name = "frmMain"
        Me.Text = "Raven ECU Profile Copier"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnGetProfile As Button
    Friend WithEvents btnLoadProfile As Button
    Friend WithEvents lbInfo As ListBox
    Friend WithEvents pbInfo As ProgressBar
    Friend WithEvents mrObjectShutdown As Timer
    Friend WithEvents updaterObjectShutdown As Timer
End Class
