Imports Microsoft.DirectX.DirectSound

''' <summary>
''' A station of the test's own on two virtual lines, made of the program's frame codec: it sends
''' one frame at a time and reads the frames played to it.
''' </summary>
Public Class FakeStation
    Implements IDisposable

    ''' <summary>
    ''' Frame types. DATA0 + 1 and ACK0 + 1 are the alternate-sequence forms: Send is called with
    ''' ACK0 + intSeq, and Shape sizes DATA0 + 1 like DATA0.
    ''' </summary>
    Public Const CONREQ As Integer = 0, CONACK As Integer = 1, DATA0 As Integer = 2, ACK0 As Integer = 4, NAK As Integer = 6, IDLE As Integer = 7, DISC As Integer = 8, DISCACK As Integer = 9
    ''' <summary>
    ''' The program's own codec: Encode leaves the wave in memWaveStream, which Send reads right
    ''' after, and Decode reads captured samples.
    ''' </summary>
    Private ReadOnly objCodec As New WMFrameCodec
    Private ReadOnly objCapture As CaptureBuffer
    Private ReadOnly devPlayback As Device

    ''' <summary>
    ''' Capture starts at once and loops, so anything played to this station after construction is
    ''' kept for Receive. Tests pass (2, 1): they hear the program's playback line and play into its
    ''' capture line.
    ''' </summary>
    Public Sub New(ByVal intCaptureLine As Integer, ByVal intPlaybackLine As Integer)
        devPlayback = New Device(LineGuid(intPlaybackLine))
        objCapture = New CaptureBuffer(New CaptureBufferDescription, New Capture(LineGuid(intCaptureLine)))
        objCapture.Start(True)
    End Sub

    Private Shared Function LineGuid(ByVal intLine As Integer) As Guid
        ' First throws if no device has that description.
        Return (New DevicesCollection).Cast(Of DeviceInformation).First(Function(d) d.Description = "Virtual Line " & intLine).DriverGuid
    End Function

    ''' <summary>
    ''' Callback for Decode: always two carriers, and a body size per type. CONREQ and CONACK give
    ''' 24, matching ConnectText's 22 padded characters plus 2 bytes; DATA0 and DATA0 + 1 give 34;
    ''' every other type gives 2, the size of Session's bytes.
    ''' </summary>
    Public Shared Function Shape(ByVal intType As Integer, ByRef intCarriers As Integer) As Integer
        intCarriers = 2
        Return If(intType <= CONACK, 24, If(intType <= DATA0 + 1, 34, 2))
    End Function

    ''' <summary>Sends a frame on 2 carriers; with blnCorrupt noise covers a stretch of its body.</summary>
    Public Sub Send(ByVal intType As Integer, ByVal bytData() As Byte, Optional ByVal blnCorrupt As Boolean = False)
        objCodec.Encode(CByte(intType), bytData, 2)
        Dim bytWave() As Byte = memWaveStream.ToArray
        If blnCorrupt Then
            ' The seed 9 makes the noise the same on every run. The 6000 bytes start 7000 bytes
            ' before the end, so the last 1000 bytes stay intact; a wave under 7000 bytes would
            ' make Array.Copy throw.
            Dim bytNoise(5999) As Byte
            Call New Random(9).NextBytes(bytNoise)
            Array.Copy(bytNoise, 0, bytWave, bytWave.Length - 7000, 6000)
        End If
        ' Send blocks until playback ends, so a reply that the caller then waits for cannot
        ' overlap the frame still being played.
        Using bufPlayback As New SecondaryBuffer(New MemoryStream(bytWave), devPlayback)
            bufPlayback.Play(0, BufferPlayFlags.Default)
            While bufPlayback.Status.Playing
                Threading.Thread.Sleep(10)
            End While
        End Using
    End Sub

    ''' <summary>The next frame heard within the time given: 1 when it was read, 0 when none came.</summary>
    Public Function Receive(ByVal intSeconds As Integer, ByRef intType As Integer, ByRef bytData() As Byte) As Integer
        Dim lstSamples As New List(Of Short)
        ' intStart is where decoding begins: 512 samples before the first non-zero sample, floored
        ' at 0. If the first non-zero sample is number 2000, intStart is 1488, and decoding is
        ' first tried when the count passes 7488.
        Dim intStart As Integer = -1
        Dim dtmEnd As Date = Now.AddSeconds(intSeconds)
        Do
            Dim bytNew() As Byte = objCapture.Read()
            For intIndex As Integer = 0 To bytNew.Length - 2 Step 2
                lstSamples.Add(BitConverter.ToInt16(bytNew, intIndex))
                If intStart < 0 AndAlso lstSamples.Last <> 0 Then intStart = Math.Max(0, lstSamples.Count - 512)
            Next
            If intStart >= 0 AndAlso lstSamples.Count - intStart > 6000 Then
                ' Each try decodes everything from intStart onward, so a frame that was cut short
                ' is tried again once more samples have arrived.
                Dim intResult As Integer = objCodec.Decode(lstSamples.Skip(intStart).ToArray, AddressOf Shape, intType, bytData)
                If intResult <> 0 Then Return intResult
            End If
            ' Return 0 only when nothing at all was heard by the deadline. Once a signal has
            ' started, decoding keeps going for up to 20 s more, then returns -1.
            If intStart < 0 And Now > dtmEnd Then Return 0
            If Now > dtmEnd.AddSeconds(20) Then Return -1
            Threading.Thread.Sleep(50)
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops the looping capture started in the constructor.
        objCapture.Stop()
    End Sub
