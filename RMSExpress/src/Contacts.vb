Option Compare Text

Public Class Contacts

    ''' <summary>
    ''' Saves the window geometry under the "Contacts Editor" section so Contacts_Load can restore
    ''' it next time. It then has Main redisplay its contacts so that edits made here show up there.
    ''' </summary>
    Private Sub Contacts_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        objSavedProperties.WriteInteger("Contacts Editor", "Top", Me.Top)
        objSavedProperties.WriteInteger("Contacts Editor", "Left", Me.Left)
        objSavedProperties.WriteInteger("Contacts Editor", "Height", Me.Height)
        objSavedProperties.WriteInteger("Contacts Editor", "Width", Me.Width)

        Main.DisplayContacts()
    End Sub

    Private Sub Contacts_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Fallbacks of 100, 100, 200 and 600 apply when no saved value exists yet.
        Me.Top = objSavedProperties.GetInteger("Contacts Editor", "Top", 100)
        Me.Left = objSavedProperties.GetInteger("Contacts Editor", "Left", 100)
        Me.Width = objSavedProperties.GetInteger("Contacts Editor", "Width", 200)
        Me.Height = objSavedProperties.GetInteger("Contacts Editor", "Height", 600)

        DisplayContacts()
    End Sub

    ''' <summary>
    ''' Rebuilds the list from the database in two passes: callsigns (keys without "@") first, then
    ''' email addresses. objDatabaseLock is held across both passes. Selecting the first entry gives
    ''' mnuRemove a target.
    ''' </summary>
    Private Sub DisplayContacts()

        lstContacts.Items.Clear()

        SyncLock objDatabaseLock

            For Each objContact As KeyValuePair(Of String, Date) In objExpressDatabase.GetContacts
                If objContact.Key.IndexOf("@") = -1 Then
                    lstContacts.Items.Add(objContact.Key)
                End If
            Next

            For Each objContact As KeyValuePair(Of String, Date) In objExpressDatabase.GetContacts
                If objContact.Key.IndexOf("@") <> -1 Then
                    lstContacts.Items.Add(objContact.Key)
                End If
            Next

            If lstContacts.Items.Count > 0 Then lstContacts.SetSelected(0, True)

        End SyncLock

    End Sub

    Private Sub mnuAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAdd.Click

        Dim strContact As String

        ' InputBox returns "" on Cancel, so a cancelled prompt exits at the empty check below.
        strContact = InputBox("Enter new contact (callsign or Internet email address)", "New contact")
        strContact = strContact.Trim

        If strContact = "" Then Exit Sub

        ' String.Replace is case-sensitive even under Option Compare Text, so each casing of the
        ' prefix is removed separately. Commas and semicolons are stripped because
        ' DestinationSelector separates addresses with ";".
        strContact = strContact.Replace("smtp:", "")
        strContact = strContact.Replace("SMTP:", "")
        strContact = strContact.Replace("Smtp:", "")
        strContact = strContact.Replace(",", "")
        strContact = strContact.Replace(";", "")

        If strContact.ToUpper.IndexOf("@TORTATRA.ORG") <> -1 Then strContact = strContact.ToUpper.Replace("@TORTATRA.ORG", "")

        If strContact.IndexOf("@") = -1 Then
            strContact = strContact.ToUpper
        Else
            strContact = strContact.ToLower
        End If

        ' Checked again because input such as "smtp:" is empty after stripping.
        If strContact = "" Then Exit Sub

        ' An accepted entry is appended at the end of the list. It only moves into its callsign or
        ' email group on the next DisplayContacts.
        If IsValidRadioCallsign(strContact) Or IsTacticalAddress(strContact) Then
            lstContacts.Items.Add(strContact)
            objExpressDatabase.AddContact(strContact)
        Else
            MsgBox(strContact & " is not a valid radio callsign", MsgBoxStyle.Information)
        End If

    End Sub

    Private Sub mnuClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClose.Click

        ' Contacts are written out only here. Closing the window by other means runs
        ' Contacts_FormClosed, which saves only the geometry.
        objExpressDatabase.SaveContacts()
        Me.Close()

    End Sub

    Private Sub mnuRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles mnuRemove.Click
        Dim strContact As String

        If lstContacts.SelectedItem Is Nothing Then Exit Sub

        ' After removal the list is rebuilt from the database, so the selection returns to the
        ' first entry.
        strContact = lstContacts.SelectedItem.ToString
        objExpressDatabase.RemoveContact(strContact)

        DisplayContacts()
    End Sub

End Class
