' Drives the main mail window. Six folder buttons and the move menus select or relocate messages
' in the shared message database, and DisplayFolder rebuilds the grid from that folder's
' directory, decoding each message's MIME to fill the To column. A change of selection starts
' tmrGetMessage, whose tick shows the selected message's text; blnRemovingMessages turns this off
' during bulk deletes. Load reads the saved geometry and session settings and starts tmrStart,
' whose tick insists on a callsign before it creates the database that every folder display needs.
' tmrAutoforward opens Telnet sessions at intervals and refreshes the Inbox after new mail
' arrives. Option Compare Text makes each string = comparison here case-insensitive, including
' folder names and the "False" attachment flag.
Option Compare Text

Imports System.IO
Imports System.IO.IsolatedStorage

Public Class Main
    ''' <summary>
    ''' True only while EmptyDeletedItemsFolder selects and removes every row, so the
    ''' SelectionChanged events this raises do not start tmrGetMessage.
    ''' </summary>
    Private blnRemovingMessages As Boolean
    ''' <summary>
    ''' The last session window opened from this form. It is kept so a second session request can
    ''' bring it to the front and FormClosed can close it, and it is cleared after an autoforward
    ''' session ends.
    ''' </summary>
    Private dlgTelnet As Telnet
    Private dlgWinmor As Winmor
    ''' <summary>
    ''' UTC time first written to isolated storage. Load reads it, FormClosed writes it back, and it
    ''' is the base for the 365-day expiry.
    ''' </summary>
    Private dttInstallDate As DateTime
    ''' <summary>
    ''' Taken in Load from the Inbox and Outbox buttons as they are designed. ResetButtonText gives
    ''' every folder button the normal font, and the clicked button then gets the bold one.
    ''' </summary>
    Private objBoldFont As Font
    Private objNormalFont As Font
    ''' <summary>
    ''' The folder most recently passed to DisplayFolder. Handlers redisplay it after they edit,
    ''' move or remove messages.
    ''' </summary>
    Private strCurrentFolder As String = "InBox"
    ''' <summary>
    ''' Starts at the time the form is created, so the first autoforward comes one full interval
    ''' later.
    ''' </summary>
    Private dttLastTelnetAutoforward As DateTime = Now

    Private Sub btnDeletedItems_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeletedItems.Click
        mnuMessageEdit.Visible = False
        mnuMessageAction.Visible = False
        DisplayFolder("Deleted Items")
        ResetButtonText()
        btnDeletedItems.Font = objBoldFont
        grdMessageList.Focus()
    End Sub

    ''' <summary>
    ''' The edit and action menus appear only in Drafts, and only when the folder has a row.
    ''' DisplayFolder returns its row count.
    ''' </summary>
    Private Sub btnDrafts_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDrafts.Click
        If DisplayFolder("Drafts") > 0 Then
            mnuMessageEdit.Visible = True
            mnuMessageAction.Visible = True
        Else
            mnuMessageEdit.Visible = False
            mnuMessageAction.Visible = False
        End If
        ResetButtonText()
        btnDrafts.Font = objBoldFont
        grdMessageList.Focus()
    End Sub

    Private Sub btnInbox_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInbox.Click
        mnuMessageEdit.Visible = False
        mnuMessageAction.Visible = False
        ResetButtonText()
        btnInbox.Font = objBoldFont
        DisplayFolder("Inbox")
        grdMessageList.Focus()
    End Sub

    Private Sub btnOutbox_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOutbox.Click
        mnuMessageEdit.Visible = False
        mnuMessageAction.Visible = False
        ResetButtonText()
        btnOutbox.Font = objBoldFont
        DisplayFolder("Outbox")
        grdMessageList.Focus()
    End Sub

    Private Sub btnSavedItems_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSavedItems.Click
        mnuMessageEdit.Visible = False
        mnuMessageAction.Visible = False
        ResetButtonText()
        btnSavedItems.Font = objBoldFont
        DisplayFolder("Saved Items")
        grdMessageList.Focus()
    End Sub

    Private Sub btnSentItems_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSentItems.Click
        mnuMessageEdit.Visible = False
        mnuMessageAction.Visible = False
        ResetButtonText()
        btnSentItems.Font = objBoldFont
        DisplayFolder("Sent Items")
        grdMessageList.Focus()
    End Sub

    ''' <summary>
    ''' Fills the list in two passes under the database lock: keys without an @ come first, then
    ''' keys with one. Sorting is off, so each group keeps the database's own order. The first entry
    ''' is then selected so that a double-click has an item to address.
    ''' </summary>
    Public Sub DisplayContacts()
        lstContacts.Items.Clear()
        lstContacts.Sorted = False
        SyncLock Globals.objDatabaseLock
            For Each objPair In Globals.objExpressDatabase.GetContacts
                If objPair.Key.IndexOf("@") = -1 Then
                    lstContacts.Items.Add(objPair.Key)
                End If
            Next
            For Each objPair In Globals.objExpressDatabase.GetContacts
                If objPair.Key.IndexOf("@") <> -1 Then
                    lstContacts.Items.Add(objPair.Key)
                End If
            Next
        End SyncLock
        If lstContacts.Items.Count > 0 Then lstContacts.SetSelected(0, True)
    End Sub

    ''' <summary>
    ''' Rebuilds the grid for one folder and returns its row count, which callers use to decide
    ''' which menus to show. The columns are recreated on every call. Column 1 holds the message ID
    ''' that every other handler reads back from the selected row. Column 3 holds # when the entry
    ''' has an attachment.
    ''' </summary>
    Private Function DisplayFolder(ByVal strFolderName As String) As Integer

        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor

        DisplayFolder = 0
        ' Stored before loading, so any handler that later redisplays the current folder shows
        ' this one.
        strCurrentFolder = strFolderName
        lblStatus.Text = strCurrentFolder
        With grdMessageList
            .Columns.Clear()
            .ColumnCount = 8
            .Columns(0).HeaderText = "Timestamp"
            .Columns(0).Width = 100
            .Columns(0).DefaultCellStyle.Format = "yyyy/MM/dd HH:mm"
            .Columns(1).HeaderText = "MessageId"
            .Columns(1).Width = 100
            .Columns(2).HeaderText = "Size"
            .Columns(2).Width = 45
            .Columns(3).HeaderText = "#"
            .Columns(3).Width = 20
            .Columns(4).HeaderText = "Source"
            .Columns(4).Width = 60
            .Columns(5).HeaderText = "Sender"
            .Columns(5).Width = 100
            .Columns(6).HeaderText = "To:"
            .Columns(6).Width = 100
            .Columns(7).HeaderText = "Subject"
            .Columns(7).Width = 900
        End With
        ' A single Message object is reused for every row. Its MessageId and Mime are overwritten
        ' on each pass before decoding.
        Dim objMessage As New Message

        For Each objEntry In Globals.objExpressDatabase.Directory(strFolderName)
            Dim objRow As New DataGridViewRow
            objRow.CreateCells(grdMessageList)
            Dim strAttachment As String = "#"
            ' Under Option Compare Text, False in any casing means no attachment and shows a
            ' blank. Any other value shows #.
            If objEntry.Attachment = "False" Then strAttachment = " "
            objRow.Cells(0).Value = Globals.FormatDate(CDate(objEntry.Time))
            objRow.Cells(1).Value = objEntry.MessageId
            objRow.Cells(2).Value = objEntry.CSize
            objRow.Cells(3).Value = strAttachment
            objRow.Cells(4).Value = objEntry.Source
            objRow.Cells(5).Value = objEntry.Sender
            objMessage.MessageId = objEntry.MessageId
            objMessage.Mime = Globals.objExpressDatabase.GetMime(objEntry.MessageId)
            objMessage.DecodeMime()
            ' With several recipients, the cell shows the first one followed by an ellipsis. For
            ' example, recipients A and B show as "A ...".
            If objMessage.ToAddresses.Count > 1 Then
                objRow.Cells(6).Value = objMessage.ToAddresses(0) & " ..."
            Else
                objRow.Cells(6).Value = objMessage.ToAddresses(0)
            End If
            objRow.Cells(7).Value = objEntry.Subject
            grdMessageList.Rows.Add(objRow)
        Next
        ' Sorts descending on the Timestamp column's values. Selecting row 0 afterwards fires
        ' SelectionChanged, and that loads the top message through tmrGetMessage.
        grdMessageList.Sort(grdMessageList.Columns(0), System.ComponentModel.ListSortDirection.Descending)
        grdMessageList.ClearSelection()
        DisplayFolder = grdMessageList.Rows.Count
        ' Reply, forward and edit need a selected row, so all of them are disabled when the folder
        ' is empty, along with View Attachments. When there are rows, tmrGetMessage_Tick sets View
        ' Attachments from the attachment column.
        If grdMessageList.Rows.Count > 0 Then
            grdMessageList.Rows(0).Selected = True
            mnuReply.Enabled = True
            mnuReplyAll.Enabled = True
            mnuForward.Enabled = True
            mnuEdit.Enabled = True
        Else
            mnuReply.Enabled = False
            mnuReplyAll.Enabled = False
            mnuForward.Enabled = False
            mnuViewAttachments.Enabled = False
            mnuEdit.Enabled = False
        End If
        Me.Cursor = System.Windows.Forms.Cursors.Default

    End Function

    ''' <summary>
    ''' Only Yes empties the folder; No and Cancel just redisplay the current folder. DisplayFolder
    ''' resets the wait cursor set here.
    ''' </summary>
    Private Sub EmptyDeletedItems(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEmptyDeleted.Click, mnuEmptyDeletedItems.Click

        If MsgBox("Empty the 'Deleted Items' folder?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, "Remove Messages") = MsgBoxResult.Yes Then
            Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
            EmptyDeletedItemsFolder()
        End If
        DisplayFolder(strCurrentFolder)

    End Sub

    ''' <summary>
    ''' Works through the grid itself: it shows Deleted Items, selects every row, and removes each
    ''' message by the ID in column 1. It then returns to the folder that was current before.
    ''' blnRemovingMessages covers the whole run, so the selection changes do not load message text.
    ''' </summary>
    Private Sub EmptyDeletedItemsFolder()
        Dim objRow As DataGridViewRow
        Dim objRows As DataGridViewSelectedRowCollection
        Dim strMID As String

        blnRemovingMessages = True
        ' Saved here because DisplayFolder overwrites strCurrentFolder.
        Dim strFolder As String = strCurrentFolder
        DisplayFolder("Deleted Items")
        grdMessageList.SelectAll()
        objRows = grdMessageList.SelectedRows

        For Each objRow In objRows
            strMID = objRow.Cells(1).Value.ToString
            Globals.objExpressDatabase.RemoveMessage(strMID)
        Next
        blnRemovingMessages = False
        DisplayFolder(strFolder)

    End Sub

    ''' <summary>
    ''' Starts the timer instead of loading text directly. Its tick disables the timer, so several
    ''' selection changes before the tick lead to one load of whatever is selected when it fires.
    ''' </summary>
    Private Sub grdMessageList_SelectionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles grdMessageList.SelectionChanged

        If blnRemovingMessages = False Then tmrGetMessage.Start()

    End Sub
    ''' <summary>
    ''' Opens a new message addressed to the selected contact key.
    ''' </summary>
    Private Sub lstContacts_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles lstContacts.MouseDoubleClick

        If lstContacts.Items.Count > 0 Then
            Dim eForm As New MessageEditor()
            eForm.NewMessage(lstContacts.SelectedItem.ToString)
        End If

    End Sub

    ''' <summary>
    ''' A right-click opens the contacts dialog as a modal window.
    ''' </summary>
    Private Sub lstContacts_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles lstContacts.MouseUp

        If e.Button = MouseButtons.Right Then
            Dim ContactsForm As New Contacts
            ContactsForm.ShowDialog()
        End If

    End Sub

    ''' <summary>
    ''' Sets the global closing flag first. It then saves the expiry record, the window geometry and
    ''' the splitter positions, and closes the database, the server list and any session windows
    ''' that are open.
    ''' </summary>
    Private Sub Main_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        Globals.blnProgramClosing = True
        ' When the startup path has no "Source" in it, the storage record is rewritten only if it
        ' already exists. The recorded install date is kept and the current connect count is
        ' stored.
        If Application.StartupPath.IndexOf("Source") = -1 Then
            Dim oStorage As IsolatedStorageFile = IsolatedStorageFile.GetStore(IsolatedStorageScope.User Or IsolatedStorageScope.Assembly, Nothing, Nothing)
            Dim Names As String()
            Names = oStorage.GetFileNames("RMS Express.beta")
            If Names.Length <> 0 Then
                oStorage.DeleteFile("RMS Express.beta")
                Dim oWriter As New StreamWriter(New IsolatedStorageFileStream("RMS Express.beta", FileMode.CreateNew, oStorage))
                oWriter.WriteLine(dttInstallDate)
                oWriter.WriteLine(WMGlobals.intWINMORConnects)
                oWriter.Close()
            End If
            oStorage.Dispose()
        End If
        ' Geometry is saved only in the normal window state. The position checks skip negative
        ' values, which Windows reports for a minimized window, and the size checks skip values
        ' that are not positive, so Load gets usable numbers back.
        If Me.WindowState = FormWindowState.Normal Then
            If Me.Top >= 0 Then Globals.objSavedProperties.WriteInteger("Main Form", "Top", Me.Top)
            If Me.Left >= 0 Then Globals.objSavedProperties.WriteInteger("Main Form", "Left", Me.Left)
            If Me.Height > 0 Then Globals.objSavedProperties.WriteInteger("Main Form", "Height", Me.Height)
            If Me.Width > 0 Then Globals.objSavedProperties.WriteInteger("Main Form", "Width", Me.Width)
            Globals.objSavedProperties.WriteInteger("Main Form", "Vertical Split", splFolders.SplitterDistance)
            Globals.objSavedProperties.WriteInteger("Main Form", "Horizontal Split", splMessages.SplitterDistance)
        End If
        ' Checked for Nothing because these objects are created only in tmrStart_Tick, which may
        ' not have run.
        If Not Globals.objExpressDatabase Is Nothing Then Globals.objExpressDatabase.Close()
        If Not Globals.objSELSALORServers Is Nothing Then Globals.objSELSALORServers.Close()
        If dlgTelnet IsNot Nothing Then dlgTelnet.Close()
        If dlgWinmor IsNot Nothing Then dlgWinmor.Close()

    End Sub


    Private Sub Main_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing

    End Sub

    ''' <summary>
    ''' Runs before the first tmrStart tick. It checks the expiry record, sets up and creates the
    ''' data directories, loads the window geometry and every saved setting into Globals, and starts
    ''' both timers. Creating the database and showing folders are left to tmrStart_Tick.
    ''' </summary>
    Private Sub Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Sends Debug output to the console as well.
        Diagnostics.Debug.Listeners.Add(New System.Diagnostics.TextWriterTraceListener(Console.Out))
        Try
            If Application.StartupPath.IndexOf("Source") = -1 Then
                Dim oStorage As IsolatedStorageFile = IsolatedStorageFile.GetStore(IsolatedStorageScope.User Or IsolatedStorageScope.Assembly, Nothing, Nothing)
                Dim Names As String()
                Names = oStorage.GetFileNames("RMS Express.beta")
                ' First run: the record holds the current UTC time and zero connects, in that
                ' order.
                If Names.Length = 0 Then
                    Dim oWriter As New StreamWriter(New IsolatedStorageFileStream("RMS Express.beta", FileMode.CreateNew, oStorage))
                    oWriter.WriteLine(DateTime.UtcNow)
                    oWriter.WriteLine(0)
                    dttInstallDate = DateTime.UtcNow
                    WMGlobals.intWINMORConnects = 0
                    oWriter.Close()
                Else
                    ' Later runs read the two lines in the order they were written: the install
                    ' time, then the connect count.
                    Dim oReader As New StreamReader(New IsolatedStorageFileStream("RMS Express.beta", FileMode.Open, oStorage))
                    Dim strWork As String
                    strWork = oReader.ReadLine()
                    dttInstallDate = DateTime.Parse(strWork)
                    WMGlobals.intWINMORConnects = CInt(oReader.ReadLine())
                    oReader.Close()
                End If
                Dim dttExpireDate As DateTime
                ' Expiry is 365 days after the recorded install. With an install on day 0, the
                ' notice is shown through day 364; from day 365 on, the message box appears and
                ' End stops the program at once.
                dttExpireDate = dttInstallDate.AddDays(365)
                If DateTime.UtcNow.Subtract(dttExpireDate).TotalDays < 0 Then
                    MsgBox("To insure future compatibility this Beta test version of RMS Express expires on " & dttExpireDate.ToShortDateString() & vbCr & "         Thank you for participating in RMS Express and WINMOR testing!" & vbCr & "                          WINMOR Connects to date = " & WMGlobals.intWINMORConnects.ToString(), MsgBoxStyle.Information, "RMS Express Version: " & Application.ProductVersion)
                Else
                    MsgBox("This Beta test version of RMS Express has expired!", MsgBoxStyle.Exclamation)
                    End
                End If
            End If
        Catch ex As Exception
            ' Any failure to open, read, write or parse the record is logged. Startup then
            ' continues with the install date set to now.
            WMLogs.Exception("[Main.Load] Err: " & ex.ToString)
            dttInstallDate = DateTime.UtcNow

        End Try
        ' The Data, Logs, Messages and Wav directories all sit under this base and are created if
        ' they are missing. A startup path that contains "Source" uses a fixed path instead.
        If Application.StartupPath.IndexOf("Source") = -1 Then
            Globals.strExecutionDirectory = Application.StartupPath & "\"
        Else
            Globals.strExecutionDirectory = "C:\RMS Express\"
        End If

        Globals.strDataDirectory = Globals.strExecutionDirectory & "Data\"
        Globals.strLogsDirectory = Globals.strExecutionDirectory & "Logs\"
        Globals.strMessagesDirectory = Globals.strExecutionDirectory & "Messages\"
        WMGlobals.strWavDirectory = Globals.strExecutionDirectory & "Wav\"
        If Not System.IO.Directory.Exists(Globals.strExecutionDirectory & "Data") Then System.IO.Directory.CreateDirectory(Globals.strExecutionDirectory & "Data")
        If Not System.IO.Directory.Exists(Globals.strExecutionDirectory & "Logs") Then System.IO.Directory.CreateDirectory(Globals.strExecutionDirectory & "Logs")
        If Not System.IO.Directory.Exists(Globals.strExecutionDirectory & "Messages") Then System.IO.Directory.CreateDirectory(Globals.strExecutionDirectory & "Messages")
        If Not System.IO.Directory.Exists(Globals.strExecutionDirectory & "Wav") Then System.IO.Directory.CreateDirectory(Globals.strExecutionDirectory & "Wav")
        ' Must exist before any of the reads below. Each read passes a default as its last
        ' argument; for the geometry these are 100,100 and 900 by 600.
        Globals.objSavedProperties = New SavedProperties(Globals.strExecutionDirectory)
        Me.Top = Globals.objSavedProperties.GetInteger("Main Form", "Top", 100)
        Me.Left = Globals.objSavedProperties.GetInteger("Main Form", "Left", 100)
        Me.Width = Globals.objSavedProperties.GetInteger("Main Form", "Width", 900)
        Me.Height = Globals.objSavedProperties.GetInteger("Main Form", "Height", 600)

        splFolders.SplitterDistance = Globals.objSavedProperties.GetInteger("Main Form", "Vertical Split", 150)
        splMessages.SplitterDistance = Globals.objSavedProperties.GetInteger("Main Form", "Horizontal Split", 150)
        Globals.strMyCallsign = Globals.objSavedProperties.GetString("Properties", "Callsign", "")
        Globals.strMyGridSquare = Globals.objSavedProperties.GetString("Properties", "Grid Square", "")
        Globals.strMyPassword = Globals.objSavedProperties.GetString("Properties", "Password", "")
        ' Must run before any folder button is clicked, because ResetButtonText and the click
        ' handlers use these fonts.
        objBoldFont = btnInbox.Font
        objNormalFont = btnOutbox.Font
        Globals.blnUseRMSRelay = Globals.objSavedProperties.GetBoolean("Telnet", "Use RMS Relay", False)
        Globals.blnTelnetAutoforward = Globals.objSavedProperties.GetBoolean("Telnet", "Telnet Autoforward", False)
        Globals.intTelnetAutoforwardInterval = Globals.objSavedProperties.GetInteger("Telnet", "Telnet Autoforward Interval", 60)
        Globals.strRMSRelayHost = Globals.objSavedProperties.GetString("Telnet", "RMS Relay Host", "localhost")
        Globals.WMCB.CWId = Globals.objSavedProperties.GetBoolean("Winmor", "CW ID", True)
        Globals.WMCB.DriveLevel = Globals.objSavedProperties.GetInteger("Winmor", "Drive Level", 100)
        Globals.strWMChannelNames = Globals.objSavedProperties.GetString("Winmor", "Channel Names", "")
        Globals.WMCB.CaptureDevice = Globals.objSavedProperties.GetString("Winmor", "Capture Device", "")
        Globals.WMCB.PlaybackDevice = Globals.objSavedProperties.GetString("Winmor", "Playback Device", "")
        Globals.WMCB.PTTPort = Globals.objSavedProperties.GetString("Winmor", "PTT Port", "VOX")
        Globals.WMCB.PTTLine = Globals.objSavedProperties.GetString("Winmor", "PTT Line", "")
        Globals.WMCB.PTTBaudRate = Globals.objSavedProperties.GetString("Winmor", "PTT Baud Rate", "9600")
        Globals.WMCB.IcomAddress = Globals.objSavedProperties.GetString("Winmor", "Icom Address", "00")
        Globals.WMCB.Bandwidth = Globals.objSavedProperties.GetInteger("Winmor", "Bandwidth", 500)
        Globals.WMCB.Modulation = Globals.objSavedProperties.GetString("Winmor", "Modulation Mode", "Auto")
        ' Stored as text and converted with CBool, so the saved value has to parse as a Boolean.
        ' The default is "True".
        Globals.WMCB.WMDebugLog = CBool(Globals.objSavedProperties.GetString("Winmor", "Debug Enabled", "True"))
        ' Shows the first autoforward time: creation time plus the interval. For example, a form
        ' created at 10:00 with a 60-minute interval shows 11:00.
        If Globals.blnTelnetAutoforward Then lblTelnetForwarding.Text = "Next telnet auto sent/receive: " & FormatDateTime(dttLastTelnetAutoforward.AddMinutes(Globals.intTelnetAutoforwardInterval), DateFormat.LongTime)
        mnuMessageEdit.Visible = False
        mnuMessageAction.Visible = False
        ' Mono's TextBox has a menu of its own, which would hide mnuMessageAction.
        txtMessage.ContextMenu = Nothing
        ' tmrStart moves the callsign check and database creation to a timer tick, which arrives
        ' only after Load has returned.
        tmrAutoforward.Start()
        tmrStart.Start()

    End Sub

    ''' <summary>
    ''' Each editor action reads the message ID from column 1 of the first selected row. It
    ''' redisplays the current folder once the editor call returns, so changed or new messages
    ''' appear.
    ''' </summary>
    Private Sub MessageEdit(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuMessageEdit.Click, mnuEdit.Click

        Dim eForm As New MessageEditor
        eForm.EditMessage(CStr(grdMessageList.SelectedRows(0).Cells(1).Value))
        DisplayFolder(strCurrentFolder)

    End Sub

    Private Sub MessageForward(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMessageForward.Click, mnuForward.Click

        Dim eForm As New MessageEditor
        eForm.ForwardMessage(CStr(grdMessageList.SelectedRows(0).Cells(1).Value))
        DisplayFolder(strCurrentFolder)

    End Sub

    Private Sub MessageNew(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuNewMessage.Click, mnuMessageNew.Click

        Dim eForm As New MessageEditor
        ' An empty address opens a blank new message.
        eForm.NewMessage("")
        DisplayFolder(strCurrentFolder)

    End Sub

    Private Sub MessageReply(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuReply.Click, mnuMessageReply.Click

        Dim eForm As New MessageEditor
        eForm.ReplyToSender(CStr(grdMessageList.SelectedRows(0).Cells(1).Value))
        DisplayFolder(strCurrentFolder)

    End Sub

    Private Sub MessageReplyAll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuReplyAll.Click, mnuMessageReplyAll.Click

        Dim eForm As New MessageEditor
        eForm.ReplyToAll(CStr(grdMessageList.SelectedRows(0).Cells(1).Value))
        DisplayFolder(strCurrentFolder)

    End Sub


    Private Sub mnuAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAbout.Click
        Dim AboutForm As New About
        AboutForm.ShowDialog()
    End Sub

    ''' <summary>
    ''' Copies only when text is selected, because Clipboard.SetText rejects an empty string.
    ''' </summary>
    Private Sub mnuCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCopy.Click

        If txtMessage.SelectedText <> "" Then Clipboard.SetText(txtMessage.SelectedText)

    End Sub

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        Close()
    End Sub

    ''' <summary>
    ''' Opens one topic inside the compiled help file in the execution directory.
    ''' </summary>
    Private Sub mnuHelpContents_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuHelpContents.Click
        Dim strFile As String = Globals.strExecutionDirectory & "RMS Express.chm"
        System.Windows.Forms.Help.ShowHelp(Me, strFile, HelpNavigator.Topic, "html\hs10.htm")


    End Sub

    ''' <summary>
    ''' Multiselect lets several logs open at once. An error while opening one file stops the
    ''' remaining files and appears in a message box. An error while setting up the dialog is only
    ''' logged.
    ''' </summary>
    Private Sub mnuLogs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLogs.Click

        Dim eFileDlg As OpenFileDialog
        Try
            eFileDlg = New OpenFileDialog
            eFileDlg.Multiselect = True
            eFileDlg.Title = "Select a Log File to View..."
            eFileDlg.InitialDirectory = Globals.strLogsDirectory
            eFileDlg.Filter = "Log File(.log)|*.log"
            eFileDlg.RestoreDirectory = True

            If eFileDlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                Try
                    'Open each selected file with its associated program
                    For Each strFile As String In eFileDlg.FileNames
                        OpenWithAssociatedProgram(strFile)
                    Next
                Catch
                    MsgBox(Err.Description, MsgBoxStyle.Information)
                End Try
            End If
        Catch
            WMLogs.Exception("[Main.Log View Click] " & Err.Description)
            'Just quit.  No systematic way to recover this error
        End Try


    End Sub


    Private Sub mnuPacketSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPacketSetup.Click

    End Sub

    Private Sub mnuPactorSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPactorSetup.Click

    End Sub

    ''' <summary>
    ''' If the callsign is still blank after the dialog, the dialog is shown once more and the main
    ''' form closes whatever the second result. The title and the MARS flag are refreshed from
    ''' whatever callsign is then set.
    ''' </summary>
    Private Sub mnuProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuProperties.Click

        Dim PropsDlg As New SiteProperties
        PropsDlg.ShowDialog()
        PropsDlg = Nothing
        If Globals.strMyCallsign = "" Then
            PropsDlg = New SiteProperties
            PropsDlg.ShowDialog()
            Me.Close()
        End If
        Me.Text = "   RMS Express - " & Globals.strMyCallsign
        Globals.blnMARS = Globals.IsMARSCallsign(Globals.strMyCallsign)
    End Sub

    Private Sub mnuRadioSetup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRadioSetup.Click

        MsgBox("Radio control not implemented")

    End Sub

    ''' <summary>
    ''' In Deleted Items, Remove deletes the whole folder for good, not just the selection. In any
    ''' other folder, the selected rows move to Deleted Items.
    ''' </summary>
    Private Sub mnuRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRemove.Click
        If strCurrentFolder = "Deleted Items" Then
            If MsgBox("Empty the 'Deleted Items' folder?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, "Remove Messages") = MsgBoxResult.Yes Then
                EmptyDeletedItemsFolder()
            End If
        Else
            If MsgBox("Move selected messages to the 'Deleted Items' folder?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, "Remove Messages") = MsgBoxResult.Yes Then
                MoveToFolder("Deleted Items")
            End If
        End If
        DisplayFolder(strCurrentFolder)
    End Sub

    Private Sub mnuSelectAll_Clicked(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelectAll.Click
        ' Select all text in the textbox
        txtMessage.SelectAll()
    End Sub

    ''' <summary>
    ''' blnSessionActive is global, so only one session of either kind can run. While it is set, the
    ''' existing window is raised instead, with Telnet checked first.
    ''' </summary>
    Private Sub mnuTelnet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTelnet.Click
        If Globals.blnSessionActive = True Then
            MsgBox("Only one session may be active at a time!", MsgBoxStyle.Critical, "Session Currently Active")
            If dlgTelnet IsNot Nothing Then
                dlgTelnet.BringToFront()
            ElseIf dlgWinmor IsNot Nothing Then
                dlgWinmor.BringToFront()
            End If
        Else
            dlgTelnet = Nothing
            dlgTelnet = New Telnet
            dlgTelnet.Show()
        End If

    End Sub

    Private Sub mnuTelnetSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTelnetSetup.Click
        Dim TelnetSetupDlg As New TelnetSetup
        TelnetSetupDlg.ShowDialog()

    End Sub
    ''' <summary>
    ''' Decodes the selected message again to get its attachments, rather than reusing the text
    ''' already shown.
    ''' </summary>
    Private Sub mnuViewAttachments_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuViewAttachments.Click
        Dim eForm As New Attachments()
        Dim objMessage As New Message
        objMessage.Mime = Globals.objExpressDatabase.GetMime(CStr(grdMessageList.SelectedRows(0).Cells(1).Value))
        objMessage.DecodeMime()
        eForm.View(objMessage.Attachments, False)

    End Sub

    ''' <summary>
    ''' Both a capture device and a playback device must be set up before a session can start. A
    ''' blank for either stops here.
    ''' </summary>
    Private Sub mnuWinmor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWinmor.Click
        If Globals.blnSessionActive = True Then
            MsgBox("Only one session may be active at a time!", MsgBoxStyle.Critical, "Session Currently Active")
            If dlgTelnet IsNot Nothing Then
                dlgTelnet.BringToFront()
            ElseIf dlgWinmor IsNot Nothing Then
                dlgWinmor.BringToFront()
            End If
        Else
            If Globals.WMCB.CaptureDevice = "" Or Globals.WMCB.PlaybackDevice = "" Then
                MsgBox("No Sound Card Setup!  Use Files, WINMOR Setup.", MsgBoxStyle.Critical)
                Exit Sub
            End If
            dlgWinmor = Nothing
            dlgWinmor = New Winmor(Me)
            dlgWinmor.Show()
        End If
    End Sub

    Private Sub mnuWinmorChannels_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWinmorChannels.Click
        Dim WinmorChannelsDialog As WinmorChannels = New WinmorChannels()
        WinmorChannelsDialog.ShowDialog()
    End Sub
    Private Sub mnuWinmorSetup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuWinmorSetup.Click
        Dim WinmorSetupForm As WinmorSetup = New WinmorSetup()
        WinmorSetupForm.ShowDialog()
    End Sub

    Private Sub MoveToDeletedItems(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuToDeletedItems.Click, mnuDeletedItemsSelection.Click

        MoveToFolder("Deleted Items")
    End Sub

    Private Sub MoveToDrafts(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuToDrafts.Click, mnuDraftsSelection.Click
        MoveToFolder("Drafts")
    End Sub

    ''' <summary>
    ''' Moves each selected row's message. If one is already in the target folder, answering No ends
    ''' the loop: earlier rows stay moved and later ones stay where they were. Answering Yes moves
    ''' it anyway. The current folder is then redisplayed.
    ''' </summary>
    Private Sub MoveToFolder(ByVal strFolder As String)

        Dim objRow As DataGridViewRow
        Dim objRows As DataGridViewSelectedRowCollection
        objRows = grdMessageList.SelectedRows
        Dim strMID As String
        For Each objRow In objRows
            strMID = objRow.Cells(1).Value.ToString
            If Globals.objExpressDatabase.IsMIDInFolder(strMID, strFolder) Then
                If MsgBox(" MID " & strMID & " is already in " & strFolder & " folder!  Replace?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit For
            End If
            Globals.objExpressDatabase.ChangeFolder(strMID, strFolder)
        Next
        DisplayFolder(strCurrentFolder)

    End Sub

    Private Sub MoveToInbox(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuInboxSelection.Click, mnuToInbox.Click
        MoveToFolder("Inbox")
    End Sub

    Private Sub MoveToOutbox(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOutboxSelection.Click, mnuToOutbox.Click
        MoveToFolder("Outbox")
    End Sub

    Private Sub MoveToSentItems(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSentItemsSelection.Click, mnuToSentItems.Click
        MoveToFolder("Sent Items")
    End Sub

    Private Sub MoveToSavedItems(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSavedItemsSelection.Click, mnuToSavedItems.Click
        MoveToFolder("Saved Items")
    End Sub

    ''' <summary>
    ''' Returns all six folder buttons to the normal font; the caller then bolds the active one.
    ''' </summary>
    Private Sub ResetButtonText()
        btnInbox.Font = objNormalFont
        btnOutbox.Font = objNormalFont
        btnSentItems.Font = objNormalFont
        btnSavedItems.Font = objNormalFont
        btnDeletedItems.Font = objNormalFont
        btnDrafts.Font = objNormalFont
    End Sub

    ''' <summary>
    ''' Runs only when autoforward is enabled and more than one interval has passed since the last
    ''' run. The timestamp is updated before the modal Telnet session opens. ShowDialog keeps the
    ''' message loop running, so ticks can arrive while the session is open, and the timestamp and
    ''' the dlgTelnet check stop them from opening another. For example, with a 60-minute interval
    ''' and a last run at 10:00, a tick at 11:00:01 opens a session and the label shows 12:00:01.
    ''' </summary>
    Private Sub tmrAutoforward_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrAutoforward.Tick
        If Globals.blnTelnetAutoforward = True Then
            If dttLastTelnetAutoforward < Now.AddMinutes(-Globals.intTelnetAutoforwardInterval) Then
                dttLastTelnetAutoforward = Now
                ' If a Telnet window is already open, this interval passes with no session,
                ' because the timestamp has already moved forward.
                If dlgTelnet Is Nothing OrElse dlgTelnet.IsDisposed Then
                    ' The global flag is set only for the length of the modal session, so other
                    ' code can tell an automatic session from a manual one.
                    Globals.blnTelnetAutoforwardInProgress = True
                    lblStatus.Text = "Telnet session open"
                    dlgTelnet = New Telnet
                    dlgTelnet.ShowDialog()
                    Globals.blnTelnetAutoforwardInProgress = False
                    DisplayFolder(strCurrentFolder)
                    dlgTelnet = Nothing
                End If
            End If
            lblTelnetForwarding.Text = "Next telnet auto send/receive: " & FormatDateTime(dttLastTelnetAutoforward.AddMinutes(Globals.intTelnetAutoforwardInterval), DateFormat.LongTime)
        Else
            lblTelnetForwarding.Text = ""
        End If
        ' New mail switches the view to Inbox only when no session is active, and the flag is
        ' cleared after the display.
        If Globals.blnNewMessageReceived And Not Globals.blnSessionActive Then
            DisplayFolder("Inbox")
            Globals.blnNewMessageReceived = False
        End If

    End Sub

    ''' <summary>
    ''' Runs once per start: it disables itself first, then clears the text. With a row selected, it
    ''' shows that message's decoded text, or a placeholder if the database returns an empty MIME
    ''' for the ID. View Attachments is enabled only when column 3 is not blank, which means it
    ''' holds #.
    ''' </summary>
    Private Sub tmrGetMessage_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrGetMessage.Tick
        Dim strMID As String

        tmrGetMessage.Enabled = False
        txtMessage.Clear()
        If grdMessageList.SelectedRows.Count > 0 Then
            Dim objMessage As New Message
            strMID = CStr(grdMessageList.SelectedRows(0).Cells(1).Value)
            mnuViewAttachments.Enabled = Not CStr(grdMessageList.SelectedRows(0).Cells(3).Value).Trim = ""
            objMessage.MessageId = strMID
            Dim strMime As String = Globals.objExpressDatabase.GetMime(strMID)
            If strMime <> "" Then
                objMessage.Mime = strMime
                objMessage.DecodeMime()
                txtMessage.Text = objMessage.DisplayFormat()
            Else
                txtMessage.Text = "<No message found>" & vbCrLf
            End If
        End If

    End Sub

    ''' <summary>
    ''' Stops itself so it runs only once. Without a callsign, the properties dialog is shown up to
    ''' twice, and the program ends if the callsign is still blank. Only after that are the server
    ''' list, updater and database created, followed by the contacts and the Inbox, both of which
    ''' read the database.
    ''' </summary>
    Private Sub tmrStart_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrStart.Tick

        tmrStart.Stop()
        If Globals.strMyCallsign = "" Then
            Dim PropsDlg As New SiteProperties
            PropsDlg.ShowDialog()
            PropsDlg = Nothing
            If Globals.strMyCallsign = "" Then
                PropsDlg = New SiteProperties
                PropsDlg.ShowDialog()
                End
            End If
        End If
        Me.Text = "   RMS Express - " & Globals.strMyCallsign
        Globals.blnMARS = Globals.IsMARSCallsign(Globals.strMyCallsign)
        Globals.objSELSALORServers = New SELSALORServers()
        Globals.objAutoupdate = New Autoupdate()
        Globals.objExpressDatabase = New ExpressDatabase()
        DisplayContacts()
        DisplayFolder("Inbox")
        lblStatus.Text = strCurrentFolder

    End Sub

    ''' <summary>
    ''' Public, and bolds the Inbox button as btnInbox_Click does, but leaves the edit and action
    ''' menus as they are.
    ''' </summary>
    Public Sub RefreshInbox()
        ResetButtonText()
        btnInbox.Font = objBoldFont
        DisplayFolder("Inbox")
    End Sub

    Private Sub mnuHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelp.Click

    End Sub
End Class
