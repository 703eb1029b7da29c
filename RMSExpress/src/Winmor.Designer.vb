<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Winmor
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Winmor))
        Me.barStatus = New System.Windows.Forms.StatusStrip
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblDirection = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblSpeed = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblCount = New System.Windows.Forms.ToolStripStatusLabel
        Me.tmrPoll = New System.Windows.Forms.Timer(Me.components)
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.cmbChannelNames = New System.Windows.Forms.ComboBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.lblDialFrequency = New System.Windows.Forms.Label
        Me.btnClose = New System.Windows.Forms.Button
        Me.btnStop = New System.Windows.Forms.Button
        Me.btnStart = New System.Windows.Forms.Button
        Me.cmbCenterFrequencies = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.cmbCallsigns = New System.Windows.Forms.ComboBox
        Me.lblCallsign = New System.Windows.Forms.Label
        Me.txtWinmorSession = New System.Windows.Forms.TextBox
        Me.Button1 = New System.Windows.Forms.Button
        Me.barStatus.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'barStatus
        '
        Me.barStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus, Me.lblDirection, Me.lblSpeed, Me.lblCount})
        Me.barStatus.Location = New System.Drawing.Point(0, 384)
        Me.barStatus.Name = "barStatus"
        Me.barStatus.Size = New System.Drawing.Size(540, 22)
        Me.barStatus.TabIndex = 2
        Me.barStatus.Text = " "
        '
        'lblStatus
        '
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(33, 17)
        Me.lblStatus.Text = "-----"
        '
        'lblDirection
        '
        Me.lblDirection.Name = "lblDirection"
        Me.lblDirection.Size = New System.Drawing.Size(33, 17)
        Me.lblDirection.Text = "-----"
        '
        'lblSpeed
        '
        Me.lblSpeed.Name = "lblSpeed"
        Me.lblSpeed.Size = New System.Drawing.Size(33, 17)
        Me.lblSpeed.Text = "-----"
        '
        'lblCount
        '
        Me.lblCount.Name = "lblCount"
        Me.lblCount.Size = New System.Drawing.Size(0, 17)
        '
        'tmrPoll
        '
        Me.tmrPoll.Enabled = True
        Me.tmrPoll.Interval = 50
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.Button1)
        Me.Panel1.Controls.Add(Me.cmbChannelNames)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.lblDialFrequency)
        Me.Panel1.Controls.Add(Me.btnClose)
        Me.Panel1.Controls.Add(Me.btnStop)
        Me.Panel1.Controls.Add(Me.btnStart)
        Me.Panel1.Controls.Add(Me.cmbCenterFrequencies)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.cmbCallsigns)
        Me.Panel1.Controls.Add(Me.lblCallsign)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(540, 89)
        Me.Panel1.TabIndex = 5
        '
        'cmbChannelNames
        '
        Me.cmbChannelNames.FormattingEnabled = True
        Me.cmbChannelNames.Location = New System.Drawing.Point(167, 3)
        Me.cmbChannelNames.Name = "cmbChannelNames"
        Me.cmbChannelNames.Size = New System.Drawing.Size(259, 21)
        Me.cmbChannelNames.TabIndex = 11
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(114, 6)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(49, 13)
        Me.Label3.TabIndex = 10
        Me.Label3.Text = "Channel:"
        '
        'lblDialFrequency
        '
        Me.lblDialFrequency.AutoSize = True
        Me.lblDialFrequency.Location = New System.Drawing.Point(360, 34)
        Me.lblDialFrequency.Name = "lblDialFrequency"
        Me.lblDialFrequency.Size = New System.Drawing.Size(160, 13)
        Me.lblDialFrequency.TabIndex = 9
        Me.lblDialFrequency.Text = "USB Dial Frequency: 12345.000"
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(342, 60)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.TabIndex = 8
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnStop
        '
        Me.btnStop.BackColor = System.Drawing.Color.LightSalmon
        Me.btnStop.Location = New System.Drawing.Point(133, 60)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(75, 23)
        Me.btnStop.TabIndex = 7
        Me.btnStop.Text = "Stop"
        Me.btnStop.UseVisualStyleBackColor = False
        '
        'btnStart
        '
        Me.btnStart.BackColor = System.Drawing.Color.LightGreen
        Me.btnStart.Location = New System.Drawing.Point(33, 60)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(75, 23)
        Me.btnStart.TabIndex = 6
        Me.btnStart.Text = "Start"
        Me.btnStart.UseVisualStyleBackColor = False
        '
        'cmbCenterFrequencies
        '
        Me.cmbCenterFrequencies.FormattingEnabled = True
        Me.cmbCenterFrequencies.Location = New System.Drawing.Point(272, 31)
        Me.cmbCenterFrequencies.Name = "cmbCenterFrequencies"
        Me.cmbCenterFrequencies.Size = New System.Drawing.Size(82, 21)
        Me.cmbCenterFrequencies.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(172, 34)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(94, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Center Frequency:"
        '
        'cmbCallsigns
        '
        Me.cmbCallsigns.FormattingEnabled = True
        Me.cmbCallsigns.Location = New System.Drawing.Point(56, 31)
        Me.cmbCallsigns.Name = "cmbCallsigns"
        Me.cmbCallsigns.Size = New System.Drawing.Size(108, 21)
        Me.cmbCallsigns.TabIndex = 1
        '
        'lblCallsign
        '
        Me.lblCallsign.AutoSize = True
        Me.lblCallsign.Location = New System.Drawing.Point(3, 34)
        Me.lblCallsign.Name = "lblCallsign"
        Me.lblCallsign.Size = New System.Drawing.Size(46, 13)
        Me.lblCallsign.TabIndex = 0
        Me.lblCallsign.Text = "Callsign:"
        '
        'txtWinmorSession
        '
        Me.txtWinmorSession.BackColor = System.Drawing.Color.White
        Me.txtWinmorSession.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtWinmorSession.Location = New System.Drawing.Point(0, 89)
        Me.txtWinmorSession.Multiline = True
        Me.txtWinmorSession.Name = "txtWinmorSession"
        Me.txtWinmorSession.ReadOnly = True
        Me.txtWinmorSession.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtWinmorSession.Size = New System.Drawing.Size(540, 295)
        Me.txtWinmorSession.TabIndex = 6
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(445, 60)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 9
        Me.Button1.Text = "Hide"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Winmor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(540, 406)
        Me.ControlBox = False
        Me.Controls.Add(Me.txtWinmorSession)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.barStatus)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Winmor"
        Me.Text = "   Winmor Session"
        Me.barStatus.ResumeLayout(False)
        Me.barStatus.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents barStatus As System.Windows.Forms.StatusStrip
    Friend WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblDirection As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblSpeed As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblCount As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tmrPoll As System.Windows.Forms.Timer
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lblCallsign As System.Windows.Forms.Label
    Friend WithEvents txtWinmorSession As System.Windows.Forms.TextBox
    Friend WithEvents cmbCallsigns As System.Windows.Forms.ComboBox
    Friend WithEvents cmbCenterFrequencies As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents btnStop As System.Windows.Forms.Button
    Friend WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents lblDialFrequency As System.Windows.Forms.Label
    Friend WithEvents cmbChannelNames As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button

End Class
