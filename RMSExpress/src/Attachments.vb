Option Compare Text

Imports System.Windows.Forms

Public Class Attachments

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Dim aryAttachments As List(Of Attachment)

    ''' <summary>
    ''' Stores the caller's list itself rather than a copy, so items added or removed in this dialog
    ''' change that list directly; blnAdd decides whether the Add and Delete menus can be used, and
    ''' ShowDialog blocks until the form closes.
    ''' </summary>
    Public Sub View(ByRef aryAttachmentsReference As List(Of Attachment), ByVal blnAdd As Boolean)

        If blnAdd Then
            mnuAdd.Enabled = True
            mnuDelete.Enabled = True
        Else
            mnuAdd.Enabled = False
            mnuDelete.Enabled = False
        End If

        aryAttachments = aryAttachmentsReference

        ShowDialog()

    End Sub

    Private Sub Attachments_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Restores the last saved position and size, falling back to 200, 200, 300 by 345 on first
        ' use; FormClosing writes the same four keys back.
        Me.Top = objSavedProperties.GetInteger("Attachments Form", "Top", 200)
        Me.Left = objSavedProperties.GetInteger("Attachments Form", "Left", 200)
        Me.Width = objSavedProperties.GetInteger("Attachments Form", "Width", 300)
        Me.Height = objSavedProperties.GetInteger("Attachments Form", "Height", 345)

        ' Runs after View has set aryAttachments, because ShowDialog raises Load.
        ShowAttachmentList()

    End Sub

    Private Sub mnuClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClose.Click

        Close()

    End Sub

    Private Sub mnuAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAdd.Click

        Dim dlgAttachment As New OpenFileDialog
        Dim strFile As String
        ' Starts browsing in the folder that mnuCopy last saved to, read from the same "Last
        ' Attachment Directory" key.
        dlgAttachment.InitialDirectory = objSavedProperties.GetString(Application.ProductName, "Last Attachment Directory", "")
        dlgAttachment.Title = "Select An Attachment"
        dlgAttachment.ShowDialog()
        strFile = dlgAttachment.FileName

        ' A cancelled dialog leaves FileName empty, so nothing is added.
        If strFile <> "" Then
            Dim objBinaryReader As System.IO.BinaryReader
            Dim bytBinaryReaderResults() As Byte
            Try
                ' The whole file is read into memory; a missing or locked file, or a length too
                ' large for CInt, throws here and ends the add with the message below.
                objBinaryReader = New System.IO.BinaryReader(IO.File.Open(dlgAttachment.FileName, IO.FileMode.Open, IO.FileAccess.Read))
                bytBinaryReaderResults = objBinaryReader.ReadBytes(CInt(objBinaryReader.BaseStream.Length))
                objBinaryReader.Close()
            Catch
                MsgBox("File not found or is not accessable...", MsgBoxStyle.Information)
                Exit Sub
            End Try

            ' Splitting on both separator characters and keeping the last piece stores only the
            ' bare file name, so "C:\Docs\log.txt" becomes "log.txt".
            Dim strTempFile() As String = dlgAttachment.FileName.Split("\"c, "/"c)
            Dim strFileName As String = strTempFile(strTempFile.Length - 1)

            Dim objAttachment As New Attachment
            objAttachment.FileName = strFileName
            objAttachment.Image = bytBinaryReaderResults
            aryAttachments.Add(objAttachment)

            ShowAttachmentList()
        End If

    End Sub

    Private Sub mnuView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuView.Click

        ' The local structure gets a blank name and a small byte array before the search loop
        ' reuses it as its loop variable.
        Dim Attachment As Attachment
        Attachment.FileName = ""
        Dim BArray As Byte() = New Byte() {Val("")}
        Attachment.Image = BArray

        If lstAttachments.SelectedIndex >= 0 Then
            Dim strTempDirectory As String = Application.StartupPath & "\MMTemp"
            Dim strTempPath As String = ""
            Try
                'Save selected attachment to \MMTemp directory
                If Not (System.IO.Directory.Exists(Application.StartupPath & "\MMTemp")) Then System.IO.Directory.CreateDirectory(Application.StartupPath & "\MMTemp")
                ' Items are looked up by displayed name, and the loop stops at the first match, so
                ' two attachments with the same name both resolve to the earlier one.
                Dim Target As String = CStr(lstAttachments.Items(lstAttachments.SelectedIndex))
                For Each Attachment In aryAttachments
                    If Attachment.FileName = Target Then Exit For
                Next
                ' GetFileName drops any directory part of the stored name, and names that are
                ' empty or are "." or ".." are refused because they do not name a file.
                Dim strFileName As String = System.IO.Path.GetFileName(Attachment.FileName)
                If strFileName = "" Or strFileName = "." Or strFileName = ".." Then
                    MsgBox("Unable to view this attachment...")
                    Exit Sub
                End If
                ' The combined path is normalized, and its folder must equal the MMTemp folder
                ' itself, ignoring case, so the bytes are only ever written directly inside
                ' MMTemp.
                Dim strCandidate As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(strTempDirectory, strFileName))
                If Not String.Equals(System.IO.Path.GetDirectoryName(strCandidate), System.IO.Path.GetFullPath(strTempDirectory), StringComparison.OrdinalIgnoreCase) Then
                    MsgBox("Unable to view this attachment...")
                    Exit Sub
                End If
                strTempPath = strCandidate

                ' FileMode.Create overwrites an earlier copy of the same name left in MMTemp.
                Dim objBinaryWriter As IO.BinaryWriter = New System.IO.BinaryWriter(IO.File.Open(strTempPath, System.IO.FileMode.Create))
                objBinaryWriter.Write(Attachment.Image)
                objBinaryWriter.Close()

                'Program to execute this attachment
                OpenWithAssociatedProgram(strTempPath)
            Catch
                'No program to execute this attached found, open with notepad...
                Try
                    ' An empty path means nothing was written, so this jumps straight to the
                    ' failure message instead of opening Notepad on nothing.
                    If strTempPath = "" Then Throw New System.IO.IOException()
                    System.Diagnostics.Process.Start("Notepad.exe", strTempPath)
                Catch
                    MsgBox("Unable to view this attachment...")
                End Try
            End Try
        Else
            MsgBox("No attachment selected...")
        End If

    End Sub

    Private Sub mnuCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCopy.Click

        If lstAttachments.SelectedIndex >= 0 Then
            Dim Attachment As Attachment
            Attachment.FileName = ""
            Dim BArray As Byte() = New Byte() {Val("")}
            Attachment.Image = BArray

            Try
                Dim strTarget As String = CStr(lstAttachments.Items(lstAttachments.SelectedIndex))
                ' Finds the first attachment whose name matches the selected list text.
                For Each Attachment In aryAttachments
                    If Attachment.FileName = strTarget Then Exit For
                Next

                'Do not want carriage returns or line feeds in file name
                strTarget = strTarget.Replace(vbCr, "")
                strTarget = strTarget.Replace(vbLf, "")

                ' The cleaned name is offered as the default file name, and a cancel leaves
                ' without writing anything.
                Dim objSaveFile As New SaveFileDialog
                objSaveFile.FileName = strTarget
                objSaveFile.InitialDirectory = objSavedProperties.GetString(Application.ProductName, "Last Attachment Directory", "")
                If objSaveFile.ShowDialog() <> DialogResult.OK Then Exit Sub

                Dim objBinaryWriter As IO.BinaryWriter = New System.IO.BinaryWriter(IO.File.Open(objSaveFile.FileName, System.IO.FileMode.Create))
                objBinaryWriter.Write(Attachment.Image)
                objBinaryWriter.Close()

                ' Remembers the folder by removing the file name from the chosen path, so
                ' "C:\Saved\log.txt" with target "log.txt" stores "C:\Saved\".
                objSavedProperties.WriteString(Application.ProductName, "Last Attachment Directory", objSaveFile.FileName.Replace(strTarget, ""))
            Catch
                MsgBox("Unable to copy this attachment...")
            End Try
        Else
            MsgBox("No attachment selected...")
        End If

    End Sub

    Private Sub mnuDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDelete.Click

        If lstAttachments.SelectedIndex >= 0 Then
            Dim Attachment As Attachment
            Attachment.FileName = ""
            Dim BArray As Byte() = New Byte() {Val("")}
            Attachment.Image = BArray

            Dim i As Integer
            Try
                Dim Target As String = CStr(lstAttachments.Items(lstAttachments.SelectedIndex))
                ' After this loop, i is the index of the first attachment whose name matches the
                ' selected text, and Attachment holds that entry for the confirmation prompt.
                For i = 0 To aryAttachments.Count - 1
                    Attachment = aryAttachments(i)
                    If Attachment.FileName = Target Then Exit For
                Next
            Catch
                MsgBox("Unable to delete this attachment...")
            End Try

            ' Removal happens only when the user answers Yes, and the list is rebuilt afterwards
            ' so the display matches aryAttachments again.
            If MsgBox("Confirm deletion of " & Attachment.FileName, MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                'Delete attachment from attachment array
                aryAttachments.RemoveAt(i)
                ShowAttachmentList()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the list box from aryAttachments in list order, so the displayed names line up with
    ''' the lookups done by name in View, Copy and Delete.
    ''' </summary>
    Private Sub ShowAttachmentList()
        ' When View has not supplied a list yet, the list box is left as it is.
        If aryAttachments Is Nothing Then Exit Sub
        If aryAttachments.Count = 0 Then
            lstAttachments.Items.Clear()
            Exit Sub
        End If

        lstAttachments.Items.Clear()
        For Each Attachment As Attachment In aryAttachments
            lstAttachments.Items.Add(Attachment.FileName)
        Next

        ' Selects the first entry so the View, Copy and Delete commands have a selection without a
        ' click.
        If lstAttachments.Items.Count > 0 Then lstAttachments.SetSelected(0, True)
    End Sub

    ''' <summary>
    ''' The form closes whenever it stops being the active window, which also runs FormClosing and
    ''' saves its size and position.
    ''' </summary>
    Private Sub Attachments_FormDeactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        Close()
    End Sub

    Private Sub Attachments_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        objSavedProperties.WriteInteger("Attachments Form", "Top", Me.Top)
        objSavedProperties.WriteInteger("Attachments Form", "Left", Me.Left)
        objSavedProperties.WriteInteger("Attachments Form", "Width", Me.Width)
        objSavedProperties.WriteInteger("Attachments Form", "Height", Me.Height)
    End Sub
End Class
