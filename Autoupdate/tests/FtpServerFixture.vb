''' <summary>
''' Serves a fresh folder by FTP on 127.0.0.1:8777 (Debian's pyftpdlib, stubs/ftp/ftpserver.py),
''' where the updater finds "autoupdate.example" through /etc/hosts.
''' </summary>
Public Class FtpServerFixture
    Implements IDisposable

    ''' <summary>
    ''' A fresh root per fixture, so tests never see files from an earlier run.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ftp-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly objServer As Process

    Public Sub New()
        Directory.CreateDirectory(Root)
        ' The server script sits five folders above the test binaries.
        Dim strScript As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "ftp", "ftpserver.py"))
        objServer = Process.Start(New ProcessStartInfo("/usr/bin/python3", """" & strScript & """ """ & Root & """") With {.UseShellExecute = False})
        Dim dtmStart As Date = Now
        ' Retries every 200 ms until a connection succeeds. After 20 s the last connection error
        ' is rethrown.
        Do
            Threading.Thread.Sleep(200)
            Try
                Using objClient As New Net.Sockets.TcpClient("127.0.0.1", 8777)
                End Using
                Exit Do
            Catch ex As Exception
                If Now.Subtract(dtmStart).TotalSeconds > 20 Then Throw
            End Try
        Loop
        ' If another program holds the port, the connection succeeds but this server has exited.
        If objServer.HasExited Then Throw New InvalidOperationException("The FTP server did not start (is port 8777 taken?)")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not objServer.HasExited Then objServer.Kill()
    End Sub
End Class
