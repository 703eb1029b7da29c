Imports System.Reflection

''' <summary>
''' The message center's jobs, worked in the running program through its own windows. The tests
''' run in order and build on each other's messages, as a user's session does.
''' </summary>
<TestCaseOrderer("RMSExpress.Tests.ByName", "RMSExpress.Tests"), Collection("Program")>
Public Class MessageCenterTests

    ''' <summary>
    ''' The fixture shared by every class in the "Program" collection; only test A reads its startup
    ''' results, BetaMessage and PropertiesPrompted.
    ''' </summary>
    Private ReadOnly objProgram As RunningProgram
    ''' <summary>
    ''' The program's main form; any read or change of its controls must go through OnUI, Click or
    ''' BeginInvoke, which run the work on the program's own thread.
    ''' </summary>
    Private ReadOnly frmMain As Main

    ''' <summary>
    ''' xUnit passes in the collection fixture, which is built once per run. Each test therefore
    ''' works on the same program, database and settings. Messages, contacts and folders left by one
    ''' test are still there for the next one.
    ''' </summary>
    Public Sub New(ByVal objFixture As RunningProgram)
        objProgram = objFixture
        frmMain = objFixture.MainForm
    End Sub

    ''' <summary>
    ''' Looked up by name through reflection on each call, so it always returns the form's current
    ''' grid.
    ''' </summary>
    Private Function Grid() As DataGridView
        Return Member(Of DataGridView)(frmMain, "grdMessageList")
    End Function

    ''' <summary>The rows of the message list as "MID|To|Subject".</summary>
    Private Function Rows() As List(Of String)
        ' Columns 1, 6 and 7 are joined with "|". Test B expects a row for two addressees to end
        ' in "|K2ABC ...|First light", so the To column shows the first addressee followed by "
        ' ...". The grid belongs to the program's thread, so it is read inside OnUI.
        Return OnUI(frmMain, Function() Grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(1).Value & "|" & r.Cells(6).Value & "|" & r.Cells(7).Value)).ToList)
    End Function

    ''' <summary>
    ''' Click only posts the click and returns at once, so the grid may still show the previous
    ''' folder. This waits until the status label shows the button's own caption. Only then do Rows
    ''' and SelectRow see the new folder.
    ''' </summary>
    Private Sub ShowFolder(ByVal strButton As String)
        Click(frmMain, strButton)
        WaitFor(Function() OnUI(frmMain, Function() Member(Of ToolStripStatusLabel)(frmMain, "lblStatus").Text = Member(Of Button)(frmMain, strButton).Text))
    End Sub

    ''' <summary>
    ''' The selection is cleared first so that only the matching row ends up selected. First throws
    ''' if the shown folder has no row with that subject. If several rows share the subject, the
    ''' first one is selected.
    ''' </summary>
    Private Sub SelectRow(ByVal strSubject As String)
        OnUI(frmMain, Sub()
                          Grid.ClearSelection()
                          Grid.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells(7).Value) = strSubject).Selected = True
                      End Sub)
    End Sub

    ''' <summary>The preview, once it shows the message with this subject.</summary>
    Private Function Preview(ByVal strSubject As String) As String
        ' The lambda assigns this on every poll, so the last text read is what is returned.
        Dim strText As String = ""
        ' WaitFor gives up after its timeout instead of throwing. Preview then returns the last
        ' text it saw, and the caller's own assertion fails on it.
        WaitFor(Function()
                    strText = OnUI(frmMain, Function() Member(Of TextBox)(frmMain, "txtMessage").Text)
                    ' The CRLF after the subject keeps a shorter subject from matching a longer
                    ' one, for example "Field" against "Subject: Field day".
                    Return strText.Contains("Subject: " & strSubject & vbCrLf)
                End Function)
        Return strText
    End Function

    Private Sub AddContact(ByVal strContact As String)
        Dim lstContacts As ListBox = Member(Of ListBox)(frmMain, "lstContacts")
        ' OnMouseUp is protected, so it is reached by reflection, here as a single right click at
        ' (5, 5). BeginInvoke is needed because the handler opens a modal dialog that keeps the
        ' program's thread busy. Invoke would block the test until that dialog closed.
        frmMain.BeginInvoke(New Action(Sub() GetType(Control).GetMethod("OnMouseUp", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(lstContacts, {New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0)})))
        Dim dlgContacts As Contacts = WaitForForm(Of Contacts)()
        Click(dlgContacts, "mnuAdd")
        ' The input dialog is matched by its caption, not by its type.
        Dim dlgInput As Form = WaitForForm(Function(f) f.Text = "New contact")
        ' The name goes into the first TextBox found in the dialog's control tree.
        OnUI(dlgInput, Sub() AllControls(dlgInput).OfType(Of TextBox).First.Text = strContact)
        PressButton(dlgInput, "OK")
        ' The input dialog is modal over Contacts, so it must be closed before Contacts can be
        ' closed.
        WaitUntilClosed(dlgInput)
        Click(dlgContacts, "mnuClose")
        WaitUntilClosed(dlgContacts)
    End Sub

    ''' <summary>A message from K2ABC to this station, copied to n0call@example.org, with an attachment, filed in the Inbox as a session files what it receives.</summary>
    Private Function Receive(ByVal strSubject As String) As String
        ' The message is built and filed directly, with no radio or network session. The tests can
        ' then reply to it, forward it and move it.
        Dim objMessage As New RMS_Express.Message
        objMessage.Sender = "K2ABC"
        objMessage.Source = "K2ABC"
        objMessage.AddAddress("W1TST")
        ' The True flag files this addressee as a copy; test D expects it back in the reply's Cc
        ' list.
        objMessage.AddAddress("n0call@example.org", True)
        objMessage.Subject = strSubject
        objMessage.Body = "Body of " & strSubject
        objMessage.MessageDate = Date.UtcNow
        Dim objAttachment As Attachment
        objAttachment.FileName = "report.txt"
        objAttachment.Image = GetBytes("report contents")
        objMessage.Attachments.Add(objAttachment)
        ' Saving and refreshing run on the program's thread, the same thread that owns the grid
        ' RefreshInbox repaints.
        OnUI(frmMain, Sub()
                          objExpressDatabase.SaveMessage(objMessage, "InBox")
                          frmMain.RefreshInbox()
                      End Sub)
        ' The MID is read after SaveMessage. Callers use it to follow the message through folders
        ' even when the subject matches other rows.
        Return objMessage.MessageId
    End Function

    Private Function OpenEditor(ByVal strMenu As String) As MessageEditor
        Click(frmMain, strMenu)
        Return WaitForForm(Of MessageEditor)()
    End Function

    Private Sub CloseWith(ByVal objForm As Form, ByVal strMember As String)
        Click(objForm, strMember)
        WaitUntilClosed(objForm)
    End Sub

    Private Function Field(ByVal objForm As Form, ByVal strName As String) As String
        Return OnUI(objForm, Function() Member(Of Control)(objForm, strName).Text)
    End Function

    Private Function Folder(ByVal strMid As String) As String
        Return objExpressDatabase.GetRegisterEntry(strMid).Folder
    End Function

    Private Function MidOf(ByVal strSubject As String) As String
        ' First throws if no entry has the subject, and with duplicate subjects the first one
        ' listed wins. For that reason every test uses a subject of its own.
        Return objExpressDatabase.Directory("").First(Function(r) r.Subject = strSubject).MessageId
    End Function

    <Fact>
    Public Sub A_StartsBehindTheBetaCheckAsksForACallsignAndShowsTheInbox()
        ' BetaMessage is the text of the first message box the fixture answered while the program
        ' started.
        Assert.Contains("Beta test version of RMS Express expires on", objProgram.BetaMessage)
        Assert.True(objProgram.PropertiesPrompted)
        Assert.Equal("W1TST", strMyCallsign)
        Assert.Equal("Inbox", OnUI(frmMain, Function() Member(Of ToolStripStatusLabel)(frmMain, "lblStatus").Text))
        ' The callsign the fixture typed into the properties prompt has been written to the saved
        ' settings.
        Assert.Equal("W1TST", objSavedProperties.GetString("Properties", "Callsign", ""))
    End Sub

    <Fact>
    Public Sub B_NewMessageToTwoContactsWithTwoAttachmentsGoesToTheOutbox()
        AddContact("K2ABC")
        AddContact("n0call@example.org")
        Dim lstMainContacts As ListBox = Member(Of ListBox)(frmMain, "lstContacts")
        Assert.Equal({"K2ABC", "n0call@example.org"}, OnUI(frmMain, Function() lstMainContacts.Items.Cast(Of String).ToArray))

        ' A GUID in each name keeps runs from colliding in the temp folder. The second file holds
        ' the bytes 0, 1, 2 and 255, so a high byte must survive the round trip through MIME.
        Dim strFirst As String = Path.Combine(Path.GetTempPath, "first-" & Guid.NewGuid.ToString("N") & ".txt")
        Dim strSecond As String = Path.Combine(Path.GetTempPath, "second-" & Guid.NewGuid.ToString("N") & ".bin")
        File.WriteAllText(strFirst, "first attachment")
        File.WriteAllBytes(strSecond, {0, 1, 2, 255})

        Dim dlgEditor As MessageEditor = OpenEditor("mnuNewMessage")
        Click(dlgEditor, "btnTo")
        Dim dlgSelector As DestinationSelector = WaitForForm(Of DestinationSelector)()
        OnUI(dlgSelector, Sub()
                              Dim lstChoices As ListBox = Member(Of ListBox)(dlgSelector, "lstContacts")
                              ' Both choices are selected, then mnuAdd closes the selector and
                              ' copies them into the editor's To field.
                              lstChoices.SetSelected(0, True)
                              lstChoices.SetSelected(1, True)
                          End Sub)
        CloseWith(dlgSelector, "mnuAdd")
        Click(dlgEditor, "mnuAttachments")
        Dim dlgAttachments As Attachments = WaitForForm(Of Attachments)()
        ' Each mnuAdd opens a file dialog. ChooseFile waits for it, types the path and presses
        ' Open.
        For Each strFile As String In {strFirst, strSecond}
            Click(dlgAttachments, "mnuAdd")
            ChooseFile(strFile, "Open")
        Next
        ' The attachments dialog is closed only once both files are listed.
        WaitFor(Function() OnUI(dlgAttachments, Function() Member(Of ListBox)(dlgAttachments, "lstAttachments").Items.Count = 2))
        CloseWith(dlgAttachments, "mnuClose")
        SetText(dlgEditor, "txtSubject", "First light")
        ' A line typed in Mono's TextBox ends with LF alone.
        SetText(dlgEditor, "txtBody", "Hello from the test" & vbLf & "Come by Sunday")
        CloseWith(dlgEditor, "mnuSend")

        ShowFolder("btnOutbox")
        Assert.Contains(Rows, Function(r) r.EndsWith("|K2ABC ...|First light"))
        SelectRow("First light")
        Dim strPreview As String = Preview("First light")
        Assert.Contains("To: K2ABC; n0call@example.org", strPreview)
        Assert.Contains("Hello from the test", strPreview)
        Dim objMessage As New RMS_Express.Message
        ' The stored MIME is decoded as well, so the test checks what was filed and not only what
        ' the preview shows.
        objMessage.Mime = objExpressDatabase.GetMime(MidOf("First light"))
        Assert.True(objMessage.DecodeMime())
        ' The body typed with LF alone comes back from the stored MIME with CRLF between its
        ' lines.
        Assert.Contains("Hello from the test" & vbCrLf & "Come by Sunday", objMessage.Body)
        Assert.Equal({Path.GetFileName(strFirst), Path.GetFileName(strSecond)}, objMessage.Attachments.Select(Function(a) a.FileName).ToArray)
        ' Attachments(1) is the second file. Its bytes are widened to Integer so they can be
        ' compared with the Integer array literal.
        Assert.Equal({0, 1, 2, 255}, objMessage.Attachments(1).Image.Select(Function(b) CInt(b)).ToArray)
    End Sub

    <Fact>
    Public Sub C_ReplyAnswersTheSenderWithTheOriginalBelow()
        Receive("Net schedule")
        SelectRow("Net schedule")
        ' Waiting for the preview makes sure the selection has reached the program before Reply
        ' reads it.
        Preview("Net schedule")
        Dim dlgEditor As MessageEditor = OpenEditor("mnuReply")
        Assert.Equal("K2ABC;", Field(dlgEditor, "txtToAddresses"))
        Assert.Equal("", Field(dlgEditor, "txtCcAddresses"))
        Assert.Equal("Re: Net schedule", Field(dlgEditor, "txtSubject"))
        Assert.Contains("Body of Net schedule", Field(dlgEditor, "txtBody"))
        CloseWith(dlgEditor, "mnuSend")
        ' The reply is found by its "Re: " subject, and sending files it in the Outbox.
        Assert.Equal("Outbox", Folder(MidOf("Re: Net schedule")))
    End Sub

    <Fact>
    Public Sub D_ReplyToAllCopiesTheOtherAddressees()
        Receive("Field day")
        SelectRow("Field day")
        Dim dlgEditor As MessageEditor = OpenEditor("mnuReplyAll")
        Assert.Equal("K2ABC;", Field(dlgEditor, "txtToAddresses"))
        Assert.Equal("n0call@example.org;", Field(dlgEditor, "txtCcAddresses"))
        CloseWith(dlgEditor, "mnuSend")
        Dim objReply As New RMS_Express.Message
        objReply.Mime = objExpressDatabase.GetMime(MidOf("Re: Field day"))
        objReply.DecodeMime()
        ' The stored reply is decoded to confirm that the copy addressee is kept in its Cc list.
        Assert.Equal({"n0call@example.org"}, objReply.CcAddresses.ToArray)
    End Sub

    <Fact>
    Public Sub E_ForwardKeepsTheAttachmentsAndTakesNewAddressees()
        Receive("Antenna plans")
        SelectRow("Antenna plans")
        Dim dlgEditor As MessageEditor = OpenEditor("mnuForward")
        Assert.Equal("Fw: Antenna plans", Field(dlgEditor, "txtSubject"))
        ' The label counts the one attachment Receive gave the original, carried over into the
        ' forward.
        Assert.Equal("Attachments: 1", Field(dlgEditor, "lblAttachments"))
        SetText(dlgEditor, "txtToAddresses", "K2ABC;n0call@example.org;")
        CloseWith(dlgEditor, "mnuSend")
        Dim objForward As New RMS_Express.Message
        objForward.Mime = objExpressDatabase.GetMime(MidOf("Fw: Antenna plans"))
        objForward.DecodeMime()
        Assert.Equal(2, objForward.ToAddresses.Count)
        ' Single throws unless exactly one attachment came through. Its bytes must match the text
        ' Receive stored.
        Assert.Equal("report contents", System.Text.Encoding.ASCII.GetString(objForward.Attachments.Single.Image))
    End Sub

    <Fact>
    Public Sub F_ADraftNeedsAToAddressAndIsSavedThenEditedAndSent()
        Dim dlgEditor As MessageEditor = OpenEditor("mnuNewMessage")
        ' With no To address, Save Draft shows a message box and the editor stays open, so the
        ' same editor is filled in next.
        Click(dlgEditor, "mnuSaveDraft")
        Assert.Equal("No To: address...", AnswerMessage())
        SetText(dlgEditor, "txtToAddresses", "K2ABC;W3XYZ;")
        SetText(dlgEditor, "txtSubject", "Draft plan")
        ' Once a To address and subject are filled in, Save Draft closes the editor and files the
        ' message in Drafts.
        CloseWith(dlgEditor, "mnuSaveDraft")
        Dim strDraft As String = MidOf("Draft plan")
        Assert.Equal("Drafts", Folder(strDraft))

        ShowFolder("btnDrafts")
        SelectRow("Draft plan")
        dlgEditor = OpenEditor("mnuEdit")
        Assert.Equal("K2ABC;W3XYZ;", Field(dlgEditor, "txtToAddresses"))
        SetText(dlgEditor, "txtBody", "Now complete")
        CloseWith(dlgEditor, "mnuSend")
        ' After sending, the draft's MID no longer has a register entry. The sent copy is then
        ' found by its subject in the Outbox.
        Assert.Equal("", objExpressDatabase.GetRegisterEntry(strDraft).MessageId)
        Assert.Equal("Outbox", Folder(MidOf("Draft plan")))
    End Sub

    <Fact>
    Public Sub G_EachFolderButtonListsItsMessagesAndPreviewsTheSelection()
        ' One message is moved into each folder in turn through the database, without the menus.
        ' This checks only listing and preview.
        Dim strMid As String = Receive("Folder tour")
        For Each strFolder As String In {"Inbox", "Outbox", "Sent Items", "Saved Items", "Deleted Items", "Drafts"}
            OnUI(frmMain, Sub() objExpressDatabase.ChangeFolder(strMid, strFolder))
            ' Button names are "btn" plus the folder name with spaces removed, so "Sent Items"
            ' becomes btnSentItems.
            ShowFolder("btn" & strFolder.Replace(" ", ""))
            ' Each row starts with the MID, and its To column shows this station.
            Assert.Contains(Rows, Function(r) r.StartsWith(strMid & "|W1TST|"))
            SelectRow("Folder tour")
            Assert.Contains("From: K2ABC", Preview("Folder tour"))
        Next
        ' With no row selected, the preview is emptied.
        OnUI(frmMain, Sub()
                          Grid.ClearSelection()
                          ' The private timer handler is called directly, so the preview update
                          ' runs at once with no row selected, instead of waiting for the timer.
                          GetType(Main).GetMethod("tmrGetMessage_Tick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(frmMain, {Nothing, EventArgs.Empty})
                      End Sub)
        Assert.Equal("", OnUI(frmMain, Function() Member(Of TextBox)(frmMain, "txtMessage").Text))
    End Sub

    <Fact>
    Public Sub H_MessagesMoveToEachFolderByMenuAndByContextMenu()
        Dim strMid As String = Receive("Moving day")
        ' Each pair is a menu item and the folder it should move the message to. The order makes
        ' every move go to a folder other than the current one. The message starts in the Inbox
        ' and ends there.
        Dim aryMoves = {("mnuToSavedItems", "Saved Items"), ("mnuSentItemsSelection", "Sent Items"), ("mnuToDrafts", "Drafts"),
                        ("mnuOutboxSelection", "Outbox"), ("mnuToDeletedItems", "Deleted Items"), ("mnuInboxSelection", "Inbox")}
        For Each objMove In aryMoves
            SelectRow("Moving day")
            Click(frmMain, objMove.Item1)
            ' The menu item's name is passed as the assertion message, so a failure shows which
            ' move broke.
            Assert.True(WaitFor(Function() Folder(strMid) = objMove.Item2), objMove.Item1)
            ' The destination folder is shown so the next SelectRow can find the message's row.
            ShowFolder("btn" & objMove.Item2.Replace(" ", ""))
        Next
        ' Moving into the folder the message is in asks first; No leaves it there.
        SelectRow("Moving day")
        Click(frmMain, "mnuToInbox")
        Assert.Contains("is already in Inbox folder!", AnswerMessage("No"))
    End Sub

    <Fact>
    Public Sub I_RemoveMovesToDeletedItemsAndEmptyingRemovesThemForGood()
        Dim strMid As String = Receive("Old news")
        SelectRow("Old news")
        Click(frmMain, "mnuRemove")
        ' AnswerMessage returns the prompt's text, which is checked, and presses Yes to confirm.
        Assert.Equal("Move selected messages to the 'Deleted Items' folder?", AnswerMessage("Yes"))
        Assert.True(WaitFor(Function() Folder(strMid) = "Deleted Items"))
        Click(frmMain, "mnuEmptyDeletedItems")
        Assert.Equal("Empty the 'Deleted Items' folder?", AnswerMessage("Yes"))
        ' Emptying the folder removes the register entry and the stored MIME, and leaves the
        ' folder with no entries.
        Assert.True(WaitFor(Function() objExpressDatabase.GetRegisterEntry(strMid).MessageId = ""))
        Assert.Equal("", objExpressDatabase.GetMime(strMid))
        Assert.Empty(objExpressDatabase.Directory("Deleted Items"))
    End Sub

    <Fact>
    Public Sub J_ViewAttachmentsOpensAFileWithItsProgramAndCopiesIt()
        ' A stand-in for xdg-open records what the program asks it to open.
        Dim strBin As String = Path.Combine(Path.GetTempPath, "opener-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(strBin)
        ' The script copies its first argument to a file named "opened" in the same folder, so the
        ' test can read what was handed to it.
        File.WriteAllText(Path.Combine(strBin, "xdg-open"), "#!/bin/sh" & vbLf & "cp ""$1"" """ & strBin & "/opened""" & vbLf)
        ' The script must be marked executable before the program can run it.
        Process.Start("chmod", "+x """ & Path.Combine(strBin, "xdg-open") & """").WaitForExit()
        ' The folder is put first on this process's PATH and stays there for the rest of the run.
        ' Test O finds the same "opened" file through it.
        Environment.SetEnvironmentVariable("PATH", strBin & ":" & Environment.GetEnvironmentVariable("PATH"))

        Receive("With a report")
        SelectRow("With a report")
        ' View Attachments is enabled only once the selected message has reached the program, so
        ' the test waits for it.
        Assert.True(WaitFor(Function() OnUI(frmMain, Function() Member(Of ToolStripMenuItem)(frmMain, "mnuViewAttachments").Enabled)))
        Click(frmMain, "mnuViewAttachments")
        Dim dlgAttachments As Attachments = WaitForForm(Of Attachments)()
        Click(dlgAttachments, "mnuView")
        Assert.True(WaitFor(Function() File.Exists(Path.Combine(strBin, "opened"))))
        Assert.Equal("report contents", File.ReadAllText(Path.Combine(strBin, "opened")))

        Dim strCopy As String = Path.Combine(strBin, "copy of report.txt")
        Click(dlgAttachments, "mnuCopy")
        ' The copy is saved by typing the full path into the save dialog.
        ChooseFile(strCopy, "Save")
        Assert.True(WaitFor(Function() File.Exists(strCopy)))
        Assert.Equal("report contents", File.ReadAllText(strCopy))
        ' A cancelled copy writes nothing.
        Click(dlgAttachments, "mnuCopy")
        Dim dlgSave As Form = WaitForForm(Function(f) f.GetType.FullName.Contains("CommonDialog"))
        PressButton(dlgSave, "Cancel")
        WaitUntilClosed(dlgSave)
        ' The check runs for three seconds and is expected to stay False. After Cancel, no message
        ' box may appear and no report.txt may be written to the working folder.
        Assert.False(WaitFor(Function() Application.OpenForms.Cast(Of Form).Any(AddressOf IsMessageBox) OrElse File.Exists("report.txt"), 3))
        CloseWith(dlgAttachments, "mnuClose")
    End Sub

    <Fact>
    Public Sub K_ContactsAreRemovedAndADoubleClickWritesToOne()
        ' This contact is added only so it can be removed later in the test.
        AddContact("W9OLD")
        Dim lstContacts As ListBox = Member(Of ListBox)(frmMain, "lstContacts")
        OnUI(frmMain, Sub() lstContacts.SelectedItem = "K2ABC")
        ' OnMouseDoubleClick is protected, so it is reached by reflection, here as a double left
        ' click. BeginInvoke is used because the editor it opens must not block the test thread.
        frmMain.BeginInvoke(New Action(Sub() GetType(Control).GetMethod("OnMouseDoubleClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(lstContacts, {New MouseEventArgs(MouseButtons.Left, 2, 5, 5, 0)})))
        Dim dlgEditor As MessageEditor = WaitForForm(Of MessageEditor)()
        ' The editor starts addressed to the contact selected before the double click.
        Assert.Equal("K2ABC;", Field(dlgEditor, "txtToAddresses"))
        CloseWith(dlgEditor, "mnuClose")

        ' The Contacts dialog is opened with the same right click AddContact uses.
        frmMain.BeginInvoke(New Action(Sub() GetType(Control).GetMethod("OnMouseUp", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(lstContacts, {New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0)})))
        Dim dlgContacts As Contacts = WaitForForm(Of Contacts)()
        OnUI(dlgContacts, Sub() Member(Of ListBox)(dlgContacts, "lstContacts").SelectedItem = "W9OLD")
        Click(dlgContacts, "mnuRemove")
        CloseWith(dlgContacts, "mnuClose")
        Assert.DoesNotContain("W9OLD", OnUI(frmMain, Function() lstContacts.Items.Cast(Of String).ToArray))
        ' The contacts file in the data folder is rewritten without the removed name.
        ' strDataDirectory is joined to the file name by plain concatenation.
        Assert.DoesNotContain("W9OLD", File.ReadAllText(strDataDirectory & "Contacts.txt"))
    End Sub

    <Fact>
    Public Sub L_PropertiesRefuseAnEmptyCallsignAndSaveTheGridSquare()
        Click(frmMain, "mnuProperties")
        Dim dlgProperties As SiteProperties = WaitForForm(Of SiteProperties)()
        ' An empty callsign is refused with a message box, and the dialog stays open for the
        ' correction that follows.
        SetText(dlgProperties, "txtCallsign", "")
        Click(dlgProperties, "btnUpdate")
        Assert.Equal("A callsign is required...", AnswerMessage())
        SetText(dlgProperties, "txtCallsign", "W1TST")
        SetText(dlgProperties, "txtGridSquare", "FN31")
        CloseWith(dlgProperties, "btnUpdate")
        ' The grid square is saved under the Properties section.
        Assert.Equal("FN31", objSavedProperties.GetString("Properties", "Grid Square", ""))
        ' Once Update closes the dialog, the main window's title is refreshed to end with the
        ' callsign.
        Assert.True(WaitFor(Function() OnUI(frmMain, Function() frmMain.Text).EndsWith("RMS Express - W1TST")))
    End Sub

    <Fact>
    Public Sub M_TelnetSetupSavesItsFourSettings()
        Click(frmMain, "mnuTelnetSetup")
        Dim dlgSetup As TelnetSetup = WaitForForm(Of TelnetSetup)()
        OnUI(dlgSetup, Sub()
                           Member(Of CheckBox)(dlgSetup, "chkUseRMSRelay").Checked = True
                           Member(Of TextBox)(dlgSetup, "txtRMSRelayHost").Text = "relay.example"
                           Member(Of CheckBox)(dlgSetup, "chkAutoforward").Checked = True
                           Member(Of NumericUpDown)(dlgSetup, "numAutoforward").Value = 45
                       End Sub)
        CloseWith(dlgSetup, "btnClose")
        ' The four keys are read from the Telnet section in the same order as the expected values.
        ' The check box states are stored as "True" and the interval as "45".
        Assert.Equal({"True", "relay.example", "True", "45"}, {"Use RMS Relay", "RMS Relay Host", "Telnet Autoforward", "Telnet Autoforward Interval"}.Select(Function(k) objSavedProperties.GetString("Telnet", k, "")).ToArray)
        ' Besides the saved file, the program's global flags are updated when the dialog closes.
        Assert.True(blnUseRMSRelay And blnTelnetAutoforward)

        Click(frmMain, "mnuTelnetSetup")
        dlgSetup = WaitForForm(Of TelnetSetup)()
        ' Reopening the dialog shows the saved host, so it loads its fields from the settings.
        Assert.Equal("relay.example", Field(dlgSetup, "txtRMSRelayHost"))
        OnUI(dlgSetup, Sub() Member(Of CheckBox)(dlgSetup, "chkAutoforward").Checked = False)
        CloseWith(dlgSetup, "btnClose")
        Assert.False(blnTelnetAutoforward)
    End Sub

    <Fact>
    Public Sub N_WinmorChannelsAreAddedUpdatedAndDeleted()
        ' Each line holds a callsign followed by one or more center frequencies in kHz. The file
        ' is written before the dialog opens so that its lists come from these two lines.
        File.WriteAllText(strExecutionDirectory & "PublicPMBOs.txt", "K1RMSX,7100.0" & vbCrLf & "K1RMS,14105.0,7050.5" & vbCrLf)
        Click(frmMain, "mnuWinmorChannels")
        Dim dlgChannels As WinmorChannels = WaitForForm(Of WinmorChannels)()
        Assert.Equal({"K1RMSX", "K1RMS"}, OnUI(dlgChannels, Function() Member(Of ComboBox)(dlgChannels, "cmbCallSigns").Items.Cast(Of String).ToArray))
        OnUI(dlgChannels, Sub()
                              Member(Of ComboBox)(dlgChannels, "cmbWMChannelName").Text = "Home"
                              ' Choosing index 1 picks the second callsign, which fills the
                              ' frequency box with that callsign's first frequency, 14105.0.
                              Member(Of ComboBox)(dlgChannels, "cmbCallSigns").SelectedIndex = 1
                          End Sub)
        Assert.Equal("14105.0", Field(dlgChannels, "cmbCenterFrequencies"))
        Click(dlgChannels, "btnAdd")
        ' The frequency is stored as an integer 1000 times the kHz value, so 14105.0 becomes
        ' 14105000.
        Assert.True(WaitFor(Function() objSavedProperties.GetInteger("Home", "Center Frequency", 0) = 14105000))
        ' Channel names are kept as one string, each name followed by "|".
        Assert.Equal("Home|", objSavedProperties.GetString("Winmor", "Channel Names", ""))

        SetText(dlgChannels, "cmbCenterFrequencies", "7050.5")
        Click(dlgChannels, "btnUpdate")
        ' 7050.5 kHz is stored as 7050500.
        Assert.True(WaitFor(Function() objSavedProperties.GetInteger("Home", "Center Frequency", 0) = 7050500))
        Assert.Equal("K1RMS", objSavedProperties.GetString("Home", "Remote Callsign", ""))

        SetText(dlgChannels, "cmbCenterFrequencies", "100.0")
        Click(dlgChannels, "btnUpdate")
        ' 100.0 is outside the range the message gives. The next two lines check that the stored
        ' frequency and names did not change.
        Assert.Equal("Center frequency must be greater than 1800 and less than 54000 KHz", AnswerMessage())
        Assert.Equal(7050500, objSavedProperties.GetInteger("Home", "Center Frequency", 0))
        Assert.Equal("Home|", objSavedProperties.GetString("Winmor", "Channel Names", ""))

        ' A second channel, typed in, whose name ends in the first one's.
        OnUI(dlgChannels, Sub()
                              Dim cmbName As ComboBox = Member(Of ComboBox)(dlgChannels, "cmbWMChannelName")
                              cmbName.Text = "MyHome"
                              ' Setting Text from code does not raise TextUpdate, so the protected
                              ' OnTextUpdate is called by reflection. The dialog then reacts as it
                              ' would to typing.
                              GetType(ComboBox).GetMethod("OnTextUpdate", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(cmbName, {EventArgs.Empty})
                              Member(Of ComboBox)(dlgChannels, "cmbCenterFrequencies").Text = "3585.0"
                          End Sub)
        Click(dlgChannels, "btnAdd")
        Assert.True(WaitFor(Function() objSavedProperties.GetString("Winmor", "Channel Names", "") = "Home|MyHome|"))

        SetText(dlgChannels, "cmbWMChannelName", "Home")
        Click(dlgChannels, "btnDelete")
        ' Deleting the channel removes its section's keys, so the "none" default comes back.
        Assert.True(WaitFor(Function() objSavedProperties.GetString("Home", "Remote Callsign", "none") = "none"))
        ' The "?" default tells a missing key apart from an empty list. The second channel
        ' survives even though its name ends in the deleted one's.
        Assert.Equal("MyHome|", objSavedProperties.GetString("Winmor", "Channel Names", "?"))
        ' With no name left in the box, there is nothing to delete or update.
        Assert.Equal({False, False}, OnUI(dlgChannels, Function() {Member(Of Button)(dlgChannels, "btnDelete").Enabled, Member(Of Button)(dlgChannels, "btnUpdate").Enabled}))
        CloseWith(dlgChannels, "btnClose")
    End Sub

    <Fact>
    Public Sub O_LogsOpenWithTheirProgram()
        ' The first PATH entry is the script folder test J put in front. This test therefore
        ' relies on J having run first.
        Dim strOpened As String = Path.Combine(Environment.GetEnvironmentVariable("PATH").Split(":"c)(0), "opened")
        File.WriteAllText(strLogsDirectory & "Test.log", "a logged line")
        Click(frmMain, "mnuLogs")
        ChooseFile(strLogsDirectory & "Test.log", "Open")
        ' The script copies the log it was given into "opened", so matching contents show the
        ' right file was opened.
        Assert.True(WaitFor(Function() File.Exists(strOpened) AndAlso File.ReadAllText(strOpened) = "a logged line"))
    End Sub

    <Fact>
    Public Sub P_ThePreviewsOwnMenuSelectsAndCopiesText()
        Receive("Copy me")
        SelectRow("Copy me")
        Preview("Copy me")
        ' A right-click: the window system asks the preview for its context menu.
        Dim txtMessage As TextBox = Member(Of TextBox)(frmMain, "txtMessage")
        ' The handle is read inside the posted action, on the program's thread. BeginInvoke keeps
        ' the test thread free while the menu shows.
        frmMain.BeginInvoke(New Action(Sub() GetType(Control).GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(txtMessage, {Windows.Forms.Message.Create(txtMessage.Handle, &H7B, txtMessage.Handle, New IntPtr(-1))})))
        ' The menu is worked only after it has become visible.
        Assert.True(WaitFor(Function() OnUI(frmMain, Function() Member(Of ContextMenuStrip)(frmMain, "mnuMessageAction").Visible)))
        ' Nothing is selected yet; a fault in the handler is thrown here.
        OnUI(frmMain, Sub() Member(Of ToolStripMenuItem)(frmMain, "mnuCopy").PerformClick())
        Click(frmMain, "mnuSelectAll")
        Assert.True(WaitFor(Function() OnUI(frmMain, Function() Member(Of TextBox)(frmMain, "txtMessage").SelectedText.Contains("Body of Copy me"))))
        Click(frmMain, "mnuCopy")
        ' The clipboard is read on the program's thread, which runs in a single-threaded
        ' apartment.
        Assert.True(WaitFor(Function() OnUI(frmMain, Function() Clipboard.GetText().Contains("Body of Copy me"))))
    End Sub

    <Fact>
    Public Sub Q_AboutNamesTheProgramAndItsVersion()
        Click(frmMain, "mnuAbout")
        Dim dlgAbout As About = WaitForForm(Of About)()
        Assert.Contains("RMS Express" & vbCrLf & "Version 1.0.0.0", Field(dlgAbout, "lblAbout"))
        CloseWith(dlgAbout, "btnOK")
    End Sub

End Class

''' <summary>Runs the tests of a class in the order of their names.</summary>
Public Class ByName
    Implements Xunit.Sdk.ITestCaseOrderer

    Public Function OrderTestCases(Of TTestCase As Xunit.Abstractions.ITestCase)(ByVal testCases As IEnumerable(Of TTestCase)) As IEnumerable(Of TTestCase) Implements Xunit.Sdk.ITestCaseOrderer.OrderTestCases
        ' Test cases are sorted by method name, so the letter prefixes A_ to Q_ fix the order in
        ' which a session's messages and settings build up.
        Return testCases.OrderBy(Function(t) t.TestMethod.Method.Name)
    End Function
End Class