End Class

''' <summary>WINMOR sessions of the running program over the virtual lines of the sound-device stand-in.</summary>
<TestCaseOrderer("RMSExpress.Tests.ByName", "RMSExpress.Tests"), Collection("Program")>
Public Class WinmorTests

    Private ReadOnly frmMain As Main

    Public Sub New(ByVal objProgram As RunningProgram)
        ' xUnit builds a new instance for each test, so these settings and the station list are
        ' set again before every test. Stations listed: two, on the same frequency.
        frmMain = objProgram.MainForm
        ' As WINMOR Setup saves them: capture line 1, playback line 2.
        WMCB.CaptureDevice = "Virtual Line 1-01"
        WMCB.PlaybackDevice = "Virtual Line 2-02"
        WMCB.PTTPort = "VOX"
        WMCB.Bandwidth = 1600
        WMCB.CWId = False
        File.WriteAllText(strExecutionDirectory & "PublicPMBOs.txt", "W2TST,14105.0" & vbCrLf & "K1RMS,14105.0" & vbCrLf)
    End Sub

    Private Function OpenWinmor() As Winmor
        Click(frmMain, "mnuWinmor")
        Dim dlgWinmor As Winmor = WaitForForm(Of Winmor)()
        ' Each test starts from the Disconnected state.
        Assert.True(WaitFor(Function() enmWINMORState = WMGlobals.ConnectionState.Disconnected))
        Return dlgWinmor
    End Function

    Private Function SessionText(ByVal dlgWinmor As Winmor) As String
        Return OnUI(dlgWinmor, Function() Member(Of TextBox)(dlgWinmor, "txtWinmorSession").Text)
    End Function

    Private Sub StartCall(ByVal dlgWinmor As Winmor, ByVal strCallsign As String)
        SetText(dlgWinmor, "cmbCallsigns", strCallsign)
        SetText(dlgWinmor, "cmbCenterFrequencies", "14105.0")
        Assert.True(WaitFor(Function() OnUI(dlgWinmor, Function() Member(Of Button)(dlgWinmor, "btnStart").Enabled)))
        Click(dlgWinmor, "btnStart")
        ' The busy detector still counts the last session's fading signal: the call goes ahead.
        If WaitFor(Function() Application.OpenForms.Cast(Of Form).Any(AddressOf IsMessageBox), 2) Then Assert.Contains("The channel appears busy!", AnswerMessage("Yes"))
    End Sub

    Private Sub CloseWinmor(ByVal dlgWinmor As Winmor)
        ' The tests close the dialog and then call this again in Finally; the IsDisposed check
        ' makes the second call do nothing.
        If dlgWinmor.IsDisposed Then Exit Sub
        If enmWINMORState <> WMGlobals.ConnectionState.Disconnected Then OnUI(dlgWinmor, Sub() Member(Of Button)(dlgWinmor, "btnStop").PerformClick())
        Assert.True(WaitFor(Function() enmWINMORState = WMGlobals.ConnectionState.Disconnected, 60))
        Click(dlgWinmor, "btnClose")
        WaitUntilClosed(dlgWinmor)
    End Sub

    Private Shared Function Session(ByVal strCaller As String, ByVal strTarget As String) As Byte()
        ' First byte is the sum of the character codes of "caller>target", masked to a byte:
        ' "W9FAK>W1TST" sums to 803, and 803 And &HFF is 35.
        Return {CByte((strCaller & ">" & strTarget).Sum(Function(c) AscW(c)) And &HFF), 0}
    End Function

    Private Shared Function ConnectText(ByVal strCaller As String, ByVal strTarget As String) As Byte()
        ' With one byte per character this is 22 + 2 = 24 bytes, the size Shape gives a connect
        ' frame.
        Return GetBytes((strCaller & ">" & strTarget).PadRight(22)).Concat({CByte(0), CByte(5)}).ToArray
    End Function

    <Fact>
    Public Sub A_TwoStationsInTwoProcessesExchangeTheirMail()
        ' The other station: a copy of the tests and the program in a folder of its own, on the
        ' other ends of the lines.
        Dim strOther As String = Path.Combine(Path.GetTempPath, "station-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(strOther)
        ' .ini files are skipped, so the other station runs on the settings written below instead
        ' of this side's.
        For Each strFile As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            If Not strFile.EndsWith(".ini") Then File.Copy(strFile, Path.Combine(strOther, Path.GetFileName(strFile)))
        Next
        ' Settings for the other side: callsign W2TST, with capture and playback lines swapped
        ' relative to this side.
        File.WriteAllText(Path.Combine(strOther, "RMS Express.ini"), "[Telnet]" & vbCrLf & "Use External DNS=True" & vbCrLf & "[Properties]" & vbCrLf & "Callsign=W2TST" & vbCrLf &
            "[Winmor]" & vbCrLf & "Capture Device=Virtual Line 2-02" & vbCrLf & "Playback Device=Virtual Line 1-01" & vbCrLf & "PTT Port=VOX" & vbCrLf & "Bandwidth=1600" & vbCrLf & "CW ID=False" & vbCrLf)
        File.WriteAllText(Path.Combine(strOther, "PublicPMBOs.txt"), "W1TST,14105.0" & vbCrLf)
        Dim dlgWinmor As Winmor = Nothing
        ' Standard output is redirected so that its first line can be read below.
        Dim objStation As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(strOther, "RMSExpress.Tests.exe") & """ station ""From W2TST"" W1TST") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Try
            ' The call must not start before the other process reports READY on its first line.
            Assert.Equal("READY", objStation.StandardOutput.ReadLine())
            Dim objMessage As New RMS_Express.Message
            objMessage.Sender = "W1TST"
            objMessage.Source = "W1TST"
            objMessage.AddAddress("W2TST")
            objMessage.Subject = "From W1TST"
            objMessage.Body = "Over the air from W1TST"
            objMessage.MessageDate = Date.UtcNow
            ' The message is saved on the UI thread; after the session it must be found in Sent
            ' Items.
            OnUI(frmMain, Sub() objExpressDatabase.SaveMessage(objMessage, "Outbox"))

            dlgWinmor = OpenWinmor()
            ' Picking a listed station brings its frequency, also after another on the same frequency.
            OnUI(dlgWinmor, Sub() Member(Of ComboBox)(dlgWinmor, "cmbCallsigns").SelectedIndex = 1)
            OnUI(dlgWinmor, Sub() Member(Of ComboBox)(dlgWinmor, "cmbCallsigns").SelectedIndex = 0)
            ' Both listed stations are on 14105.0, so the second pick leaves the frequency
            ' unchanged, yet the label must still show it, 1.5 kHz below the listed frequency.
            Assert.Equal("USB Dial Frequency: 14103.5 kHz", OnUI(dlgWinmor, Function() Member(Of Label)(dlgWinmor, "lblDialFrequency").Text))
            StartCall(dlgWinmor, "W2TST")
            ' On timeout the session text is shown as the failure message.
            Assert.True(WaitFor(Function() SessionText(dlgWinmor).Contains("*** Connected to W2TST"), 60), SessionText(dlgWinmor))
            Assert.True(WaitFor(Function() SessionText(dlgWinmor).Contains("*** Disconnected at"), 300), SessionText(dlgWinmor))
            CloseWinmor(dlgWinmor)
            ' The other process must end by itself with exit code 0.
            Assert.True(objStation.WaitForExit(60000))
            Assert.Equal(0, objStation.ExitCode)

            Assert.Equal("Sent Items", objExpressDatabase.GetRegisterEntry(objMessage.MessageId).Folder)
            Dim objReceived As RegisterEntry = objExpressDatabase.Directory("Inbox").Single(Function(r) r.Subject = "From W2TST")
            Assert.Contains("Over the air from W2TST", objExpressDatabase.GetMime(objReceived.MessageId))
            ' On the other side, the message ID followed by ChrW(1) in Registry.txt and the .mime
            ' file show the message was received and stored.
            Assert.Contains(objMessage.MessageId & ChrW(1), File.ReadAllText(Path.Combine(strOther, "Data", "Registry.txt")))
            Assert.Contains("Over the air from W1TST", File.ReadAllText(Path.Combine(strOther, "Messages", objMessage.MessageId & ".mime")))
        Finally
            If dlgWinmor IsNot Nothing Then CloseWinmor(dlgWinmor)
            ' Runs even if an assertion failed, so no stray process keeps using the lines.
            If Not objStation.HasExited Then objStation.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub B_ARefusedFrameIsSentAgainAndACorruptedFrameIsRefused()
        Dim dlgWinmor As Winmor = OpenWinmor()
        Try
            Using objFake As New FakeStation(2, 1)
                Dim bytSession() As Byte = Session("W9FAK", "W1TST")
                Dim intType As Integer
                Dim bytData() As Byte = Nothing
                ' W1TST is this side's callsign, as in the other station's list in test A.
                objFake.Send(FakeStation.CONREQ, ConnectText("W9FAK", "W1TST"))
                Assert.Equal(1, objFake.Receive(10, intType, bytData))
                Assert.Equal(FakeStation.CONACK, intType)
                ' The answering side sends first: its SID, which is refused once.
                Assert.Equal(1, objFake.Receive(10, intType, bytData))
                Assert.Equal(FakeStation.DATA0, intType)
                ' Kept so the resent frame can be compared byte for byte after the NAK.
                Dim bytFirst() As Byte = bytData
                objFake.Send(FakeStation.NAK, bytSession)
                Assert.Equal(1, objFake.Receive(10, intType, bytData))
                Assert.Equal(FakeStation.DATA0, intType)
                Assert.Equal(bytFirst, bytData)
                ' Byte 1 holds the text length and the text starts at byte 2.
                Assert.StartsWith("[RMS Express-", Text.Encoding.ASCII.GetString(bytData, 2, bytData(1)))
                ' The rest is taken until the link is turned over.
                Dim intSeq As Integer = 0
                ' Acknowledgements alternate between ACK0 and ACK0 + 1 until the program sends
                ' IDLE to hand over the link.
                Do
                    objFake.Send(FakeStation.ACK0 + intSeq, bytSession)
                    intSeq = 1 - intSeq
                    Assert.Equal(1, objFake.Receive(10, intType, bytData))
                Loop While intType <> FakeStation.IDLE
                ' Session byte, length 3 for "FF" and CR, then 29 zero bytes, padding the frame to
                ' the 34 bytes Shape gives DATA0.
                Dim bytFrame() As Byte = {bytSession(0), CByte(3)}.Concat(GetBytes("FF" & vbCr)).Concat(New Byte(28) {}).ToArray
                ' Noise over part of the body must make the program answer NAK.
                objFake.Send(FakeStation.DATA0, bytFrame, True)
                Assert.Equal(1, objFake.Receive(10, intType, bytData))
                Assert.Equal(FakeStation.NAK, intType)
                objFake.Send(FakeStation.DISC, bytSession)
                Assert.Equal(1, objFake.Receive(10, intType, bytData))
                Assert.Equal(FakeStation.DISCACK, intType)
            End Using
        Finally
            CloseWinmor(dlgWinmor)
        End Try
    End Sub

    <Fact>
    Public Sub C_ARequestForAnotherCallsignIsNotAnswered()
        Dim dlgWinmor As Winmor = OpenWinmor()
        Try
            Using objFake As New FakeStation(2, 1)
                objFake.Send(FakeStation.CONREQ, ConnectText("W9FAK", "W5OTH"))
                ' 0 means nothing was played at all, not merely a frame that could not be decoded.
                Assert.Equal(0, objFake.Receive(6, 0, Nothing))
            End Using
        Finally
            CloseWinmor(dlgWinmor)
        End Try
    End Sub

    <Fact>
    Public Sub D_ACallThatIsNotAnsweredEndsInFailure()
        Dim dlgWinmor As Winmor = OpenWinmor()
        Try
            StartCall(dlgWinmor, "W7NON")
            ' W7NON is on no line, so no answer can come; the wait allows 90 for the retries to
            ' run out.
            Assert.True(WaitFor(Function() SessionText(dlgWinmor).Contains("Connect Failure: no answer from W7NON"), 90), SessionText(dlgWinmor))
        Finally
            CloseWinmor(dlgWinmor)
        End Try
    End Sub

End Class
