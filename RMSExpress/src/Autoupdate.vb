Option Compare Text
Option Strict On
Option Explicit On

Public Class Autoupdate

    ''' <summary>
    ''' Acts as a one-shot timer, because the constructor turns AutoReset off, so every path that
    ''' wants another check has to call Start again.
    ''' </summary>
    Dim WithEvents tmrTestForNewCode As New Timers.Timer
    ''' <summary>
    ''' WithEvents lets EndTransfer receive OnEndTransfer from each new Ftp object that Download
    ''' assigns here.
    ''' </summary>
    Dim WithEvents objFTP As nsoftware.IPWorks.Ftp

    Dim strFtpPath As String
    ''' <summary>
    ''' Pipe-separated fields from the downloaded .dat file: field 0 is the offered version, and
    ''' fields 1 and 2 are passed on by StartAutoupdate.
    ''' </summary>
    Dim strVersionData() As String
    Dim thrAutoupdate As Threading.Thread

    ''' <summary>
    ''' Set by EndTransfer on the component's event and polled by Download to tell when the transfer
    ''' has finished.
    ''' </summary>
    Dim blnDownloadComplete As Boolean

    ''' <summary>
    ''' When True, a newer version is only recorded in blnNewUpdateAvailable and the updater starts
    ''' only after StartManualTest; otherwise it starts as soon as a newer version is found.
    ''' </summary>
    Dim blnRequireManualStart As Boolean
    Dim blnManualStart As Boolean
    Dim blnNewUpdateAvailable As Boolean

    ''' <summary>
    ''' Runs on its own below-normal thread started by StartAutoupdateThread, and skips the check
    ''' while blnSessionActive is set.
    ''' </summary>
    Private Sub AutoupdateThread()

        'Autoupdate thread started
        'Test for available updates

        If Not blnSessionActive Then

            'Test for new update available
            Dim strVersion As String = GetVersionData()
            If IsNewVersion(strVersion) Then
                'New update is available
                blnNewUpdateAvailable = True
                If (Not blnRequireManualStart) Or (blnManualStart) Then StartAutoupdate()
            End If
            ' Each manual request is used once, so later timed checks go back to following
            ' RequireManualStart.
            blnManualStart = False

        End If

        'Autoupdate thread ending
        'Test again in two hours
        tmrTestForNewCode.Interval = 1000 * 60 * 60 * 2
        ' Clearing the field lets StartAutoupdateThread create a new thread next time and makes
        ' UpdateInProgress report False.
        thrAutoupdate = Nothing
        tmrTestForNewCode.Start()

    End Sub

    Private Function Download(ByVal strRemotePath As String, ByVal strRemoteFile As String, ByVal strLocalPath As String) As Boolean

        ' Each download uses a fresh component, and the previous one, if any, is disposed first.
        If Not (objFTP Is Nothing) Then objFTP.Dispose()
        objFTP = New nsoftware.IPWorks.Ftp

        Try
            objFTP.Passive = True
            objFTP.TransferMode = nsoftware.IPWorks.FtpTransferModes.tmBinary

            objFTP.User = "Autoupdate"
            objFTP.Password = "<ftp-password>"
            objFTP.RemoteHost = "autoupdate.example"
            objFTP.RemotePort = 8777

            objFTP.LocalFile = strLocalPath
            objFTP.RemoteFile = strRemoteFile    'Remote path/file is handled by FTP logon message
            objFTP.RemotePath = strRemotePath

            objFTP.Logon()

            ' When the remote file is missing, the session is closed and False is returned without
            ' downloading.
            If Not objFTP.FileExists Then
                objFTP.Logoff()
                objFTP.Dispose()
                objFTP = Nothing
                Return False
            End If

            blnDownloadComplete = False
            objFTP.Download()

            ' Records the start time; the loop gives up once more than five minutes have passed,
            ' polling every 100 ms, and leaves at once when the program is closing.
            Dim dttFTPTimeout As Date = Now()

            While Not blnDownloadComplete
                If blnProgramClosing Then
                    Return False
                End If
                If dttFTPTimeout < Now.AddMinutes(-5) Then
                    objFTP.Logoff()
                    objFTP.Dispose()
                    Return False
                End If
                System.Threading.Thread.Sleep(100)
            End While

            objFTP.Logoff()
            objFTP.Dispose()
            objFTP = Nothing

            Return True

        Catch
            objFTP.Dispose()
            objFTP = Nothing
            blnDownloadComplete = False
            Return False
        End Try

    End Function

    Private Sub EndTransfer(ByVal sender As Object, ByVal e As nsoftware.IPWorks.FtpEndTransferEventArgs) Handles objFTP.OnEndTransfer

        blnDownloadComplete = True

    End Sub

    Private Function GetVersionData() As String

        Try

            Dim strFileName As String = Application.ProductName
            strFtpPath = "/Autoupdate/" & strFileName & "/"

            ' Deletes any old copy first so ReadAllText can only see a freshly downloaded file;
            ' the file is deleted again after it is read.
            If System.IO.File.Exists(strDataDirectory & strFileName & ".dat") Then System.IO.File.Delete(strDataDirectory & strFileName & ".dat")
            If Download(strFtpPath, strFileName & ".dat", strDataDirectory & strFileName & ".dat") Then

                'New Autoupdate
                strVersionData = My.Computer.FileSystem.ReadAllText(strDataDirectory & strFileName & ".dat").Split("|"c)
                System.IO.File.Delete(strDataDirectory & strFileName & ".dat")

                Return strVersionData(0)

            Else
                Return ""
            End If

        Catch
            Return ""
        End Try

    End Function

    Private Function IsNewVersion(ByVal strVersion As String) As Boolean

        If strVersion = "" Then Return False

        Dim strThisVersion() As String = Application.ProductVersion.Split("."c)
        Dim strNewVersion() As String = strVersion.Split("."c)
        Dim i As Integer
        Dim blnIsNewVersion As Boolean

        Try
            For i = 0 To strThisVersion.Length - 1

                If CInt(strNewVersion(i)) > CInt(strThisVersion(i)) Then
                    blnIsNewVersion = True
                    Exit For
                ElseIf CInt(strNewVersion(i)) < CInt(strThisVersion(i)) Then
                    blnIsNewVersion = False
                    Exit For
                End If

            Next
        Catch
            blnIsNewVersion = True
        End Try

        Return blnIsNewVersion

    End Function

    Public Sub New()

        tmrTestForNewCode.AutoReset = False
        ' The first check runs ten seconds after construction, and later intervals are set by
        ' whichever path restarts the timer.
        tmrTestForNewCode.Interval = 10000

        tmrTestForNewCode.Start()

    End Sub

    Private Sub OnTestForNewCode(ByVal s As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrTestForNewCode.Elapsed

        ' Aborts a check thread that is still running before starting a new one.
        If Not (thrAutoupdate Is Nothing) Then thrAutoupdate.Abort()
        thrAutoupdate = Nothing

        If Not blnSessionActive Then

            PostVersionRecord()
            StartAutoupdateThread()

            ' 2 Hour timer between checks
            tmrTestForNewCode.Interval = 1000 * 60 * 60 * 2
            tmrTestForNewCode.Start()

        Else

            ' 10 Minute timer between checks
            tmrTestForNewCode.Interval = 1000 * 60 * 10
            tmrTestForNewCode.Start()

        End If

    End Sub

    Sub PostVersionRecord()

        Try
            Using objIpwPostVersion As New nsoftware.IPWorks.Udpport

                objIpwPostVersion.RemoteHost = "versions.example"
                objIpwPostVersion.RemotePort = 8778

                objIpwPostVersion.AcceptData = False
                objIpwPostVersion.Active = True

                ' Sends one UDP datagram of the form "00,callsign,product,version", and any
                ' network error is ignored.
                objIpwPostVersion.Send(GetBytes("00," & strMyCallsign & "," & Application.ProductName & "," & Application.ProductVersion))
                objIpwPostVersion.Active = False
            End Using

        Catch

        End Try

    End Sub

    Public Property RequireManualStart() As Boolean
        Get
            Return blnRequireManualStart
        End Get
        Set(ByVal Value As Boolean)
            blnRequireManualStart = Value
        End Set
    End Property

    Private Function StartAutoupdate() As Boolean

        Dim strParameters As String
        Try
            'Get current process PID and pass to Autoupdate so it can shut us down when the autoupdate
            'occurs...

            Dim objCurrentProcess As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess()
            Dim strPID As String = objCurrentProcess.Id.ToString()

            ' Removes the line ending that the .dat file leaves on its last field before that
            ' field is passed as a parameter.
            strVersionData(2) = strVersionData(2).Replace(vbCrLf, "")
            ' The parameter string is pipe-separated: executable path, field 1, field 2, a blank
            ' field, this process's PID, then a trailing pipe.
            strParameters = Application.ExecutablePath _
                & "|" & strVersionData(1) _
                & "|" & strVersionData(2) _
                & "| |" & strPID & "|"
        Catch
            Return False
        End Try

        'Start Autoupdate Exe
        Try
            ' Backslashes are changed to the platform's directory separator before the updater is
            ' launched, and a launch failure returns False.
            System.Diagnostics.Process.Start((strExecutionDirectory & "Autoupdate.exe").Replace("\"c, IO.Path.DirectorySeparatorChar), strParameters)
            Return True
        Catch
            Return False
        End Try

    End Function

    Private Sub StartAutoupdateThread()

        ' At most one check thread runs at a time, because a new thread is created only after the
        ' previous one has cleared the field.
        If thrAutoupdate Is Nothing Then
            thrAutoupdate = New Threading.Thread(AddressOf AutoupdateThread)
            thrAutoupdate.Priority = Threading.ThreadPriority.BelowNormal
            thrAutoupdate.Start()
        End If

    End Sub

    Public Sub StartManualTest()

        blnManualStart = True

        tmrTestForNewCode.Stop()
        ' A 1 ms interval makes the timer fire almost at once, and blnManualStart lets the updater
        ' start even when RequireManualStart is set.
        tmrTestForNewCode.Interval = 1
        tmrTestForNewCode.Start()

    End Sub

    Public ReadOnly Property UpdateAvailable As Boolean
        Get
            Return blnNewUpdateAvailable
        End Get
    End Property

    Public ReadOnly Property UpdateInProgress As Boolean
        Get
            Return Not (thrAutoupdate Is Nothing)
        End Get
    End Property

End Class
