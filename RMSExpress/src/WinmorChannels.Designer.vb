<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WinmorChannels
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
    Friend WithEvents btnClose As System.Windows.Forms.Button

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WinmorChannels))
        Me.btnClose = New System.Windows.Forms.Button
        Me.btnUpdate = New System.Windows.Forms.Button
        Me.btnDelete = New System.Windows.Forms.Button
        Me.btnAdd = New System.Windows.Forms.Button
        Me.chkBusyHold = New System.Windows.Forms.CheckBox
        Me.cmbCenterFrequencies = New System.Windows.Forms.ComboBox
        Me.cmbCallSigns = New System.Windows.Forms.ComboBox
        Me.cmbWMChannelName = New System.Windows.Forms.ComboBox
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(431, 96)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(129, 30)
        Me.btnClose.TabIndex = 7
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(294, 96)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(129, 30)
        Me.btnUpdate.TabIndex = 6
        Me.btnUpdate.Text = "Update This Channel"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'btnDelete
        '
        Me.btnDelete.Location = New System.Drawing.Point(157, 96)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(129, 30)
        Me.btnDelete.TabIndex = 5
        Me.btnDelete.Text = "Delete This Channel"
        Me.btnDelete.UseVisualStyleBackColor = True
        '
        'btnAdd
        '
        Me.btnAdd.Location = New System.Drawing.Point(20, 96)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(129, 30)
        Me.btnAdd.TabIndex = 4
        Me.btnAdd.Text = "Add New Channel"
        Me.btnAdd.UseVisualStyleBackColor = True
        '
        'chkBusyHold
        '
        Me.chkBusyHold.AutoSize = True
        Me.chkBusyHold.Location = New System.Drawing.Point(215, 63)
        Me.chkBusyHold.Name = "chkBusyHold"
        Me.chkBusyHold.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkBusyHold.Size = New System.Drawing.Size(151, 17)
        Me.chkBusyHold.TabIndex = 193
        Me.chkBusyHold.Text = "Enable busy channel hold:"
        Me.ToolTip1.SetToolTip(Me.chkBusyHold, "Check to hold off answering to connect request if busy channel detected.")
        Me.chkBusyHold.UseVisualStyleBackColor = True
        '
        'cmbCenterFrequencies
        '
        Me.cmbCenterFrequencies.FormattingEnabled = True
        Me.cmbCenterFrequencies.Location = New System.Drawing.Point(438, 25)
        Me.cmbCenterFrequencies.Name = "cmbCenterFrequencies"
        Me.cmbCenterFrequencies.Size = New System.Drawing.Size(100, 21)
        Me.cmbCenterFrequencies.TabIndex = 188
        Me.ToolTip1.SetToolTip(Me.cmbCenterFrequencies, "Center frequency in KHz")
        '
        'cmbCallSigns
        '
        Me.cmbCallSigns.FormattingEnabled = True
        Me.cmbCallSigns.Location = New System.Drawing.Point(322, 25)
        Me.cmbCallSigns.Name = "cmbCallSigns"
        Me.cmbCallSigns.Size = New System.Drawing.Size(100, 21)
        Me.cmbCallSigns.TabIndex = 187
        '
        'cmbWMChannelName
        '
        Me.cmbWMChannelName.FormattingEnabled = True
        Me.cmbWMChannelName.Location = New System.Drawing.Point(45, 25)
        Me.cmbWMChannelName.MaxDropDownItems = 24
        Me.cmbWMChannelName.Name = "cmbWMChannelName"
        Me.cmbWMChannelName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmbWMChannelName.Size = New System.Drawing.Size(260, 21)
        Me.cmbWMChannelName.Sorted = True
        Me.cmbWMChannelName.TabIndex = 186
        Me.ToolTip1.SetToolTip(Me.cmbWMChannelName, "Friendly name for channel")
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(435, 9)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(94, 13)
        Me.Label10.TabIndex = 191
        Me.Label10.Text = "Center Frequency:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(319, 9)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(86, 13)
        Me.Label5.TabIndex = 190
        Me.Label5.Text = "Remote Callsign:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(42, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(78, 13)
        Me.Label1.TabIndex = 189
        Me.Label1.Text = "Channel name:"
        '
        'WinmorChannels
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(581, 142)
        Me.Controls.Add(Me.chkBusyHold)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.cmbCenterFrequencies)
        Me.Controls.Add(Me.cmbCallSigns)
        Me.Controls.Add(Me.cmbWMChannelName)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.btnDelete)
        Me.Controls.Add(Me.btnAdd)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "WinmorChannels"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "   WINMOR Channels"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents btnDelete As System.Windows.Forms.Button
    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents chkBusyHold As System.Windows.Forms.CheckBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cmbCenterFrequencies As System.Windows.Forms.ComboBox
    Friend WithEvents cmbCallSigns As System.Windows.Forms.ComboBox
    Friend WithEvents cmbWMChannelName As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
End Class
