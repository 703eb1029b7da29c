<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Main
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
        Dim DataGridViewCellStyle17 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Main))
        Me.mnuMain = New System.Windows.Forms.MenuStrip
        Me.mnuFiles = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuProperties = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuRadioSetup = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTelnetSetup = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuPacketSetup = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuPacketChannels = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuPactorSetup = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuPactorChannels = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuWinmorSetup = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuWinmorChannels = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuMessage = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuNewMessage = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuReply = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuReplyAll = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuForward = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEdit = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuMovex = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuToInbox = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuToOutbox = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuToSentItems = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuToSavedItems = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuToDeletedItems = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuToDrafts = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuEmptyDeletedItems = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuRemove = New System.Windows.Forms.ToolStripMenuItem
        Me.SelectedToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuViewAttachments = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSendReceive = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTelnet = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuPacket = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuPactor = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuWinmor = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuLogs = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuHelpContents = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuAbout = New System.Windows.Forms.ToolStripMenuItem
        Me.stpStatus = New System.Windows.Forms.StatusStrip
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel
        Me.lblTelnetForwarding = New System.Windows.Forms.ToolStripStatusLabel
        Me.splFolders = New System.Windows.Forms.SplitContainer
        Me.lstContacts = New System.Windows.Forms.ListBox
        Me.lblContacts = New System.Windows.Forms.Label
        Me.btnDrafts = New System.Windows.Forms.Button
        Me.btnDeletedItems = New System.Windows.Forms.Button
        Me.btnSavedItems = New System.Windows.Forms.Button
        Me.btnSentItems = New System.Windows.Forms.Button
        Me.btnOutbox = New System.Windows.Forms.Button
        Me.btnInbox = New System.Windows.Forms.Button
        Me.splMessages = New System.Windows.Forms.SplitContainer
        Me.grdMessageList = New System.Windows.Forms.DataGridView
        Me.mnuFolders = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuMove = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuInboxSelection = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuOutboxSelection = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSentItemsSelection = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSavedItemsSelection = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuDeletedItemsSelection = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuDraftsSelection = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuEmptyDeleted = New System.Windows.Forms.ToolStripMenuItem
        Me.txtMessage = New System.Windows.Forms.TextBox
        Me.mnuMessageAction = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuMessageNew = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuMessageReply = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuMessageReplyAll = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuMessageForward = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuMessageEdit = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuCopy = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuSelectAll = New System.Windows.Forms.ToolStripMenuItem
        Me.tmrStart = New System.Windows.Forms.Timer(Me.components)
        Me.tmrGetMessage = New System.Windows.Forms.Timer(Me.components)
        Me.tmrAutoforward = New System.Windows.Forms.Timer(Me.components)
        Me.mnuMain.SuspendLayout()
        Me.stpStatus.SuspendLayout()
        Me.splFolders.Panel1.SuspendLayout()
        Me.splFolders.Panel2.SuspendLayout()
        Me.splFolders.SuspendLayout()
        Me.splMessages.Panel1.SuspendLayout()
        Me.splMessages.Panel2.SuspendLayout()
        Me.splMessages.SuspendLayout()
        CType(Me.grdMessageList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuFolders.SuspendLayout()
        Me.mnuMessageAction.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuMain
        '
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFiles, Me.mnuMessage, Me.mnuMovex, Me.mnuRemove, Me.mnuViewAttachments, Me.mnuSendReceive, Me.mnuLogs, Me.mnuHelp})
        Me.mnuMain.Location = New System.Drawing.Point(0, 0)
        Me.mnuMain.Name = "mnuMain"
        Me.mnuMain.Size = New System.Drawing.Size(795, 24)
        Me.mnuMain.TabIndex = 0
        Me.mnuMain.Text = "MenuStrip1"
        '
        'mnuFiles
        '
        Me.mnuFiles.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuProperties, Me.mnuRadioSetup, Me.mnuTelnetSetup, Me.mnuPacketSetup, Me.mnuPacketChannels, Me.mnuPactorSetup, Me.mnuPactorChannels, Me.mnuWinmorSetup, Me.mnuWinmorChannels, Me.ToolStripSeparator5, Me.mnuExit})
        Me.mnuFiles.Name = "mnuFiles"
        Me.mnuFiles.Size = New System.Drawing.Size(46, 20)
        Me.mnuFiles.Text = "Files"
        '
        'mnuProperties
        '
        Me.mnuProperties.Name = "mnuProperties"
        Me.mnuProperties.Size = New System.Drawing.Size(208, 22)
        Me.mnuProperties.Text = "Properties..."
        '
        'mnuRadioSetup
        '
        Me.mnuRadioSetup.Name = "mnuRadioSetup"
        Me.mnuRadioSetup.Size = New System.Drawing.Size(208, 22)
        Me.mnuRadioSetup.Text = "Radio Setup..."
        Me.mnuRadioSetup.Visible = False
        '
        'mnuTelnetSetup
        '
        Me.mnuTelnetSetup.Name = "mnuTelnetSetup"
        Me.mnuTelnetSetup.Size = New System.Drawing.Size(208, 22)
        Me.mnuTelnetSetup.Text = "Telnet Setup..."
        '
        'mnuPacketSetup
        '
        Me.mnuPacketSetup.Name = "mnuPacketSetup"
        Me.mnuPacketSetup.Size = New System.Drawing.Size(208, 22)
        Me.mnuPacketSetup.Text = "Packet Setup..."
        Me.mnuPacketSetup.Visible = False
        '
        'mnuPacketChannels
        '
        Me.mnuPacketChannels.Name = "mnuPacketChannels"
        Me.mnuPacketChannels.Size = New System.Drawing.Size(208, 22)
        Me.mnuPacketChannels.Text = "Packet Channels..."
        Me.mnuPacketChannels.Visible = False
        '
        'mnuPactorSetup
        '
        Me.mnuPactorSetup.Name = "mnuPactorSetup"
        Me.mnuPactorSetup.Size = New System.Drawing.Size(208, 22)
        Me.mnuPactorSetup.Text = "Pactor Setup..."
        Me.mnuPactorSetup.Visible = False
        '
        'mnuPactorChannels
        '
        Me.mnuPactorChannels.Name = "mnuPactorChannels"
        Me.mnuPactorChannels.Size = New System.Drawing.Size(208, 22)
        Me.mnuPactorChannels.Text = "Pactor Channels..."
        Me.mnuPactorChannels.Visible = False
        '
        'mnuWinmorSetup
        '
        Me.mnuWinmorSetup.Name = "mnuWinmorSetup"
        Me.mnuWinmorSetup.Size = New System.Drawing.Size(208, 22)
        Me.mnuWinmorSetup.Text = "WINMOR Setup..."
        '
        'mnuWinmorChannels
        '
        Me.mnuWinmorChannels.Name = "mnuWinmorChannels"
        Me.mnuWinmorChannels.Size = New System.Drawing.Size(208, 22)
        Me.mnuWinmorChannels.Text = "WINMOR Channels..."
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(205, 6)
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(208, 22)
        Me.mnuExit.Text = "E&xit"
        '
        'mnuMessage
        '
        Me.mnuMessage.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuNewMessage, Me.mnuReply, Me.mnuReplyAll, Me.mnuForward, Me.mnuEdit})
        Me.mnuMessage.Name = "mnuMessage"
        Me.mnuMessage.Size = New System.Drawing.Size(70, 20)
        Me.mnuMessage.Text = "Message"
        '
        'mnuNewMessage
        '
        Me.mnuNewMessage.Name = "mnuNewMessage"
        Me.mnuNewMessage.Size = New System.Drawing.Size(180, 22)
        Me.mnuNewMessage.Text = "New Message..."
        '
        'mnuReply
        '
        Me.mnuReply.Name = "mnuReply"
        Me.mnuReply.Size = New System.Drawing.Size(180, 22)
        Me.mnuReply.Text = "Reply..."
        '
        'mnuReplyAll
        '
        Me.mnuReplyAll.Name = "mnuReplyAll"
        Me.mnuReplyAll.Size = New System.Drawing.Size(180, 22)
        Me.mnuReplyAll.Text = "Reply to All..."
        '
        'mnuForward
        '
        Me.mnuForward.Name = "mnuForward"
        Me.mnuForward.Size = New System.Drawing.Size(180, 22)
        Me.mnuForward.Text = "Forward..."
        '
        'mnuEdit
        '
        Me.mnuEdit.Name = "mnuEdit"
        Me.mnuEdit.Size = New System.Drawing.Size(180, 22)
        Me.mnuEdit.Text = "Edit..."
        '
        'mnuMovex
        '
        Me.mnuMovex.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuToInbox, Me.mnuToOutbox, Me.mnuToSentItems, Me.mnuToSavedItems, Me.mnuToDeletedItems, Me.mnuToDrafts, Me.ToolStripMenuItem1, Me.mnuEmptyDeletedItems})
        Me.mnuMovex.Name = "mnuMovex"
        Me.mnuMovex.Size = New System.Drawing.Size(50, 20)
        Me.mnuMovex.Text = "Move"
        '
        'mnuToInbox
        '
        Me.mnuToInbox.Name = "mnuToInbox"
        Me.mnuToInbox.Size = New System.Drawing.Size(278, 22)
        Me.mnuToInbox.Text = "To Inbox"
        '
        'mnuToOutbox
        '
        Me.mnuToOutbox.Name = "mnuToOutbox"
        Me.mnuToOutbox.Size = New System.Drawing.Size(278, 22)
        Me.mnuToOutbox.Text = "To Outbox"
        '
        'mnuToSentItems
        '
        Me.mnuToSentItems.Name = "mnuToSentItems"
        Me.mnuToSentItems.Size = New System.Drawing.Size(278, 22)
        Me.mnuToSentItems.Text = "To Sent Items"
        '
        'mnuToSavedItems
        '
        Me.mnuToSavedItems.Name = "mnuToSavedItems"
        Me.mnuToSavedItems.Size = New System.Drawing.Size(278, 22)
        Me.mnuToSavedItems.Text = "To Saved Items"
        '
        'mnuToDeletedItems
        '
        Me.mnuToDeletedItems.Name = "mnuToDeletedItems"
        Me.mnuToDeletedItems.Size = New System.Drawing.Size(278, 22)
        Me.mnuToDeletedItems.Text = "To Deleted Items"
        '
        'mnuToDrafts
        '
        Me.mnuToDrafts.Name = "mnuToDrafts"
        Me.mnuToDrafts.Size = New System.Drawing.Size(278, 22)
        Me.mnuToDrafts.Text = "To Drafts"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(275, 6)
        '
        'mnuEmptyDeletedItems
        '
        Me.mnuEmptyDeletedItems.Name = "mnuEmptyDeletedItems"
        Me.mnuEmptyDeletedItems.Size = New System.Drawing.Size(278, 22)
        Me.mnuEmptyDeletedItems.Text = "Empty the Deleted Items folder..."
        '
        'mnuRemove
        '
        Me.mnuRemove.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SelectedToolStripMenuItem})
        Me.mnuRemove.Name = "mnuRemove"
        Me.mnuRemove.Size = New System.Drawing.Size(66, 20)
        Me.mnuRemove.Text = "Remove"
        '
        'SelectedToolStripMenuItem
        '
        Me.SelectedToolStripMenuItem.Name = "SelectedToolStripMenuItem"
        Me.SelectedToolStripMenuItem.Size = New System.Drawing.Size(142, 22)
        Me.SelectedToolStripMenuItem.Text = "Selected "
        '
        'mnuViewAttachments
        '
        Me.mnuViewAttachments.Name = "mnuViewAttachments"
        Me.mnuViewAttachments.Size = New System.Drawing.Size(123, 20)
        Me.mnuViewAttachments.Text = "View Attachments"
        '
        'mnuSendReceive
        '
        Me.mnuSendReceive.Checked = True
        Me.mnuSendReceive.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuSendReceive.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTelnet, Me.mnuPacket, Me.mnuPactor, Me.mnuWinmor})
        Me.mnuSendReceive.Name = "mnuSendReceive"
        Me.mnuSendReceive.Size = New System.Drawing.Size(98, 20)
        Me.mnuSendReceive.Text = "Send/Receive"
        '
        'mnuTelnet
        '
        Me.mnuTelnet.Name = "mnuTelnet"
        Me.mnuTelnet.Size = New System.Drawing.Size(152, 22)
        Me.mnuTelnet.Text = "Telnet..."
        '
        'mnuPacket
        '
        Me.mnuPacket.Name = "mnuPacket"
        Me.mnuPacket.Size = New System.Drawing.Size(152, 22)
        Me.mnuPacket.Text = "Packet..."
        Me.mnuPacket.Visible = False
        '
        'mnuPactor
        '
        Me.mnuPactor.Name = "mnuPactor"
        Me.mnuPactor.Size = New System.Drawing.Size(152, 22)
        Me.mnuPactor.Text = "Pactor"
        Me.mnuPactor.Visible = False
        '
        'mnuWinmor
        '
        Me.mnuWinmor.Name = "mnuWinmor"
        Me.mnuWinmor.Size = New System.Drawing.Size(152, 22)
        Me.mnuWinmor.Text = "WINMOR..."
        '
        'mnuLogs
        '
        Me.mnuLogs.Name = "mnuLogs"
        Me.mnuLogs.Size = New System.Drawing.Size(46, 20)
        Me.mnuLogs.Text = "Logs"
        '
        'mnuHelp
        '
        Me.mnuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHelpContents, Me.ToolStripMenuItem2, Me.mnuAbout})
        Me.mnuHelp.Name = "mnuHelp"
        Me.mnuHelp.Size = New System.Drawing.Size(45, 20)
        Me.mnuHelp.Text = "Help"
        '
        'mnuHelpContents
        '
        Me.mnuHelpContents.Name = "mnuHelpContents"
        Me.mnuHelpContents.Size = New System.Drawing.Size(151, 22)
        Me.mnuHelpContents.Text = "Contents..."
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(148, 6)
        '
        'mnuAbout
        '
        Me.mnuAbout.Name = "mnuAbout"
        Me.mnuAbout.Size = New System.Drawing.Size(151, 22)
        Me.mnuAbout.Text = "&About..."
        '
        'stpStatus
        '
        Me.stpStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus, Me.lblTelnetForwarding})
        Me.stpStatus.Location = New System.Drawing.Point(0, 454)
        Me.stpStatus.Name = "stpStatus"
        Me.stpStatus.Size = New System.Drawing.Size(795, 22)
        Me.stpStatus.TabIndex = 1
        Me.stpStatus.Text = "StatusStrip1"
        '
        'lblStatus
        '
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(0, 17)
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTelnetForwarding
        '
        Me.lblTelnetForwarding.Name = "lblTelnetForwarding"
        Me.lblTelnetForwarding.Size = New System.Drawing.Size(780, 17)
        Me.lblTelnetForwarding.Spring = True
        Me.lblTelnetForwarding.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'splFolders
        '
        Me.splFolders.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.splFolders.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splFolders.Location = New System.Drawing.Point(0, 24)
        Me.splFolders.Name = "splFolders"
        '
        'splFolders.Panel1
        '
        Me.splFolders.Panel1.Controls.Add(Me.lstContacts)
        Me.splFolders.Panel1.Controls.Add(Me.lblContacts)
        Me.splFolders.Panel1.Controls.Add(Me.btnDrafts)
        Me.splFolders.Panel1.Controls.Add(Me.btnDeletedItems)
        Me.splFolders.Panel1.Controls.Add(Me.btnSavedItems)
        Me.splFolders.Panel1.Controls.Add(Me.btnSentItems)
        Me.splFolders.Panel1.Controls.Add(Me.btnOutbox)
        Me.splFolders.Panel1.Controls.Add(Me.btnInbox)
        '
        'splFolders.Panel2
        '
        Me.splFolders.Panel2.Controls.Add(Me.splMessages)
        Me.splFolders.Size = New System.Drawing.Size(795, 430)
        Me.splFolders.SplitterDistance = 168
        Me.splFolders.TabIndex = 2
        '
        'lstContacts
        '
        Me.lstContacts.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lstContacts.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstContacts.FormattingEnabled = True
        Me.lstContacts.IntegralHeight = False
        Me.lstContacts.Items.AddRange(New Object() {" "})
        Me.lstContacts.Location = New System.Drawing.Point(0, 154)
        Me.lstContacts.Name = "lstContacts"
        Me.lstContacts.Size = New System.Drawing.Size(164, 272)
        Me.lstContacts.Sorted = True
        Me.lstContacts.TabIndex = 30
        '
        'lblContacts
        '
        Me.lblContacts.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.lblContacts.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblContacts.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblContacts.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblContacts.Location = New System.Drawing.Point(0, 132)
        Me.lblContacts.Name = "lblContacts"
        Me.lblContacts.Size = New System.Drawing.Size(164, 22)
        Me.lblContacts.TabIndex = 29
        Me.lblContacts.Text = "Contacts"
        Me.lblContacts.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnDrafts
        '
        Me.btnDrafts.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnDrafts.Dock = System.Windows.Forms.DockStyle.Top
        Me.btnDrafts.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnDrafts.Location = New System.Drawing.Point(0, 110)
        Me.btnDrafts.Name = "btnDrafts"
        Me.btnDrafts.Size = New System.Drawing.Size(164, 22)
        Me.btnDrafts.TabIndex = 28
        Me.btnDrafts.Text = "Drafts"
        Me.btnDrafts.UseVisualStyleBackColor = False
        '
        'btnDeletedItems
        '
        Me.btnDeletedItems.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnDeletedItems.Dock = System.Windows.Forms.DockStyle.Top
        Me.btnDeletedItems.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnDeletedItems.Location = New System.Drawing.Point(0, 88)
        Me.btnDeletedItems.Name = "btnDeletedItems"
        Me.btnDeletedItems.Size = New System.Drawing.Size(164, 22)
        Me.btnDeletedItems.TabIndex = 27
        Me.btnDeletedItems.Text = "Deleted Items"
        Me.btnDeletedItems.UseVisualStyleBackColor = False
        '
        'btnSavedItems
        '
        Me.btnSavedItems.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnSavedItems.Dock = System.Windows.Forms.DockStyle.Top
        Me.btnSavedItems.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnSavedItems.Location = New System.Drawing.Point(0, 66)
        Me.btnSavedItems.Name = "btnSavedItems"
        Me.btnSavedItems.Size = New System.Drawing.Size(164, 22)
        Me.btnSavedItems.TabIndex = 26
        Me.btnSavedItems.Text = "Saved Items"
        Me.btnSavedItems.UseVisualStyleBackColor = False
        '
        'btnSentItems
        '
        Me.btnSentItems.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnSentItems.Dock = System.Windows.Forms.DockStyle.Top
        Me.btnSentItems.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnSentItems.Location = New System.Drawing.Point(0, 44)
        Me.btnSentItems.Name = "btnSentItems"
        Me.btnSentItems.Size = New System.Drawing.Size(164, 22)
        Me.btnSentItems.TabIndex = 25
        Me.btnSentItems.Text = "Sent Items"
        Me.btnSentItems.UseVisualStyleBackColor = False
        '
        'btnOutbox
        '
        Me.btnOutbox.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnOutbox.Dock = System.Windows.Forms.DockStyle.Top
        Me.btnOutbox.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnOutbox.Location = New System.Drawing.Point(0, 22)
        Me.btnOutbox.Name = "btnOutbox"
        Me.btnOutbox.Size = New System.Drawing.Size(164, 22)
        Me.btnOutbox.TabIndex = 24
        Me.btnOutbox.Text = "Outbox"
        Me.btnOutbox.UseVisualStyleBackColor = False
        '
        'btnInbox
        '
        Me.btnInbox.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnInbox.Dock = System.Windows.Forms.DockStyle.Top
        Me.btnInbox.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnInbox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnInbox.Location = New System.Drawing.Point(0, 0)
        Me.btnInbox.Name = "btnInbox"
        Me.btnInbox.Size = New System.Drawing.Size(164, 22)
        Me.btnInbox.TabIndex = 23
        Me.btnInbox.Text = "Inbox"
        Me.btnInbox.UseVisualStyleBackColor = False
        '
        'splMessages
        '
        Me.splMessages.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.splMessages.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splMessages.Location = New System.Drawing.Point(0, 0)
        Me.splMessages.Name = "splMessages"
        Me.splMessages.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splMessages.Panel1
        '
        Me.splMessages.Panel1.Controls.Add(Me.grdMessageList)
        '
        'splMessages.Panel2
        '
        Me.splMessages.Panel2.Controls.Add(Me.txtMessage)
        Me.splMessages.Size = New System.Drawing.Size(623, 430)
        Me.splMessages.SplitterDistance = 152
        Me.splMessages.TabIndex = 0
        '
        'grdMessageList
        '
        Me.grdMessageList.AllowUserToAddRows = False
        Me.grdMessageList.AllowUserToDeleteRows = False
        Me.grdMessageList.AllowUserToOrderColumns = True
        Me.grdMessageList.AllowUserToResizeRows = False
        DataGridViewCellStyle17.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdMessageList.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle17
        Me.grdMessageList.BackgroundColor = System.Drawing.Color.White
        Me.grdMessageList.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.grdMessageList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdMessageList.ContextMenuStrip = Me.mnuFolders
        Me.grdMessageList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdMessageList.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.grdMessageList.GridColor = System.Drawing.SystemColors.ControlText
        Me.grdMessageList.Location = New System.Drawing.Point(0, 0)
        Me.grdMessageList.Name = "grdMessageList"
        Me.grdMessageList.ReadOnly = True
        Me.grdMessageList.RowHeadersVisible = False
        Me.grdMessageList.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.grdMessageList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdMessageList.Size = New System.Drawing.Size(619, 148)
        Me.grdMessageList.TabIndex = 2
        '
        'mnuFolders
        '
        Me.mnuFolders.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuMove, Me.ToolStripSeparator2, Me.mnuInboxSelection, Me.mnuOutboxSelection, Me.mnuSentItemsSelection, Me.mnuSavedItemsSelection, Me.mnuDeletedItemsSelection, Me.mnuDraftsSelection, Me.ToolStripSeparator3, Me.mnuEmptyDeleted})
        Me.mnuFolders.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.VerticalStackWithOverflow
        Me.mnuFolders.Name = "mnuFolders"
        Me.mnuFolders.ShowImageMargin = False
        Me.mnuFolders.Size = New System.Drawing.Size(250, 192)
        Me.mnuFolders.Text = "Move to..."
        '
        'mnuMove
        '
        Me.mnuMove.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuMove.Name = "mnuMove"
        Me.mnuMove.Size = New System.Drawing.Size(249, 22)
        Me.mnuMove.Text = "Move selected items to folder . . ."
        Me.mnuMove.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(246, 6)
        '
        'mnuInboxSelection
        '
        Me.mnuInboxSelection.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuInboxSelection.Name = "mnuInboxSelection"
        Me.mnuInboxSelection.Size = New System.Drawing.Size(249, 22)
        Me.mnuInboxSelection.Text = "   Inbox"
        '
        'mnuOutboxSelection
        '
        Me.mnuOutboxSelection.Name = "mnuOutboxSelection"
        Me.mnuOutboxSelection.Size = New System.Drawing.Size(249, 22)
        Me.mnuOutboxSelection.Text = "   Outbox"
        '
        'mnuSentItemsSelection
        '
        Me.mnuSentItemsSelection.Name = "mnuSentItemsSelection"
        Me.mnuSentItemsSelection.Size = New System.Drawing.Size(249, 22)
        Me.mnuSentItemsSelection.Text = "   Sent Items"
        '
        'mnuSavedItemsSelection
        '
        Me.mnuSavedItemsSelection.Name = "mnuSavedItemsSelection"
        Me.mnuSavedItemsSelection.Size = New System.Drawing.Size(249, 22)
        Me.mnuSavedItemsSelection.Text = "   Saved Items"
        '
        'mnuDeletedItemsSelection
        '
        Me.mnuDeletedItemsSelection.Name = "mnuDeletedItemsSelection"
        Me.mnuDeletedItemsSelection.Size = New System.Drawing.Size(249, 22)
        Me.mnuDeletedItemsSelection.Text = "   Deleted Items"
        '
        'mnuDraftsSelection
        '
        Me.mnuDraftsSelection.Name = "mnuDraftsSelection"
        Me.mnuDraftsSelection.Size = New System.Drawing.Size(249, 22)
        Me.mnuDraftsSelection.Text = "   Drafts"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(246, 6)
        '
        'mnuEmptyDeleted
        '
        Me.mnuEmptyDeleted.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuEmptyDeleted.Name = "mnuEmptyDeleted"
        Me.mnuEmptyDeleted.Size = New System.Drawing.Size(249, 22)
        Me.mnuEmptyDeleted.Text = "Empty the Deleted Items folder"
        '
        'txtMessage
        '
        Me.txtMessage.AllowDrop = True
        Me.txtMessage.BackColor = System.Drawing.Color.White
        Me.txtMessage.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtMessage.ContextMenuStrip = Me.mnuMessageAction
        Me.txtMessage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtMessage.Location = New System.Drawing.Point(0, 0)
        Me.txtMessage.Multiline = True
        Me.txtMessage.Name = "txtMessage"
        Me.txtMessage.ReadOnly = True
        Me.txtMessage.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtMessage.Size = New System.Drawing.Size(619, 270)
        Me.txtMessage.TabIndex = 0
        '
        'mnuMessageAction
        '
        Me.mnuMessageAction.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuMessageNew, Me.mnuMessageReply, Me.mnuMessageReplyAll, Me.mnuMessageForward, Me.mnuMessageEdit, Me.ToolStripSeparator4, Me.mnuCopy, Me.mnuSelectAll})
        Me.mnuMessageAction.Name = "mnuDeletedButton"
        Me.mnuMessageAction.Size = New System.Drawing.Size(194, 164)
        '
        'mnuMessageNew
        '
        Me.mnuMessageNew.Name = "mnuMessageNew"
        Me.mnuMessageNew.Size = New System.Drawing.Size(193, 22)
        Me.mnuMessageNew.Text = "New Message..."
        '
        'mnuMessageReply
        '
        Me.mnuMessageReply.Name = "mnuMessageReply"
        Me.mnuMessageReply.Size = New System.Drawing.Size(193, 22)
        Me.mnuMessageReply.Text = "Reply..."
        '
        'mnuMessageReplyAll
        '
        Me.mnuMessageReplyAll.Name = "mnuMessageReplyAll"
        Me.mnuMessageReplyAll.Size = New System.Drawing.Size(193, 22)
        Me.mnuMessageReplyAll.Text = "Reply to All..."
        '
        'mnuMessageForward
        '
        Me.mnuMessageForward.Name = "mnuMessageForward"
        Me.mnuMessageForward.Size = New System.Drawing.Size(193, 22)
        Me.mnuMessageForward.Text = "Forward..."
        '
        'mnuMessageEdit
        '
        Me.mnuMessageEdit.Name = "mnuMessageEdit"
        Me.mnuMessageEdit.Size = New System.Drawing.Size(193, 22)
        Me.mnuMessageEdit.Text = "Edit..."
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(190, 6)
        '
        'mnuCopy
        '
        Me.mnuCopy.Name = "mnuCopy"
        Me.mnuCopy.Size = New System.Drawing.Size(193, 22)
        Me.mnuCopy.Text = "Copy selected text"
        '
        'mnuSelectAll
        '
        Me.mnuSelectAll.Name = "mnuSelectAll"
        Me.mnuSelectAll.Size = New System.Drawing.Size(193, 22)
        Me.mnuSelectAll.Text = "Select all text"
        '
        'tmrStart
        '
        '
        'tmrGetMessage
        '
        Me.tmrGetMessage.Interval = 1000
        '
        'tmrAutoforward
        '
        Me.tmrAutoforward.Interval = 10000
        '
        'Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(795, 476)
        Me.Controls.Add(Me.splFolders)
        Me.Controls.Add(Me.stpStatus)
        Me.Controls.Add(Me.mnuMain)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuMain
        Me.Name = "Main"
        Me.Text = "   RMS Express"
        Me.mnuMain.ResumeLayout(False)
        Me.mnuMain.PerformLayout()
        Me.stpStatus.ResumeLayout(False)
        Me.stpStatus.PerformLayout()
        Me.splFolders.Panel1.ResumeLayout(False)
        Me.splFolders.Panel2.ResumeLayout(False)
        Me.splFolders.ResumeLayout(False)
        Me.splMessages.Panel1.ResumeLayout(False)
        Me.splMessages.Panel2.ResumeLayout(False)
        Me.splMessages.Panel2.PerformLayout()
        Me.splMessages.ResumeLayout(False)
        CType(Me.grdMessageList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuFolders.ResumeLayout(False)
        Me.mnuMessageAction.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mnuMain As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuFiles As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents stpStatus As System.Windows.Forms.StatusStrip
    Friend WithEvents splFolders As System.Windows.Forms.SplitContainer
    Friend WithEvents splMessages As System.Windows.Forms.SplitContainer
    Friend WithEvents txtMessage As System.Windows.Forms.TextBox
    Friend WithEvents mnuSendReceive As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuProperties As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMessage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuNewMessage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuReply As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuReplyAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuForward As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPacketSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFolders As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuInboxSelection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOutboxSelection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuMove As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSentItemsSelection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSavedItemsSelection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDeletedItemsSelection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDraftsSelection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblContacts As System.Windows.Forms.Label
    Friend WithEvents btnDrafts As System.Windows.Forms.Button
    Friend WithEvents btnDeletedItems As System.Windows.Forms.Button
    Friend WithEvents btnSavedItems As System.Windows.Forms.Button
    Friend WithEvents btnSentItems As System.Windows.Forms.Button
    Friend WithEvents btnOutbox As System.Windows.Forms.Button
    Friend WithEvents btnInbox As System.Windows.Forms.Button
    Friend WithEvents lstContacts As System.Windows.Forms.ListBox
    Friend WithEvents mnuTelnet As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPacket As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPactor As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tmrStart As System.Windows.Forms.Timer
    Friend WithEvents mnuPactorSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents grdMessageList As System.Windows.Forms.DataGridView
    Friend WithEvents mnuWinmor As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tmrGetMessage As System.Windows.Forms.Timer
    Friend WithEvents mnuMessageAction As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuCopy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSelectAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuEmptyDeleted As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWinmorSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMessageReply As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMessageReplyAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMessageForward As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuViewAttachments As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRemove As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMessageNew As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTelnetSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tmrAutoforward As System.Windows.Forms.Timer
    Friend WithEvents lblTelnetForwarding As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents mnuMessageEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRadioSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWinmorChannels As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPacketChannels As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPactorChannels As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuMovex As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuToInbox As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuToOutbox As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuToSentItems As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuToSavedItems As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuToDeletedItems As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuToDrafts As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuEmptyDeletedItems As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SelectedToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLogs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpContents As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAbout As System.Windows.Forms.ToolStripMenuItem

End Class
