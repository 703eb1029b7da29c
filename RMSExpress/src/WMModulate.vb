Option Compare Text
Option Strict On
Option Explicit On

Imports System.Math

Public Class WMModulate

    ''' <summary>
    ''' 128 samples per symbol at 12000 Hz is about 10.67 ms and gives FFT bins 93.75 Hz apart; this
    ''' must stay equal to the 128 entries of dblRRCosWindow.
    ''' </summary>
    Private intSPSym As Integer = 128
    Private intSampleRate As Integer = 12000
    Private objWave As New WMWaveTools

    Private dblRRCosWindow() As Double

    ''' <summary>
    ''' Writes at intWavePtr and advances it. aryWaveData must have room from intWavePtr for
    ''' (intLeaderLength + intLeaderExtension) * 256 bytes of leader plus 4 * 512 bytes of
    ''' frame-type symbols.
    ''' </summary>
    Private Sub MakeLeader4FSK(ByRef intWavePtr As Integer, ByRef aryWaveData() As Byte, ByVal FrameType As Byte)
        ' This generates the preamble to a frame.

        ' FrameType is the first byte in the byte array data for the frame
        ' It is sent Hamming encoded as four 4-tone FSK symbols after the leader

        Dim aryFSKSQPk(), aryFSKSQNg() As Byte

        Dim dblFSKSin(intSPSym - 1) As Double
        Dim dblFSKCos(intSPSym - 1) As Double
        Dim dblFSKQSin(intSPSym - 1) As Double
        Dim dblFSKQCos(intSPSym - 1) As Double

        Dim fourierTransform As New WMFFT
        Dim intAudio As Integer
        Dim LoopCount As Integer
        Dim LoopCount2, bytMask As Byte
        Dim Instance As Integer

        Dim aryBytes() As Byte

        ReDim aryFSKSQPk(2 * intSPSym - 1)
        ReDim aryFSKSQNg(2 * intSPSym - 1)

        ' Make one leader symbol and its inverse
        dblFSKCos(16) = intSPSym
        ' Bin 16 of a 128-point transform at 12000 Hz is 1500 Hz.
        fourierTransform.FourierTransform(intSPSym, dblFSKCos, dblFSKSin, dblFSKQCos, dblFSKQSin, True)

        For LoopCount = 0 To dblFSKQCos.Length - 1

            ' Windowed like the PSK symbols; the negative copy below is the same symbol with its
            ' phase turned 180 degrees.
            intAudio = CInt(dblFSKQCos(LoopCount) * WMGlobals.intPeakAmplitude * dblRRCosWindow(LoopCount))

            aryFSKSQPk(2 * LoopCount) = CByte(intAudio And &HFF)
            aryFSKSQPk(1 + 2 * LoopCount) = CByte((intAudio And &HFF00) \ 256)

            aryFSKSQNg(2 * LoopCount) = CByte((0 - intAudio) And &HFF)
            aryFSKSQNg(1 + 2 * LoopCount) = CByte(((0 - intAudio) And &HFF00) \ 256)
        Next

        ' Now make the leader, alternating the phase of each symbol; the last symbol is always the positive one
        For LoopCount = 0 To WMGlobals.intLeaderLength - 1 + WMGlobals.intLeaderExtension

            ' The parity of 31 + intLeaderExtension picks which loop index parity gets the
            ' positive symbol.
            If ((31 + WMGlobals.intLeaderExtension) Mod 2) = 1 Then
                ' The Or term makes the final leader symbol positive under either parity.
                If (LoopCount Mod 2) = 0 Or LoopCount = WMGlobals.intLeaderLength - 1 + WMGlobals.intLeaderExtension Then

                    System.Array.Copy(aryFSKSQPk, 0, aryWaveData, intWavePtr, aryFSKSQPk.Length)  ' Copy the symbol to the audio buffer
                    intWavePtr += aryFSKSQPk.Length

                Else
                    System.Array.Copy(aryFSKSQNg, 0, aryWaveData, intWavePtr, aryFSKSQNg.Length)  ' Copy the symbol to the audio buffer
                    intWavePtr += aryFSKSQNg.Length

                End If
            Else
                If (LoopCount Mod 2) = 1 Or LoopCount = WMGlobals.intLeaderLength - 1 + WMGlobals.intLeaderExtension Then

                    System.Array.Copy(aryFSKSQPk, 0, aryWaveData, intWavePtr, aryFSKSQPk.Length)  ' Copy the symbol to the audio buffer
                    intWavePtr += aryFSKSQPk.Length

                Else
                    System.Array.Copy(aryFSKSQNg, 0, aryWaveData, intWavePtr, aryFSKSQNg.Length)  ' Copy the symbol to the audio buffer
                    intWavePtr += aryFSKSQNg.Length

                End If
            End If
        Next

        ' ReDim without Preserve zeroes the arrays, clearing bin 16, and sizes them for 256-point
        ' transforms. Each frame-type symbol is 256 samples, twice a data period.
        ReDim dblFSKSin(255)
        ReDim dblFSKCos(255)
        ReDim dblFSKQSin(255)
        ReDim dblFSKQCos(255)

        ' use Hamming Constant Weight coding  (8,4,4)
        ReDim aryBytes(0)
        aryBytes(0) = WMGlobals.ExHammEncode(FrameType)

        For Instance = 0 To 3

            ' The mask is 192, 48, 12, 3. Example: an encoded byte 10110100 gives dibits 2, 3, 1,
            ' 0, sent in that order.
            LoopCount = CInt(4 ^ (3 - Instance))  ' Gives 64, 16, 4, 1
            bytMask = CByte(3 * LoopCount)
            LoopCount2 = CByte((bytMask And aryBytes(0)) \ LoopCount)  ' Gives MSB first

            Select Case LoopCount2

                Case 0
                    ' Bins 31 to 34 are 1453.125, 1500, 1546.875 and 1593.75 Hz. Every case writes
                    ' all four, so the previous dibit's tone is cleared.
                    dblFSKCos(31) = 256.0#
                    dblFSKCos(32) = 0.0#
                    dblFSKCos(33) = 0.0#
                    dblFSKCos(34) = 0.0#
                Case 1
                    dblFSKCos(31) = 0.0#
                    dblFSKCos(32) = 256.0#
                    dblFSKCos(33) = 0.0#
                    dblFSKCos(34) = 0.0#
                Case 2
                    dblFSKCos(31) = 0.0#
                    dblFSKCos(32) = 0.0#
                    dblFSKCos(33) = 256.0#
                    dblFSKCos(34) = 0.0#
                Case 3
                    dblFSKCos(31) = 0.0#
                    dblFSKCos(32) = 0.0#
                    dblFSKCos(33) = 0.0#
                    dblFSKCos(34) = 256.0#

            End Select

            ' Do FFT
            fourierTransform.FourierTransform(256, dblFSKCos, dblFSKSin, dblFSKQCos, dblFSKQSin, True)

            ' Add to wave output, ramping the first and last symbol

            For LoopCount = 0 To dblFSKQCos.Length - 1
                ' 32-sample linear ramps: the first symbol rises from 0 and the last falls to 0 at
                ' sample 255 (sample 224 is scaled by 31/32). These samples are not clipped.
                If Instance = 0 And LoopCount < 32 Then
                    intAudio = CInt(dblFSKQCos(LoopCount) * (LoopCount / 32) * WMGlobals.intPeakAmplitude)

                ElseIf Instance = 3 And LoopCount > 255 - 32 Then
                    intAudio = CInt(dblFSKQCos(LoopCount) * ((255 - LoopCount) / 32) * WMGlobals.intPeakAmplitude)

                Else
                    intAudio = CInt(dblFSKQCos(LoopCount) * WMGlobals.intPeakAmplitude)
                End If
                aryWaveData(intWavePtr) = CByte(intAudio And &HFF)
                aryWaveData(intWavePtr + 1) = CByte((intAudio And &HFF00) \ 256)
                intWavePtr += 2
            Next

        Next
    End Sub

    ''' <summary>
    ''' Differential 8-phase frame of 128-sample symbols. Each Symbols byte is 0 to 7. There is no
    ''' Try, so exceptions reach the caller. The result is that of WriteRIFFStream.
    ''' </summary>
    Function ModNCar8PSKTCMIFFT(ByVal strFilename As String, ByVal Symbols() As Byte, ByVal FrameType As Byte, ByVal intNumCar As Integer) As Boolean

        ' In symbols there are intNumSymSets bytes for each carrier, carrier after carrier
        ' each byte can contain one of 8 (0-7) phase states

        ' FrameType is the first byte in the byte array data for the frame, sent in the leader

        Dim CarPhase(intNumCar - 1), LastCarPhase(intNumCar - 1) As Byte
        Dim intSampleAmp As Integer
        Dim intLimitedPeak As Integer
        Dim dblCarPkAmplitude As Double
        Dim datasetcount As Integer
        Dim intCarFreq As Integer
        Dim intNumSymSets As Integer  ' number of transmit periods in frame

        Dim intAry1PtQtr As Integer
        Dim dblRSin(), dblRCos(), dblISin(), dblICos() As Double

        Dim fourierTransform As New WMFFT

        Dim aryFSKSymbolBytes() As Byte

        Dim Phasechange As Byte

        Dim intCarrierSamples, samplecount, carCount As Integer
        Dim symSetCount, intSample As Integer

        ' Bytes beyond the last whole multiple of intNumCar are never sent. An intNumCar of 0
        ' throws DivideByZeroException.
        intNumSymSets = Symbols.Length \ intNumCar  ' find out how many Symbol periods to generate for data

        ' Examples: 1 carrier uses bin 17; 2 carriers use 15 and 17 (1406.25 and 1593.75 Hz); 4
        ' use 13 to 19; 8 use 9 to 23. The 2 bin spacing is 187.5 Hz.
        intCarFreq = 17 - 2 * (intNumCar \ 2)  ' FFT bin of the first carrier, carriers are 2 bins apart

        ReDim dblRCos(intSPSym - 1), dblRSin(intSPSym - 1), dblICos(intSPSym - 1), dblISin(intSPSym - 1)

        ' 128 * 0.707 = 90.5, stored as 90; this is the cos/sin of 45 degrees at full bin
        ' amplitude.
        intAry1PtQtr = CInt(intSPSym * 0.707)

        ' The buffer holds the leader symbols, 8 periods for the four 256-sample frame-type
        ' symbols, 1 reference symbol and one period per symbol set. Each period is 128 samples of
        ' 2 bytes. Example: 4 carriers and 40 bytes give 10 sets, so the buffer is
        ' (intLeaderLength + intLeaderExtension + 19) * 256 bytes.
        intCarrierSamples = WMGlobals.intLeaderLength + WMGlobals.intLeaderExtension + 8 + 1 + Symbols.Length \ intNumCar

        ReDim aryFSKSymbolBytes(intCarrierSamples * intSPSym * 2 - 1)

        MakeLeader4FSK(samplecount, aryFSKSymbolBytes, FrameType)

        ' Reduce the amplitude per carrier for 2 and 8 carrier modes
        dblCarPkAmplitude = WMGlobals.intPeakAmplitude
        ' Carrier counts other than 2 and 8 keep full intPeakAmplitude per carrier and leave the
        ' peaks to SoftClip.
        Select Case intNumCar
            Case 2  ' 2 carriers
                dblCarPkAmplitude /= 1.9
            Case 8  ' 8 carriers
                dblCarPkAmplitude /= 6
        End Select

        For datasetcount = 0 To intNumCar - 1
            ' Make reference symbol, 0 phase on each carrier
            dblRCos(intCarFreq + 2 * datasetcount) = intSPSym
            dblRSin(intCarFreq + 2 * datasetcount) = 0.0#
            LastCarPhase(datasetcount) = 0
        Next
        fourierTransform.FourierTransform(intSPSym, dblRCos, dblRSin, dblICos, dblISin, True)

        ' Add reference symbol time domain to audio output
        For intSample = 0 To dblICos.Length - 1
            ' The window takes the symbol to zero at both ends, so the phase step between symbols
            ' falls where the amplitude is zero.
            intSampleAmp = CInt(dblICos(intSample) * dblCarPkAmplitude * dblRRCosWindow(intSample))
            intLimitedPeak = SoftClip(intSampleAmp, WMGlobals.intPeakAmplitude)

            ' Samples are 16-bit little-endian PCM, low byte first. And &HFF00 \ 256 also gives
            ' the high byte of a negative value; e.g. -2 gives &HFE, &HFF. SoftClip keeps values
            ' within +/- 32700, so the 16 bits do not wrap.
            aryFSKSymbolBytes(samplecount) = CByte(intLimitedPeak And &HFF)
            aryFSKSymbolBytes(1 + samplecount) = CByte((intLimitedPeak And &HFF00) \ 256)
            samplecount += 2
        Next

        ' generate intSPSym time domain samples for each symbol period by an inverse FFT over all carriers
        For symSetCount = 0 To intNumSymSets - 1

            For carCount = 0 To intNumCar - 1
                ' Layout example: 2 carriers and 6 bytes give 3 sets; carrier 0 reads bytes 0 to 2
                ' and carrier 1 reads bytes 3 to 5.
                CarPhase(carCount) = Symbols(carCount * intNumSymSets + symSetCount)
                ' use previous transmitted phase and current symbol to get the new phase
                Phasechange = PhaseSubtract8PSKGray(LastCarPhase(carCount), CarPhase(carCount))

                Select Case Phasechange

                    Case 0   'phase is at 0 degrees
                        ' The frequency arrays are reused for every period. Each carrier bin is
                        ' rewritten every period and all other bins stay zero, so nothing from an
                        ' earlier symbol remains.
                        dblRCos(intCarFreq + 2 * carCount) = intSPSym  ' in phase term
                        dblRSin(intCarFreq + 2 * carCount) = 0.0#

                    Case 1 ' phase is at 45 degrees
                        dblRCos(intCarFreq + 2 * carCount) = intAry1PtQtr
                        dblRSin(intCarFreq + 2 * carCount) = intAry1PtQtr

                    Case 2  ' phase is at 135 degrees
                        dblRCos(intCarFreq + 2 * carCount) = -intAry1PtQtr
                        dblRSin(intCarFreq + 2 * carCount) = intAry1PtQtr

                    Case 3 'phase is at 90 degrees
                        dblRCos(intCarFreq + 2 * carCount) = 0
                        dblRSin(intCarFreq + 2 * carCount) = intSPSym

                    Case 4 ' phase is reversed from initial
                        dblRCos(intCarFreq + 2 * carCount) = -intSPSym
                        dblRSin(intCarFreq + 2 * carCount) = 0

                    Case 5  'phase is 225 deg
                        dblRCos(intCarFreq + 2 * carCount) = -intAry1PtQtr
                        dblRSin(intCarFreq + 2 * carCount) = -intAry1PtQtr

                    Case 6  'phase is 315 deg
                        dblRCos(intCarFreq + 2 * carCount) = intAry1PtQtr
                        dblRSin(intCarFreq + 2 * carCount) = -intAry1PtQtr

                    Case 7
                        ' Phase is 270 degrees
                        dblRCos(intCarFreq + 2 * carCount) = 0
                        dblRSin(intCarFreq + 2 * carCount) = -intSPSym

                End Select

                ' Store the absolute phase just sent so the next symbol on this carrier is coded
                ' against it; this is what makes the modulation differential.
                LastCarPhase(carCount) = Phasechange
            Next

            ' Do FFT
            fourierTransform.FourierTransform(intSPSym, dblRCos, dblRSin, dblICos, dblISin, True)

            For intSample = 0 To dblICos.Length - 1
                intSampleAmp = CInt(dblICos(intSample) * dblCarPkAmplitude * dblRRCosWindow(intSample))
                intLimitedPeak = SoftClip(intSampleAmp, WMGlobals.intPeakAmplitude)
                aryFSKSymbolBytes(samplecount) = CByte(intLimitedPeak And &HFF)
                aryFSKSymbolBytes(1 + samplecount) = CByte((intLimitedPeak And &HFF00) \ 256)
                samplecount += 2
            Next
        Next

        If WMGlobals.blnEnableTestWaveFile Then
            objWave.WriteRIFF(strFilename, intSampleRate, 16, aryFSKSymbolBytes) ' Test waveform file for verification.
        End If

        ' The stream always gets 12000 Hz 16-bit audio, whether or not the test file was written.
        Return objWave.WriteRIFFStream(WMGlobals.memWaveStream, intSampleRate, 16, aryFSKSymbolBytes)
    End Function

    ''' <summary>
    ''' Differential 4-phase version. Any exception is logged and gives False.
    ''' </summary>
    Function ModNCar4PSKTCMIFFT(ByVal strFilename As String, ByVal Symbols() As Byte, ByVal FrameType As Byte, ByVal intNumCar As Integer) As Boolean

        ' In symbols there are intNumSymSets bytes for each carrier, carrier after carrier
        ' each byte can contain one of 4 (0-3) phase states,

        ' FrameType is the first byte in the byte array data for the frame, sent in the leader

        Dim CarPhase(), LastCarPhase() As Byte
        Dim IntSampleAmp As Integer
        Dim intLimitedPeak As Integer
        Dim dblCarPkAmplitude As Double
        Dim DataSetCount As Integer
        Dim intCarFreq As Integer
        Dim intNumSymSets As Integer  ' number of transmit periods in frame

        Dim dblRSin(), dblRCos(), dblISin(), dblICos() As Double

        Dim fourierTransform As WMFFT

        Dim aryFSKSymbolBytes() As Byte

        Dim Phasechange As Byte

        Dim IntCarrierSamples, SampleCount, carCount As Integer
        Dim symSetCount, intSample As Integer

        Try
            ReDim CarPhase(intNumCar - 1), LastCarPhase(intNumCar - 1)

            intNumSymSets = Symbols.Length \ intNumCar  ' find out how many Symbol periods to generate for data

            intCarFreq = 17 - 2 * (intNumCar \ 2)  ' FFT bin of the first carrier, carriers are 2 bins apart

            ReDim dblRCos(intSPSym - 1), dblRSin(intSPSym - 1), dblICos(intSPSym - 1), dblISin(intSPSym - 1)

            fourierTransform = New WMFFT

            IntCarrierSamples = WMGlobals.intLeaderLength + WMGlobals.intLeaderExtension + 8 + 1 + Symbols.Length \ intNumCar  ' number of symbol periods in the frame
            ReDim aryFSKSymbolBytes(IntCarrierSamples * intSPSym * 2 - 1)

            MakeLeader4FSK(SampleCount, aryFSKSymbolBytes, FrameType)

            ' Reduce the amplitude per carrier for 2 and 8 carrier modes
            dblCarPkAmplitude = WMGlobals.intPeakAmplitude
            Select Case intNumCar
                Case 2  ' 2 carriers
                    dblCarPkAmplitude /= 1.9
                Case 8  ' 8 carriers
                    dblCarPkAmplitude /= 6
            End Select

            For DataSetCount = 0 To intNumCar - 1
                ' Make reference symbol, 0 phase on each carrier
                dblRCos(intCarFreq + 2 * DataSetCount) = intSPSym
                LastCarPhase(DataSetCount) = 0
            Next
            fourierTransform.FourierTransform(intSPSym, dblRCos, dblRSin, dblICos, dblISin, True)

            ' Add reference symbol time domain to audio output
            ' Scale the output to map it to 16 bit word size, Dc level is zero.

            For intSample = 0 To dblICos.Length - 1
                IntSampleAmp = CInt(dblICos(intSample) * dblCarPkAmplitude * dblRRCosWindow(intSample))

                ' Soft clip the peaks
                intLimitedPeak = SoftClip(IntSampleAmp, WMGlobals.intPeakAmplitude)

                aryFSKSymbolBytes(SampleCount) = CByte(intLimitedPeak And &HFF)
                aryFSKSymbolBytes(1 + SampleCount) = CByte((intLimitedPeak And &HFF00) \ 256)
                SampleCount += 2
            Next

            ' generate intSPSym time domain samples for each symbol period by an inverse FFT over all carriers
            For symSetCount = 0 To intNumSymSets - 1

                For carCount = 0 To intNumCar - 1

                    CarPhase(carCount) = Symbols(carCount * intNumSymSets + symSetCount)
                    ' use previous transmitted phase and current symbol to get the new phase
                    Phasechange = CalcGrayPhaseQPSK(CarPhase(carCount), LastCarPhase(carCount))

                    Select Case Phasechange

                        Case 0   'phase is at 0 degrees
                            dblRCos(intCarFreq + 2 * carCount) = intSPSym  ' in phase term
                            dblRSin(intCarFreq + 2 * carCount) = 0.0#

                        Case 1 ' phase is at 90 degrees
                            dblRCos(intCarFreq + 2 * carCount) = 0.0#
                            dblRSin(intCarFreq + 2 * carCount) = intSPSym

                        Case 3
                            ' Phase is 180 degrees
                            dblRCos(intCarFreq + 2 * carCount) = -intSPSym
                            dblRSin(intCarFreq + 2 * carCount) = 0.0#

                        Case 2  ' phase is at 270 degrees
                            dblRCos(intCarFreq + 2 * carCount) = 0.0#
                            dblRSin(intCarFreq + 2 * carCount) = -intSPSym

                    End Select

                    ' Store the absolute phase just sent so the next symbol on this carrier is
                    ' coded against it.
                    LastCarPhase(carCount) = Phasechange
                Next

                ' Do FFT
                fourierTransform.FourierTransform(intSPSym, dblRCos, dblRSin, dblICos, dblISin, True)

                ' Add to wave output
                For intSample = 0 To dblICos.Length - 1
                    IntSampleAmp = CInt(dblICos(intSample) * dblCarPkAmplitude * dblRRCosWindow(intSample))
                    intLimitedPeak = SoftClip(IntSampleAmp, WMGlobals.intPeakAmplitude)
                    aryFSKSymbolBytes(SampleCount) = CByte(intLimitedPeak And &HFF)
                    aryFSKSymbolBytes(1 + SampleCount) = CByte((intLimitedPeak And &HFF00) \ 256)
                    SampleCount += 2
                Next

            Next

            If WMGlobals.blnEnableTestWaveFile = True Then
                objWave.WriteRIFF(strFilename, intSampleRate, 16, aryFSKSymbolBytes) ' Test waveform file for verification.
            End If

            Return objWave.WriteRIFFStream(WMGlobals.memWaveStream, intSampleRate, 16, aryFSKSymbolBytes)

        Catch ex As Exception
            WMLogs.Exception("[ModNCar4PSKTCMIFFT] Err: " & ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Differential 16-phase version; each Symbols byte is 0 to 15.
    ''' </summary>
    Function ModNCar16PSKTCMIFFT(ByVal strFilename As String, ByVal Symbols() As Byte, ByVal FrameType As Byte, ByVal intNumCar As Integer) As Boolean

        ' In symbols there are intNumSymSets bytes for each carrier, carrier after carrier
        ' each byte can contain one of 16 (0-15) phase states

        ' FrameType is the first byte in the byte array data for the frame, sent in the leader

        Dim CarPhase(intNumCar - 1), LastCarPhase(intNumCar - 1) As Byte
        Dim IntSampleAmp As Integer
        Dim intLimitedPeak As Integer
        Dim dblCarPkAmplitude As Double
        Dim DataSetCount As Integer
        Dim intCarFreq As Integer
        Dim intNumSymSets As Integer  ' number of transmit periods in frame

        Dim intAryHalf, intAry1PtQtr, intArySum As Integer
        Dim dblRSin(), dblRCos(), dblISin(), dblICos() As Double

        Dim fourierTransform As WMFFT

        Dim aryFSKSymbolBytes() As Byte

        Dim Phasechange As Byte

        Dim IntCarrierSamples, samplecount, carCount As Integer
        Dim symSetCount, intSample As Integer

        intNumSymSets = Symbols.Length \ intNumCar  ' find out how many Symbol periods to generate for data

        intCarFreq = 17 - 2 * (intNumCar \ 2)  ' FFT bin of the first carrier, carriers are 2 bins apart

        ReDim dblRCos(intSPSym - 1), dblRSin(intSPSym - 1), dblICos(intSPSym - 1), dblISin(intSPSym - 1)

        fourierTransform = New WMFFT

        ' With intSPSym 128 these are 91, 118 and 49: the sin of 45, cos of 22.5 and cos of 67.5
        ' degrees, scaled to full bin amplitude.
        intAry1PtQtr = CInt(Sin(PI / 4) * intSPSym)
        intAryHalf = CInt(Cos(PI / 8) * intSPSym)
        intArySum = CInt(Cos(3 * PI / 8) * intSPSym)

        IntCarrierSamples = WMGlobals.intLeaderLength + WMGlobals.intLeaderExtension + 8 + 1 + Symbols.Length \ intNumCar  ' number of symbol periods in the frame
        ReDim aryFSKSymbolBytes(IntCarrierSamples * intSPSym * 2 - 1)

        MakeLeader4FSK(samplecount, aryFSKSymbolBytes, FrameType)

        ' Reduce the amplitude per carrier for 2 and 8 carrier modes
        dblCarPkAmplitude = WMGlobals.intPeakAmplitude
        Select Case intNumCar
            Case 2  ' 2 carriers
                dblCarPkAmplitude /= 1.9
            Case 8  ' 8 carriers
                dblCarPkAmplitude /= 6
        End Select

        For DataSetCount = 0 To intNumCar - 1
            ' Make reference symbol, 0 phase on each carrier
            dblRCos(intCarFreq + 2 * DataSetCount) = intSPSym
            dblRSin(intCarFreq + 2 * DataSetCount) = 0.0#
            LastCarPhase(DataSetCount) = 0
        Next
        fourierTransform.FourierTransform(intSPSym, dblRCos, dblRSin, dblICos, dblISin, True)

        ' Add reference symbol time domain to audio output
        ' Scale the output to map it to 16 bit word size, Dc level is zero.

        For intSample = 0 To dblICos.Length - 1
            IntSampleAmp = CInt(dblICos(intSample) * dblCarPkAmplitude * dblRRCosWindow(intSample))
            ' Soft clip the peaks
            intLimitedPeak = SoftClip(IntSampleAmp, WMGlobals.intPeakAmplitude)
            aryFSKSymbolBytes(samplecount) = CByte(intLimitedPeak And &HFF)
            aryFSKSymbolBytes(1 + samplecount) = CByte((intLimitedPeak And &HFF00) \ 256)
            samplecount += 2
        Next

        ' generate intSPSym time domain samples for each symbol period by an inverse FFT over all carriers
        For symSetCount = 0 To intNumSymSets - 1

            For carCount = 0 To intNumCar - 1

                CarPhase(carCount) = Symbols(carCount * intNumSymSets + symSetCount)

                ' use previous transmitted phase and current symbol to get the new phase
                Phasechange = PhaseSubtract16PSKGray(LastCarPhase(carCount), CarPhase(carCount))

                Select Case Phasechange

                    Case 0   ' 0 degrees
                        dblRCos(intCarFreq + 2 * carCount) = intSPSym
                        dblRSin(intCarFreq + 2 * carCount) = 0.0#
                    Case 1   ' 22.5 degrees
                        dblRCos(intCarFreq + 2 * carCount) = intAryHalf
                        dblRSin(intCarFreq + 2 * carCount) = intArySum
                    Case 2   ' 67.5 degrees
                        dblRCos(intCarFreq + 2 * carCount) = intArySum
                        dblRSin(intCarFreq + 2 * carCount) = intAryHalf
                    Case 3   ' 45 degrees
                        dblRCos(intCarFreq + 2 * carCount) = intAry1PtQtr
                        dblRSin(intCarFreq + 2 * carCount) = intAry1PtQtr
                    Case 4   ' 90 degrees
                        dblRCos(intCarFreq + 2 * carCount) = 0
                        dblRSin(intCarFreq + 2 * carCount) = intSPSym
                    Case 5   ' 112.5 degrees
                        dblRCos(intCarFreq + 2 * carCount) = -intArySum
                        dblRSin(intCarFreq + 2 * carCount) = intAryHalf
                    Case 6   ' 157.5 degrees
                        dblRCos(intCarFreq + 2 * carCount) = -intAryHalf
                        dblRSin(intCarFreq + 2 * carCount) = intArySum
                    Case 7   ' 135 degrees
                        dblRCos(intCarFreq + 2 * carCount) = -intAry1PtQtr
                        dblRSin(intCarFreq + 2 * carCount) = intAry1PtQtr
                    Case 8   ' 180 degrees
                        dblRCos(intCarFreq + 2 * carCount) = -intSPSym
                        dblRSin(intCarFreq + 2 * carCount) = 0.0#
                    Case 9   ' 202.5 degrees
                        dblRCos(intCarFreq + 2 * carCount) = -intAryHalf
                        dblRSin(intCarFreq + 2 * carCount) = -intArySum
                    Case 10  ' 247.5 degrees
                        dblRCos(intCarFreq + 2 * carCount) = -intArySum
                        dblRSin(intCarFreq + 2 * carCount) = -intAryHalf
                    Case 11  ' 225 degrees
                        dblRCos(intCarFreq + 2 * carCount) = -intAry1PtQtr
                        dblRSin(intCarFreq + 2 * carCount) = -intAry1PtQtr
                    Case 12  ' 270 degrees
                        dblRCos(intCarFreq + 2 * carCount) = 0
                        dblRSin(intCarFreq + 2 * carCount) = -intSPSym
                    Case 13  ' 292.5 degrees
                        dblRCos(intCarFreq + 2 * carCount) = intArySum
                        dblRSin(intCarFreq + 2 * carCount) = -intAryHalf
                    Case 14  ' 337.5 degrees
                        dblRCos(intCarFreq + 2 * carCount) = intAryHalf
                        dblRSin(intCarFreq + 2 * carCount) = -intArySum
                    Case 15  ' 315 degrees
                        dblRCos(intCarFreq + 2 * carCount) = intAry1PtQtr
                        dblRSin(intCarFreq + 2 * carCount) = -intAry1PtQtr
                End Select

                ' Store the absolute phase just sent so the next symbol on this carrier is coded
                ' against it.
                LastCarPhase(carCount) = Phasechange
            Next

            ' Do FFT
            fourierTransform.FourierTransform(intSPSym, dblRCos, dblRSin, dblICos, dblISin, True)

            ' Add to wave output
            For intSample = 0 To dblICos.Length - 1
                IntSampleAmp = CInt(dblICos(intSample) * dblCarPkAmplitude * dblRRCosWindow(intSample))
                intLimitedPeak = SoftClip(IntSampleAmp, WMGlobals.intPeakAmplitude)
                aryFSKSymbolBytes(samplecount) = CByte(intLimitedPeak And &HFF)
                aryFSKSymbolBytes(1 + samplecount) = CByte((intLimitedPeak And &HFF00) \ 256)
                samplecount += 2
            Next
        Next

        If WMGlobals.blnEnableTestWaveFile Then
            objWave.WriteRIFF(strFilename, intSampleRate, 16, aryFSKSymbolBytes) ' Test waveform file for verification.
        End If

        Return objWave.WriteRIFFStream(WMGlobals.memWaveStream, intSampleRate, 16, aryFSKSymbolBytes)
    End Function

    ''' <summary>
    ''' Returns False at once when Symbols.Length is not a multiple of intNumCar; otherwise returns
    ''' the WriteRIFFStream result.
    ''' </summary>
    Function ModNCar4FSK(ByVal strFilename As String, ByVal Symbols() As Byte, ByVal FrameType As Byte, ByVal intNumCar As Integer) As Boolean

        ' Test to make sure chars in Symbols is a multiple of intNumCar (Make sure each symbol has a defined tone for each carrier
        If Symbols.Length Mod intNumCar <> 0 Then Return False

        ' In symbols there are intNumSymSets bytes for each carrier, carrier after carrier
        ' each byte selects one of the 4 tones of its carrier

        ' FrameType is the first byte in the byte array data for the frame, sent in the leader

        Dim IntSampleAmp As Integer
        Dim aryFSKSymbolBytes() As Byte
        Dim aryFSKSin(255), aryFSKCos(255), aryFSKQSin(255), aryFSKQCos(255) As Double
        Dim fourierTransform As New WMFFT
        Dim dblPeakAmplitude As Double
        Dim intNumSymSets, IntCarrierSamples As Integer
        Dim intSymByteOffset As Integer
        Dim symSetCount, carCount, SampleCount As Integer
        Dim intSample As Integer

        ' FFT bin of tone 0 of the first carrier in the 256-point transform, where bins are 46.875
        ' Hz apart. Examples: 2 carriers give 28, 4 give 24, 8 give 16.
        intSymByteOffset = 32 - 2 * intNumCar ' FFT bin of the first tone

        intNumSymSets = Symbols.Length \ intNumCar  ' find out how many Symbol periods to generate for data
        ' FSK data symbols are 256 samples, two 128-sample periods each, hence 2 * intNumSymSets.
        ' The 8 covers the four frame-type symbols. There is no reference symbol here.
        IntCarrierSamples = WMGlobals.intLeaderLength + WMGlobals.intLeaderExtension + 8 + 2 * intNumSymSets
        ReDim aryFSKSymbolBytes(IntCarrierSamples * intSPSym * 2 + 1)

        MakeLeader4FSK(SampleCount, aryFSKSymbolBytes, FrameType)

        dblPeakAmplitude = WMGlobals.intPeakAmplitude
        Select Case intNumCar
            Case 2
                dblPeakAmplitude /= 2
            Case 8
                dblPeakAmplitude /= 7
        End Select

        For symSetCount = 0 To intNumSymSets - 1
            For carCount = 0 To intNumCar - 1
                ' A byte outside 0 to 3 sets no tone, so that carrier is silent for the period.
                Select Case Symbols(carCount * intNumSymSets + symSetCount)  ' for Carrier state data in every carrier symbol

                    Case 0  'tone 0

                        ' Lower-half carriers use bins offset + 4 * carrier + tone. Upper-half
                        ' carriers sit one bin higher and are negated. For 2 carriers that is bins
                        ' 28 to 31 and 33 to 36, leaving bin 32 (1500 Hz) free. With 1 carrier,
                        ' intNumCar \ 2 is 0, so it takes the upper branch and uses bins 31 to 34,
                        ' the same four tones as the frame-type symbols.
                        If carCount < (intNumCar \ 2) Then
                            aryFSKQSin(intSymByteOffset + 4 * carCount + 0) = 256.0#
                        Else
                            aryFSKQSin(intSymByteOffset + 4 * carCount + 1) = -256.0#
                        End If

                    Case 1
                        If carCount < (intNumCar \ 2) Then
                            aryFSKQSin(intSymByteOffset + 4 * carCount + 1) = 256.0#
                        Else
                            aryFSKQSin(intSymByteOffset + 4 * carCount + 2) = -256.0#
                        End If

                    Case 2
                        If carCount < (intNumCar \ 2) Then
                            aryFSKQSin(intSymByteOffset + 4 * carCount + 2) = 256.0#
                        Else
                            aryFSKQSin(intSymByteOffset + 4 * carCount + 3) = -256.0#
                        End If

                    Case 3
                        If carCount < (intNumCar \ 2) Then
                            aryFSKQSin(intSymByteOffset + 4 * carCount + 3) = 256.0#
                        Else
                            aryFSKQSin(intSymByteOffset + 4 * carCount + 4) = -256.0#
                        End If

                End Select
            Next

            ' Do 256 point FFT
            fourierTransform.FourierTransform(256, aryFSKQSin, aryFSKCos, aryFSKQCos, aryFSKSin, True)

            ' The input was aryFSKQSin and the time signal is in aryFSKQCos. No window is applied
            ' to FSK symbols.
            For intSample = 0 To aryFSKQCos.Length - 1

                IntSampleAmp = CInt(aryFSKQCos(intSample) * dblPeakAmplitude)

                ' Only a debug trace of the peak before clipping; the output is not changed by it.
                If Math.Abs(IntSampleAmp) > WMGlobals.intPeakAmplitude Then Debug.WriteLine("Peak FSK IFFT Amplitude = " & Math.Abs(IntSampleAmp).ToString)

                IntSampleAmp = SoftClip(IntSampleAmp, WMGlobals.intPeakAmplitude)
                aryFSKSymbolBytes(SampleCount) = CByte(IntSampleAmp And &HFF)
                aryFSKSymbolBytes(1 + SampleCount) = CByte((IntSampleAmp And &HFF00) \ 256)

                SampleCount += 2
            Next
            ' ReDim without Preserve zeroes the array and clears this period's tones; without it
            ' the next period would also carry them.
            ReDim aryFSKQSin(255)

        Next

        If WMGlobals.blnEnableTestWaveFile Then
            objWave.WriteRIFF(strFilename, intSampleRate, 16, aryFSKSymbolBytes) ' Test waveform file for verification.
        End If

        Return objWave.WriteRIFFStream(WMGlobals.memWaveStream, intSampleRate, 16, aryFSKSymbolBytes)

    End Function

    Private Function HardClip(ByVal intValue As Integer, ByVal intClippedValue As Integer) As Integer
        ' this funtion hard clips intValue if positive greater than intClippedValue
        ' or negative value of intClippedValue

        If intValue > intClippedValue Then
            Return intClippedValue
        ElseIf intValue < -intClippedValue Then
            Return -intClippedValue
        Else
            Return intValue
        End If
    End Function

    Private Function SoftClip(ByVal intValue As Integer, ByVal intClippedValue As Integer) As Integer
        ' this funtion soft clips intValue if positive greater than intClippedValue
        ' or negative value of intClippedValue
        ' Values inside the limits are returned unchanged, the output stays within +/- 32700

        Dim dblTemp, XlimFact As Double

        SoftClip = 0

        If intValue >= 0 Then
            If intValue <= intClippedValue Then
                Return intValue           ' return sample value if below clip limit
            Else

                XlimFact = ((32700 - intClippedValue) / 0.2247)

                ' At intValue = intClippedValue the term Sqrt(1) - 1 is 0, so the curve joins the
                ' linear range without a step. Above that it grows as a square root and is capped
                ' at 32700. Example with a limit of 20000 and an input of 40000: 12700 / 0.2247 is
                ' about 56520, times 0.4142 gives about 23411, so 43411, which is capped to 32700.
                dblTemp = intClippedValue + XlimFact * (Math.Sqrt(intValue / intClippedValue) - 1)
                Return CInt(Min(32700, dblTemp)) ' stay below max.
            End If

        ElseIf intValue < 0 Then
            ' Negative samples are limited on their own branch; the result is never below -32700.
            If intValue >= -intClippedValue Then
                Return intValue
            Else

                XlimFact = ((32700 - intClippedValue) / 0.2247)

                dblTemp = -(intClippedValue + XlimFact * (Math.Sqrt(-intValue / intClippedValue) - 1))
                Return CInt(Max(-32700, dblTemp))
            End If
        End If

    End Function

    ''' <summary>
    ''' Builds the whole ID as one buffer of 640-sample blocks and writes it to memWaveStream in one
    ''' call.
    ''' </summary>
    Public Sub CWID(ByVal strID As String)
        ' Sends the station ID in Morse code

        Dim dblCarRefPh, dblCarPh As Double
        Dim aryCWDit(), aryCWDat() As Short
        Dim aryCWID() As Short
        Dim aryEncL() As Byte

        Dim dblCarFreq, dblCarDAmp As Double

        Dim packval, Seqpos As Integer

        Dim IntDitLen As Integer
        Dim LoopCount As Integer
        Dim idx As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789-/"
        Dim idxval As Integer
        ' Element pattern for each character of idx: a 1 bit is a keyed dit length, a 0 bit a gap, sent from the highest set bit down
        Dim cwseq(37) As Integer

        cwseq(0) = 23 'A
        cwseq(1) = 469
        cwseq(2) = 1885
        cwseq(3) = 117
        cwseq(4) = 1
        cwseq(5) = 349 'F
        cwseq(6) = 477
        cwseq(7) = 85
        cwseq(8) = 5
        cwseq(9) = 6007
        cwseq(10) = 471 'K
        cwseq(11) = 373
        cwseq(12) = 119
        cwseq(13) = 29
        cwseq(14) = 1911 'O
        cwseq(15) = 1501
        cwseq(16) = 7639
        cwseq(17) = 93
        cwseq(18) = 21
        cwseq(19) = 7
        cwseq(20) = 87
        cwseq(21) = 343
        cwseq(22) = 375 'W
        cwseq(23) = 1879
        cwseq(24) = 7543
        cwseq(25) = 1909
        cwseq(26) = 489335 ' 0
        cwseq(27) = 96119  ' 1
        cwseq(28) = 22391  ' 2
        cwseq(29) = 5495   ' 3
        cwseq(30) = 1367   ' 4
        cwseq(31) = 341    ' 5
        cwseq(32) = 1877   ' 6
        cwseq(33) = 7637   ' 7
        cwseq(34) = 30581  ' 8
        cwseq(35) = 122333 ' 9
        cwseq(36) = 488791 ' "-"
        cwseq(37) = 7511

        ' Truncate message after the "-" for portables
        If strID.IndexOf("-") <> -1 Then strID = strID.Substring(0, strID.IndexOf("-")).Trim

        ' Phase increments per sample at 12 kHz: key tone 1687.5 Hz, gap tone 1312.5 Hz (for VOX keying)
        dblCarFreq = 2 * PI * 1687.5 / intSampleRate
        dblCarDAmp = 2 * PI * 1312.5 / intSampleRate

        ' 640 / 12000 is about 53.3 ms per dit.
        IntDitLen = 640 ' samples per dit at 12 kHz

        ReDim aryCWDit(IntDitLen - 1)
        ReDim aryCWDat(IntDitLen - 1)

        ' Without VOX: 1500 Hz key tone and silent gaps
        If Globals.WMCB.PTTPort <> "VOX" Then
            ' PI / 4 radians per sample is 12000 / 8 = 1500 Hz. A zero increment keeps the gap
            ' phase at 0, so gaps are silent.
            dblCarFreq = PI / 4
            dblCarDAmp = 0
        End If

        ' make dit and gap samples
        For LoopCount = 0 To IntDitLen - 1
            aryCWDat(LoopCount) = CShort(Math.Sin(dblCarPh) * 0.8 * WMGlobals.intPeakAmplitude)
            aryCWDit(LoopCount) = CShort(Math.Sin(dblCarRefPh) * 0.8 * WMGlobals.intPeakAmplitude)
            dblCarRefPh += dblCarFreq
            If dblCarRefPh > 2 * PI Then dblCarRefPh -= 2 * PI
            dblCarPh += dblCarDAmp
            If dblCarPh > 2 * PI Then dblCarPh -= 2 * PI
        Next

        ' Start with a gap of 6 dits
        ReDim aryCWID(6 * IntDitLen - 1)
        For LoopCount = 6 To 1 Step -1
            System.Array.Copy(aryCWDat, 0, aryCWID, aryCWID.Length - LoopCount * IntDitLen, IntDitLen)  ' Copy the gap to the audio buffer
        Next

        'Locate the characters in IDX
        For idxval = 0 To strID.Length - 1
            ' The scan starts at bit 30, so every pattern must fit in bits 0 to 30.
            packval = 1073741824  ' 2^30
            ' ToUpper lets lower-case letters match.
            Seqpos = idx.IndexOf(strID.ToUpper.Substring(idxval, 1))
            If Seqpos = -1 Then
                ' A period, a space, or something else not defined: send a gap of 6 dits.
                ReDim Preserve aryCWID(aryCWID.Length + 6 * IntDitLen - 1)
                For LoopCount = 6 To 1 Step -1
                    System.Array.Copy(aryCWDat, 0, aryCWID, aryCWID.Length - LoopCount * IntDitLen, IntDitLen)  ' Copy the gap to the audio buffer
                Next
            Else
                ' Skip the leading zero bits of the pattern
                While packval > 0
                    If (packval And cwseq(Seqpos)) <> 0 Then Exit While
                    packval \= 2
                End While
                ' Each remaining bit adds one dit-length block, highest bit first.
                While packval > 0
                    ReDim Preserve aryCWID(aryCWID.Length + IntDitLen - 1)
                    If (packval And cwseq(Seqpos)) <> 0 Then
                        System.Array.Copy(aryCWDit, 0, aryCWID, aryCWID.Length - IntDitLen, IntDitLen)  ' Copy the dit to the audio buffer
                    Else
                        System.Array.Copy(aryCWDat, 0, aryCWID, aryCWID.Length - IntDitLen, IntDitLen)  ' Copy the gap to the audio buffer
                    End If
                    packval \= 2
                End While
            End If
            ' Gap of 3 dits between characters
            ReDim Preserve aryCWID(aryCWID.Length + 3 * IntDitLen - 1)
            For LoopCount = 3 To 1 Step -1
                System.Array.Copy(aryCWDat, 0, aryCWID, aryCWID.Length - LoopCount * IntDitLen, IntDitLen)  ' Copy the gap to the audio buffer
            Next
        Next
        ' With the last character's 3-dit gap this ends the ID with 6 dits of gap. An empty strID
        ' gives only 9 dits of gap.
        ReDim Preserve aryCWID(aryCWID.Length + 3 * IntDitLen - 1)
        For LoopCount = 3 To 1 Step -1
            System.Array.Copy(aryCWDat, 0, aryCWID, aryCWID.Length - LoopCount * IntDitLen, IntDitLen)  ' Copy the gap to the audio buffer
        Next

        ' 2 bytes per sample, low byte first.
        ReDim aryEncL(2 * (aryCWID.Length) - 1)

        For LoopCount = 0 To aryCWID.Length - 1
            aryEncL(2 * LoopCount) = CByte(aryCWID(LoopCount) And &HFF)
            aryEncL(2 * LoopCount + 1) = CByte((aryCWID(LoopCount) And &HFF00) >> 8)
        Next

        If WMGlobals.blnEnableTestWaveFile Then
            objWave.WriteRIFF(WMGlobals.strWavDirectory & "CWID.wav", intSampleRate, 16, aryEncL) ' Test waveform for validation
        End If

        objWave.WriteRIFFStream(WMGlobals.memWaveStream, intSampleRate, 16, aryEncL)

    End Sub

    ''' <summary>
    ''' Codes 0, 1, 3, 2 stand for 0, 90, 180, 270 degrees and the result is Last minus Current;
    ''' e.g. Current 1, Last 0 returns 2 (270 degrees). A value outside 0 to 3 matches no case and
    ''' the function returns 0.
    ''' </summary>
    Private Function CalcGrayPhaseQPSK(ByVal Current As Byte, ByVal Last As Byte) As Byte
        ' this function returns the Gray coded phase to transmit for the desired current state
        ' given the last transmitted phase.
        Select Case Current
            Case 0
                Select Case Last
                    Case 0
                        Return 0
                    Case 1
                        Return 1
                    Case 3
                        Return 3
                    Case 2
                        Return 2
                End Select
            Case 1
                Select Case Last
                    Case 0
                        Return 2
                    Case 1
                        Return 0
                    Case 3
                        Return 1
                    Case 2
                        Return 3
                End Select
            Case 3
                Select Case Last
                    Case 0
                        Return 3
                    Case 1
                        Return 2
                    Case 3
                        Return 0
                    Case 2
                        Return 1
                End Select
            Case 2
                Select Case Last
                    Case 0
                        Return 1
                    Case 1
                        Return 3
                    Case 3
                        Return 2
                    Case 2
                        Return 0
                End Select

        End Select

    End Function


    ''' <summary>
    ''' Arguments are (Last, Current), the reverse of CalcGrayPhaseQPSK. The result becomes the next
    ''' Last, so it is an absolute phase code. Only bits 0 to 2 of each input are read.
    ''' </summary>
    Private Function PhaseSubtract8PSKGray(ByVal Last As Byte, ByVal Current As Byte) As Byte
        ' this function returns the Gray coded phase change between the last and the current state.
        ' Bits 0 and 1 are Gray coded in 45 deg steps, bit 2 adds 180 deg.

        Dim clast, ccurrent, pc As Integer
        Dim bytChange As Byte = 0

        clast = Last And 3
        Select Case clast
            Case 1
                clast = 45
            Case 2
                clast = 135
            Case 3
                clast = 90
        End Select
        If (Last And 4) <> 0 Then clast += 180

        ccurrent = Current And 3
        Select Case ccurrent
            Case 1
                ccurrent = 45
            Case 2
                ccurrent = 135
            Case 3
                ccurrent = 90
        End Select
        If (Current And 4) <> 0 Then ccurrent += 180

        ' The phase sent is the last sent phase minus the symbol's phase; example: Last 0, Current
        ' 1 gives -45 + 360 = 315, returned as 4 + 2 = 6, which the caller sends as 315 degrees.
        pc = clast - ccurrent
        If pc < 0 Then pc += 360 ' wrap to 0 - 359 degrees

        If pc >= 180 Then
            bytChange = 4        'first look at 180 deg
            pc -= 180
        End If

        Select Case pc
            Case 45
                bytChange = CByte(bytChange + 1)
            Case 90
                bytChange = CByte(bytChange + 3)
            Case 135
                bytChange = CByte(bytChange + 2)
        End Select

        Return bytChange
    End Function

    Private Function PhaseSubtract16PSKGray(ByVal Last As Byte, ByVal Current As Byte) As Byte
        ' this function returns the Gray coded phase change between the last and the current state.
        ' Bits 0 and 1 are Gray coded in 45 deg steps, bits 2 and 3 add multiples of 180 deg.

        Dim clast, ccurrent, pc As Integer
        Dim bytChange As Byte = 0

        clast = Last And 3
        Select Case clast
            Case 1
                clast = 45
            Case 2
                clast = 135
            Case 3
                clast = 90
        End Select
        ' Bits 2 and 3 add (Last And 12) * 45, that is 0, 180, 360 or 540, so this works on a
        ' doubled circle of 720; each 45 step here is 22.5 degrees of real phase, e.g. a result of
        ' 1 is sent as 22.5 degrees and 4 as 90 degrees.
        clast += (Last And (3 * 4)) * 45

        ccurrent = Current And 3
        Select Case ccurrent
            Case 1
                ccurrent = 45
            Case 2
                ccurrent = 135
            Case 3
                ccurrent = 90
        End Select
        ccurrent += (Current And (3 * 4)) * 45

        pc = clast - ccurrent
        ' Example: Last 0, Current 1 gives -45 + 720 = 675, which becomes 8 + 4 + 2 = 14 and is
        ' sent as 337.5 degrees.
        If pc < 0 Then pc += 720 ' wrap to 0 - 719

        If pc >= 360 Then
            bytChange = 8        'first look at 360 deg
            pc -= 360
        End If

        If pc >= 180 Then
            bytChange = CByte(bytChange + 4)        'then look at 180 deg
            pc -= 180
        End If

        Select Case pc
            Case 45
                bytChange = CByte(bytChange + 1)
            Case 90
                bytChange = CByte(bytChange + 3)
            Case 135
                bytChange = CByte(bytChange + 2)
        End Select

        Return bytChange
    End Function


    ''' <summary>
    ''' Builds the per-symbol window once; every PSK and leader symbol indexes it by sample number.
    ''' </summary>
    Public Sub New()

        Dim cosvar As Integer

        ReDim dblRRCosWindow(127)

        ' This defines the sine window applied to each symbol period.

        For cosvar = 0 To 127
            ' sin(n * PI / 127) is 0 at n = 0 and n = 127 and close to 1 in the middle, so each
            ' windowed symbol starts and ends at zero amplitude.
            dblRRCosWindow(cosvar) = Math.Sin(cosvar * Math.PI / 127)
        Next

    End Sub

End Class
