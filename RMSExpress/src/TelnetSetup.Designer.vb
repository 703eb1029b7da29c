<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TelnetSetup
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TelnetSetup))
        Me.lblTelnet = New System.Windows.Forms.Label()
        Me.chkUseRMSRelay = New System.Windows.Forms.CheckBox()
        Me.lblRMSRelay = New System.Windows.Forms.Label()
        Me.txtRMSRelayHost = New System.Windows.Forms.TextBox()
        Me.chkAutoforward = New System.Windows.Forms.CheckBox()
        Me.numAutoforward = New System.Windows.Forms.NumericUpDown()
        Me.lblAutoforward = New System.Windows.Forms.Label()
        Me.btnClose = New System.Windows.Forms.Button()
        CType(Me.numAutoforward, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblTelnet
        '
        Me.lblTelnet.Location = New System.Drawing.Point(12, 9)
        Me.lblTelnet.Name = "lblTelnet"
        Me.lblTelnet.Size = New System.Drawing.Size(442, 85)
        Me.lblTelnet.TabIndex = 0
        Me.lblTelnet.Text = resources.GetString("lblTelnet.Text")
        '
        'chkUseRMSRelay
        '
        Me.chkUseRMSRelay.AutoSize = True
        Me.chkUseRMSRelay.Location = New System.Drawing.Point(19, 97)
        Me.chkUseRMSRelay.Name = "chkUseRMSRelay"
        Me.chkUseRMSRelay.Size = New System.Drawing.Size(102, 17)
        Me.chkUseRMSRelay.TabIndex = 1
        Me.chkUseRMSRelay.Text = "Use RMS Relay"
        Me.chkUseRMSRelay.UseVisualStyleBackColor = True
        '
        'lblRMSRelay
        '
        Me.lblRMSRelay.AutoSize = True
        Me.lblRMSRelay.Enabled = False
        Me.lblRMSRelay.Location = New System.Drawing.Point(16, 119)
        Me.lblRMSRelay.Name = "lblRMSRelay"
        Me.lblRMSRelay.Size = New System.Drawing.Size(176, 13)
        Me.lblRMSRelay.TabIndex = 2
        Me.lblRMSRelay.Text = "Internet path to the RMS Relay site:"
        '
        'txtRMSRelayHost
        '
        Me.txtRMSRelayHost.Enabled = False
        Me.txtRMSRelayHost.Location = New System.Drawing.Point(19, 135)
        Me.txtRMSRelayHost.Name = "txtRMSRelayHost"
        Me.txtRMSRelayHost.Size = New System.Drawing.Size(422, 20)
        Me.txtRMSRelayHost.TabIndex = 3
        Me.txtRMSRelayHost.Text = "localhost"
        Me.txtRMSRelayHost.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'chkAutoforward
        '
        Me.chkAutoforward.AutoSize = True
        Me.chkAutoforward.Location = New System.Drawing.Point(19, 172)
        Me.chkAutoforward.Name = "chkAutoforward"
        Me.chkAutoforward.Size = New System.Drawing.Size(133, 17)
        Me.chkAutoforward.TabIndex = 4
        Me.chkAutoforward.Text = "Autoforward via Telnet"
        Me.chkAutoforward.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.chkAutoforward.UseVisualStyleBackColor = True
        '
        'numAutoforward
        '
        Me.numAutoforward.Enabled = False
        Me.numAutoforward.Increment = New Decimal(New Integer() {10, 0, 0, 0})
        Me.numAutoforward.Location = New System.Drawing.Point(171, 198)
        Me.numAutoforward.Minimum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.numAutoforward.Name = "numAutoforward"
        Me.numAutoforward.Size = New System.Drawing.Size(49, 20)
        Me.numAutoforward.TabIndex = 5
        Me.numAutoforward.Value = New Decimal(New Integer() {60, 0, 0, 0})
        '
        'lblAutoforward
        '
        Me.lblAutoforward.AutoSize = True
        Me.lblAutoforward.Enabled = False
        Me.lblAutoforward.Location = New System.Drawing.Point(16, 202)
        Me.lblAutoforward.Name = "lblAutoforward"
        Me.lblAutoforward.Size = New System.Drawing.Size(149, 13)
        Me.lblAutoforward.TabIndex = 6
        Me.lblAutoforward.Text = "Autoforward interval (minutes):"
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(342, 189)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(99, 26)
        Me.btnClose.TabIndex = 7
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'TelnetSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(466, 238)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.lblAutoforward)
        Me.Controls.Add(Me.numAutoforward)
        Me.Controls.Add(Me.chkAutoforward)
        Me.Controls.Add(Me.txtRMSRelayHost)
        Me.Controls.Add(Me.lblRMSRelay)
        Me.Controls.Add(Me.chkUseRMSRelay)
        Me.Controls.Add(Me.lblTelnet)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DialogTelnet"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "   Telnet Properties"
        CType(Me.numAutoforward, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblTelnet As System.Windows.Forms.Label
    Friend WithEvents chkUseRMSRelay As System.Windows.Forms.CheckBox
    Friend WithEvents lblRMSRelay As System.Windows.Forms.Label
    Friend WithEvents txtRMSRelayHost As System.Windows.Forms.TextBox
    Friend WithEvents chkAutoforward As System.Windows.Forms.CheckBox
    Friend WithEvents numAutoforward As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblAutoforward As System.Windows.Forms.Label
    Friend WithEvents btnClose As System.Windows.Forms.Button
End Class
