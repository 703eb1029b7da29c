Option Compare Text
Option Explicit On

Imports System.Threading
Imports Microsoft.DirectX.DirectSound

''' <summary>
''' The virtual WINMOR TNC that the session window (Winmor.vb) drives: a half-duplex ARQ link over
''' the sound devices, one frame at a time, on a thread of its own.
''' 
''' Frames (WMFrameCodec) carry a type 0 to 15 and a fixed number of bytes for their type, with a
''' CRC. A connect request (CONREQ, "CALLER>TARGET" and the caller's bandwidth) is repeated every
''' few seconds until the target accepts (CONACK, with the bandwidth both can use: 500 Hz is 2
''' carriers, 1600 Hz is 8) or five tries go unanswered ("Connect Failure"). A station listens
''' while Disconnected and answers only a request for its own callsign. Both frames go on 2
''' carriers; the rest of the session uses the agreed number.
''' 
''' The answering station sends first. The sending side (ISS) sends DATA frames whose type carries
''' a sequence bit; the receiving side (IRS) acknowledges each (ACK with the same bit), passes new
''' data up in order, acknowledges a repeat again without passing it up, and refuses a frame that
''' fails its check (NAK), which is sent again at once. A frame with no answer is sent again after
''' a timeout, up to a limit that ends the link. With nothing to send, the ISS sends IDLE, which
''' turns the link over: the other side becomes the ISS. DISC, answered by DISCACK, ends the link;
''' a normal disconnect first sends what is queued. Every frame but CONREQ carries the session's
''' number, so frames of other sessions are ignored.
''' </summary>
Public Class WMInterface

    Public Event WMReceivedData(ByVal bytData() As Byte)
    Public Event WMStatus(ByVal stcStatus As WMGlobals.Status)

    ' Frame types
    Private Const CONREQ As Integer = 0, CONACK As Integer = 1, DATA0 As Integer = 2, DATA1 As Integer = 3
    Private Const ACK0 As Integer = 4, ACK1 As Integer = 5, NAK As Integer = 6, IDLE As Integer = 7
    Private Const DISC As Integer = 8, DISCACK As Integer = 9

    Private Const CONNECT_TRIES As Integer = 5
    Private Const REPEATS As Integer = 10
    ''' <summary>A leader that scores above this in SearchForLeaderTone starts a frame.</summary>
    Private Const LEADER_SCORE As Double = 100

    Private objCodec As WMFrameCodec
    Private objDemodulate As WMDemodulate
    Private objCapture As CaptureBuffer
    Private devPlayback As Device
    Private thrLink As Thread
    Private blnRunning As Boolean

    ' Received audio: the samples kept, where the leader search has got to, and where the frame
    ' being received starts (-1 while searching).
    Private lstSamples As New List(Of Short)
    Private intSearchPtr As Integer
    Private intFrameStart As Integer = -1
    Private intDecodedAt As Integer

    ' What the application hands over, and requests made from its thread.
    Private ReadOnly objLock As New Object
    Private lstOutbound As New List(Of Byte)
    Private blnConnectRequest, blnNormalDisconnect, blnImmediateDisconnect As Boolean
    Private strConnectTo As String = ""

    ' The link
    Private strRemote As String = ""
    Private intSession As Integer
    Private intCarriers As Integer = 2
    Private intTxSeq, intRxSeq As Integer
    Private intLastType As Integer = -1
    Private bytLastData() As Byte
    Private bytUnacked() As Byte
    Private intUnackedLength As Integer
    Private intTries As Integer
    Private dttDeadline As Date
    Private dttLastHeard As Date
    Private blnAwaitingReply As Boolean
    Private blnDisconnecting As Boolean
    Private intThroughputMinute As Integer = -1
    Private intThroughputBytes As Integer

    Public Function Connect() As Boolean
        If enmWINMORState <> ConnectionState.Disconnected Then Return False
        SyncLock objLock
            strConnectTo = Globals.WMCB.Channel.RemoteCallsign.Trim.ToUpper
            blnConnectRequest = True
        End SyncLock
        Return True
    End Function

    ''' <summary>Queues bytes to send; returns at once.</summary>
    Public Sub DataToSend(ByVal bytData() As Byte)
        SyncLock objLock
            lstOutbound.AddRange(bytData)
        End SyncLock
    End Sub

    ''' <summary>Ends the link once what is queued has been sent.</summary>
    Public Sub NormalDisconnect()
        SyncLock objLock
            blnNormalDisconnect = True
        End SyncLock
    End Sub

    ''' <summary>Ends the link now; what is queued is dropped.</summary>
    Public Sub ImmediateDisconnect()
        SyncLock objLock
            blnImmediateDisconnect = True
            lstOutbound.Clear()
        End SyncLock
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub WMInterface_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            objCodec = New WMFrameCodec
            objDemodulate = New WMDemodulate
            devPlayback = New Device(FindDevice(New DevicesCollection, Globals.WMCB.PlaybackDevice))
            devPlayback.SetCooperativeLevel(Me, CooperativeLevel.Priority)
            objCapture = New CaptureBuffer(New CaptureBufferDescription, New Capture(FindDevice(New CaptureDevicesCollection, Globals.WMCB.CaptureDevice)))
            objCapture.Start(True)
        Catch ex As Exception
            WMLogs.Exception("[WMInterface.Load] " & ex.Message)
            lblState.Text = "Offline: " & ex.Message
            Exit Sub
        End Try
        SetState(ConnectionState.Disconnected)
        blnRunning = True
        thrLink = New Thread(AddressOf Run)
        thrLink.IsBackground = True
        thrLink.Start()
    End Sub

    Private Sub WMInterface_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        blnRunning = False
        If thrLink IsNot Nothing Then thrLink.Join(10000)
        If objCapture IsNot Nothing Then objCapture.Stop()
        enmWINMORState = ConnectionState.Offline
    End Sub

    ''' <summary>A device by the name WINMOR Setup lists it under: its description, "-", the last two characters of its GUID.</summary>
    Private Function FindDevice(ByVal colDevices As IEnumerable, ByVal strName As String) As Guid
        For Each objDevice As DeviceInformation In colDevices
            Dim strGuid As String = objDevice.DriverGuid.ToString
            If objDevice.Description.Trim & "-" & strGuid.Substring(strGuid.Length - 2) = strName Then Return objDevice.DriverGuid
        Next
        Throw New SoundException("No sound device " & strName)
    End Function

    Private Sub SetState(ByVal enmState As ConnectionState)
        enmWINMORState = enmState
        Post(Sub() lblState.Text = enmState.ToString)
    End Sub

    ''' <summary>Runs work on the window's thread, in the order posted.</summary>
    Private Sub Post(ByVal subWork As Action)
        Try
            If IsHandleCreated And Not IsDisposed Then BeginInvoke(subWork)
        Catch ex As InvalidOperationException
        End Try
    End Sub

    Private Sub ReportConnection(ByVal strText As String)
        Dim stcStatus As WMGlobals.Status
        stcStatus.ControlName = "lblConnectedCall"
        stcStatus.Text = strText
        Post(Sub()
                 lblConnectedCall.Text = strText
                 RaiseEvent WMStatus(stcStatus)
             End Sub)
    End Sub

    ''' <summary>The link's thread: it hears, decides and sends, one step every 20 ms.</summary>
    Private Sub Run()
        Do While blnRunning
            Try
                Listen()
                Decide()
                While queTNCStatus.Count > 0
                    Dim stcBusy As WMGlobals.Status = queTNCStatus.Dequeue
                    Post(Sub()
                             lblBusy.Text = stcBusy.Text
                             RaiseEvent WMStatus(stcBusy)
                         End Sub)
                End While
            Catch ex As Exception
                WMLogs.Exception("[WMInterface.Run] " & ex.ToString)
            End Try
            Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>
    ''' Takes in what was captured, searches it for a leader, and once one is found reads the frame
    ''' as soon as all of it is in.
    ''' </summary>
    Private Sub Listen()
        Dim bytCaptured() As Byte = objCapture.Read()
        For intIndex As Integer = 0 To bytCaptured.Length - 2 Step 2
            lstSamples.Add(BitConverter.ToInt16(bytCaptured, intIndex))
        Next
        If intFrameStart < 0 Then
            While lstSamples.Count - intSearchPtr >= 1024
                Dim dblPilotBin As Double
                If objDemodulate.SearchForLeaderTone(WMFrameCodec.SampleBytes(lstSamples.GetRange(intSearchPtr, 1024).ToArray), 0, dblPilotBin) > LEADER_SCORE Then
                    intFrameStart = Math.Max(0, intSearchPtr - 512)
                    intDecodedAt = 0
                    Exit While
                End If
                intSearchPtr += 512
            End While
            ' Keep only what a leader found later could still need.
            If intFrameStart < 0 And intSearchPtr > 4096 Then
                lstSamples.RemoveRange(0, intSearchPtr - 1024)
                intSearchPtr = 1024
            End If
            Exit Sub
        End If
        If lstSamples.Count - intFrameStart - intDecodedAt < 1024 Then Exit Sub
        intDecodedAt = lstSamples.Count - intFrameStart
        Dim intType As Integer
        Dim bytData() As Byte = Nothing
        Dim intResult As Integer = objCodec.Decode(lstSamples.GetRange(intFrameStart, intDecodedAt).ToArray, AddressOf FrameShape, intType, bytData)
        If intResult = 0 And intDecodedAt < 128 * (intLeaderLength + intLeaderExtension + 32 + WMFrameCodec.BodySymbols(FrameBytes(DATA0), 2)) Then Exit Sub
        stcSessionStats.intDecodeAttempts += 1
        ' Searching goes on after what this frame took.
        lstSamples.RemoveRange(0, lstSamples.Count - 512)
        intSearchPtr = 0
        intFrameStart = -1
        If intResult = 1 Then
            dttLastGoodDecode = Now
            intLastGoodDecodeBinNumber = 128
            OnFrame(intType, bytData)
        ElseIf intResult = -2 And (intType = DATA0 Or intType = DATA1) And IsLinked() Then
            ' The other side is sending: its frame is refused, to be sent again at once.
            blnAwaitingReply = False
            SetState(ConnectionState.IRS)
            dttLastHeard = Now
            Transmit(NAK, SessionBytes())
        End If
    End Sub

    ''' <summary>The number of data bytes and of carriers of each frame type.</summary>
    Private Function FrameShape(ByVal intType As Integer, ByRef intFrameCarriers As Integer) As Integer
        intFrameCarriers = If(intType = CONREQ Or intType = CONACK, 2, intCarriers)
        Return FrameBytes(intType)
    End Function

    Private Function FrameBytes(ByVal intType As Integer) As Integer
        Select Case intType
            Case CONREQ, CONACK
                Return 24
            Case DATA0, DATA1
                Return 2 + DataSize()
            Case ACK0, ACK1, NAK, IDLE, DISC, DISCACK
                Return 2
            Case Else
                Return -1
        End Select
    End Function

    ''' <summary>Data bytes per DATA frame: 32 on 2 carriers, 128 on 8.</summary>
    Private Function DataSize() As Integer
        Return 16 * intCarriers
    End Function

    Private Function IsLinked() As Boolean
        Return enmWINMORState = ConnectionState.ISS Or enmWINMORState = ConnectionState.IRS
    End Function

    Private Function SessionBytes() As Byte()
        Return {CByte(intSession), 0}
    End Function

    Private Shared Function SessionOf(ByVal strCaller As String, ByVal strTarget As String) As Integer
        Return (strCaller & ">" & strTarget).Sum(Function(c) AscW(c)) And &HFF
    End Function

    Private Function ConnectBytes(ByVal strFrom As String, ByVal strTo As String, ByVal intBandwidth As Integer) As Byte()
        Dim bytData(23) As Byte
        Dim bytText() As Byte = GetBytes((strFrom & ">" & strTo).PadRight(22).Substring(0, 22))
        Array.Copy(bytText, bytData, 22)
        bytData(22) = CByte(intBandwidth \ 100 >> 8)
        bytData(23) = CByte(intBandwidth \ 100 And &HFF)
        Return bytData
    End Function

    ''' <summary>Acts on a frame that passed its check.</summary>
    Private Sub OnFrame(ByVal intType As Integer, ByVal bytData() As Byte)
        If intType = CONREQ Or intType = CONACK Then
            Dim strNames() As String = System.Text.Encoding.ASCII.GetString(bytData, 0, 22).Trim.Split(">"c)
            If strNames.Length <> 2 Then Exit Sub
            Dim intBandwidth As Integer = 100 * (bytData(22) * 256 + bytData(23))
            If intType = CONREQ Then
                If strNames(1) <> strMyCallsign.ToUpper Then Exit Sub
                If enmWINMORState = ConnectionState.Disconnected Then
                    Answer(strNames(0), intBandwidth)
                ElseIf IsLinked() And strNames(0) = strRemote And Not stcConnectedCall.blnInitiatedConnection Then
                    ' The caller did not hear the answer: it is sent again.
                    Transmit(CONACK, ConnectBytes(strRemote, strMyCallsign.ToUpper, stcSessionStats.intSessionBandwidth))
                End If
            ElseIf enmWINMORState = ConnectionState.Connecting And strNames(0) = strMyCallsign.ToUpper And strNames(1) = strRemote Then
                Linked(True, intBandwidth)
            End If
            Exit Sub
        End If
        If Not IsLinked() Or bytData(0) <> intSession Then Exit Sub
        dttLastHeard = Now
        Select Case intType
            Case DATA0, DATA1
                blnAwaitingReply = False
                SetState(ConnectionState.IRS)
                Dim intSeq As Integer = intType - DATA0
                If intSeq = intRxSeq Then
                    Dim bytPayload() As Byte = bytData.Skip(2).Take(bytData(1)).ToArray
                    stcConnectedCall.intBytesSequenced += bytPayload.Length
                    CountThroughput(bytPayload.Length)
                    intRxSeq = 1 - intRxSeq
                    Post(Sub() RaiseEvent WMReceivedData(bytPayload))
                End If
                Transmit(ACK0 + intSeq, SessionBytes())
            Case ACK0, ACK1
                If bytUnacked IsNot Nothing And intType - ACK0 = intTxSeq Then
                    stcConnectedCall.intBytesConfirmed += intUnackedLength
                    CountThroughput(intUnackedLength)
                    bytUnacked = Nothing
                    intTxSeq = 1 - intTxSeq
                    intTries = 0
                    blnAwaitingReply = False
                    dttDeadline = Now
                End If
            Case NAK
                If bytUnacked IsNot Nothing Then
                    intTries += 1
                    Transmit(DATA0 + intTxSeq, bytUnacked)
                End If
            Case IDLE
                ' The other side has nothing more: this side sends now, after a moment for the
                ' application to answer what came in.
                blnAwaitingReply = False
                intTries = 0
                SetState(ConnectionState.ISS)
                dttDeadline = Now.AddMilliseconds(800)
            Case DISC
                Transmit(DISCACK, SessionBytes())
                Unlinked()
            Case DISCACK
                If blnDisconnecting Then Unlinked()
        End Select
    End Sub

    Private Sub Answer(ByVal strCaller As String, ByVal intBandwidth As Integer)
        strRemote = strCaller
        intSession = SessionOf(strCaller, strMyCallsign.ToUpper)
        Dim intAgreed As Integer = Math.Min(intBandwidth, Globals.WMCB.Bandwidth)
        Transmit(CONACK, ConnectBytes(strCaller, strMyCallsign.ToUpper, intAgreed))
        Linked(False, intAgreed)
    End Sub

    ''' <summary>The link is up: the counters are set and the window told, then the answering side sends first.</summary>
    Private Sub Linked(ByVal blnInitiated As Boolean, ByVal intBandwidth As Integer)
        intCarriers = If(intBandwidth >= 1600, 8, 2)
        intTxSeq = 0
        intRxSeq = 0
        bytUnacked = Nothing
        intTries = 0
        blnAwaitingReply = False
        blnDisconnecting = False
        dttLastHeard = Now
        intThroughputMinute = -1
        SyncLock objLock
            blnNormalDisconnect = False
            blnImmediateDisconnect = False
        End SyncLock
        stcConnectedCall = New WMGlobals.ConnectedCall
        stcConnectedCall.strCallsign = strRemote
        stcConnectedCall.blnInitiatedConnection = blnInitiated
        stcSessionStats = New WMGlobals.SessionStats
        stcSessionStats.blnStatsValid = True
        stcSessionStats.dttSessionStart = Now
        stcSessionStats.intSessionBandwidth = intBandwidth
        ' The answering side sends first; the caller waits for it.
        If blnInitiated Then
            SetState(ConnectionState.IRS)
        Else
            SetState(ConnectionState.ISS)
            dttDeadline = Now.AddMilliseconds(800)
        End If
        ReportConnection("Connected to " & strRemote)
    End Sub

    Private Sub Unlinked()
        blnDisconnecting = False
        blnAwaitingReply = False
        bytUnacked = Nothing
        SyncLock objLock
            lstOutbound.Clear()
            blnNormalDisconnect = False
            blnImmediateDisconnect = False
        End SyncLock
        SetState(ConnectionState.Disconnected)
        ReportConnection("")
        If Globals.WMCB.CWId And Not blnCWIDSent Then
            ' The station identifies itself in Morse at the end of a session.
            Dim objModulate As New WMModulate
            objModulate.CWID(strMyCallsign.ToUpper)
            Play()
            blnCWIDSent = True
        End If
    End Sub

    Private Sub CountThroughput(ByVal intBytes As Integer)
        Dim intMinute As Integer = CInt(Math.Floor(Now.Subtract(stcSessionStats.dttSessionStart).TotalMinutes))
        If intMinute <> intThroughputMinute Then
            intThroughputMinute = intMinute
            intThroughputBytes = 0
        End If
        intThroughputBytes += intBytes
        stcSessionStats.intMax1MinThruput = Math.Max(stcSessionStats.intMax1MinThruput, intThroughputBytes)
    End Sub

    ''' <summary>Acts on the application's requests and on time running out.</summary>
    Private Sub Decide()
        Dim blnConnect, blnImmediate, blnNormal As Boolean
        SyncLock objLock
            blnConnect = blnConnectRequest
            blnConnectRequest = False
            blnImmediate = blnImmediateDisconnect
            blnNormal = blnNormalDisconnect
        End SyncLock
        If blnConnect And enmWINMORState = ConnectionState.Disconnected Then
            strRemote = strConnectTo
            intSession = SessionOf(strMyCallsign.ToUpper, strRemote)
            intTries = 0
            SetState(ConnectionState.Connecting)
            Transmit(CONREQ, ConnectBytes(strMyCallsign.ToUpper, strRemote, Globals.WMCB.Bandwidth))
            Exit Sub
        End If
        If intFrameStart >= 0 Then Exit Sub
        Select Case enmWINMORState
            Case ConnectionState.Connecting
                If blnImmediate Then
                    Unlinked()
                ElseIf Now > dttDeadline Then
                    intTries += 1
                    If intTries >= CONNECT_TRIES Then
                        SetState(ConnectionState.Disconnected)
                        ReportConnection("Connect Failure: no answer from " & strRemote)
                    Else
                        Transmit(CONREQ, ConnectBytes(strMyCallsign.ToUpper, strRemote, Globals.WMCB.Bandwidth))
                    End If
                End If
            Case ConnectionState.ISS, ConnectionState.IRS
                If blnImmediate And Not blnDisconnecting Then
                    blnDisconnecting = True
                    intTries = 0
                    Transmit(DISC, SessionBytes())
                ElseIf blnAwaitingReply Then
                    If Now > dttDeadline Then
                        intTries += 1
                        If intTries > REPEATS Then
                            WMLogs.WriteDebug("[WMInterface] No answer from " & strRemote & ": link ended")
                            Unlinked()
                        Else
                            Transmit(intLastType, bytLastData)
                        End If
                    End If
                ElseIf enmWINMORState = ConnectionState.ISS And Now > dttDeadline Then
                    Dim bytNext() As Byte = Nothing
                    SyncLock objLock
                        If lstOutbound.Count > 0 Then
                            Dim intCount As Integer = Math.Min(DataSize, lstOutbound.Count)
                            bytNext = lstOutbound.GetRange(0, intCount).ToArray
                            lstOutbound.RemoveRange(0, intCount)
                        End If
                    End SyncLock
                    If bytNext IsNot Nothing Then
                        Dim bytFrame(1 + DataSize) As Byte
                        bytFrame(0) = CByte(intSession)
                        bytFrame(1) = CByte(bytNext.Length)
                        Array.Copy(bytNext, 0, bytFrame, 2, bytNext.Length)
                        bytUnacked = bytFrame
                        intUnackedLength = bytNext.Length
                        intTries = 0
                        Transmit(DATA0 + intTxSeq, bytFrame)
                    ElseIf blnNormal Then
                        blnDisconnecting = True
                        intTries = 0
                        Transmit(DISC, SessionBytes())
                    Else
                        intTries = 0
                        Transmit(IDLE, SessionBytes())
                        SetState(ConnectionState.IRS)
                    End If
                ElseIf enmWINMORState = ConnectionState.IRS And Now.Subtract(dttLastHeard).TotalSeconds > 60 Then
                    WMLogs.WriteDebug("[WMInterface] Nothing heard from " & strRemote & " for a minute: link ended")
                    Unlinked()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Sends a frame and waits until it has been played; frames that ask for an answer are
    ''' repeated when none is heard in time.
    ''' </summary>
    Private Sub Transmit(ByVal intType As Integer, ByVal bytData() As Byte)
        Dim intFrameCarriers As Integer
        FrameShape(intType, intFrameCarriers)
        If Not objCodec.Encode(CByte(intType), bytData, intFrameCarriers) Then Exit Sub
        intLastType = intType
        bytLastData = bytData
        Play()
        ' Answers (ACK, NAK, DISCACK, CONACK) are not answered in turn.
        blnAwaitingReply = Not (intType = ACK0 Or intType = ACK1 Or intType = NAK Or intType = DISCACK Or intType = CONACK)
        dttDeadline = Now.AddSeconds(If(intType = CONREQ, 3 + intTries, 4))
    End Sub

    ''' <summary>Plays WMGlobals.memWaveStream with the PTT keyed, then drops what was captured meanwhile.</summary>
    Private Sub Play()
        KeyPTT(True)
        Using bufPlayback As New SecondaryBuffer(memWaveStream, devPlayback)
            bufPlayback.Volume = -5000 + 50 * Globals.WMCB.DriveLevel
            bufPlayback.Play(0, BufferPlayFlags.Default)
            While bufPlayback.Status.Playing
                Thread.Sleep(10)
            End While
        End Using
        KeyPTT(False)
        objCapture.Read()
        lstSamples.Clear()
        intSearchPtr = 0
        intFrameStart = -1
    End Sub

    ''' <summary>Keys the transmitter as WINMOR Setup tests it: nothing for VOX, else a serial line or Icom CI-V bytes.</summary>
    Private Sub KeyPTT(ByVal blnOn As Boolean)
        If Globals.WMCB.PTTPort = "VOX" Or Globals.WMCB.PTTPort = "" Then Exit Sub
        Try
            If objPTTSerialPort Is Nothing Then objPTTSerialPort = New IO.Ports.SerialPort
            If Not objPTTSerialPort.IsOpen Then
                objPTTSerialPort.PortName = Globals.WMCB.PTTPort
                objPTTSerialPort.BaudRate = CInt(Globals.WMCB.PTTBaudRate)
                objPTTSerialPort.Open()
            End If
            If Globals.WMCB.PTTLine = "Icom CI-V" Then
                Dim bytKey() As Byte = {&HFE, &HFE, CByte("&H" & Globals.WMCB.IcomAddress), &HF1, &H1C, 0, If(blnOn, CByte(1), CByte(0)), &HFD}
                objPTTSerialPort.Write(bytKey, 0, bytKey.Length)
            Else
                objPTTSerialPort.RtsEnable = blnOn And Globals.WMCB.PTTLine.Contains("RTS")
                objPTTSerialPort.DtrEnable = blnOn And Globals.WMCB.PTTLine.Contains("DTR")
            End If
        Catch ex As Exception
            WMLogs.Exception("[WMInterface.KeyPTT] " & ex.Message)
        End Try
    End Sub

End Class

''' <summary>
''' Turns bytes into a WINMOR frame and back: a CRC-16 over the type and the bytes is added, the
''' whole with two zero tail bytes (Viterbi.vb's decoder ends on the zero state and reads the last
''' byte but the tail's first) is convolutionally coded (Viterbi.vb, rate 1/2), each pair of
''' code bits becomes a 4PSK symbol, and WMModulate sends the symbols over the carriers after the
''' leader and the Hamming-coded frame type. Reading, WMDemodulate finds the leader's framing and
''' the type, the body's phase changes are mapped to soft code bits, and Viterbi.vb decodes them.
''' </summary>
Public Class WMFrameCodec

    Public Delegate Function FrameShape(ByVal intType As Integer, ByRef intCarriers As Integer) As Integer

    Private ReadOnly objViterbi As New Viterbi
    Private ReadOnly objModulate As New WMModulate
    Private ReadOnly objDemodulate As New WMDemodulate

    Public Sub New()
        objViterbi.GenerateMetrics(100, 5, 0, 4)
    End Sub

    Public Shared Function Crc16(ByVal bytType As Byte, ByVal bytData() As Byte) As Integer
        Dim intCrc As Integer = &HFFFF
        For Each bytNext As Byte In {bytType}.Concat(bytData)
            intCrc = intCrc Xor (CInt(bytNext) << 8)
            For intBit As Integer = 0 To 7
                intCrc = If((intCrc And &H8000) <> 0, ((intCrc << 1) Xor &H1021) And &HFFFF, (intCrc << 1) And &HFFFF)
            Next
        Next
        Return intCrc
    End Function

    ''' <summary>Makes the frame's sound in WMGlobals.memWaveStream (a WAV).</summary>
    Public Function Encode(ByVal bytType As Byte, ByVal bytData() As Byte, ByVal intCarriers As Integer) As Boolean
        Dim intCrc As Integer = Crc16(bytType, bytData)
        Dim bytCoded() As Byte = bytData.Concat({CByte(intCrc >> 8), CByte(intCrc And &HFF), CByte(0), CByte(0)}).ToArray
        Dim bytBits() As Byte = objViterbi.EncodeBytesToSymbolBits(bytCoded, False)
        Dim intSymbols As Integer = bytBits.Length \ 2
        Dim intSets As Integer = intSymbols \ intCarriers
        Dim bytSymbols(intSymbols - 1) As Byte
        For intIndex As Integer = 0 To intSymbols - 1
            ' Symbol k goes out at time k \ carriers on carrier k Mod carriers.
            bytSymbols((intIndex Mod intCarriers) * intSets + intIndex \ intCarriers) = CByte(2 * bytBits(2 * intIndex) + bytBits(2 * intIndex + 1))
        Next
        Return objModulate.ModNCar4PSKTCMIFFT("", bytSymbols, bytType, intCarriers)
    End Function

    ''' <summary>The number of body symbol periods of a frame carrying intBytes bytes.</summary>
    Public Shared Function BodySymbols(ByVal intBytes As Integer, ByVal intCarriers As Integer) As Integer
        Return 8 * (intBytes + 4) \ intCarriers
    End Function

    ''' <summary>
    ''' Reads one frame from 16-bit samples that begin a little before its leader. fnShape gives
    ''' the number of data bytes a frame type carries and the carriers it is sent on. Returns 1 with the type and bytes, 0 when
    ''' more samples are needed, -1 when no frame is found, -2 when the frame fails its check.
    ''' </summary>
    Public Function Decode(ByVal intSamples() As Short, ByVal fnShape As FrameShape, ByRef intType As Integer, ByRef bytData() As Byte) As Integer
        Dim dblI() As Double = {}
        Dim dblQ() As Double = {}
        Dim dblPeak, dblCorrection As Double
        objDemodulate.NCOMixIQ(dblI, dblQ, dblPeak, SampleBytes(intSamples), NCOFrequency, 12000)
        Dim intPtr As Integer = 0
        If Not objDemodulate.AcquireCoarseSymbolFraming(intPtr, dblI, dblQ, dblCorrection) Then Return -1
        intType = objDemodulate.AcquireFrameType4FSK(intPtr, dblI, dblQ, 12)
        If intType = -3 Then Return 0
        If intType < 0 Then Return -1
        Dim intCarriers As Integer
        Dim intBytes As Integer = fnShape(intType, intCarriers)
        If intBytes < 0 Then Return -1
        Dim intSymbols As Integer = BodySymbols(intBytes, intCarriers)
        If intPtr + (intSymbols + 1) * SampPerSym + 2 > dblI.Length Then Return 0
        Dim dblPhases() As Double = {}
        Dim dblMags() As Double = {}
        objDemodulate.DemodNCarPSKSymbols(intPtr, dblI, dblQ, intSymbols, dblPhases, dblMags, intCarriers)
        Dim bytSoft(2 * dblPhases.Length - 1) As Byte
        For intIndex As Integer = 0 To dblPhases.Length - 1
            SoftBits(dblPhases(intIndex), bytSoft(2 * intIndex), bytSoft(2 * intIndex + 1))
        Next
        Dim bytDecoded() As Byte = objViterbi.DecodeFromSymbolBits(bytSoft)
        bytData = bytDecoded.Take(intBytes).ToArray
        Dim intCrc As Integer = Crc16(CByte(intType), bytData)
        If bytDecoded(intBytes) <> (intCrc >> 8) Or bytDecoded(intBytes + 1) <> (intCrc And &HFF) Then Return -2
        Return 1
    End Function

    Public Shared NCOFrequency As Double = -375

    ''' <summary>Samples as WMDemodulate reads them: four bytes each, the 16-bit sample little-endian in the first two.</summary>
    Public Shared Function SampleBytes(ByVal intSamples() As Short) As Byte()
        Dim bytIQ(4 * intSamples.Length - 1) As Byte
        For intIndex As Integer = 0 To intSamples.Length - 1
            bytIQ(4 * intIndex) = CByte(intSamples(intIndex) And &HFF)
            bytIQ(4 * intIndex + 1) = CByte((intSamples(intIndex) >> 8) And &HFF)
        Next
        Return bytIQ
    End Function

    ''' <summary>
    ''' Soft code bits of a phase change: 0 is bits 00, +90 degrees 01, 180 degrees 11 and -90
    ''' degrees 10, each bit 28 for a sure 0 and 228 for a sure 1, in between along the way.
    ''' </summary>
    Private Sub SoftBits(ByVal dblPhase As Double, ByRef bytFirst As Byte, ByRef bytSecond As Byte)
        Dim dblQuarter As Double = Math.PI / 2
        If dblPhase >= 0 And dblPhase < dblQuarter Then
            bytFirst = 28
            bytSecond = CByte(28 + Math.Round(200 * dblPhase / dblQuarter))
        ElseIf dblPhase >= dblQuarter Then
            bytFirst = CByte(28 + Math.Round(200 * Math.Min(dblPhase - dblQuarter, dblQuarter) / dblQuarter))
            bytSecond = 228
        ElseIf dblPhase < -dblQuarter Then
            bytFirst = 228
            bytSecond = CByte(228 - Math.Round(200 * Math.Max(dblPhase + Math.PI, 0) / dblQuarter))
        Else
            bytFirst = CByte(228 - Math.Round(200 * (dblPhase + dblQuarter) / dblQuarter))
            bytSecond = 28
        End If
    End Sub

End Class
