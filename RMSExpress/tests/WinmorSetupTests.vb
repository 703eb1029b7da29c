Imports System.Net
Imports System.Net.Sockets

''' <summary>Files > WINMOR Setup in the running program, on the virtual lines of the sound-device stand-in.</summary>
<TestCaseOrderer("RMSExpress.Tests.ByName", "RMSExpress.Tests"), Collection("Program")>
Public Class WinmorSetupTests

    ''' <summary>
    ''' Main form of the shared running program; each test reaches the setup dialog through its
    ''' menu, so the dialog is never created directly here.
    ''' </summary>
    Private ReadOnly frmMain As Main

    Public Sub New(ByVal objProgram As RunningProgram)
        ' The program is handed in through the "Program" collection, so these tests drive one
        ' running instance and share its saved settings.
        frmMain = objProgram.MainForm
    End Sub

    ''' <summary>
    ''' A dialog closed by Close or Update is gone, so test C reopens it here to check that saved
    ''' values are loaded back.
    ''' </summary>
    Private Function OpenSetup() As WinmorSetup
        Click(frmMain, "mnuWinmorSetup")
        Return WaitForForm(Of WinmorSetup)()
    End Function

    ''' <summary>Picks a list item.</summary>
    Private Sub Choose(ByVal dlgSetup As WinmorSetup, ByVal strCombo As String, ByVal strItem As String)
        OnUI(dlgSetup, Sub()
                           Dim cmbList As ComboBox = Member(Of ComboBox)(dlgSetup, strCombo)
                           cmbList.SelectedItem = cmbList.Items.Cast(Of String).First(Function(s) s.StartsWith(strItem))
                       End Sub)
    End Sub

    <Fact>
    Public Sub A_TheTwoToneTestPlaysFourSecondsOf1500HzIntoTheLine()
        ' The other end of virtual line 2.
        Dim lstSamples As New List(Of Short)
        ' The socket is bound before the tone is started, so datagrams sent during the 500 ms
        ' pause below wait in its receive buffer until the listener thread begins reading.
        Dim objLine As New UdpClient(New IPEndPoint(IPAddress.Loopback, 8792))
        ' The listener ends only through this timeout: three seconds after the last datagram,
        ' Receive throws SocketException, which is swallowed and ends the thread.
        objLine.Client.ReceiveTimeout = 3000
        Dim thrListen As New Threading.Thread(Sub()
                                                  Dim objFrom As IPEndPoint = Nothing
                                                  Try
                                                      Do
                                                          Dim bytData() As Byte = objLine.Receive(objFrom)
                                                          ' Each pair of bytes becomes one Int16 sample in the
                                                          ' machine's byte order; an odd trailing byte is
                                                          ' dropped.
                                                          For intIndex As Integer = 0 To bytData.Length - 2 Step 2
                                                              lstSamples.Add(BitConverter.ToInt16(bytData, intIndex))
                                                          Next
                                                      Loop
                                                  Catch ex As SocketException
                                                  End Try
                                              End Sub)
        Dim dlgSetup As WinmorSetup = OpenSetup()
        ' The list must hold exactly the three virtual lines, in this order and with their "-0n"
        ' suffixes.
        Assert.Equal({"Virtual Line 1-01", "Virtual Line 2-02", "Virtual Line 3-03"}, OnUI(dlgSetup, Function() Member(Of ComboBox)(dlgSetup, "cmbPlayback").Items.Cast(Of String).ToArray))
        Choose(dlgSetup, "cmbPlayback", "Virtual Line 2")
        ' With VOX no serial port has to open, so unlike the port in test C nothing can interrupt
        ' the tone.
        Choose(dlgSetup, "cmbPTTPort", "VOX")
        Click(dlgSetup, "btnTwoTone")
        Threading.Thread.Sleep(500)
        thrListen.Start()
        ' Four seconds of tone plus the three-second timeout fit well inside 15 s; False means the
        ' listener never reached its timeout.
        Assert.True(thrListen.Join(15000))
        objLine.Close()
        Click(dlgSetup, "btnClose")
        WaitUntilClosed(dlgSetup)

        ' Four seconds at 12000 samples/s is 48000 samples; the range allows about 83 ms either
        ' way.
        Assert.InRange(lstSamples.Count, 47000, 49000)
        ' A sample counts as a crossing when its sign differs from the previous one; a sine
        ' crosses zero twice per cycle.
        Dim intCrossings As Integer = Enumerable.Range(1, lstSamples.Count - 1).Count(Function(i) (lstSamples(i - 1) < 0) <> (lstSamples(i) < 0))
        ' Crossings / 2 gives cycles, and Count / 12000 gives seconds: for example 12000 crossings
        ' in 48000 samples is 6000 cycles over 4 s, which is 1500 Hz.
        Assert.InRange(intCrossings / 2 / (lstSamples.Count / 12000), 1450, 1550)
        ' CInt comes first because Math.Abs of Short.MinValue overflows. The peak must reach at
        ' least 10000 of the 32767 full scale.
        Assert.InRange(lstSamples.Max(Function(s) Math.Abs(CInt(s))), 10000, 32767)
    End Sub

    <Fact>
    Public Sub B_TheSpeedTestRunsTheTransformsAndTheViterbiDecoderAndReportsAFigure()
        Dim dlgSetup As WinmorSetup = OpenSetup()
        Click(dlgSetup, "btnSpeedTest")
        Dim strSpeed As String = ""
        ' WaitFor polls the function until it returns True or the limit of 60 runs out.
        Assert.True(WaitFor(Function()
                                ' On a slow machine a warning box may come up mid-run; it is
                                ' answered inside the poll so waiting goes on, and any other
                                ' message box fails Contains.
                                If Application.OpenForms.Cast(Of Form).Any(AddressOf IsMessageBox) Then Assert.Contains("CPU speed appears marginal", AnswerMessage())
                                strSpeed = Field(dlgSetup, "lblSpeedTest")
                                ' Both the figure and the re-enabled button are required, so the
                                ' wait ends when the run has finished, not just when a figure has
                                ' appeared.
                                Return strSpeed <> "" AndAlso OnUI(dlgSetup, Function() Member(Of Button)(dlgSetup, "btnSpeedTest").Enabled)
                            End Function, 60))
        ' CInt throws unless the label holds only a number.
        Assert.True(CInt(strSpeed) > 0)
        Dim lblSpeedTest As Label = Member(Of Label)(dlgSetup, "lblSpeedTest")
        ' "Speed: " plus the figure must fit within the label's client width, so the figure is
        ' shown unclipped; measuring and reading the size happen on the UI thread.
        Assert.InRange(OnUI(dlgSetup, Function() TextRenderer.MeasureText("Speed: " & strSpeed, lblSpeedTest.Font).Width), 1, OnUI(dlgSetup, Function() lblSpeedTest.ClientSize.Width))
        Click(dlgSetup, "btnClose")
        WaitUntilClosed(dlgSetup)
    End Sub

    <Fact>
    Public Sub C_ASerialPortEnablesItsControlsAndUpdateSavesEverySettingButARefusedIcomAddress()
        Dim dlgSetup As WinmorSetup = OpenSetup()
        ' A port that can't be opened: the two-tone test says so and ends, ready to run again.
        Choose(dlgSetup, "cmbPlayback", "Virtual Line 2")
        ' A device path that cannot be opened is added to the list so the two-tone test has to try
        ' it.
        OnUI(dlgSetup, Sub() Member(Of ComboBox)(dlgSetup, "cmbPTTPort").Items.Add("/dev/ttyNONE"))
        Choose(dlgSetup, "cmbPTTPort", "/dev/ttyNONE")
        Click(dlgSetup, "btnTwoTone")
        ' Every message box that appears within the limit of 5 of the last one is answered and
        ' must be a serial port error; the loop ends when none follows.
        Do While WaitFor(Function() Application.OpenForms.Cast(Of Form).Any(AddressOf IsMessageBox), 5)
            Assert.StartsWith("Serial port setup error", AnswerMessage())
        Loop
        Assert.True(OnUI(dlgSetup, Function() Member(Of Button)(dlgSetup, "btnTwoTone").Enabled))
        ' Removed so that the "/dev/" prefix below cannot pick it.
        OnUI(dlgSetup, Sub() Member(Of ComboBox)(dlgSetup, "cmbPTTPort").Items.Remove("/dev/ttyNONE"))
        ' A port as SerialPort.GetPortNames lists it, where this machine has none.
        OnUI(dlgSetup, Sub() If Member(Of ComboBox)(dlgSetup, "cmbPTTPort").Items.Count = 1 Then Member(Of ComboBox)(dlgSetup, "cmbPTTPort").Items.Add("/dev/ttyS0"))
        Choose(dlgSetup, "cmbPTTPort", "/dev/")
        ' Which port is picked depends on the machine, so the chosen text is kept and compared
        ' with the saved value.
        Dim strPort As String = Field(dlgSetup, "cmbPTTPort")
        Choose(dlgSetup, "cmbPTTLines", "Icom CI-V")
        ' lblVox is checked for Visible and the others for Enabled: with a port and the Icom line
        ' chosen, line, baud and address are usable and the VOX label is hidden.
        Assert.Equal({True, True, True, False}, OnUI(dlgSetup, Function() {"cmbPTTLines", "cmbPTTBaudRate", "txtIcomAddress", "lblVox"}.Select(Function(c) If(c = "lblVox", Member(Of Control)(dlgSetup, c).Visible, Member(Of Control)(dlgSetup, c).Enabled)).ToArray))
        Choose(dlgSetup, "cmbCapture", "Virtual Line 1")
        Choose(dlgSetup, "cmbPlayback", "Virtual Line 2")
        Choose(dlgSetup, "cmbBandwidth", "1600")
        Choose(dlgSetup, "cmbModMode", "8PSK")
        OnUI(dlgSetup, Sub()
                           Member(Of TrackBar)(dlgSetup, "trkDriveLevel").Value = 70
                           Member(Of CheckBox)(dlgSetup, "chkId").Checked = False
                           ' "ZZ" is not hex, so Update must refuse it.
                           Member(Of TextBox)(dlgSetup, "txtIcomAddress").Text = "ZZ"
                       End Sub)
        Click(dlgSetup, "btnUpdate")
        Assert.Equal("The Icom Radio Address must be a hex value between 00 and FF!", AnswerMessage())
        ' The capture device was chosen above, yet nothing was written: the refused address stops
        ' Update before any setting is saved, and the dialog stays open.
        Assert.Equal("", objSavedProperties.GetString("Winmor", "Capture Device", ""))

        SetText(dlgSetup, "txtIcomAddress", "7C")
        Click(dlgSetup, "btnUpdate")
        ' With a valid address, Update saves and closes the dialog.
        WaitUntilClosed(dlgSetup)
        ' What Main_Load reads back at the next start.
        Dim objSaved As New SavedProperties(strExecutionDirectory)
        Assert.Equal({"Virtual Line 1-01", "Virtual Line 2-02", strPort, "Icom CI-V", "7C", "8PSK"},
                     {"Capture Device", "Playback Device", "PTT Port", "PTT Line", "Icom Address", "Modulation Mode"}.Select(Function(k) objSaved.GetString("Winmor", k, "")).ToArray)
        Assert.Equal(1600, objSaved.GetInteger("Winmor", "Bandwidth", 0))
        Assert.Equal(70, objSaved.GetInteger("Winmor", "Drive Level", 0))
        ' The default passed is True, so False can come only from a saved value.
        Assert.False(objSaved.GetBoolean("Winmor", "CW ID", True))

        dlgSetup = OpenSetup()
        Assert.Equal("Virtual Line 2-02", Field(dlgSetup, "cmbPlayback"))
        Assert.Equal("7C", Field(dlgSetup, "txtIcomAddress"))
        Click(dlgSetup, "btnClose")
        WaitUntilClosed(dlgSetup)
    End Sub

    ''' <summary>
    ''' Reads any named control's Text on the UI thread; for a combo box this is the selected item's
    ''' text.
    ''' </summary>
    Private Function Field(ByVal objForm As Form, ByVal strName As String) As String
        Return OnUI(objForm, Function() Member(Of Control)(objForm, strName).Text)
    End Function

End Class
