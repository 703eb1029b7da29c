Option Compare Text
Imports System.IO
Imports nsoftware.IPWorks

Public Class Main
    ''' <summary>
    ''' The fourth field of the argument string, trimmed; the restarted target gets it back with
    ''' "#AU#" appended.
    ''' </summary>
    Dim strCommandLine As String
    ''' <summary>
    ''' Reset before each file's Download and set by OnEndTransfer, so after the loop it only tells
    ''' whether the last file's transfer ended.
    ''' </summary>
    Dim blnDownloadComplete As Boolean
    ''' <summary>
    ''' The caller's expected total in kilobytes; the label and progress bar compare bytes against
    ''' this value times 1024.
    ''' </summary>
    Dim intKBytesToDownload As Integer
    ''' <summary>
    ''' Sum of the final byte counts of the files already finished, added to in OnEndTransfer.
    ''' </summary>
    Dim intTotalBytesDownloaded As Integer
    ''' <summary>
    ''' Byte count OnTransfer reports for the file now downloading; added to the total when that
    ''' file ends.
    ''' </summary>
    Dim intBytesDownloaded As Integer
    Private WithEvents objFTP As nsoftware.IPWorks.Ftp
    ''' <summary>
    ''' Activated fires each time the form regains focus, so this flag lets the update run only on
    ''' the first activation.
    ''' </summary>
    Dim blnStarted As Boolean


    Private Sub Main_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Dim strBuf() As String
        Dim strDownloads() As String
        Dim strFileName As String
        Dim strDirName As String
        Dim strDownloadDirName As String
        Dim strPath As String
        Dim strFolder As String
        Dim strTargetProcessIDText As String
        Dim i As Integer
        Dim objProcess As Process
        If blnStarted Then Exit Sub
        blnStarted = True
        ' The window is shown and painted before the blocking download, which runs on the UI
        ' thread.
        Me.Show()
        Application.DoEvents()
        Try
            ' With no argument the program logs, tells the user, and End stops the process at
            ' once.
            If Command() = "" Then
                WriteLog("Version " & System.Windows.Forms.Application.ProductVersion & " Started without a command line argument")
                MsgBox("Autoupdate may only be called from an another application program...", MsgBoxStyle.Information, Application.ProductName & " " & Application.ProductVersion)
                End
            End If
            WriteLog(Application.ProductName & " ver " & Application.ProductVersion & _
                     " Started with parameter string: " & Command())
            ' Fields are "exe path|file?file?...|kilobytes|command line|process id". With fewer
            ' than five fields, strBuf(4) throws and the Catch below ends the program.
            strBuf = Split(Command(), "|")
            strPath = strBuf(0)
            strTargetProcessIDText = strBuf(4)
            strFileName = Path.GetFileName(strPath)
            ' Removes the file name from the path and keeps the trailing separator, so
            ' "/t/Target.exe" gives "/t/".
            strDirName = strPath.Replace(strFileName, "")
            strDownloadDirName = strDirName & "Download" & Path.DirectorySeparatorChar
            ' The download folder is emptied first, so only files from this run can be swapped in.
            If Directory.Exists(strDownloadDirName) Then Directory.Delete(strDownloadDirName, True)
            Directory.CreateDirectory(strDownloadDirName)
            Me.Text = Application.ProductName & ": " & strFileName
            ' "Target.exe" gives the remote folder "/Autoupdate/Target/".
            strFolder = "/Autoupdate/" & strFileName.Replace(".exe", "/")

            strDownloads = Split(strBuf(1), "?")
            ' The text is converted to Integer implicitly; text that is no number throws and is
            ' handled by the Catch below.
            intKBytesToDownload = strBuf(2)
            lblStatus.Text = "Downloading 0 / " & (intKBytesToDownload * 1024).ToString & " bytes"
            strCommandLine = strBuf(3).Trim
        Catch
            ' Any failure while reading the arguments is logged with the raw string, and End stops
            ' the process before anything is downloaded.
            WriteLog(".dat file or parameter error!...ending" & vbCrLf & _
                     "Parameters:" & vbCr & Command())
            End ' Something bad happend... Very bad
        End Try


        Me.Show()
        Try
            ' One passive, binary session downloads every listed file into the download folder
            ' under the same name. Download blocks until the file is done, while the events below
            ' update the progress.
            objFTP = New nsoftware.IPWorks.Ftp

            objFTP.Passive = True
            objFTP.TransferMode = FtpTransferModes.tmBinary
            objFTP.User = "Autoupdate"
            objFTP.Password = "YOUR_FTP_PASSWORD"
            objFTP.RemoteHost = "autoupdate.example"
            objFTP.RemotePath = strFolder
            objFTP.RemotePort = 8777 'FTP port
            objFTP.Logon()

            ' If any Download throws, for example because the server lacks a file, the Catch ends
            ' the program before anything is renamed. Files fetched before that stay in the
            ' download folder.
            For i = 0 To strDownloads.Length - 1
                blnDownloadComplete = False

                objFTP.LocalFile = strDownloadDirName & strDownloads(i)
                objFTP.RemoteFile = strDownloads(i)
                objFTP.Download()
            Next i
            objFTP.Logoff()
            objFTP.Dispose()
        Catch
            If objFTP IsNot Nothing Then objFTP.Dispose()
            WriteLog("Unable to download files")
            WriteLog(Err.Description)
            End
        End Try

        ' When the last transfer did not report its end, the target is neither asked to close nor
        ' waited for, and the swap below still runs.
        If blnDownloadComplete Then

            ' A process id of "0000" marks a test download. The message is shown and the files
            ' stay in the download folder untouched.
            If strTargetProcessIDText <> "0000" Then
                Try
                    ' The id text is converted to Integer implicitly. GetProcessById throws
                    ' ArgumentException when no process has that id, which means the target is
                    ' already gone.
                    objProcess = Process.GetProcessById(strTargetProcessIDText)
                Catch ex As ArgumentException
                    objProcess = Nothing ' The target has already exited
                End Try

                If objProcess IsNot Nothing Then
                    objProcess.CloseMainWindow()
                    ' Mono does not wait on a process it did not start, so this polls for up to 60 s.
                    For i = 1 To 600
                        If objProcess.WaitForExit(100) Then Exit For
                        Threading.Thread.Sleep(100)
                    Next i
                    ' A target still running after the wait is left alone: closing the form ends
                    ' the program without swapping any file.
                    If Not objProcess.HasExited Then
                        Me.Close()
                        Exit Sub
                    End If
                End If

            Else
                MsgBox("Test download complete")
                Me.Close()
                Exit Sub
            End If


        End If
        Try
            ' The running executable is moved to ".old" before the new files come in. If that
            ' fails, the program ends with nothing replaced.
            If System.IO.File.Exists(strPath & ".old") Then
                System.IO.File.Delete(strPath & ".old")
            End If
            System.IO.File.Move(strPath, strPath & ".old")
        Catch
            WriteLog("Unable to rename existing .exe file to .exe.old")
            End
        End Try
        ' Each current file is kept as ".old" (an earlier ".old" is deleted first), then the
        ' downloaded copy is moved in. The executable was already renamed above, so its
        ' File.Exists check is False here.
        For i = 0 To strDownloads.Length - 1
            If File.Exists(strDirName & strDownloads(i)) Then
                If File.Exists(strDirName & strDownloads(i) & ".old") Then File.Delete(strDirName & strDownloads(i) & ".old")
                File.Move(strDirName & strDownloads(i), strDirName & strDownloads(i) & ".old")
            End If

            If File.Exists(strDownloadDirName & strDownloads(i)) Then
                File.Move(strDownloadDirName & strDownloads(i), strDirName & strDownloads(i))
                WriteLog("File: " & strDownloads(i) & " Updated")
            End If
        Next i
        ' Any downloaded file left over is removed with the folder.
        If Directory.Exists(strDownloadDirName) Then Directory.Delete(strDownloadDirName, True)

        ' With an empty fourth field, the target is started with just "#AU#".
        Process.Start(strPath, strCommandLine & "#AU#")
        WriteLog("Process " & strPath & _
                 " restarted with command line: " & strCommandLine & "#AU#")
        Me.Close()
    End Sub

    ''' <summary>
    ''' End stops the whole process, so every Me.Close in Main_Activated ends the program.
    ''' </summary>
    Private Sub Main_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        End
    End Sub
    ''' <summary>
    ''' Raised once per finished file. Adding the file's last count keeps the total right for the
    ''' next file.
    ''' </summary>
    Private Sub objFTP_OnEndTransfer(ByVal sender As Object, ByVal e As nsoftware.IPWorks.FtpEndTransferEventArgs) Handles objFTP.OnEndTransfer
        blnDownloadComplete = True
        intTotalBytesDownloaded += intBytesDownloaded
        WriteLog("File: " & objFTP.LocalFile & " Downloaded.")
    End Sub


    Private Sub objFTP_OnTransfer(ByVal sender As Object, ByVal e As nsoftware.IPWorks.FtpTransferEventArgs) Handles objFTP.OnTransfer
        intBytesDownloaded = e.BytesTransferred
        ' Example: after files of 40001 and 9001 bytes with 60 given by the caller, this reads
        ' "Downloading 49002 / 61440 bytes".
        lblStatus.Text = "Downloading " & CStr(intTotalBytesDownloaded + intBytesDownloaded) & " / " & (intKBytesToDownload * 1024).ToString & " bytes"
        Try
            ' 49002 / 61440 * 100 is about 79.76, which becomes 80. A value the bar rejects, such
            ' as one above its maximum when the caller's size is too small, is ignored.
            prgDownload.Value = ((intTotalBytesDownloaded + intBytesDownloaded) / (intKBytesToDownload * 1024)) * 100
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Appends a line with a UTC timestamp to Logs\&lt;product name&gt;.log beside the executable,
    ''' creating the folder if needed. Any exception is swallowed, so logging can never stop an
    ''' update.
    ''' </summary>
    Private Sub WriteLog(ByVal strData As String)
        Dim objLogWriter As StreamWriter
        Dim strPath As String
        If strData Is Nothing Or strData = "" Then Exit Sub
        Try
            strPath = System.Windows.Forms.Application.StartupPath & "\Logs"
            If Not Directory.Exists(strPath) Then Directory.CreateDirectory(strPath)
            strPath = strPath & "\" & Application.ProductName & ".log"
            objLogWriter = New StreamWriter(strPath, True)
            objLogWriter.WriteLine(TimestampEx() & "  " & strData)
            objLogWriter.Flush()
            objLogWriter.Close()
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Only logs the error; a failed Download also throws, and Main_Activated handles that.
    ''' </summary>
    Private Sub objFTP_OnError(ByVal sender As Object, ByVal e As FtpErrorEventArgs) Handles objFTP.OnError
        WriteLog("Autoupdate FTP Error: " & e.ErrorCode.ToString & "/" & e.Description)
    End Sub

    Private Sub Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub
End Class
