' A setup dialog for the WINMOR sound card and push-to-talk (PTT) settings. On load it lists
' DirectSound playback and capture devices and serial ports, and fills the controls from WMCB.
' Update writes the controls back to WMCB and to objSavedProperties. The two-tone test builds 4
' seconds of 16-bit, 12000 Hz audio into the shared WMGlobals.memWaveStream, keys PTT through
' KeyPTT, plays the audio with PlaySoundFile, and unkeys when playback ends.
' WMGlobals.objPTTSerialPort and memWaveStream are created on demand and released in FormClosed.
' Option Compare Text makes text tests such as "VOX" ignore case.
Option Compare Text

Imports System.Threading.Thread
Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectSound
Imports System.IO.Ports

Public Class WinmorSetup

    Private blnKeyPTTTested As Boolean                                     'Set when PTT line is tested so record can be saved
    ''' <summary>
    ''' Replaced on each PlaySoundFile call, with the old buffer disposed first. The two-tone test
    ''' polls its Status to know when playback has ended.
    ''' </summary>
    Private bufPlayback As SecondaryBuffer = Nothing
    ''' <summary>
    ''' Enumerated twice: Load uses it to fill cmbPlayback and the two-tone test uses it to find the
    ''' chosen device. Each pass calls Reset first so the enumeration starts from the beginning.
    ''' </summary>
    Private cllPlaybackDevices As New DevicesCollection
    Private cllCaptureDevices As New CaptureDevicesCollection              'Collection of capture devices in the system
    ''' <summary>
    ''' Assigned only by the two-tone test, and PlaySoundFile builds its buffer on it, so that test
    ''' must set it before playing.
    ''' </summary>
    Private devSelectedPlaybackDevice As Device                            'Currently selected playback device
    ''' <summary>
    ''' The speed test calls GenerateMetrics on this instance before any Viterbi4PSKDecode call
    ''' decodes with it.
    ''' </summary>
    Private objVBViterbi As New Viterbi                                    'Viterbi class for testing
    ''' <summary>
    ''' Each of the 300 phases becomes two soft bytes. With 8 padding entries, every decode gets 616
    ''' bytes.
    ''' </summary>
    Private dblPhases(299) As Double                                       'Test input to Viterbi class
    Private bytViterbi() As Byte                                           'Viterbi output when testing
    Private thrViterbiDecode As Threading.Thread                           'Thread to run Viterbi class method in

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Load and the two-tone test both build a combo label from this trimmed description plus "-"
    ''' and the last two characters of the driver GUID. The two labels must come out identical for
    ''' the test to find the device.
    ''' </summary>
    Private Structure DeviceDescription                                    'Define a device description structure that holds the device info and provides a ToString() method
        Public DeviceInformation As DeviceInformation
        Public Overrides Function ToString() As String
            Return DeviceInformation.Description.ToString.Trim
        End Function

        Public Sub New(ByVal objDeviceInformation As DeviceInformation)    'Constructor
            DeviceInformation = objDeviceInformation
        End Sub
    End Structure

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Keys PTT, builds the test audio, plays it on the device whose label matches cmbPlayback, and
    ''' waits until the buffer stops. The Finally runs even on the Exit Sub paths, so every exit
    ''' ends with PTT unkeyed and the button back to normal.
    ''' </summary>
    Private Sub btnTwoTone_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTwoTone.Click
        Dim objDevice As DeviceInformation
        Dim strFile As String
        Dim objDescription As DeviceDescription

        Try
            blnKeyPTTTested = False                                        'Mark PTT line as untested
            ' A blank port or VOX means there is no serial line to key, so the initial key and the
            ' 1 s settle wait are skipped.
            If cmbPTTPort.Text = "VOX" Or cmbPTTPort.Text = "" Then       ' Nothing to test for VOX.  Don't key.
            Else
                KeyPTT(True)
                System.Threading.Thread.Sleep(1000)
            End If
            ' This path is used only if TwoToneTest is told to save a copy of the audio as a file.
            strFile = WMGlobals.strWavDirectory & "2ToneTest.wav"
            cllPlaybackDevices.Reset()
            For Each objDevice In cllPlaybackDevices                       'Find the selected playback device by manually enuymerating
                objDescription = New DeviceDescription(objDevice)
                Try
                    ' Rebuilds the same text Load put into the list, for example "Line Out-a7". A
                    ' selection typed by hand or carried over from another machine may match no
                    ' device.
                    If objDescription.ToString.Trim & "-" & objDevice.DriverGuid.ToString.Substring(objDevice.DriverGuid.ToString.Length - 2) = cmbPlayback.Text Then
                        devSelectedPlaybackDevice = New Device(objDescription.DeviceInformation.DriverGuid)
                        ' The audio is built into memWaveStream before PlaySoundFile reads that
                        ' stream into a new buffer.
                        TwoToneTest(strFile)
                        btnTwoTone.Enabled = False                               'Prevent further clicks on the button
                        ' DirectSound needs a cooperative level on the device before a buffer
                        ' created on it plays.
                        devSelectedPlaybackDevice.SetCooperativeLevel(Me, CooperativeLevel.Priority)
                        KeyPTT(True)
                        System.Threading.Thread.Sleep(1000)
                        ' A False return means keying or buffer creation failed and a message was
                        ' already shown. The Finally still unkeys.
                        If Not PlaySoundFile() Then Exit Sub
                        btnTwoTone.BackColor = Drawing.Color.LightSalmon
                        ' Repaints now, because the polling loop below holds the UI thread and no
                        ' normal repaint happens until it ends.
                        Me.Refresh()
                        ' PTT stays keyed until the buffer stops; the Finally below drops it.
                        ' blnKeyPTTTested is set only when this path completes.
                        Do While bufPlayback.Status.Playing
                            Threading.Thread.Sleep(100)
                        Loop
                        blnKeyPTTTested = True                            'Mark the PTT line as tested so record can be saved
                        Exit Sub
                    End If

                Catch
                    ' Any exception while matching or playing one device ends the test. The
                    ' remaining devices are not tried.
                    MsgBox("Error trying to play two tone test on " & cmbPlayback.Text & "!", MsgBoxStyle.Critical)
                    Exit Sub
                End Try
            Next
            ' Reached only when no enumerated device produced a label equal to cmbPlayback.Text.
            MsgBox("Could not create DirectSound device:  " & cmbPlayback.Text, , "Sound Device Error!")
        Catch Err As Exception
            MsgBox("Could not create DirectSound device:  " & Err.ToString, , "Sound Device Error!")
        Finally
            ' However the test ends, a keyed PTT line is released and the button can be used again.
            If WMGlobals.objPTTSerialPort IsNot Nothing AndAlso WMGlobals.objPTTSerialPort.IsOpen Then KeyPTT(False)
            btnTwoTone.Enabled = True                                          'Re-enable the button
            btnTwoTone.BackColor = System.Drawing.SystemColors.Control
        End Try

    End Sub

    ''' <summary>
    ''' Validates the Icom address, copies every control into WMCB, saves each value under the
    ''' "Winmor" section, and closes the form.
    ''' </summary>
    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        Dim bytAddress As Byte
        If txtIcomAddress.Enabled Then
            Try
                ' The text is parsed as hex, so "7C" gives 124. Text such as "1FF" or "G1" throws,
                ' and the save is abandoned before anything is written.
                bytAddress = CByte("&H" & txtIcomAddress.Text.Trim)
            Catch
                MsgBox("The Icom Radio Address must be a hex value between 00 and FF!", MsgBoxStyle.Exclamation, "Icom Address Syntax Error")
                Exit Sub
            End Try
        End If

        'Update the connect script object with User entries
        WMCB.CWId = chkId.Checked
        WMCB.DriveLevel = trkDriveLevel.Value
        WMCB.CaptureDevice = Me.cmbCapture.Text
        WMCB.PlaybackDevice = Me.cmbPlayback.Text
        WMCB.PTTPort = Me.cmbPTTPort.Text
        WMCB.PTTLine = Me.cmbPTTLines.Text
        WMCB.PTTBaudRate = Me.cmbPTTBaudRate.Text
        WMCB.IcomAddress = Me.txtIcomAddress.Text.Trim
        ' Expects the bandwidth combo to hold a number, because CInt converts its text directly.
        WMCB.Bandwidth = CInt(cmbBandwidth.Text)
        WMCB.Modulation = cmbModMode.Text
        WMCB.WMDebugLog = chkDebugLog.Checked

        objSavedProperties.WriteBoolean("Winmor", "CW ID", WMCB.CWId)
        objSavedProperties.WriteInteger("Winmor", "Drive Level", WMCB.DriveLevel)
        objSavedProperties.WriteString("Winmor", "Capture Device", WMCB.CaptureDevice)
        objSavedProperties.WriteString("Winmor", "Playback Device", WMCB.PlaybackDevice)
        objSavedProperties.WriteString("Winmor", "PTT Port", WMCB.PTTPort)
        objSavedProperties.WriteString("Winmor", "PTT Line", WMCB.PTTLine)
        objSavedProperties.WriteString("Winmor", "PTT Baud Rate", WMCB.PTTBaudRate)
        objSavedProperties.WriteString("Winmor", "Icom Address", WMCB.IcomAddress)
        objSavedProperties.WriteInteger("Winmor", "Bandwidth", WMCB.Bandwidth)
        objSavedProperties.WriteString("Winmor", "Modulation Mode", WMCB.Modulation)
        ' The debug flag is saved as its string form, "True" or "False", not through WriteBoolean.
        objSavedProperties.WriteString("Winmor", "Debug Enabled", WMCB.WMDebugLog.ToString)

        Me.Close()

    End Sub
    ''' <summary>
    ''' VOX disables the line and baud choices and shows the VOX label. Otherwise the Icom address
    ''' is editable only when the line choice is "Icom CI-V".
    ''' </summary>
    Private Sub cmbPTTControl_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPTTPort.TextChanged, cmbPTTPort.SelectedIndexChanged
        cmbPTTLines.Enabled = cmbPTTPort.Text <> "VOX"
        cmbPTTBaudRate.Enabled = cmbPTTPort.Text <> "VOX"
        lblVox.Visible = cmbPTTPort.Text = "VOX"
        If lblVox.Visible Then txtIcomAddress.Enabled = False Else txtIcomAddress.Enabled = (cmbPTTLines.Text = "Icom CI-V")

    End Sub

    Private Sub cmbPTTLines_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPTTLines.TextChanged, cmbPTTLines.SelectedIndexChanged
        txtIcomAddress.Enabled = (cmbPTTLines.Text = "Icom CI-V")
    End Sub

    ''' <summary>
    ''' Asserts or releases PTT on the selected serial port, either with an Icom CI-V frame or by
    ''' driving RTS and/or DTR. Returns False only when the port cannot be created or opened.
    ''' </summary>
    Private Function KeyPTT(ByVal PTT As Boolean) As Boolean
        'Exit immediately if VOX being used
        If cmbPTTPort.Text = "VOX" Then Return True

        Dim KeyString(7) As Byte                                           'Used for Icom CIV keystring

        'Open the PTT serial port
        Try
            If WMGlobals.objPTTSerialPort Is Nothing Then                    'Instantiate a PTT serial port if need be
                WMGlobals.objPTTSerialPort = New IO.Ports.SerialPort
            End If
            ' Port name and baud rate are applied only when the port is opened. Changing them
            ' while the port stays open has no effect until FormClosed closes it.
            If WMGlobals.objPTTSerialPort.IsOpen = False Then                ' Need to open the serial port to access it
                WMGlobals.objPTTSerialPort.PortName = cmbPTTPort.Text
                WMGlobals.objPTTSerialPort.BaudRate = CInt(cmbPTTBaudRate.Text)
                WMGlobals.objPTTSerialPort.Open()
            End If
        Catch
            WMLogs.Exception("[KeyPTT] Err: " & Err.Description)
            MsgBox("Serial port setup error....port may be in use or not available." & Chr(13) & Err.Description, MsgBoxStyle.OkOnly + MsgBoxStyle.Information)
            KeyPTT = False
            Exit Function
        End Try

        ' Builds an eight-byte frame whose third byte is the radio address and whose seventh byte
        ' is 1 to transmit or 0 to receive.
        If cmbPTTLines.Text = "Icom CI-V" Then
            KeyString(0) = &HFE
            KeyString(1) = &HFE
            ' Uses the address saved in WMCB, not the text box, so an unsaved edit is not used. An
            ' address that fails to parse throws out of KeyPTT to its caller.
            KeyString(2) = CByte("&H" & WMCB.IcomAddress)
            KeyString(3) = &HF1
            KeyString(4) = &H1C
            KeyString(5) = &H0
            If PTT Then
                KeyString(6) = 1
            Else
                KeyString(6) = 0
            End If
            KeyString(7) = &HFD
            WMGlobals.objPTTSerialPort.Write(KeyString, 0, KeyString.Length)
        Else
            ' Both lines are cleared first so that switching, for example from RTS to DTR, never
            ' leaves the other line asserted.
            WMGlobals.objPTTSerialPort.RtsEnable = False
            WMGlobals.objPTTSerialPort.DtrEnable = False
            Select Case cmbPTTLines.Text
                Case "RTS"
                    WMGlobals.objPTTSerialPort.RtsEnable = PTT
                Case "DTR"
                    WMGlobals.objPTTSerialPort.DtrEnable = PTT
                Case "RTS+DTR"
                    WMGlobals.objPTTSerialPort.DtrEnable = PTT
                    WMGlobals.objPTTSerialPort.RtsEnable = PTT
            End Select
        End If
        Return True
    End Function

    ''' <summary>
    ''' Keys PTT, rewinds memWaveStream, and starts the audio playing in a fresh secondary buffer on
    ''' devSelectedPlaybackDevice. Only SoundException is caught here; other exceptions reach the
    ''' caller.
    ''' </summary>
    Private Function PlaySoundFile() As Boolean

        Try
            If KeyPTT(True) = False Then                                   'Key PTT line
                PlaySoundFile = False
                Exit Function
            End If
            ' Rewinds so the buffer reads the RIFF data from its first byte, wherever the last
            ' write left the position.
            WMGlobals.memWaveStream.Seek(0, IO.SeekOrigin.Begin)
            If bufPlayback IsNot Nothing Then bufPlayback.Dispose()
            bufPlayback = New SecondaryBuffer(WMGlobals.memWaveStream, devSelectedPlaybackDevice)   ' Define the secondary buffer            
            ' DirectSound volume is in hundredths of a dB, so a drive level of 60 gives -2000,
            ' which is -20 dB.
            bufPlayback.Volume = -5000 + (50 * trkDriveLevel.Value)        'Set volume (-50 dB to 0 dB) Negative values serve as attenuation; 0 is full volume
            bufPlayback.Play(0, BufferPlayFlags.Default)                   'Start playing from the first sample
        Catch Err As SoundException
            MsgBox("Error in PlaySoundFile: " & Err.ToString, MsgBoxStyle.Exclamation)
            PlaySoundFile = False
            Exit Function
        End Try
        PlaySoundFile = True
    End Function
    ''' <summary>
    ''' Returns a half-sine envelope, sin(n·π/(N−1)). For N = 128 it is 0 at n = 0, close to 1 at n
    ''' = 63 or 64, and 0 again at n = 127, so each burst starts and ends at silence.
    ''' </summary>
    Private Function PulseShapeRootRC(ByVal n As Integer, intSamples As Integer) As Double
        PulseShapeRootRC = Math.Sin(n * Math.PI / (intSamples - 1))
    End Function

    Private Sub trkXmitLevel_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles trkDriveLevel.ValueChanged
        grpDriveLevel.Text = "Drive Level: " & trkDriveLevel.Value.ToString
    End Sub

    ''' <summary>
    ''' Builds 48000 16-bit samples at 12000 Hz, which is 4 s. The audio is a 1500 Hz carrier in
    ''' 128-sample half-sine bursts whose sign flips from each burst to the next. The result goes to
    ''' memWaveStream and, optionally, to a file.
    ''' </summary>
    Private Sub TwoToneTest(ByVal strWaveFile As String)
        Const TWO_PI As Double = Math.PI * 2
        Dim bytTwoTone(255) As Byte                                        'Copy of SinWave used when in antiphasing mode to invert the sign of every other sine wave when antiphasing
        Dim bytSinWave(255) As Byte
        Dim Radians As Double
        Dim RadianIncrement As Double
        Dim intOut As Integer
        Dim bytIn(95999) As Byte                                           'Data buffer (4 seconds of sample data)
        Dim i As Integer
        Dim objWaveTools As New WMWaveTools                                'Class to cranck an output sound file

        ' π/4 radians per sample gives 8 samples per cycle, and 12000 / 8 = 1500 Hz.
        RadianIncrement = Math.PI / 4
        Radians = 0
        For i = 0 To bytSinWave.Length \ 2 - 1                             'Calc a 1500 Hz sine wave punctuated with root raised cosine pulse shaping
            ' Loops over 128 samples, because the 256-byte array holds two bytes per sample. The
            ' envelope scales the peak amplitude, so intOut must fit in 16 bits or its upper bits
            ' are dropped.
            intOut = CInt(Math.Sin(Radians) * WMGlobals.intPeakAmplitude * PulseShapeRootRC(i, bytSinWave.Length \ 2))
            Radians += RadianIncrement
            If Radians > TWO_PI Then
                Radians -= TWO_PI
            End If
            ' Little-endian two's complement. For intOut = -1, the low byte is 255 and the high
            ' byte is (&HFF00 And -1) \ 256 = 255.
            bytSinWave(2 * i) = CByte(intOut And &HFF)                    ' LSB
            bytSinWave(2 * i + 1) = CByte((intOut And &HFF00) \ 256)      ' MSB
            ' Holds the same burst with every sample negated.
            bytTwoTone(2 * i) = CByte(-intOut And &HFF)                   ' LSB
            bytTwoTone(2 * i + 1) = CByte((-intOut And &HFF00) \ 256)     ' MSB
        Next

        ' 375 blocks × 256 bytes = 96000 bytes, which fills bytIn exactly. Flipping the sign of
        ' every other burst turns the envelope into one slow sine with a 256-sample period, which
        ' splits the carrier into two tones near 1500 Hz.
        For i = 0 To 374                                                   ' Repeat alternating sine waves
            If i Mod 2 = 0 Then                                                 'alternate
                Array.Copy(bytSinWave, 0, bytIn, 256 * i, 256)
            Else
                Array.Copy(bytTwoTone, 0, bytIn, 256 * i, 256)      'dup the test tone waveform n times
            End If
        Next

        ' Passes 12000 samples per second and 16 bits per sample, the same format the sample math
        ' above assumes.
        objWaveTools.WriteRIFFStream(WMGlobals.memWaveStream, 12000, 16, bytIn)

        ' The file copy is written only when the global test-file flag is set. Playback always
        ' uses the stream.
        If WMGlobals.blnEnableTestWaveFile Then objWaveTools.WriteRIFF(strWaveFile, 12000, 16, bytIn)                        'Save to file

    End Sub

    ''' <summary>
    ''' Releases the shared port and stream so the next opening of the form starts fresh. Load
    ''' re-creates the stream.
    ''' </summary>
    Private Sub WinmorSetup_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        If (WMGlobals.objPTTSerialPort IsNot Nothing) Then
            If WMGlobals.objPTTSerialPort.IsOpen Then
                WMGlobals.objPTTSerialPort.Close()
            End If
        End If
        WMGlobals.objPTTSerialPort = Nothing
        ' Disposed without a null check, relying on Load having created the stream.
        WMGlobals.memWaveStream.Dispose()
        WMGlobals.memWaveStream = Nothing
    End Sub

    Private Sub WinmorSetup_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim objDevice As DeviceInformation
        Dim objDescription As DeviceDescription
        Dim strPorts() As String
        Dim intIndex As Integer

        cllPlaybackDevices.Reset()
        For Each objDevice In cllPlaybackDevices                                         'Populate Playback device list
            objDescription = New DeviceDescription(objDevice)
            ' The primary driver entry is left out, so index 0 of the list is the first real
            ' device. The SelectionChangeCommitted warnings rely on this.
            If objDescription.ToString.Trim <> "Primary Sound Driver" Then               'Exclude the Primary Devicee
                cmbPlayback.Items.Add(objDescription.ToString.Trim & "-" & objDevice.DriverGuid.ToString.Substring(objDevice.DriverGuid.ToString.Length - 2))
            End If
        Next                                                                             'Combine the name with the last 2 GUID digits to make it unique (some playback devices have the same name)
        ' Restores the saved label. If no device now produces that label, the text stays but
        ' selects nothing.
        cmbPlayback.Text = WMCB.PlaybackDevice

        'Populate Capture Device list
        cllCaptureDevices.Reset()
        For Each objDevice In cllCaptureDevices
            objDescription = New DeviceDescription(objDevice)
            If objDescription.ToString.Trim <> "Primary Sound Capture Driver" Then              ' Exclude the Primary Device
                cmbCapture.Items.Add(objDescription.ToString.Trim & "-" & objDevice.DriverGuid.ToString.Substring(objDevice.DriverGuid.ToString.Length - 2))
            End If
        Next                                                                                ' Combine the name with the last 2 GUID digits to make it unique (some capture devices have the same name)
        cmbCapture.Text = WMCB.CaptureDevice

        cmbPTTPort.Enabled = True                                           ' Populate the PTT port combobox.
        cmbPTTPort.Items.Clear()
        ' VOX always comes first, followed by whatever port names the system reports.
        cmbPTTPort.Items.Add("VOX")
        strPorts = SerialPort.GetPortNames()
        For intIndex = 0 To UBound(strPorts)
            cmbPTTPort.Items.Add(strPorts(intIndex))
        Next
        cmbPTTPort.Text = WMCB.PTTPort

        cmbPTTLines.Enabled = True
        cmbPTTLines.Items.Clear()
        cmbPTTLines.Items.Add("Icom CI-V")
        cmbPTTLines.Items.Add("RTS")
        cmbPTTLines.Items.Add("DTR")
        cmbPTTLines.Items.Add(("RTS+DTR"))
        cmbPTTLines.Text = WMCB.PTTLine

        cmbPTTBaudRate.Enabled = True                                           ' Populate the PTT baud rate combobox.
        cmbPTTBaudRate.Items.Clear()
        cmbPTTBaudRate.Items.Add("1200")
        cmbPTTBaudRate.Items.Add("2400")
        cmbPTTBaudRate.Items.Add("4800")
        cmbPTTBaudRate.Items.Add("9600")
        cmbPTTBaudRate.Items.Add("19200")
        cmbPTTBaudRate.Items.Add("38400")
        cmbPTTBaudRate.Items.Add("57600")
        cmbPTTBaudRate.Text = WMCB.PTTBaudRate

        txtIcomAddress.Enabled = True
        txtIcomAddress.Text = WMCB.IcomAddress

        ' Sets the initial enabled states directly, matching the rules in the TextChanged
        ' handlers.
        If cmbPTTPort.Text = "VOX" Then
            cmbPTTLines.Enabled = False
            txtIcomAddress.Enabled = False
            cmbPTTBaudRate.Enabled = False
        End If
        If cmbPTTLines.Text <> "Icom CI-V" Then
            txtIcomAddress.Enabled = False
        End If

        trkDriveLevel.Value = WMCB.DriveLevel
        chkId.Checked = WMCB.CWId
        cmbBandwidth.Text = WMCB.Bandwidth.ToString
        cmbModMode.Text = WMCB.Modulation
        chkDebugLog.Checked = WMCB.WMDebugLog

        ' Created only if missing, because FormClosed disposes it and sets it to Nothing.
        If IsNothing(WMGlobals.memWaveStream) Then WMGlobals.memWaveStream = New IO.MemoryStream

    End Sub

    Private Sub Label8_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Label8.Click
        ' Opens a topic from the help file stored in the program's execution directory.
        Help.ShowHelp(Me, Globals.strExecutionDirectory & "RMS Express.chm", HelpNavigator.Topic, "html\hs320.htm")

    End Sub

    Private Sub Label4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label4.Click
    End Sub

    Private Sub cmbPTTPort_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPTTPort.SelectedIndexChanged

    End Sub

    Private Sub cmbBandwidth_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbBandwidth.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Times 5000 forward and inverse 128-point FFT pairs plus 300 Viterbi decodes, and reports a
    ''' score. Higher is faster.
    ''' </summary>
    Private Sub btnSpeedTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSpeedTest.Click
        Dim objFFT As New WMFFT
        Dim dblReal(127) As Double
        Dim dblImag(127) As Double
        Dim dblFreqReal(127) As Double
        Dim dblFreqImag(127) As Double
        Dim dtmStartTime As Date
        Dim intSpeed As Integer
        Dim k, i As Integer

        btnSpeedTest.Enabled = False
        lblSpeedTest.Text = ""

        For k = 0 To dblReal.Length - 1
            ' Random input is enough, because only the time taken matters.
            dblReal(k) = Rnd(1)                         ' Input some random data to transform
            dblImag(k) = Rnd(1)
        Next

        ' Fills the shared 300-entry phase array that each decode call below reads.
        For i = 0 To dblPhases.Length - 1 Step 1
            Select Case i Mod 4
                Case 0
                    dblPhases(i) = Rnd(1) * Math.PI / 2 - Math.PI / 4
                Case 1
                    dblPhases(i) = Math.PI / 2 + (Rnd(1) * Math.PI / 2 - Math.PI / 4)
                Case 2
                    dblPhases(i) = Math.PI + (Rnd(1) * Math.PI / 2 - Math.PI / 4)
                    If dblPhases(i) > Math.PI Then dblPhases(i) -= 2 * Math.PI
                Case 3
                    dblPhases(i) = Rnd(1) * Math.PI / 2 - Math.PI / 4 - Math.PI / 2
            End Select
            dblPhases(i) = Rnd(1) * Math.PI * 2 - Math.PI
        Next

        dtmStartTime = Now                                 'Start time

        For k = 0 To 4999
            objFFT.FourierTransform(128, dblReal, dblImag, dblFreqReal, dblFreqImag)           ' Run an fft and inverse FFT
            ' The inverse transform writes back into dblReal and dblImag, so every pass reuses the
            ' same buffers.
            objFFT.FourierTransform(128, dblFreqReal, dblFreqImag, dblReal, dblImag, True)
        Next

        objVBViterbi.GenerateMetrics(100, 5, 0, 4)

        ' Each call copies and pads the array, so dblPhases is the same for all 300 decodes.
        For i = 0 To 299
            Viterbi4PSKDecode(dblPhases)
        Next
        thrViterbiDecode = Nothing

        ' The score is 300 divided by the elapsed seconds. A 2 s run scores 150, and a run longer
        ' than 3 s scores under 100.
        intSpeed = CInt(300 / Now.Subtract(dtmStartTime).TotalSeconds)
        WMLogs.WriteDebug("[WINMORSetup, SpeedTest] Speed: " & intSpeed.ToString)
        lblSpeedTest.Text = intSpeed.ToString

        ' A score under 100 means the timed work took longer than 3 s.
        If intSpeed < 100 Then
            MsgBox("The CPU speed appears marginal! Try Repeating the Speed Test." & Chr(13) & "WINMOR may work but at reduced performance." & Chr(13) &
                   "Additional RAM or shutting down unnecessary programs and services may help.", MsgBoxStyle.Information, "Speed Marginal!")
        End If

        btnSpeedTest.Enabled = True

    End Sub


    ''' <summary>
    ''' Turns each phase into two soft-decision bytes and passes them to the Viterbi decoder.
    ''' Returns Nothing if anything throws.
    ''' </summary>
    Private Function Viterbi4PSKDecode(ByVal dblPhases() As Double) As Byte()
        Try
            ' 4PSK Decode the bytes
            ReDim Preserve dblPhases(dblPhases.Length + 7)
            Dim bytBitDibits(2 * dblPhases.Length - 1) As Byte
            For i As Integer = 0 To dblPhases.Length - 1
                ' Going round the circle, the byte pair moves smoothly: (28,28) at 0, (28,228) at
                ' π/2, (228,228) at ±π, (228,28) at −π/2. Only one byte changes within each
                ' quadrant.
                If 0 <= dblPhases(i) And dblPhases(i) < Math.PI / 2 Then
                    bytBitDibits(2 * i) = &H1C                 'Phase is in the first quadrant
                    ' For phase π/4, CInt(100.5) rounds to even and gives 100, so the second byte
                    ' is 28 + 100 = 128.
                    bytBitDibits(2 * i + 1) = CByte(&H1C + CInt(0.5 + 200 * dblPhases(i) / (Math.PI / 2)))
                ElseIf Math.PI / 2 <= dblPhases(i) And dblPhases(i) <= Math.PI Then
                    bytBitDibits(2 * i) = CByte(&H1C + CInt(0.5 + 200 * (dblPhases(i) - Math.PI / 2) / (Math.PI / 2)))
                    bytBitDibits(2 * i + 1) = &HE4          'Second quadrant
                ElseIf -Math.PI <= dblPhases(i) And dblPhases(i) < -Math.PI / 2 Then
                    bytBitDibits(2 * i) = &HE4
                    bytBitDibits(2 * i + 1) = CByte(&HE4 - CInt(0.5 + 200 * (Math.PI + dblPhases(i)) / (Math.PI / 2)))
                Else
                    ' This branch covers −π/2 up to 0, and also any value outside −π..π. Such
                    ' values can push the result out of byte range, which throws and returns
                    ' Nothing.
                    bytBitDibits(2 * i) = CByte(&HE4 - CInt(0.5 + 200 * (Math.PI / 2 + dblPhases(i)) / (Math.PI / 2)))
                    bytBitDibits(2 * i + 1) = &H1C
                End If
            Next
            Return objVBViterbi.DecodeFromSymbolBits(bytBitDibits)
        Catch
            Return Nothing
        End Try
    End Function

    Private Sub cmbPlayback_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPlayback.SelectionChangeCommitted
        ' Index 0 is the first device after the excluded primary driver, which this warning treats
        ' as the Windows default device.
        If cmbPlayback.SelectedIndex = 0 Then
            MsgBox("This Playback device appears to be the default Windows sound playback device." & Chr(13) & _
                "Using this sound card is NOT recommended but is permitted. Disable Windows sounds " & Chr(13) & _
                "and close other programs using this sound card before opening a WINMOR session.", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "Windows default sound card selected!")
        End If
    End Sub

    Private Sub cmbCapture_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbCapture.SelectionChangeCommitted
        If cmbCapture.SelectedIndex = 0 Then
            MsgBox("This Capture device appears to be the default Windows sound device." & Chr(13) & _
                "Using this sound card is NOT recommended but is permitted. Disable Windows sounds " & Chr(13) & _
                "and close other programs using this sound card before opening a WINMOR session.", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "Windows default sound card selected!")
        End If
    End Sub
End Class
