Option Compare Text

''' <summary>
''' Writes a message. Each entry point fills the fields and shows the editor modally; Send files
''' the message in the Outbox and Save to Drafts in Drafts. A draft being edited is replaced by what
''' is saved. Addresses are separated by ";" (DestinationSelector appends "address;").
''' </summary>
Public Class MessageEditor

    ''' <summary>
    ''' Attachments of the message being written. EditMessage and ForwardMessage add to it, the
    ''' attachments dialog gets the same list object rather than a copy, and SaveTo copies its items
    ''' into the message it files.
    ''' </summary>
    Private lstAttachments As New List(Of Attachment)
    ''' <summary>The MID of the draft being edited, "" otherwise.</summary>
    Private strDraftId As String = ""

    ''' <summary>
    ''' An empty strTo leaves To blank. "W1AW" becomes "W1AW;", with the same trailing separator
    ''' JoinAddresses writes.
    ''' </summary>
    Public Sub NewMessage(ByVal strTo As String)
        If strTo <> "" Then txtToAddresses.Text = strTo & ";"
        ShowEditor()
    End Sub

    ''' <summary>
    ''' strDraftId is set only here and only after a successful load, so a reply or forward never
    ''' removes the message it started from.
    ''' </summary>
    Public Sub EditMessage(ByVal strMessageId As String)
        Dim objMessage As Message = LoadMessage(strMessageId)
        If objMessage Is Nothing Then Exit Sub
        strDraftId = strMessageId
        txtToAddresses.Text = JoinAddresses(objMessage.ToAddresses)
        txtCcAddresses.Text = JoinAddresses(objMessage.CcAddresses)
        txtSubject.Text = objMessage.Subject
        txtBody.Text = objMessage.Body
        lstAttachments.AddRange(objMessage.Attachments)
        ShowEditor()
    End Sub

    ''' <summary>
    ''' Only the sender goes in To; Cc and the attachments are left empty.
    ''' </summary>
    Public Sub ReplyToSender(ByVal strMessageId As String)
        Dim objMessage As Message = LoadMessage(strMessageId)
        If objMessage Is Nothing Then Exit Sub
        txtToAddresses.Text = objMessage.Sender & ";"
        Quote(objMessage, "Re: ")
        ShowEditor()
    End Sub

    ''' <summary>The sender goes in To, every other addressee but this station in Cc.</summary>
    Public Sub ReplyToAll(ByVal strMessageId As String)
        Dim objMessage As Message = LoadMessage(strMessageId)
        If objMessage Is Nothing Then Exit Sub
        txtToAddresses.Text = objMessage.Sender & ";"
        Dim lstOthers As New List(Of String)
        For Each strAddress As String In objMessage.ToAddresses.Concat(objMessage.CcAddresses)
            ' Under Option Compare Text these <> tests ignore case, so "w1aw" matches a callsign
            ' "W1AW"; Contains is what drops repeats between To and Cc.
            If strAddress <> strMyCallsign And strAddress <> objMessage.Sender And Not lstOthers.Contains(strAddress) Then lstOthers.Add(strAddress)
        Next
        txtCcAddresses.Text = JoinAddresses(lstOthers)
        Quote(objMessage, "Re: ")
        ShowEditor()
    End Sub

    ''' <summary>The original goes below the new text, with its attachments.</summary>
    Public Sub ForwardMessage(ByVal strMessageId As String)
        ' To is left blank for the user to fill.
        Dim objMessage As Message = LoadMessage(strMessageId)
        If objMessage Is Nothing Then Exit Sub
        Quote(objMessage, "Fw: ")
        lstAttachments.AddRange(objMessage.Attachments)
        ShowEditor()
    End Sub

    ''' <summary>
    ''' Returns Nothing after telling the user when DecodeMime fails, and every caller then exits
    ''' without showing the editor.
    ''' </summary>
    Private Function LoadMessage(ByVal strMessageId As String) As Message
        Dim objMessage As New Message
        objMessage.Mime = objExpressDatabase.GetMime(strMessageId)
        If Not objMessage.DecodeMime() Then
            MsgBox("Message " & strMessageId & " not found...", MsgBoxStyle.Information)
            Return Nothing
        End If
        Return objMessage
    End Function

    Private Sub Quote(ByVal objMessage As Message, ByVal strPrefix As String)
        txtSubject.Text = objMessage.Subject
        ' "Hello" becomes "Re: Hello", and "Re: Hello" stays as it is, so repeated replies do not
        ' pile up prefixes.
        If Not txtSubject.Text.StartsWith(strPrefix) Then txtSubject.Text = strPrefix & txtSubject.Text
        txtBody.Text = vbCrLf & vbCrLf & "----- Original Message -----" & vbCrLf & objMessage.DisplayFormat()
    End Sub

    Private Function JoinAddresses(ByVal lstAddresses As List(Of String)) As String
        ' An empty list gives "" rather than a lone ";"; {"A","B"} gives "A;B;".
        If lstAddresses.Count = 0 Then Return ""
        Return String.Join(";", lstAddresses.ToArray) & ";"
    End Function

    Private Function SplitAddresses(ByVal strAddresses As String) As String()
        ' Semicolons, commas and spaces all separate addresses, and empty entries are dropped, so
        ' "A; B,,C;" gives A, B, C.
        Return strAddresses.Split(New Char() {";"c, ","c, " "c}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Sub ShowEditor()
        ' The label is set before ShowDialog, which blocks until the form closes.
        lblAttachments.Text = "Attachments: " & lstAttachments.Count.ToString
        ShowDialog()
    End Sub

    ''' <summary>
    ''' Files the message in strFolder. A message, a draft as well, needs a To address, and every
    ''' address must be a radio callsign, a tactical name or an Internet address.
    ''' </summary>
    Private Function SaveTo(ByVal strFolder As String) As Boolean
        ' On any failure nothing is filed and False is returned, so the editor stays open with its
        ' text.
        Dim objMessage As New Message
        For Each strAddress As String In SplitAddresses(txtToAddresses.Text)
            objMessage.AddAddress(strAddress)
        Next
        For Each strAddress As String In SplitAddresses(txtCcAddresses.Text)
            ' The True argument files these addresses as Cc.
            objMessage.AddAddress(strAddress, True)
        Next
        If objMessage.ToAddresses.Count = 0 Then
            MsgBox("No To: address...", MsgBoxStyle.Information)
            Return False
        End If
        For Each strAddress As String In objMessage.ToAddresses.Concat(objMessage.CcAddresses)
            ' The check stops at the first address that neither IsValidRadioCallsign nor
            ' IsTacticalAddress accepts.
            If Not IsValidRadioCallsign(strAddress) And Not IsTacticalAddress(strAddress) Then
                MsgBox(strAddress & " is not a valid address...", MsgBoxStyle.Information)
                Return False
            End If
        Next
        objMessage.Sender = strMyCallsign
        objMessage.Source = strMyCallsign
        objMessage.Subject = txtSubject.Text.Trim
        objMessage.Body = txtBody.Text
        objMessage.MessageDate = Date.UtcNow
        objMessage.Attachments.AddRange(lstAttachments)
        objExpressDatabase.SaveMessage(objMessage, strFolder)
        ' The draft is removed only after the new copy is filed, so a refused save leaves the
        ' draft in place; sending an edited draft also takes it out of Drafts.
        If strDraftId <> "" Then objExpressDatabase.RemoveMessage(strDraftId)
        Return True
    End Function

    Private Sub mnuSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSend.Click
        ' Close runs only when SaveTo succeeded.
        If SaveTo("Outbox") Then Close()
    End Sub

    Private Sub mnuSaveDraft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSaveDraft.Click
        If SaveTo("Drafts") Then Close()
    End Sub

    Private Sub mnuAttachments_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAttachments.Click
        Dim dlgAttachments As New Attachments
        dlgAttachments.View(lstAttachments, True)
        ' The count is read again after the dialog, since the dialog was given the list itself.
        lblAttachments.Text = "Attachments: " & lstAttachments.Count.ToString
    End Sub

    Private Sub mnuClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClose.Click
        Close()
    End Sub

    Private Sub btnTo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTo.Click
        Dim dlgSelector As New DestinationSelector
        ' The False here and True in btnCc_Click are the only difference between the two buttons.
        dlgSelector.Add(Me, False)
    End Sub

    Private Sub btnCc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCc.Click
        Dim dlgSelector As New DestinationSelector
        dlgSelector.Add(Me, True)
    End Sub

End Class
