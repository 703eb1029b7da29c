<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MessageEditor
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MessageEditor))
        Me.mnuEditor = New System.Windows.Forms.MenuStrip()
        Me.mnuSend = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSaveDraft = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAttachments = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuClose = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnTo = New System.Windows.Forms.Button()
        Me.txtToAddresses = New System.Windows.Forms.TextBox()
        Me.btnCc = New System.Windows.Forms.Button()
        Me.txtCcAddresses = New System.Windows.Forms.TextBox()
        Me.lblSubject = New System.Windows.Forms.Label()
        Me.txtSubject = New System.Windows.Forms.TextBox()
        Me.lblAttachments = New System.Windows.Forms.Label()
        Me.txtBody = New System.Windows.Forms.TextBox()
        Me.mnuEditor.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuEditor
        '
        Me.mnuEditor.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSend, Me.mnuSaveDraft, Me.mnuAttachments, Me.mnuClose})
        Me.mnuEditor.Location = New System.Drawing.Point(0, 0)
        Me.mnuEditor.Name = "mnuEditor"
        Me.mnuEditor.Size = New System.Drawing.Size(600, 24)
        Me.mnuEditor.TabIndex = 0
        '
        'mnuSend
        '
        Me.mnuSend.Name = "mnuSend"
        Me.mnuSend.Text = "Send"
        '
        'mnuSaveDraft
        '
        Me.mnuSaveDraft.Name = "mnuSaveDraft"
        Me.mnuSaveDraft.Text = "Save to Drafts"
        '
        'mnuAttachments
        '
        Me.mnuAttachments.Name = "mnuAttachments"
        Me.mnuAttachments.Text = "Attachments"
        '
        'mnuClose
        '
        Me.mnuClose.Name = "mnuClose"
        Me.mnuClose.Text = "Close"
        '
        'btnTo
        '
        Me.btnTo.Location = New System.Drawing.Point(8, 30)
        Me.btnTo.Name = "btnTo"
        Me.btnTo.Size = New System.Drawing.Size(60, 23)
        Me.btnTo.TabIndex = 1
        Me.btnTo.Text = "To..."
        '
        'txtToAddresses
        '
        Me.txtToAddresses.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.txtToAddresses.Location = New System.Drawing.Point(74, 32)
        Me.txtToAddresses.Name = "txtToAddresses"
        Me.txtToAddresses.Size = New System.Drawing.Size(518, 20)
        Me.txtToAddresses.TabIndex = 2
        '
        'btnCc
        '
        Me.btnCc.Location = New System.Drawing.Point(8, 58)
        Me.btnCc.Name = "btnCc"
        Me.btnCc.Size = New System.Drawing.Size(60, 23)
        Me.btnCc.TabIndex = 3
        Me.btnCc.Text = "Cc..."
        '
        'txtCcAddresses
        '
        Me.txtCcAddresses.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.txtCcAddresses.Location = New System.Drawing.Point(74, 60)
        Me.txtCcAddresses.Name = "txtCcAddresses"
        Me.txtCcAddresses.Size = New System.Drawing.Size(518, 20)
        Me.txtCcAddresses.TabIndex = 4
        '
        'lblSubject
        '
        Me.lblSubject.AutoSize = True
        Me.lblSubject.Location = New System.Drawing.Point(8, 91)
        Me.lblSubject.Name = "lblSubject"
        Me.lblSubject.Text = "Subject:"
        '
        'txtSubject
        '
        Me.txtSubject.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.txtSubject.Location = New System.Drawing.Point(74, 88)
        Me.txtSubject.Name = "txtSubject"
        Me.txtSubject.Size = New System.Drawing.Size(518, 20)
        Me.txtSubject.TabIndex = 5
        '
        'lblAttachments
        '
        Me.lblAttachments.AutoSize = True
        Me.lblAttachments.Location = New System.Drawing.Point(8, 116)
        Me.lblAttachments.Name = "lblAttachments"
        Me.lblAttachments.Text = "Attachments: 0"
        '
        'txtBody
        '
        Me.txtBody.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.txtBody.Location = New System.Drawing.Point(8, 136)
        Me.txtBody.Multiline = True
        Me.txtBody.Name = "txtBody"
        Me.txtBody.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtBody.Size = New System.Drawing.Size(584, 300)
        Me.txtBody.TabIndex = 6
        '
        'MessageEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(600, 444)
        Me.Controls.Add(Me.txtBody)
        Me.Controls.Add(Me.lblAttachments)
        Me.Controls.Add(Me.txtSubject)
        Me.Controls.Add(Me.lblSubject)
        Me.Controls.Add(Me.txtCcAddresses)
        Me.Controls.Add(Me.btnCc)
        Me.Controls.Add(Me.txtToAddresses)
        Me.Controls.Add(Me.btnTo)
        Me.Controls.Add(Me.mnuEditor)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuEditor
        Me.Name = "MessageEditor"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "   Message Editor"
        Me.mnuEditor.ResumeLayout(False)
        Me.mnuEditor.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mnuEditor As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuSend As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSaveDraft As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAttachments As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuClose As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnTo As System.Windows.Forms.Button
    Friend WithEvents txtToAddresses As System.Windows.Forms.TextBox
    Friend WithEvents btnCc As System.Windows.Forms.Button
    Friend WithEvents txtCcAddresses As System.Windows.Forms.TextBox
    Friend WithEvents lblSubject As System.Windows.Forms.Label
    Friend WithEvents txtSubject As System.Windows.Forms.TextBox
    Friend WithEvents lblAttachments As System.Windows.Forms.Label
    Friend WithEvents txtBody As System.Windows.Forms.TextBox
End Class
