Option Compare Text
Option Explicit On

''' <summary>
''' State shared by the WINMOR parts: the sound and PTT settings in effect, the link state, the busy
''' detector and the session statistics.
''' </summary>
Public Module WMGlobals

    ''' <summary>The link states of the TNC.</summary>
    Public Enum ConnectionState As Integer
        Offline = 0
        Disconnected = 1
        Connecting = 2
        ConnectPending = 3
        ISS = 4
        IRS = 5
        IRStoISS = 6
        ISSModeShift = 7
        IRSModeShift = 8
    End Enum

    ''' <summary>A status report to the session window: the control it is for, its text and colour.</summary>
    Public Structure Status
        Dim ControlName As String
        Dim Text As String
        Dim BackColor As System.Drawing.Color
    End Structure

    ''' <summary>The station at the other end of the link and the link's counters.</summary>
    Public Structure ConnectedCall
        Dim strCallsign As String
        Dim blnInitiatedConnection As Boolean
        Dim intBytesConfirmed As Integer
        Dim intBytesSequenced As Integer
        Dim intTotalSymbols As Integer
        Dim intTotalTrackOffset As Integer
    End Structure

    ''' <summary>The statistics of one session, logged when it ends.</summary>
    Public Structure SessionStats
        Dim blnStatsValid As Boolean
        Dim dttSessionStart As Date
        Dim intSessionBandwidth As Integer
        Dim intGearShifts As Integer
        Dim intDecodeAttempts As Integer
        Dim intWeakRSDecodes As Integer
        Dim intWeakRSSumDecodes As Integer
        Dim intStrongRSDecodes As Integer
        Dim intStrongRSSumDecodes As Integer
        Dim intMax1MinThruput As Integer
    End Structure

    ''' <summary>Samples per symbol at 12000 samples a second.</summary>
    Public Const SampPerSym As Integer = 128

    Public intWINMORConnects As Integer
    Public strWavDirectory As String = ""
    Public enmWINMORState As ConnectionState = ConnectionState.Offline
    Public stcConnectedCall As ConnectedCall
    Public stcSessionStats As SessionStats
    Public queTNCStatus As New Queue(Of Status)

    ' Sound output
    Public intPeakAmplitude As Integer = 16000
    Public intLeaderLength As Integer = 32
    Public intLeaderExtension As Integer = 0
    Public memWaveStream As IO.MemoryStream
    Public blnEnableTestWaveFile As Boolean
    Public objPTTSerialPort As IO.Ports.SerialPort

    ' Receive
    Public intCaptureRange As Integer = 200
    Public intLastGoodDecodeBinNumber As Integer
    Public dttLastGoodDecode As Date
    Public dblDecodeDistance As Double

    ' Busy detector
    Public intBusy As Integer
    Public dttLastBusy As Date
    Public dttLastClear As Date

    ' Session flags
    Public blnCWIDSent As Boolean
    Public blnSendingB2Message As Boolean

    ''' <summary>
    ''' The extended Hamming (8,4,4) code of a frame type (0 to 15): the type in the high four bits,
    ''' three Hamming parity bits and an overall parity bit below. Any two codes differ in at least
    ''' four bits, so in at least two of the four 4FSK symbols that carry them.
    ''' </summary>
    Public Function ExHammEncode(ByVal bytFrameType As Byte) As Byte
        Dim intD As Integer = bytFrameType And &HF
        Dim intD3 As Integer = (intD >> 3) And 1, intD2 As Integer = (intD >> 2) And 1
        Dim intD1 As Integer = (intD >> 1) And 1, intD0 As Integer = intD And 1
        Dim intP2 As Integer = intD3 Xor intD2 Xor intD0
        Dim intP1 As Integer = intD3 Xor intD1 Xor intD0
        Dim intP0 As Integer = intD2 Xor intD1 Xor intD0
        Dim intAll As Integer = intD3 Xor intD2 Xor intD1 Xor intD0 Xor intP2 Xor intP1 Xor intP0
        Return CByte((intD << 4) Or (intP2 << 3) Or (intP1 << 2) Or (intP0 << 1) Or intAll)
    End Function

    ''' <summary>
    ''' The frame type whose code best fits four received 4FSK symbols, given as four tone
    ''' magnitudes each (16 values, tones 0 to 3 of each symbol in turn). The
    ''' distance counts, per symbol, the share of its energy outside the expected tone: 0 is a
    ''' perfect fit, and each symbol wholly in another tone adds 1.
    ''' </summary>
    Public Function SoftExHammDecode(ByVal dblSymbols() As Double, ByRef dblDistance As Double) As Integer
        Dim intBest As Integer = 0
        dblDistance = Double.MaxValue
        For intType As Integer = 0 To 15
            Dim intCode As Integer = ExHammEncode(CByte(intType))
            Dim dblSum As Double = 0
            For intSymbol As Integer = 0 To 3
                Dim intTone As Integer = (intCode >> (6 - 2 * intSymbol)) And 3
                Dim dblTotal As Double = 0
                For intIndex As Integer = 0 To 3
                    dblTotal += dblSymbols(4 * intSymbol + intIndex)
                Next
                dblSum += If(dblTotal > 0, 1 - dblSymbols(4 * intSymbol + intTone) / dblTotal, 1)
            Next
            If dblSum < dblDistance Then
                dblDistance = dblSum
                intBest = intType
            End If
        Next
        Return intBest
    End Function

    ''' <summary>
    ''' Reads a station list (PublicPMBOs.txt and the like): one station a line, "CALLSIGN,freq,freq"
    ''' with "#" for the decimal point in each frequency in kHz. Blank lines are skipped.
    ''' </summary>
    Public Function GetRMSList(ByVal strFileName As String) As String()
        Dim lstStations As New List(Of String)
        For Each strLine As String In IO.File.ReadAllLines(strFileName)
            If strLine.Trim <> "" Then lstStations.Add(strLine.Trim)
        Next
        Return lstStations.ToArray
    End Function

End Module

''' <summary>The WINMOR settings in effect (Globals.WMCB), loaded by Main_Load.</summary>
Public Structure WMControlBlock
    Dim Bandwidth As Integer
    Dim CWId As Boolean
    Dim CaptureDevice As String
    Dim PlaybackDevice As String
    Dim Channel As WMChannel
    Dim DriveLevel As Integer
    Dim IcomAddress As String
    Dim Modulation As String
    Dim PTTBaudRate As String
    Dim PTTLine As String
    Dim PTTPort As String
    Dim WMDebugLog As Boolean
End Structure

''' <summary>A WINMOR channel: its name, the remote station, the center frequency in Hz.</summary>
Public Structure WMChannel
    Dim Name As String
    Dim RemoteCallsign As String
    Dim Hertz As Integer
    Dim BusyHold As Boolean
End Structure
