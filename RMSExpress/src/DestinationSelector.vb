''' <summary>
''' Lets the user pick saved contacts and appends them to a MessageEditor's To or Cc box. Add stores
''' the target editor and the Cc choice before showing the form modally, so both are set when Load
''' and mnuAdd_Click run. Load fills the list with callsigns first and then email addresses while
''' holding objDatabaseLock. Add appends each selected entry; Cancel closes without touching the
''' editor.
''' </summary>
Public Class DestinationSelector

    Private objEditor As MessageEditor
    Private blnCc As Boolean

    Public Sub Add(ByVal objMessageEditor As MessageEditor, ByVal blnCcSelection As Boolean)

        objEditor = objMessageEditor
        blnCc = blnCcSelection

        Me.ShowDialog()

    End Sub

    Private Sub DestinationSelector_Load(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles Me.Load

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

        End SyncLock

    End Sub

    Private Sub mnuAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAdd.Click

        If blnCc = False Then
            ' Each entry is followed by ";", so picking "W1AW" and "K2AB" appends "W1AW;K2AB;".
            For Each strDestination As String In lstContacts.SelectedItems
                objEditor.txtToAddresses.AppendText(strDestination & ";")
            Next
        Else
            For Each strDestination As String In lstContacts.SelectedItems
                objEditor.txtCcAddresses.AppendText(strDestination & ";")
            Next
        End If

        Me.Close()

    End Sub

    Private Sub mnuCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCancel.Click
        Me.Close()
    End Sub

End Class
