<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Telnet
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Telnet))
        Me.mnuTelnet = New System.Windows.Forms.MenuStrip
        Me.mnuClose = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuReconnect = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuDisconnect = New System.Windows.Forms.ToolStripMenuItem
        Me.objTCPPort = New nsoftware.IPWorks.Ipport(Me.components)
        Me.tmrPoll = New System.Windows.Forms.Timer(Me.components)
        Me.stpTelnet = New System.Windows.Forms.StatusStrip
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel
        Me.txtTelnetSession = New System.Windows.Forms.TextBox
        Me.tmrDisconnect = New System.Windows.Forms.Timer(Me.components)
        Me.mnuTelnet.SuspendLayout()
        Me.stpTelnet.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuTelnet
        '
        Me.mnuTelnet.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuClose, Me.mnuReconnect, Me.mnuDisconnect})
        Me.mnuTelnet.Location = New System.Drawing.Point(0, 0)
        Me.mnuTelnet.Name = "mnuTelnet"
        Me.mnuTelnet.Size = New System.Drawing.Size(598, 24)
        Me.mnuTelnet.TabIndex = 0
        Me.mnuTelnet.Text = "MenuStrip1"
        '
        'mnuClose
        '
        Me.mnuClose.Name = "mnuClose"
        Me.mnuClose.Size = New System.Drawing.Size(45, 20)
        Me.mnuClose.Text = "Close"
        '
        'mnuReconnect
        '
        Me.mnuReconnect.Name = "mnuReconnect"
        Me.mnuReconnect.Size = New System.Drawing.Size(70, 20)
        Me.mnuReconnect.Text = "Reconnect"
        '
        'mnuDisconnect
        '
        Me.mnuDisconnect.Enabled = False
        Me.mnuDisconnect.Name = "mnuDisconnect"
        Me.mnuDisconnect.Size = New System.Drawing.Size(71, 20)
        Me.mnuDisconnect.Text = "Disconnect"
        '
        'objTCPPort
        '
        Me.objTCPPort.About = "IP*Works! V8 [Build 3120]"
        '
        'tmrPoll
        '
        '
        'stpTelnet
        '
        Me.stpTelnet.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus})
        Me.stpTelnet.Location = New System.Drawing.Point(0, 305)
        Me.stpTelnet.Name = "stpTelnet"
        Me.stpTelnet.Size = New System.Drawing.Size(598, 22)
        Me.stpTelnet.TabIndex = 1
        Me.stpTelnet.Text = "StatusStrip1"
        '
        'lblStatus
        '
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(27, 17)
        Me.lblStatus.Text = "-----"
        '
        'txtTelnetSession
        '
        Me.txtTelnetSession.BackColor = System.Drawing.Color.White
        Me.txtTelnetSession.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtTelnetSession.Location = New System.Drawing.Point(0, 24)
        Me.txtTelnetSession.Multiline = True
        Me.txtTelnetSession.Name = "txtTelnetSession"
        Me.txtTelnetSession.ReadOnly = True
        Me.txtTelnetSession.Size = New System.Drawing.Size(598, 281)
        Me.txtTelnetSession.TabIndex = 2
        '
        'tmrDisconnect
        '
        '
        'Telnet
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(598, 327)
        Me.Controls.Add(Me.txtTelnetSession)
        Me.Controls.Add(Me.stpTelnet)
        Me.Controls.Add(Me.mnuTelnet)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuTelnet
        Me.Name = "Telnet"
        Me.Text = "   Telnet Session"
        Me.mnuTelnet.ResumeLayout(False)
        Me.mnuTelnet.PerformLayout()
        Me.stpTelnet.ResumeLayout(False)
        Me.stpTelnet.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mnuTelnet As System.Windows.Forms.MenuStrip
    Friend WithEvents objTCPPort As nsoftware.IPWorks.Ipport
    Friend WithEvents tmrPoll As System.Windows.Forms.Timer
    Friend WithEvents mnuClose As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents stpTelnet As System.Windows.Forms.StatusStrip
    Friend WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents txtTelnetSession As System.Windows.Forms.TextBox
    Friend WithEvents mnuReconnect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDisconnect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tmrDisconnect As System.Windows.Forms.Timer
End Class
