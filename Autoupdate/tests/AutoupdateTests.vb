''' <summary>
''' Each test starts Autoupdate.exe as its caller does (mono, the argument string as one command
''' line) from a folder of its own, against a target folder of its own.
''' </summary>
Public Class AutoupdateTests
    Implements IClassFixture(Of FtpServerFixture)

    ''' <summary>
    ''' The class fixture shares one FTP server among all tests in this class.
    ''' </summary>
    Private ReadOnly objFtp As FtpServerFixture
    ''' <summary>
    ''' Field initializers run for each test's own instance, so every test gets fresh, uniquely
    ''' named folders.
    ''' </summary>
    Private ReadOnly strUpdaterDir As String = NewFolder("updater")
    Private ReadOnly strTargetDir As String = NewFolder("target")
    Private ReadOnly strBinDir As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' The updater writes its log under its own startup path, so a private copy keeps each test's
    ''' log in strUpdaterDir\Logs.
    ''' </summary>
    Public Sub New(ByVal objFixture As FtpServerFixture)
        objFtp = objFixture
        For Each strFile As String In {"Autoupdate.exe", "nsoftware.IPWorks.dll"}
            File.Copy(Path.Combine(strBinDir, strFile), Path.Combine(strUpdaterDir, strFile))
        Next
    End Sub

    Private Shared Function NewFolder(ByVal strName As String) As String
        ' The "N" format gives 32 hex digits without hyphens, so the folder name is unique and
        ' contains no spaces.
        Dim strPath As String = Path.Combine(Path.GetTempPath(), strName & "-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(strPath)
        Return strPath
    End Function

    ''' <summary>Puts the files of an update on the server, in the folder the updater asks for.</summary>
    Private Sub Publish(ByVal strTargetName As String, ByVal dicFiles As Dictionary(Of String, Byte()))
        ' Same layout as the updater's remote folder: target "Target" is served from
        ' /Autoupdate/Target/.
        Dim strFolder As String = Path.Combine(objFtp.Root, "Autoupdate", strTargetName)
        Directory.CreateDirectory(strFolder)
        For Each kvp In dicFiles
            File.WriteAllBytes(Path.Combine(strFolder, kvp.Key), kvp.Value)
        Next
    End Sub

    Private Function StartUpdater(ByVal strArguments As String) As Process
        ' Only the path is quoted. The arguments follow unquoted, so the updater reads the whole
        ' pipe-separated string as its command line.
        Return Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(strUpdaterDir, "Autoupdate.exe") & """ " & strArguments) With {.UseShellExecute = False})
    End Function

    Private Shared Function ReadLog(ByVal strFolder As String) As String
        Dim strLog As String = Path.Combine(strFolder, "Logs", "Autoupdate.log")
        ' A missing log gives "", so assertions on it fail with their message and do not throw.
        Return If(File.Exists(strLog), File.ReadAllText(strLog), "")
    End Function

    Private Shared Function WaitFor(ByVal fnCondition As Func(Of Boolean), ByVal intSeconds As Integer) As Boolean
        Dim dtmStart As Date = Now
        ' Polls every 200 ms until the condition holds or time runs out, then checks once more, so
        ' a condition met at the deadline still counts.
        While Now.Subtract(dtmStart).TotalSeconds < intSeconds
            If fnCondition() Then Return True
            Threading.Thread.Sleep(200)
        End While
        Return fnCondition()
    End Function

    ''' <summary>Returns the names of the windows (Mono names each control's window by its text).</summary>
    Private Shared Function WindowNames(ByVal strPattern As String) As String
        ' getwindowname %@ prints the names of all matching windows. Standard output is read to
        ' the end before WaitForExit, so the child cannot block on a full pipe.
        Dim objXdotool As Process = Process.Start(New ProcessStartInfo("xdotool", "search --name """ & strPattern & """ getwindowname %@") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        Dim strOut As String = objXdotool.StandardOutput.ReadToEnd()
        objXdotool.WaitForExit()
        Return strOut
    End Function

    Private Shared Sub PressReturn()
        ' Sends Return to the focused window, which dismisses a message box.
        Process.Start(New ProcessStartInfo("xdotool", "key Return") With {.UseShellExecute = False}).WaitForExit()
    End Sub

    <Fact>
    Public Sub DownloadsSwapsInTheFilesAndRestartsTheTarget()
        ' The new "Target.exe" is the updater itself, so the restarted target writes its own log.
        ' That proves the restart.
        Dim bytNewExe As Byte() = File.ReadAllBytes(Path.Combine(strBinDir, "Autoupdate.exe"))
        Dim bytNewLib As Byte() = File.ReadAllBytes(Path.Combine(strBinDir, "nsoftware.IPWorks.dll"))
        ' 70001 bytes from a fixed seed, enough to take several transfer events.
        Dim bytNewData(70000) As Byte
        Call New Random(7).NextBytes(bytNewData)
        Publish("Target", New Dictionary(Of String, Byte()) From {{"Target.exe", bytNewExe}, {"nsoftware.IPWorks.dll", bytNewLib}, {"data.bin", bytNewData}})
        Dim strTarget As String = Path.Combine(strTargetDir, "Target.exe")
        File.WriteAllText(strTarget, "old exe")
        File.WriteAllText(Path.Combine(strTargetDir, "data.bin"), "old data")

        ' The running target: the updater asks it to close and waits for it to exit.
        Dim objTarget As Process = Process.Start(New ProcessStartInfo("sleep", "120") With {.UseShellExecute = False})
        ' Kilobytes: total bytes divided by 1024 with integer division, plus one. The fourth field
        ' is a single space, which the updater trims to an empty command line.
        Dim objUpdater As Process = StartUpdater(strTarget & "|Target.exe?nsoftware.IPWorks.dll?data.bin|" & CStr((bytNewExe.Length + bytNewLib.Length + bytNewData.Length) \ 1024 + 1) & "| |" & objTarget.Id & "|")

        Assert.True(objUpdater.WaitForExit(60000), "the updater did not end")
        Assert.True(objTarget.HasExited, "the target was not closed")
        Dim strLog As String = ReadLog(strUpdaterDir)
        For Each strFile As String In {"Target.exe", "nsoftware.IPWorks.dll", "data.bin"}
            ' The updater logs its local file path, which runs through the Download folder.
            Assert.Contains("Download" & Path.DirectorySeparatorChar & strFile & " Downloaded.", strLog)
            Assert.Contains("File: " & strFile & " Updated", strLog)
        Next
        Assert.Equal(bytNewExe, File.ReadAllBytes(strTarget))
        Assert.Equal(bytNewData, File.ReadAllBytes(Path.Combine(strTargetDir, "data.bin")))
        ' The ".old" files hold the previous contents, showing the rename came before the swap.
        Assert.Equal("old exe", File.ReadAllText(strTarget & ".old"))
        Assert.Equal("old data", File.ReadAllText(Path.Combine(strTargetDir, "data.bin.old")))
        ' The download folder is removed after the swap.
        Assert.False(Directory.Exists(Path.Combine(strTargetDir, "Download")))
        ' The new Target.exe (an updater itself) logs the command line it was restarted with.
        Assert.True(WaitFor(Function() ReadLog(strTargetDir).Contains("Started with parameter string: #AU#"), 30), ReadLog(strTargetDir))
    End Sub

    <Fact>
    Public Sub ATargetThatHasAlreadyExitedIsStillUpdated()
        Dim bytNewExe As Byte() = File.ReadAllBytes(Path.Combine(strBinDir, "Autoupdate.exe"))
        Publish("Gone", New Dictionary(Of String, Byte()) From {{"Gone.exe", bytNewExe}})
        Dim strTarget As String = Path.Combine(strTargetDir, "Gone.exe")
        File.WriteAllText(strTarget, "old exe")
        File.Copy(Path.Combine(strBinDir, "nsoftware.IPWorks.dll"), Path.Combine(strTargetDir, "nsoftware.IPWorks.dll"))
        ' "true" exits at once, so its id then names no running process, and the updater goes
        ' straight to the swap.
        Dim objTarget As Process = Process.Start(New ProcessStartInfo("true") With {.UseShellExecute = False})
        objTarget.WaitForExit()

        ' Gone.exe is the updater itself, which is why the library was copied beside it.
        Dim objUpdater As Process = StartUpdater(strTarget & "|Gone.exe|" & CStr(bytNewExe.Length \ 1024 + 1) & "| |" & objTarget.Id & "|")
        Assert.True(objUpdater.WaitForExit(60000), "the updater did not end")
        Assert.Contains("File: Gone.exe Updated", ReadLog(strUpdaterDir))
        Assert.Equal(bytNewExe, File.ReadAllBytes(strTarget))
        Assert.Equal("old exe", File.ReadAllText(strTarget & ".old"))
    End Sub

    <Fact>
    Public Sub TestDownloadShowsProgressAndLeavesTheTargetAlone()
        ' 40001 random bytes and 9001 zero bytes.
        Dim bytFirst(40000) As Byte
        Dim bytSecond(9000) As Byte
        Call New Random(3).NextBytes(bytFirst)
        Publish("Probe", New Dictionary(Of String, Byte()) From {{"first.bin", bytFirst}, {"second.bin", bytSecond}})
        Dim strTarget As String = Path.Combine(strTargetDir, "Probe.exe")
        File.WriteAllText(strTarget, "current exe")

        ' 60 kilobytes gives 61440 as the label's total. Process id "0000" asks for a test
        ' download.
        Dim objUpdater As Process = StartUpdater(strTarget & "|first.bin?second.bin|60| |0000|")

        ' The progress label ends at the sum of both files, out of the size the caller gave.
        Dim strProgress As String = "Downloading " & (bytFirst.Length + bytSecond.Length) & " / 61440 bytes"
        ' Mono names a control's window by its text, so the progress label can be found by name.
        Assert.True(WaitFor(Function() WindowNames("^Downloading").Contains(strProgress), 30), WindowNames("^Downloading"))
        ' The button of the "Test download complete" message box.
        Assert.True(WaitFor(Function() WindowNames("^OK$").Contains("OK"), 10))
        PressReturn()
        Assert.True(objUpdater.WaitForExit(20000), "the updater did not end after its message")
        ' A test download leaves the files in the Download folder and never renames the target.
        Assert.Equal(bytFirst, File.ReadAllBytes(Path.Combine(strTargetDir, "Download", "first.bin")))
        Assert.Equal("current exe", File.ReadAllText(strTarget))
        Assert.False(File.Exists(strTarget & ".old"))
    End Sub

    <Fact>
    Public Sub MistakesAreLoggedAndTheProgramEnds()
        ' A bad argument string.
        Dim objUpdater As Process = StartUpdater("nothing-to-split")
        ' One field only, so reading the fifth throws and the updater logs a parameter error.
        Assert.True(objUpdater.WaitForExit(30000))
        Assert.Contains(".dat file or parameter error!...ending", ReadLog(strUpdaterDir))

        ' A file the server does not have: nothing is swapped.
        Publish("Missing", New Dictionary(Of String, Byte()) From {{"present.bin", {1, 2, 3}}})
        Dim strTarget As String = Path.Combine(strTargetDir, "Missing.exe")
        File.WriteAllText(strTarget, "current exe")
        ' absent.bin is not on the server, so its Download fails and the updater ends before
        ' renaming anything.
        objUpdater = StartUpdater(strTarget & "|present.bin?absent.bin|1| |0000|")
        Assert.True(objUpdater.WaitForExit(30000))
        Assert.Contains("Unable to download files", ReadLog(strUpdaterDir))
        Assert.Equal("current exe", File.ReadAllText(strTarget))

        ' No argument: the program says it must be called by another program, and ends.
        objUpdater = StartUpdater("")
        ' With no argument, the updater shows a message box and waits for the OK.
        Assert.True(WaitFor(Function() WindowNames("^OK$").Contains("OK"), 30))
        PressReturn()
        Assert.True(objUpdater.WaitForExit(20000))
        Assert.Contains("Started without a command line argument", ReadLog(strUpdaterDir))
    End Sub
End Class
