Imports System.Net
Imports System.Net.Sockets

''' <summary>The message server stand-in (stubs/cms/cms.py) on 127.0.0.1:8772 and 8775, with a fresh queue.</summary>
Public Class CmsStandIn
    Implements IDisposable

    Public ReadOnly Queue As String = Path.Combine(Path.GetTempPath, "cms-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly objServer As Process

    Public Sub New()
        ' The script path is found five folders above the directory of the test binaries.
        Dim strScript As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "cms", "cms.py"))
        ' Both paths are quoted, so spaces in them survive as single arguments.
        objServer = Process.Start(New ProcessStartInfo("/usr/bin/python3", """" & strScript & """ """ & Queue & """") With {.UseShellExecute = False})
        ' Polls until a TCP connection to port 8775 succeeds, closing it at once, and throws if
        ' polling gives up or the process has already exited.
        If Not WaitFor(Function()
                           Try
                               Using objClient As New TcpClient("127.0.0.1", 8775)
                               End Using
                               Return True
                           Catch
                               Return False
                           End Try
                       End Function) OrElse objServer.HasExited Then Throw New InvalidOperationException("The CMS stand-in did not start")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not objServer.HasExited Then objServer.Kill()
    End Sub
End Class

''' <summary>
''' Telnet sessions of the running program against the message server stand-in through the RMS
''' relay setting, and against scripted servers that break the protocol.
''' </summary>
<TestCaseOrderer("RMSExpress.Tests.ByName", "RMSExpress.Tests"), Collection("Program")>
Public Class TelnetTests
    Implements IClassFixture(Of CmsStandIn)

    Private ReadOnly frmMain As Main
    Private ReadOnly objCms As CmsStandIn
    ''' <summary>A message for W1TST in the B2 form the stand-in keeps, with one attachment.</summary>
    Private Const strQueued As String = "MID: INBOUND0001" & vbCrLf & "Date: 2026/12/01 10:00" & vbCrLf & "Type: Private" & vbCrLf &
        "From: K2ABC" & vbCrLf & "To: W1TST" & vbCrLf & "Subject: Weekly net" & vbCrLf & "Mbo: K2ABC" & vbCrLf & "Body: 11" & vbCrLf &
        "File: 6 roster.txt" & vbCrLf & vbCrLf & "Net at 8 PM" & vbCrLf & "K1,K2!" & vbCrLf

    Public Sub New(ByVal objProgram As RunningProgram, ByVal objStandIn As CmsStandIn)
        frmMain = objProgram.MainForm
        objCms = objStandIn
        blnUseRMSRelay = True
        strRMSRelayHost = "localhost"
    End Sub

    Private Sub Queue(ByVal strCallsign As String, ByVal strMid As String, ByVal strB2 As String)
        Directory.CreateDirectory(Path.Combine(objCms.Queue, strCallsign))
        File.WriteAllText(Path.Combine(objCms.Queue, strCallsign, strMid & ".b2"), strB2)
    End Sub

    ''' <summary>
    ''' Files a message for K2ABC in the Outbox through OnUI, so the database is used on the
    ''' program's UI thread, and returns its MID for later lookups.
    ''' </summary>
    Private Function Outbox(ByVal strSubject As String) As String
        Dim objMessage As New RMS_Express.Message
        objMessage.Sender = "W1TST"
        objMessage.Source = "W1TST"
        objMessage.AddAddress("K2ABC")
        objMessage.Subject = strSubject
        objMessage.Body = "Body of " & strSubject
        objMessage.MessageDate = Date.UtcNow
        OnUI(frmMain, Sub() objExpressDatabase.SaveMessage(objMessage, "Outbox"))
        Return objMessage.MessageId
    End Function

    ''' <summary>Opens Send/Receive > Telnet, waits for the session to end, closes the window and returns its text.</summary>
    Private Function RunSession(ByVal strEnd As String) As String
        Click(frmMain, "mnuTelnet")
        Dim dlgTelnet As Telnet = WaitForForm(Of Telnet)()
        Dim strText As String = ""
        ' Reads the session text on the UI thread on each poll and waits until both the text
        ' contains strEnd and mnuReconnect is enabled; the last text read is returned even if the
        ' wait runs out.
        WaitFor(Function()
                    strText = OnUI(dlgTelnet, Function() Member(Of TextBox)(dlgTelnet, "txtTelnetSession").Text)
                    Return strText.Contains(strEnd) AndAlso OnUI(dlgTelnet, Function() Member(Of ToolStripMenuItem)(dlgTelnet, "mnuReconnect").Enabled)
                End Function, 40)
        Click(dlgTelnet, "mnuClose")
        WaitUntilClosed(dlgTelnet)
        Return strText
    End Function

    ''' <summary>A server on 127.0.0.2:8772 that logs the client in, then plays strScript.</summary>
    Private Function ScriptedServer(ByVal subScript As Action(Of Func(Of String, String), Action(Of String))) As Threading.Thread
        Dim objListener As New TcpListener(IPAddress.Parse("127.0.0.2"), 8772)
        ' Started before the thread, so the program's connection cannot arrive before the listener
        ' exists.
        objListener.Start()
        Dim thrServer As New Threading.Thread(
            Sub()
                Using objClient As TcpClient = objListener.AcceptTcpClient(), objStream As NetworkStream = objClient.GetStream()
                    ' Stops listening after the first client, freeing the port for the next test's
                    ' server.
                    objListener.Stop()
                    Dim sbdLine As New System.Text.StringBuilder
                    Dim fnReadUntil As Func(Of String, String) =
                        Function(strStart)
                            ' Collects bytes until a CR, strips LF and returns the first line
                            ' starting with strStart, dropping all other lines; end of stream
                            ' returns Nothing, which test D uses to detect the close.
                            Do
                                Dim intByte As Integer = objStream.ReadByte()
                                If intByte = -1 Then Return Nothing
                                If intByte <> 13 Then sbdLine.Append(ChrW(intByte)) : Continue Do
                                Dim strLine As String = sbdLine.ToString.Trim(ChrW(10))
                                sbdLine.Length = 0
                                If strLine.StartsWith(strStart) Then Return strLine
                            Loop
                        End Function
                    ' Converts CRLF to CR before writing, so the script texts may use either line
                    ' end.
                    Dim subWrite As Action(Of String) = Sub(strText) objStream.Write(GetBytes(strText.Replace(vbCrLf, vbCr)), 0, strText.Replace(vbCrLf, vbCr).Length)
                    ' Login: a callsign prompt, then a wait for a line starting with a dot, then
                    ' the password prompt, the bracketed banner and the FAKE> prompt, after which
                    ' the script takes over with the same reader and writer.
                    subWrite("Callsign :" & vbCr)
                    fnReadUntil(".")
                    subWrite("Password :" & vbCr & "[FAKE-1.0-B2FHM$]" & vbCr & "FAKE>" & vbCr)
                    subScript(fnReadUntil, subWrite)
                End Using
            End Sub)
        ' A background thread, so a script stuck reading cannot keep the test process alive.
        thrServer.IsBackground = True
        thrServer.Start()
        Return thrServer
    End Function

    <Fact>
    Public Sub A_TheOutboxGoesOutAndQueuedMailComesInOnce()
        Dim strFirst As String = Outbox("Outbound one")
        Dim strSecond As String = Outbox("Outbound two")
        Queue("W1TST", "INBOUND0001", strQueued)

        ' One session both sends the two Outbox messages and receives the queued one.
        RunSession("Session End")
        For Each strMid As String In {strFirst, strSecond}
            Assert.Contains("Subject: Outbound ", File.ReadAllText(Path.Combine(objCms.Queue, "K2ABC", strMid & ".b2")))
            Assert.Equal("Sent Items", objExpressDatabase.GetRegisterEntry(strMid).Folder)
        Next
        Assert.Equal("InBox", objExpressDatabase.GetRegisterEntry("INBOUND0001").Folder)
        Assert.True(objExpressDatabase.IsMidSeen("INBOUND0001"))
        Dim objReceived As New RMS_Express.Message
        objReceived.Mime = File.ReadAllText(strMessagesDirectory & "INBOUND0001.mime")
        Assert.True(objReceived.DecodeMime())
        ' The header sizes fit the content: Body: 11 is "Net at 8 PM" and File: 6 is "K1,K2!", so
        ' body and attachment split at the right byte.
        Assert.Equal("Net at 8 PM", objReceived.Body)
        Assert.Equal("K1,K2!", System.Text.Encoding.ASCII.GetString(objReceived.Attachments.Single.Image))
        Assert.False(File.Exists(Path.Combine(objCms.Queue, "W1TST", "INBOUND0001.b2")))

        ' Proposed again, it is refused as already seen.
        Queue("W1TST", "INBOUND0001", strQueued)
        ' Offered again, the proposal is answered with FS N because the MID has been seen; the
        ' Inbox still holds a single copy, and the queue file is removed anyway.
        Assert.Contains("FS N", RunSession("Session End"))
        Assert.Single(objExpressDatabase.Directory("Inbox"), Function(r) r.MessageId = "INBOUND0001")
        Assert.False(File.Exists(Path.Combine(objCms.Queue, "W1TST", "INBOUND0001.b2")))
    End Sub

    <Fact>
    Public Sub B_AutomaticSendReceiveRunsASessionAndShowsTheNewMail()
        Queue("W1TST", "INBOUND0002", strQueued.Replace("INBOUND0001", "INBOUND0002").Replace("Weekly net", "Auto mail"))
        ' Shows the Inbox, so the grid lists newly filed mail.
        Click(frmMain, "btnInbox")
        blnTelnetAutoforward = True
        ' With an interval of 0 the automatic session starts without waiting; the Finally turns it
        ' off again so later tests get no unexpected sessions.
        intTelnetAutoforwardInterval = 0
        Try
            Dim dlgTelnet As Telnet = WaitForForm(Of Telnet)(30)
            WaitUntilClosed(dlgTelnet, 40)
        Finally
            blnTelnetAutoforward = False
        End Try
        ' Column index 7 of the message grid is read as the subject, and the new mail must appear
        ' there.
        Assert.True(WaitFor(Function() OnUI(frmMain, Function() Member(Of DataGridView)(frmMain, "grdMessageList").Rows.Cast(Of DataGridViewRow).Any(Function(r) CStr(r.Cells(7).Value) = "Auto mail"))))
    End Sub

    <Fact>
    Public Sub C_AProposalWithABadChecksumIsAnsweredWith201()
        strRMSRelayHost = "127.0.0.2"
        Dim strReply As String = Nothing
        Dim thrServer = ScriptedServer(Sub(fnReadUntil, subWrite)
                                           fnReadUntil("F")
                                           ' Proposes one message, then sends an F> line with a
                                           ' checksum of 00 that does not match it; the client
                                           ' must answer with a line starting [201], which the
                                           ' server keeps.
                                           subWrite("FC EM BADSUM000001 100 80 0" & vbCr & "F> 00" & vbCr)
                                           strReply = fnReadUntil("[")
                                       End Sub)
        Try
            Assert.Contains("[201] Protocol error - inbound checksum does not match", RunSession("[201]"))
            ' The script thread gets 20 seconds to finish.
            Assert.True(thrServer.Join(20000))
            Assert.StartsWith("[201]", strReply)
        Finally
            strRMSRelayHost = "localhost"
        End Try
    End Sub

    <Fact>
    Public Sub D_AnAnswerThatDoesNotMatchTheProposalsDisconnects()
        Dim strMid As String = Outbox("Never answered right")
        strRMSRelayHost = "127.0.0.2"
        Dim blnClosed As Boolean
        Dim thrServer = ScriptedServer(Sub(fnReadUntil, subWrite)
                                           fnReadUntil("F>")
                                           ' Answers FS ++, which does not match the proposals
                                           ' received; the client reports [418] and closes the
                                           ' connection, so the next read returns Nothing and the
                                           ' message stays in the Outbox.
                                           subWrite("FS ++" & vbCr)
                                           blnClosed = fnReadUntil("never sent") Is Nothing
                                       End Sub)
        Try
            Assert.Contains("[418] Protocol error - response to proposals does not match", RunSession("[418]"))
            Assert.True(thrServer.Join(20000))
            Assert.True(blnClosed)
            Assert.Equal("Outbox", objExpressDatabase.GetRegisterEntry(strMid).Folder)
        Finally
            strRMSRelayHost = "localhost"
        End Try
    End Sub

    <Fact>
    Public Sub E_OnlyAnAcceptedMessageIsFiledAsSentADeferredOneStays()
        Dim strAccepted As String = Outbox("Take this one")
        Dim strDeferred As String = Outbox("Later please")
        strRMSRelayHost = "127.0.0.2"
        Dim thrServer = ScriptedServer(Sub(fnReadUntil, subWrite)
                                           Dim sbdAnswer As New System.Text.StringBuilder("FS ")
                                           ' Reads proposal lines, giving each FC line + if it
                                           ' names the accepted MID and = otherwise, until the
                                           ' first F line that is not FC, which is the client's F>
                                           ' line.
                                           Dim strLine As String = fnReadUntil("F")
                                           Do While strLine.StartsWith("FC")
                                               sbdAnswer.Append(If(strLine.Contains(strAccepted), "+", "="))
                                               strLine = fnReadUntil("F")
                                           Loop
                                           subWrite(sbdAnswer.ToString & vbCr)
                                           ' After a pause, FF tells the client the server has
                                           ' nothing to send, and the script then waits for the
                                           ' client's FQ.
                                           Threading.Thread.Sleep(2000)
                                           subWrite("FF" & vbCr)
                                           fnReadUntil("FQ")
                                       End Sub)
        Try
            RunSession("Session End")
            Assert.True(thrServer.Join(20000))
            ' Only the message answered with + moves to Sent Items; the one answered with = stays
            ' in the Outbox.
            Assert.Equal("Sent Items", objExpressDatabase.GetRegisterEntry(strAccepted).Folder)
            Assert.Equal("Outbox", objExpressDatabase.GetRegisterEntry(strDeferred).Folder)
        Finally
            strRMSRelayHost = "localhost"
        End Try
    End Sub

    ''' <summary>Run on the program's own thread: a message box on a thread of the test's own would take over Mono's marshalling to the UI.</summary>
    <Fact>
    Public Sub F_ACompressionFailureIsReportedAndRefused()
        Dim objCompression As New Compression
        Dim bytOut() As Byte = Nothing
        ' Both calls get empty input, which each must report and refuse.
        For Each fnCall As Func(Of Boolean) In {Function() objCompression.Decompress(True, New Byte() {}, bytOut),
                                                Function() objCompression.Compress(True, New Byte() {}, bytOut)}
            ' Starts as True, so a result the call never set cannot pass as False.
            Dim blnResult As Boolean = True
            ' The call runs on the program's UI thread through BeginInvoke; AnswerMessage then
            ' dismisses the message box the failure raises, and the call gets ten seconds to
            ' return.
            Dim objDone As IAsyncResult = frmMain.BeginInvoke(New Action(Sub() blnResult = fnCall()))
            AnswerMessage()
            Assert.True(objDone.AsyncWaitHandle.WaitOne(10000))
            Assert.False(blnResult)
        Next
    End Sub

End Class
