<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class WinmorSetup
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WinmorSetup))
        Me.btnTwoTone = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cmbPTTPort = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cmbPlayback = New System.Windows.Forms.ComboBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.cmbCapture = New System.Windows.Forms.ComboBox()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.cmbPTTLines = New System.Windows.Forms.ComboBox()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.grpDriveLevel = New System.Windows.Forms.GroupBox()
        Me.trkDriveLevel = New System.Windows.Forms.TrackBar()
        Me.chkId = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtIcomAddress = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbPTTBaudRate = New System.Windows.Forms.ComboBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmbBandwidth = New System.Windows.Forms.ComboBox()
        Me.cmbModMode = New System.Windows.Forms.ComboBox()
        Me.chkDebugLog = New System.Windows.Forms.CheckBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.lblVox = New System.Windows.Forms.Label()
        Me.btnSpeedTest = New System.Windows.Forms.Button()
        Me.lblSpeedTest = New System.Windows.Forms.Label()
        Me.grpDriveLevel.SuspendLayout()
        CType(Me.trkDriveLevel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnTwoTone
        '
        Me.btnTwoTone.Location = New System.Drawing.Point(12, 149)
        Me.btnTwoTone.Name = "btnTwoTone"
        Me.btnTwoTone.Size = New System.Drawing.Size(223, 49)
        Me.btnTwoTone.TabIndex = 189
        Me.btnTwoTone.Text = "Four second transmit Two-tone test           (Max output 60% PEP rating with N" & _
            "O ALC) "
        Me.btnTwoTone.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(275, 54)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(53, 13)
        Me.Label7.TabIndex = 188
        Me.Label7.Text = "PTT Port:"
        '
        'cmbPTTPort
        '
        Me.cmbPTTPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPTTPort.FormattingEnabled = True
        Me.cmbPTTPort.Location = New System.Drawing.Point(278, 70)
        Me.cmbPTTPort.Name = "cmbPTTPort"
        Me.cmbPTTPort.Size = New System.Drawing.Size(73, 21)
        Me.cmbPTTPort.TabIndex = 187
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(258, 7)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(141, 13)
        Me.Label6.TabIndex = 185
        Me.Label6.Text = "WINMOR Playback Device:"
        '
        'cmbPlayback
        '
        Me.cmbPlayback.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPlayback.FormattingEnabled = True
        Me.cmbPlayback.Location = New System.Drawing.Point(261, 23)
        Me.cmbPlayback.MaxDropDownItems = 24
        Me.cmbPlayback.Name = "cmbPlayback"
        Me.cmbPlayback.Size = New System.Drawing.Size(192, 21)
        Me.cmbPlayback.TabIndex = 184
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.Location = New System.Drawing.Point(48, 7)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(134, 13)
        Me.Label14.TabIndex = 182
        Me.Label14.Text = "WINMOR Capture Device:"
        '
        'cmbCapture
        '
        Me.cmbCapture.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCapture.FormattingEnabled = True
        Me.cmbCapture.Location = New System.Drawing.Point(51, 23)
        Me.cmbCapture.MaxDropDownItems = 24
        Me.cmbCapture.Name = "cmbCapture"
        Me.cmbCapture.Size = New System.Drawing.Size(192, 21)
        Me.cmbCapture.TabIndex = 179
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(377, 54)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(54, 13)
        Me.Label22.TabIndex = 181
        Me.Label22.Text = "PTT Line:"
        '
        'cmbPTTLines
        '
        Me.cmbPTTLines.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPTTLines.FormattingEnabled = True
        Me.cmbPTTLines.Location = New System.Drawing.Point(380, 70)
        Me.cmbPTTLines.Name = "cmbPTTLines"
        Me.cmbPTTLines.Size = New System.Drawing.Size(73, 21)
        Me.cmbPTTLines.TabIndex = 180
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(239, 298)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(118, 33)
        Me.btnUpdate.TabIndex = 191
        Me.btnUpdate.Text = "Update"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(371, 298)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(124, 33)
        Me.btnClose.TabIndex = 192
        Me.btnClose.Text = "Cancel"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'grpDriveLevel
        '
        Me.grpDriveLevel.Controls.Add(Me.trkDriveLevel)
        Me.grpDriveLevel.Location = New System.Drawing.Point(8, 73)
        Me.grpDriveLevel.Name = "grpDriveLevel"
        Me.grpDriveLevel.Size = New System.Drawing.Size(230, 70)
        Me.grpDriveLevel.TabIndex = 193
        Me.grpDriveLevel.TabStop = False
        Me.grpDriveLevel.Text = "WINMOR Drive Level"
        '
        'trkDriveLevel
        '
        Me.trkDriveLevel.Location = New System.Drawing.Point(8, 19)
        Me.trkDriveLevel.Maximum = 100
        Me.trkDriveLevel.Name = "trkDriveLevel"
        Me.trkDriveLevel.Size = New System.Drawing.Size(215, 50)
        Me.trkDriveLevel.TabIndex = 187
        Me.trkDriveLevel.Value = 100
        '
        'chkId
        '
        Me.chkId.AutoSize = True
        Me.chkId.Location = New System.Drawing.Point(70, 53)
        Me.chkId.Name = "chkId"
        Me.chkId.Size = New System.Drawing.Size(103, 17)
        Me.chkId.TabIndex = 194
        Me.chkId.Text = "Identify with CW"
        Me.ToolTip1.SetToolTip(Me.chkId, "Check to enable CW ID")
        Me.chkId.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(379, 113)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(74, 13)
        Me.Label2.TabIndex = 196
        Me.Label2.Text = "Icom Address:"
        '
        'txtIcomAddress
        '
        Me.txtIcomAddress.Location = New System.Drawing.Point(379, 129)
        Me.txtIcomAddress.Name = "txtIcomAddress"
        Me.txtIcomAddress.Size = New System.Drawing.Size(71, 20)
        Me.txtIcomAddress.TabIndex = 199
        Me.txtIcomAddress.Text = "00"
        Me.txtIcomAddress.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip1.SetToolTip(Me.txtIcomAddress, "Icom address for IC-7200 Radio/sound card")
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(275, 113)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(85, 13)
        Me.Label1.TabIndex = 201
        Me.Label1.Text = "PTT Baud Rate:"
        '
        'cmbPTTBaudRate
        '
        Me.cmbPTTBaudRate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPTTBaudRate.FormattingEnabled = True
        Me.cmbPTTBaudRate.Location = New System.Drawing.Point(278, 129)
        Me.cmbPTTBaudRate.Name = "cmbPTTBaudRate"
        Me.cmbPTTBaudRate.Size = New System.Drawing.Size(73, 21)
        Me.cmbPTTBaudRate.TabIndex = 200
        '
        'cmbBandwidth
        '
        Me.cmbBandwidth.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbBandwidth.FormattingEnabled = True
        Me.cmbBandwidth.Items.AddRange(New Object() {"500", "1600"})
        Me.cmbBandwidth.Location = New System.Drawing.Point(389, 161)
        Me.cmbBandwidth.Name = "cmbBandwidth"
        Me.cmbBandwidth.Size = New System.Drawing.Size(61, 21)
        Me.cmbBandwidth.TabIndex = 204
        Me.ToolTip1.SetToolTip(Me.cmbBandwidth, "Select session bandwidth of INCOMMING connections (Server sets bandwidth, no affe" & _
                "ct on initiating a connection)")
        '
        'cmbModMode
        '
        Me.cmbModMode.AutoCompleteCustomSource.AddRange(New String() {"Auto", "4PSK", "8PSK", "16PSK", "4FSK"})
        Me.cmbModMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbModMode.FormattingEnabled = True
        Me.cmbModMode.Items.AddRange(New Object() {"Auto", "4PSK", "8PSK", "16PSK", "4FSK"})
        Me.cmbModMode.Location = New System.Drawing.Point(411, 245)
        Me.cmbModMode.Name = "cmbModMode"
        Me.cmbModMode.Size = New System.Drawing.Size(61, 21)
        Me.cmbModMode.TabIndex = 206
        Me.ToolTip1.SetToolTip(Me.cmbModMode, "(Test Only.  Normally  use Auto.")
        '
        'chkDebugLog
        '
        Me.chkDebugLog.AutoSize = True
        Me.chkDebugLog.Location = New System.Drawing.Point(296, 197)
        Me.chkDebugLog.Name = "chkDebugLog"
        Me.chkDebugLog.Size = New System.Drawing.Size(135, 17)
        Me.chkDebugLog.TabIndex = 208
        Me.chkDebugLog.Text = "Enable Debug Logging"
        Me.ToolTip1.SetToolTip(Me.chkDebugLog, "Check to enable verbose debug logging.")
        Me.chkDebugLog.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(258, 155)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(125, 13)
        Me.Label3.TabIndex = 203
        Me.Label3.Text = "Session Bandwidth (Hz) :"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(248, 248)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(157, 13)
        Me.Label4.TabIndex = 205
        Me.Label4.Text = "Modulation Mode (testing only) :"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(258, 171)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(121, 13)
        Me.Label5.TabIndex = 207
        Me.Label5.Text = "(Inbound connects only)"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.ForeColor = System.Drawing.Color.Red
        Me.Label8.Location = New System.Drawing.Point(24, 210)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(191, 13)
        Me.Label8.TabIndex = 209
        Me.Label8.Text = "Low or no output? For HELP click here"
        '
        'lblVox
        '
        Me.lblVox.AutoSize = True
        Me.lblVox.ForeColor = System.Drawing.Color.Red
        Me.lblVox.Location = New System.Drawing.Point(258, 95)
        Me.lblVox.Name = "lblVox"
        Me.lblVox.Size = New System.Drawing.Size(214, 13)
        Me.lblVox.TabIndex = 210
        Me.lblVox.Text = "Set VOX Dly, Hold, and Antivox to minimum!"
        '
        'btnSpeedTest
        '
        Me.btnSpeedTest.Location = New System.Drawing.Point(16, 296)
        Me.btnSpeedTest.Name = "btnSpeedTest"
        Me.btnSpeedTest.Size = New System.Drawing.Size(118, 33)
        Me.btnSpeedTest.TabIndex = 211
        Me.btnSpeedTest.Text = "DSP Speed Test"
        Me.btnSpeedTest.UseVisualStyleBackColor = True
        '
        'lblSpeedTest
        '
        Me.lblSpeedTest.AutoSize = False
        Me.lblSpeedTest.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblSpeedTest.Location = New System.Drawing.Point(140, 308)
        Me.lblSpeedTest.Name = "lblSpeedTest"
        Me.lblSpeedTest.Size = New System.Drawing.Size(90, 17)
        Me.lblSpeedTest.TabIndex = 212
        Me.lblSpeedTest.Text = "Speed:"
        '
        'WinmorSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(506, 341)
        Me.Controls.Add(Me.lblSpeedTest)
        Me.Controls.Add(Me.btnSpeedTest)
        Me.Controls.Add(Me.lblVox)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.chkDebugLog)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.cmbModMode)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.cmbBandwidth)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmbPTTBaudRate)
        Me.Controls.Add(Me.txtIcomAddress)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.chkId)
        Me.Controls.Add(Me.grpDriveLevel)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnTwoTone)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.cmbPTTPort)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.cmbPlayback)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.cmbCapture)
        Me.Controls.Add(Me.Label22)
        Me.Controls.Add(Me.cmbPTTLines)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "WinmorSetup"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "   Winmor Setup"
        Me.grpDriveLevel.ResumeLayout(False)
        Me.grpDriveLevel.PerformLayout()
        CType(Me.trkDriveLevel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnTwoTone As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cmbPTTPort As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cmbPlayback As System.Windows.Forms.ComboBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents cmbCapture As System.Windows.Forms.ComboBox
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents cmbPTTLines As System.Windows.Forms.ComboBox
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents grpDriveLevel As System.Windows.Forms.GroupBox
    Friend WithEvents trkDriveLevel As System.Windows.Forms.TrackBar
    Friend WithEvents chkId As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtIcomAddress As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbPTTBaudRate As System.Windows.Forms.ComboBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmbBandwidth As System.Windows.Forms.ComboBox
    Friend WithEvents cmbModMode As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents chkDebugLog As System.Windows.Forms.CheckBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents lblVox As System.Windows.Forms.Label
    Friend WithEvents btnSpeedTest As System.Windows.Forms.Button
    Friend WithEvents lblSpeedTest As System.Windows.Forms.Label
End Class
