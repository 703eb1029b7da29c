Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The update check of the main program (its Autoupdate class) against the update server: ten
''' seconds after it is made, it posts its version record to versions.example:8778, then reads
''' /Autoupdate/&lt;product name&gt;/&lt;product name&gt;.dat and compares the version there with this
''' process's own. RequireManualStart keeps it from starting the updater on the test process.
''' </summary>
Public Class AutoupdateTests
    Implements IClassFixture(Of FtpServerFixture)

    Private ReadOnly objFtp As FtpServerFixture

    Public Sub New(ByVal objFixture As FtpServerFixture)
        objFtp = objFixture
    End Sub

    ''' <summary>"newer" and "older" are one major version away from the running one.</summary>
    <Theory>
    <InlineData("newer", True)>
    <InlineData("older", False)>
    <InlineData("no.version", True)>
    Public Sub UpdateCheckComparesTheServersVersionWithItsOwn(ByVal strVersion As String, ByVal blnUpdate As Boolean)
        Dim intMajor As Integer = CInt(Application.ProductVersion.Split("."c)(0))
        If strVersion = "newer" Then strVersion = (intMajor + 1) & ".0"
        If strVersion = "older" Then strVersion = (intMajor - 1) & ".0"
        Dim strFolder As String = Path.Combine(objFtp.Root, "Autoupdate", Application.ProductName)
        Directory.CreateDirectory(strFolder)
        File.WriteAllText(Path.Combine(strFolder, Application.ProductName & ".dat"), strVersion & "|RMS Express.exe?data.bin|120" & vbCrLf)
        strDataDirectory = Path.Combine(Path.GetTempPath, "update-" & Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(strDataDirectory)
        strMyCallsign = "W1TST"

        Using objVersions As New UdpClient(New IPEndPoint(IPAddress.Loopback, 8778))
            objVersions.Client.ReceiveTimeout = 30000
            Dim objUpdate As New Autoupdate With {.RequireManualStart = True}
            Dim objFrom As IPEndPoint = Nothing
            Assert.Equal("00,W1TST," & Application.ProductName & "," & Application.ProductVersion, Text.Encoding.ASCII.GetString(objVersions.Receive(objFrom)))
            Threading.Thread.Sleep(500)
            Assert.True(WaitFor(Function() Not objUpdate.UpdateInProgress))
            Assert.Equal(blnUpdate, objUpdate.UpdateAvailable)
        End Using
        Assert.Empty(Directory.GetFiles(strDataDirectory))
    End Sub

    <Fact>
    Public Sub AManualCheckThatFindsNothingDoesNotLetALaterCheckStartTheUpdater()
        Dim strFolder As String = Path.Combine(objFtp.Root, "Autoupdate", Application.ProductName)
        Directory.CreateDirectory(strFolder)
        File.WriteAllText(Path.Combine(strFolder, Application.ProductName & ".dat"), "0.0|RMS Express.exe|120" & vbCrLf)
        ' The updater the check would start: a script in the program's folder that leaves a mark.
        strExecutionDirectory = Path.Combine(Path.GetTempPath, "program-" & Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar
        strDataDirectory = strExecutionDirectory
        Directory.CreateDirectory(strExecutionDirectory)
        File.WriteAllText(strExecutionDirectory & "Autoupdate.exe", "#!/bin/sh" & vbLf & "touch """ & strExecutionDirectory & "started""" & vbLf)
        Process.Start("chmod", "+x """ & strExecutionDirectory & "Autoupdate.exe""").WaitForExit()

        Using objVersions As New UdpClient(New IPEndPoint(IPAddress.Loopback, 8778))
            objVersions.Client.ReceiveTimeout = 30000
            Dim objFrom As IPEndPoint = Nothing
            Dim objUpdate As New Autoupdate With {.RequireManualStart = True}
            objUpdate.StartManualTest()
            objVersions.Receive(objFrom)
            Threading.Thread.Sleep(500)
            Assert.True(WaitFor(Function() Not objUpdate.UpdateInProgress))
            Assert.False(objUpdate.UpdateAvailable)

            ' A newer version, found by the next timed check.
            File.WriteAllText(Path.Combine(strFolder, Application.ProductName & ".dat"), "999.0|RMS Express.exe|120" & vbCrLf)
            CType(GetType(Autoupdate).GetProperty("tmrTestForNewCode", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(objUpdate, Nothing), Timers.Timer).Interval = 1
            objVersions.Receive(objFrom)
            Threading.Thread.Sleep(500)
            Assert.True(WaitFor(Function() Not objUpdate.UpdateInProgress))
            Assert.True(objUpdate.UpdateAvailable)
            Threading.Thread.Sleep(1000)
            Assert.False(File.Exists(strExecutionDirectory & "started"))
        End Using
    End Sub

End Class
