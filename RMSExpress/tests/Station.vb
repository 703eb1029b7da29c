''' <summary>
''' The second station of the WINMOR session test, in a process of its own: "RMSExpress.Tests.exe
''' station SUBJECT TO" in a folder holding a copy of the tests and the program, with its settings
''' file (callsign and virtual lines) and PublicPMBOs.txt. It starts the program, files a message
''' with that subject for TO in its Outbox, opens Send/Receive > WINMOR to listen, says READY,
''' and ends once a session has come and gone.
''' </summary>
Public Module Station

    Public Function Main(ByVal strArgs() As String) As Integer
        If strArgs.Length < 3 OrElse strArgs(0) <> "station" Then Return 2
        Dim objProgram As New RunningProgram(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RMS Express.ini")), "")
        Dim frmMain As Main = objProgram.MainForm
        Dim objMessage As New RMS_Express.Message
        objMessage.Sender = strMyCallsign
        objMessage.Source = strMyCallsign
        objMessage.AddAddress(strArgs(2))
        objMessage.Subject = strArgs(1)
        objMessage.Body = "Over the air from " & strMyCallsign
        objMessage.MessageDate = Date.UtcNow
        OnUI(frmMain, Sub() objExpressDatabase.SaveMessage(objMessage, "Outbox"))

        Click(frmMain, "mnuWinmor")
        Dim dlgWinmor As Winmor = WaitForForm(Of Winmor)()
        WaitFor(Function() enmWINMORState = WMGlobals.ConnectionState.Disconnected)
        Console.WriteLine("READY")
        Dim blnConnected As Boolean = WaitFor(Function() enmWINMORState = WMGlobals.ConnectionState.ISS Or enmWINMORState = WMGlobals.ConnectionState.IRS, 120)
        WaitFor(Function() enmWINMORState = WMGlobals.ConnectionState.Disconnected, 300)
        Threading.Thread.Sleep(2000)
        Console.WriteLine(OnUI(dlgWinmor, Function() Member(Of TextBox)(dlgWinmor, "txtWinmorSession").Text))
        Click(dlgWinmor, "btnClose")
        WaitUntilClosed(dlgWinmor)
        objProgram.Dispose()
        Return If(blnConnected, 0, 1)
    End Function

End Module
