<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Contacts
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Contacts))
        Me.mnuContacts = New System.Windows.Forms.MenuStrip
        Me.mnuClose = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuAdd = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuRemove = New System.Windows.Forms.ToolStripMenuItem
        Me.lstContacts = New System.Windows.Forms.ListBox
        Me.mnuContacts.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuContacts
        '
        Me.mnuContacts.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuClose, Me.mnuAdd, Me.mnuRemove})
        Me.mnuContacts.Location = New System.Drawing.Point(0, 0)
        Me.mnuContacts.Name = "mnuContacts"
        Me.mnuContacts.Size = New System.Drawing.Size(275, 24)
        Me.mnuContacts.TabIndex = 0
        '
        'mnuClose
        '
        Me.mnuClose.Name = "mnuClose"
        Me.mnuClose.Size = New System.Drawing.Size(45, 20)
        Me.mnuClose.Text = "Close"
        '
        'mnuAdd
        '
        Me.mnuAdd.Name = "mnuAdd"
        Me.mnuAdd.Size = New System.Drawing.Size(38, 20)
        Me.mnuAdd.Text = "Add"
        '
        'mnuRemove
        '
        Me.mnuRemove.Name = "mnuRemove"
        Me.mnuRemove.Size = New System.Drawing.Size(58, 20)
        Me.mnuRemove.Text = "Remove"
        '
        'lstContacts
        '
        Me.lstContacts.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstContacts.FormattingEnabled = True
        Me.lstContacts.IntegralHeight = False
        Me.lstContacts.Location = New System.Drawing.Point(0, 24)
        Me.lstContacts.Name = "lstContacts"
        Me.lstContacts.Size = New System.Drawing.Size(275, 334)
        Me.lstContacts.Sorted = True
        Me.lstContacts.TabIndex = 1
        '
        'Contacts
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(275, 358)
        Me.Controls.Add(Me.lstContacts)
        Me.Controls.Add(Me.mnuContacts)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuContacts
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Contacts"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "   Contact Editor"
        Me.mnuContacts.ResumeLayout(False)
        Me.mnuContacts.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mnuContacts As System.Windows.Forms.MenuStrip
    Friend WithEvents lstContacts As System.Windows.Forms.ListBox
    Friend WithEvents mnuClose As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAdd As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRemove As System.Windows.Forms.ToolStripMenuItem
End Class
