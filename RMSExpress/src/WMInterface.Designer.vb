<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WMInterface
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblState = New System.Windows.Forms.Label()
        Me.lblConnectedCall = New System.Windows.Forms.Label()
        Me.lblBusy = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblState
        '
        Me.lblState.Location = New System.Drawing.Point(8, 8)
        Me.lblState.Name = "lblState"
        Me.lblState.Size = New System.Drawing.Size(264, 18)
        Me.lblState.Text = "Offline"
        '
        'lblConnectedCall
        '
        Me.lblConnectedCall.Location = New System.Drawing.Point(8, 30)
        Me.lblConnectedCall.Name = "lblConnectedCall"
        Me.lblConnectedCall.Size = New System.Drawing.Size(264, 18)
        '
        'lblBusy
        '
        Me.lblBusy.Location = New System.Drawing.Point(8, 52)
        Me.lblBusy.Name = "lblBusy"
        Me.lblBusy.Size = New System.Drawing.Size(264, 18)
        Me.lblBusy.Text = "Channel Clear"
        '
        'WMInterface
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(280, 78)
        Me.Controls.Add(Me.lblBusy)
        Me.Controls.Add(Me.lblConnectedCall)
        Me.Controls.Add(Me.lblState)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "WMInterface"
        Me.ShowInTaskbar = False
        Me.Text = "WINMOR TNC"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblState As System.Windows.Forms.Label
    Friend WithEvents lblConnectedCall As System.Windows.Forms.Label
    Friend WithEvents lblBusy As System.Windows.Forms.Label
End Class
