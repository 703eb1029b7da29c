Imports System.IO
Imports nsoftware.IPWorks

''' <summary>
''' Downloads one file over FTP and reports whether the transfer ended within a timeout. Completion
''' is signalled by OnEndFTPTransfer setting blnDownloadComplete.
''' </summary>
Public Class FTPClient

    Private WithEvents objFTP As Ftp
    Private blnDownloadComplete As Boolean

    Public Sub New()
        objFTP = New Ftp
        AddHandler objFTP.OnEndTransfer, AddressOf OnEndFTPTransfer
    End Sub

    Public Function Download(ByVal strRemotePath As String, ByVal strRemoteFile As String, ByVal strLocalPath As String, ByVal intTimeout As Integer) As Boolean

        Try
            ' Creates the folder part of the local path. Any failure is ignored, including a path
            ' with no "\", where Substring throws.
            Directory.CreateDirectory(strLocalPath.Substring(0, strLocalPath.LastIndexOf("\")))
        Catch
        End Try

        blnDownloadComplete = False

        Try
            objFTP.Passive = True
            objFTP.TransferMode = FtpTransferModes.tmBinary
            objFTP.User = "Autoupdate"
            objFTP.Password = "YOUR_FTP_PASSWORD"
            objFTP.RemoteHost = "autoupdate.example"
            objFTP.RemotePort = 8777
            objFTP.LocalFile = strLocalPath
            objFTP.RemoteFile = strRemoteFile
            objFTP.RemotePath = strRemotePath
            objFTP.Logon()
            objFTP.Download()

            ' Pumps DoEvents until the end-transfer event fires or intTimeout seconds pass; with
            ' 30, a transfer still running after 30 s returns False.
            Dim dttTimeout As Date = Now.AddSeconds(intTimeout)
            While Not blnDownloadComplete And Now < dttTimeout
                objFTP.DoEvents()
            End While

            Dim blnResult As Boolean = blnDownloadComplete
            objFTP.Logoff()
            ' The component is disposed on every exit path, so each instance performs one
            ' download.
            objFTP.Dispose()
            Return blnResult

        Catch
            ' Logoff and Dispose each get their own Try, so a failure in one still lets the other
            ' run before False is returned.
            Try
                objFTP.Logoff()
            Catch
            End Try
            Try
                objFTP.Dispose()
            Catch
            End Try
            Return False
        End Try

    End Function

    Private Sub OnEndFTPTransfer(ByVal sender As Object, ByVal e As FtpEndTransferEventArgs)
        blnDownloadComplete = True
    End Sub

End Class
