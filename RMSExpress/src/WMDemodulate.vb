Option Compare Text
Imports RMS_Express.WMGlobals

Public Class WMDemodulate

    ''' <summary>
    ''' This is filled once in New and shared by the PSK decode and both timing trackers.
    ''' </summary>
    Private dblRRCosWindow(SampPerSym - 1) As Double
    Private intPtrAtSymbolSync As Integer
    Private intPtrAtFrameSync As Integer
    ''' <summary>
    ''' These are the bandpass kernel coefficients used by FIRbp1125. ExtractEnvelope uses their
    ''' length to remove the filter delay.
    ''' </summary>
    Private dblBP1125x257FIRcoeff() As Double = {-0.005651052768845876, -0.000893416796249267, _
                -0.000300477501769075, 0.000579414570141559, 0.001454448079511135, _
                0.002000216315427678, 0.001977884470196646, 0.00133289578366494, _
                0.000234287518690144, -0.000966449383480795, -0.001848480174848326, _
                -0.002070397912432732, -0.001502200562898154, -0.000288712254977524, _
                0.001183061158335208, 0.002406959959224453, 0.002932235496598547, _
                0.002529236539860836, 0.001285063120854883, -0.000408818609239154, _
                -0.001980995178602562, -0.002876463103956289, -0.002756578879700539, _
                -0.001629265295296388, 0.000143210582249951, 0.001963709388839368, _
                0.003203619461721841, 0.003419423041069172, 0.002512585994254814, _
                0.000782072917691005, -0.001167977093519495, -0.002694648214732381, _
                -0.003255223909348088, -0.002674954314198029, -0.001164407496062887, _
                0.000742693091842385, 0.002385114867458973, 0.003209284196388099, _
                0.002962350941943324, 0.001773053881258881, 9.2477200951157E-05, _
                -0.001480101025793651, -0.002417936246567784, -0.002451571873981231, _
                -0.001649671535371191, -0.000370573342886772, 0.000891559856904208, _
                0.001701192025203007, 0.001841290704605136, 0.001374215247897841, _
                0.000587103468527161, -0.000152125798477618, -0.00056142648255923, _
                -0.00055897528333281, -0.000279768410223364, 9.183649043432E-06, _
                5.6582240954564E-05, -0.000229160419405377, -0.00071227867402876, _
                -0.001083892240272368, -0.001012690546492364, -0.000311840492903166, _
                0.000902151963801617, 0.002217976723758031, 0.00304908471734451, _
                0.002877800125201866, 0.001506116169493708, -0.000787996964023129, _
                -0.003275482095257344, -0.004999326416164671, -0.005131022504449201, _
                -0.003330659602674463, 3.6992039477191E-05, 0.003938984288866539, _
                0.006981366623536952, 0.007900072092909794, 0.00606379496726715, _
                0.001796829871123139, -0.003628623837197498, -0.008359302938431514, _
                -0.010591534535712934, -0.009247575313424251, -0.004447852014867549, _
                0.002414723092797473, 0.009065009717515438, 0.01309775516279311, _
                0.012843735536091382, 0.00803736984390775, 2.4540339414932E-05, _
                -0.008595597985727087, -0.014811347493956618, -0.016257023503436822, _
                -0.012095152462749092, -0.003426373237279527, 0.00698434553480173, _
                0.015586194240508442, 0.019258231142306004, 0.016439945177545302, _
                0.007769056516386081, -0.004028183103796098, -0.014993266902451317, _
                -0.02127000198284578, -0.020464863884230973, -0.012552257521610722, _
                1.6007190215127E-05, 0.013067987008803468, 0.02210509274293831, _
                0.023859690443671294, 0.017480658267024093, 0.004907277233752921, _
                -0.009715219137938328, -0.021410845867916556, -0.026078442185164023, _
                -0.02193684042422489, -0.010199740166954482, 0.005274346026756071, _
                0.01925860379907037, 0.026936520357088784, 0.02557329548896283, _
                0.015493010756634519, 1.3772231287775E-05, -0.01564908983867649, _
                -0.026158351865801555, -0.027883313133177823, -0.020165747270724958, _
                -0.005568107446665718, 0.010983084181766124, 0.023873400031750598, _
                0.028719994971668196}


    Public Sub SoftPSKDecode(ByRef dblI() As Double, ByRef dblQ() As Double, _
            ByVal intSampPerSym As Integer, ByVal intSamplePtr As Integer, _
            ByVal intStartBin As Integer, ByVal intStopBin As Integer, _
            ByRef dblCurrentPhase() As Double, ByRef dblCurMag() As Double)

        ' *** This subroutine decodes one PSK symbol for a band of carriers
        ' *** from intStartBin to intStopBin) starting at input buffer sample intSamplePtr
        ' *** intSampPerSym points are used.  This is the reference function for the
        ' *** original phase measurement used (along with differential demodulation)
        ' *** to extract phase information from a PSK symbol stream.  Algorithm
        ' *** designed to be fairly close to optimal for AWGN conditions.  Multi-
        ' *** pass decoders will probably benefit from a max-likelihood "super-
        ' *** resolution" decoding approach.

        Dim dblRealTemp(), dblImagTemp() As Double
        Dim dblRealOut(), dblImagOut() As Double

        Dim objFFT As New WMFFT

        ReDim dblRealTemp(intSampPerSym - 1), dblImagTemp(intSampPerSym - 1)
        ReDim dblRealOut(intSampPerSym - 1), dblImagOut(intSampPerSym - 1)

        ' One output per carrier, with carriers on every second bin from intStartBin. For example,
        ' start 11 and stop 13 give 2 entries, for bins 11 and 13. Start equal to stop gives one
        ' entry.
        ReDim dblCurrentPhase((intStopBin - intStartBin) \ 2)
        ReDim dblCurMag((intStopBin - intStartBin) \ 2)

        ' The caller must leave intSampPerSym samples from intSamplePtr, or Array.Copy throws.
        ' intSampPerSym must not exceed SampPerSym, because the window has only SampPerSym points.
        Array.Copy(dblI, intSamplePtr, dblRealTemp, 0, intSampPerSym)
        Array.Copy(dblQ, intSamplePtr, dblImagTemp, 0, intSampPerSym)

        ' Every call is counted, including the reference and tracking decodes made during
        ' acquisition.
        stcConnectedCall.intTotalSymbols += 1

        ' *** Use a raised-cosine window with a quarter-sample slide. This reduces the
        ' *** "musical noise" demod artifact on individual carriers during data
        ' *** reception.

        For intCtr = 0 To dblRealTemp.Length - 1
            dblRealTemp(intCtr) = dblRealTemp(intCtr) * dblRRCosWindow(intCtr)
            dblImagTemp(intCtr) = dblImagTemp(intCtr) * dblRRCosWindow(intCtr)
        Next

        objFFT.FourierTransform(intSampPerSym, dblRealTemp, dblImagTemp, dblRealOut, dblImagOut)

        For intCarBin = 0 To (intStopBin - intStartBin) \ 2
            ' When both parts are zero this yields -pi/2, where Atan2 would give 0.
            If dblRealOut((2 * intCarBin) + intStartBin) = 0 Then
                'Avoid divide by zero and generate atan like value
                If dblImagOut((2 * intCarBin) + intStartBin) > 0 Then
                    dblCurrentPhase(intCarBin) = (Math.PI / 2)
                Else : dblCurrentPhase(intCarBin) = (-Math.PI / 2)
                End If
            Else : dblCurrentPhase(intCarBin) = Math.Atan2(dblImagOut((2 * intCarBin) + intStartBin), dblRealOut((2 * intCarBin) + intStartBin))
            End If

            dblCurMag(intCarBin) = Math.Sqrt((dblImagOut((2 * intCarBin) + intStartBin) ^ 2) + (dblRealOut((2 * intCarBin) + intStartBin) ^ 2))

        Next

    End Sub

    Public Sub NCOMixIQ(ByRef aryI() As Double, ByRef aryQ() As Double, _
            ByRef dblOutPeak As Double, ByRef aryIQSamples() As Byte, _
            ByVal dblNCOFreq As Double, ByVal intSampleRate As Integer)

        ' These are Static locals in an instance method, so each instance keeps its own oscillator
        ' state.
        Static dblNCOphase As Double = 0           'NCO phase
        Static intPhasePointer As Integer = 0

        'NCO step
        Dim dblNCOstep As Double = 2 * Math.PI * dblNCOFreq / intSampleRate

        Dim dblMaxPhase As Double = 2 * Math.PI

        Dim intSampCtr As Integer

        'Downconverter:
        Dim dblIN, dblQN, dblLOsinP, dblLOcosP As Double
        Dim intIQptr As Integer = aryI.Length

        ' *** Clear old samples on startup

        If aryI.Length = 0 Then
            ' An empty aryI marks the start of a new stream, so the oscillator phase restarts at
            ' zero. Otherwise the phase carries on from the previous block, because these Static
            ' values persist between calls on this instance.
            intPhasePointer = 0
            dblNCOphase = 0
        End If

        ' *** Resize arrays

        ReDim Preserve aryI(aryI.Length + (aryIQSamples.Length \ 4) - 1)
        ReDim Preserve aryQ(aryQ.Length + (aryIQSamples.Length \ 4) - 1)

        ' Input is interleaved Int16 I,Q pairs, 4 bytes per sample, in machine byte order. Fewer
        ' than 4 trailing bytes are ignored. New samples are appended after the existing ones.
        For intSampCtr = 0 To (aryIQSamples.Length \ 4) - 1

            dblIN = BitConverter.ToInt16(aryIQSamples, 4 * intSampCtr)
            dblQN = BitConverter.ToInt16(aryIQSamples, (4 * intSampCtr) + 2)

            dblLOsinP = Math.Sin(dblNCOphase)
            dblLOcosP = Math.Cos(dblNCOphase)

            ' Flipping either sign here mirrors the spectrum. That would move every carrier the
            ' decoders look for to a different bin.
            aryI(intIQptr) = (dblLOcosP * dblIN) + (dblLOsinP * dblQN)
            aryQ(intIQptr) = (dblLOsinP * dblIN) - (dblLOcosP * dblQN)

            'Incremental NCO
            dblNCOphase = dblNCOphase + dblNCOstep

            ' The wrap keeps the Sin/Cos argument small so precision does not decay over long
            ' runs. For example, 1500 Hz at 12000 samples per second gives a step of pi / 4.
            If dblNCOphase > dblMaxPhase Then
                dblNCOphase = dblNCOphase - dblMaxPhase
            End If

            intIQptr += 1

        Next

    End Sub

    Public Function SearchForLeaderTone(ByRef arySamples() As Byte, ByVal intPtr As Integer, ByRef dblPilotBin As Double) As Double

        ' *** This function searches for the WINMOR leader tone by examining 1024
        ' *** point FFTs for a local peak at the bin associated with the carrier
        ' *** NOTE - We will require several of these tests to pass before we
        ' *** accept a leader as "real."

        ' *** 1024 pt FFT has 11.71875 Hz bins spaced at 128 (11.718 ms at 12k)
        ' *** sample intervals.

        Dim dblRealY(1023), dblImagY(1023), dblFFTreal(1023), dblFFTimag(1023), dblFFTOut(1023) As Double
        Dim dblTemp As Double
        Dim dblMaxCorr, dblSum42 As Double
        Dim dblUpSum, dblDownSum As Double
        Dim dblSum35 As Double
        Dim intBestbin As Integer
        Dim dblSum53 As Double

        ' These are the capture range converted to 1024-point bins around bin 128. For example, a
        ' capture range of 200 gives 200 * 1024 / 12000 = 17.07, so bins 111 to 145.
        Dim intLowerLimit As Integer = CInt(Math.Round(128 - ((intCaptureRange * 1024) / 12000)))
        Dim intUpperLimit As Integer = CInt(Math.Round(128 + ((intCaptureRange * 1024) / 12000)))

        If enmWINMORState = ConnectionState.Offline Then
            Return (0)
        End If

        Try

            ' This needs intPtr plus 4096 bytes. A short buffer throws and is caught, returning 0.
            For intSampleCtr = 0 To dblRealY.Length - 1
                dblRealY(intSampleCtr) = BitConverter.ToInt16(arySamples, intPtr + (4 * intSampleCtr))
                dblImagY(intSampleCtr) = BitConverter.ToInt16(arySamples, intPtr + (4 * intSampleCtr) + 2)
            Next

            ' BusyDetect runs on every FFT taken here, before the leader test, so the busy status
            ' updates even when no leader is found.
            Static objFFT As New WMFFT
            objFFT.FourierTransform(dblRealY.Length, dblRealY, dblImagY, dblFFTreal, dblFFTimag)

            'This carries out a busy detect mesearment and collects
            'spectral data as a side effect.

            BusyDetect(dblFFTreal, dblFFTimag)

            ' A wide search is used while not connected, when the last good bin is outside the
            ' capture range, or when there has been no good decode for 30 s. Otherwise the search
            ' stays within 2 bins of the last good pilot.
            If enmWINMORState = ConnectionState.Disconnected Or enmWINMORState = ConnectionState.Connecting _
                Or (intLastGoodDecodeBinNumber < intLowerLimit) Or (intLastGoodDecodeBinNumber > intUpperLimit) _
                Or DateTime.Now.Subtract(dttLastGoodDecode).TotalSeconds > 30 Then

                ' *** We are searching wide for a leader throughout the range the capture range.
                For intBinCtr = intLowerLimit - 5 To intUpperLimit + 5
                    ' Only these bins are filled in. Any bin outside this range stays zero in the
                    ' tests below.
                    dblFFTOut(intBinCtr) = Math.Sqrt((dblFFTreal(intBinCtr) ^ 2) + (dblFFTimag(intBinCtr) ^ 2))
                Next

                For intBinCtr = intLowerLimit To intUpperLimit

                    ' The leader is scored as a pair of tones 4 bins on either side of the
                    ' candidate. The product is large only when both are present.
                    dblTemp = dblFFTOut(intBinCtr - 4) * dblFFTOut(intBinCtr + 4)

                    If dblTemp > dblMaxCorr Then
                        intBestbin = intBinCtr
                        dblMaxCorr = dblTemp
                    End If

                Next

            Else
                ' *** We are probably receiving and train detection is being carried out 
                ' *** on a well-defined frequency determined by the last valid pilot lock.
                ' *** This avoids triggering on the data modulation at triple the pilot freq!

                For intBinCtr = intLastGoodDecodeBinNumber - 7 To intLastGoodDecodeBinNumber + 7
                    dblFFTOut(intBinCtr) = Math.Sqrt((dblFFTreal(intBinCtr) ^ 2) + (dblFFTimag(intBinCtr) ^ 2))
                Next

                For intBinCtr = intLastGoodDecodeBinNumber - 2 To intLastGoodDecodeBinNumber + 2

                    dblTemp = dblFFTOut(intBinCtr - 4) * dblFFTOut(intBinCtr + 4)

                    If dblTemp > dblMaxCorr Then
                        intBestbin = intBinCtr
                        dblMaxCorr = dblTemp
                    End If

                Next

            End If

            dblSum42 = dblFFTOut(intBestbin - 4) + dblFFTOut(intBestbin + 4)

            dblSum53 = dblFFTOut(intBestbin - 5) + dblFFTOut(intBestbin + 3)
            dblSum35 = dblFFTOut(intBestbin - 3) + dblFFTOut(intBestbin + 5)

            ' This is a power-weighted centroid of the three tone pairs around the best bin. Equal
            ' outer weights, such as 1, 2, 1, give exactly intBestbin.
            dblPilotBin = ((dblSum53 * (intBestbin - 1)) + (dblSum42 * intBestbin) + (dblSum35 * (intBestbin + 1))) / (dblSum53 + dblSum42 + dblSum35)

            If dblPilotBin < intLowerLimit Or dblPilotBin > intUpperLimit Then
                ' *** If the estimated pilot is outside the design envelope
                ' *** then return a bogus result.  This generally indicates that
                ' *** we found an ISS.
                Return (0)
            End If

            ' *** New metric invented after seeing evidence of a pair of "split"
            ' *** 4FSK leader tones.  This metric incorporates both the relative
            ' *** left/right power comparison and an estimate of power local to
            ' *** the carrier.  The goal is to run the candidate distance through
            ' *** a test and not allow spikes on the far fringes of the bin to
            ' *** fool us.  It works.  This is now the only test that runs during
            ' *** idle conditions.

            dblUpSum = dblFFTOut(intBestbin - 4) + (dblFFTOut(intBestbin - 3) + dblFFTOut(intBestbin - 5))
            dblDownSum = dblFFTOut(intBestbin + 4) + (dblFFTOut(intBestbin + 3) + dblFFTOut(intBestbin + 5))

            ' This balance factor is 1 when both sides are equal and falls toward 0 as one side
            ' dominates.
            Dim dblLRratio As Double = Math.Sqrt(Math.Min((dblUpSum / dblDownSum), (dblDownSum / dblUpSum)))

            ' Energy 1 and 7 bins from the centre divides the score, so a single wide signal does
            ' not pass as a split leader.
            Dim dblNearCarrier As Double = dblFFTOut(intBestbin - 1) + dblFFTOut(intBestbin - 7) + dblFFTOut(intBestbin + 1) + dblFFTOut(intBestbin + 7)

            If dblPilotBin > intBestbin Then
                dblMaxCorr = (dblFFTOut(intBestbin - 4) + dblFFTOut(intBestbin - 3)) * (dblFFTOut(intBestbin + 4) + dblFFTOut(intBestbin + 5))
            Else : dblMaxCorr = (dblFFTOut(intBestbin - 5) + dblFFTOut(intBestbin - 4)) * (dblFFTOut(intBestbin + 3) + dblFFTOut(intBestbin + 4))
            End If
            dblMaxCorr = (dblFFTOut(intBestbin - 5) + dblFFTOut(intBestbin - 4) + dblFFTOut(intBestbin - 3)) * (dblFFTOut(intBestbin + 3) + dblFFTOut(intBestbin + 4) + dblFFTOut(intBestbin + 5))

            ' The result is a unitless score compared by the caller. This function returns 0 when
            ' offline, when the estimate falls outside the capture range, and on any exception.
            Return ((dblMaxCorr * dblLRratio) / Math.Pow(dblNearCarrier, 2))

        Catch

            Return (0)

        End Try

    End Function

    Public Sub DemodNCarPSKSymbols(ByRef intDataPtr As Integer, ByRef dblI() As Double, ByRef dblQ() As Double, _
                ByVal intNumOfSymbols As Integer, ByRef dblDecodedData() As Double, ByRef dblMag() As Double, _
                ByVal intNumCar As Integer)

        Dim dblCurPhasesH(intNumCar - 1) As Double
        Dim dblPrevPhasesH(intNumCar - 1) As Double
        Dim dblCorrectedH(intNumCar - 1) As Double
        Dim dblWindowsH(intNumCar - 1) As Double
        Dim dblCurMagH(intNumCar - 1) As Double

        Dim dblTwoPi As Double = 2 * Math.PI

        Dim intCarBin As Integer
        Dim intStartCarBin As Integer
        Dim intStopCarBin As Integer
        Dim intOffset As Integer = 0

        Dim intSymbolCtr As Integer

        ' Output is symbol-major: carrier c of symbol s is at intNumCar * s + c. intNumOfSymbols +
        ' 1 symbols are read, because the first is only the phase reference.
        ReDim dblDecodedData(intNumCar * intNumOfSymbols - 1)
        ReDim dblMag(intNumCar * intNumOfSymbols - 1)

        ' *** Set up a stable window for hard symbol decodes based
        ' *** on where the symbol msg is at this instant.  Convert window locs
        ' *** to window phases.

        intStartCarBin = 13 - intNumCar
        ' Carriers sit on every second bin from 13 - intNumCar, centred on bin 12. For example, 1
        ' carrier uses bin 12, and 2 carriers use bins 11 and 13.
        intStopCarBin = intStartCarBin + (2 * (intNumCar - 1))

        For intCtr = 0 To intNumCar - 1
            ' This is the per-sample phase advance of each carrier bin. It is used to undo the
            ' phase rotation from window slides.
            dblWindowsH(intCtr) = ((intStartCarBin + (2 * intCtr)) * Math.PI / (SampPerSym \ 2))
        Next


        SoftPSKDecode(dblI, dblQ, SampPerSym, intDataPtr, intStartCarBin, intStopCarBin, dblPrevPhasesH, dblCurMagH)

        intDataPtr += SampPerSym

        For intSymbolCtr = 0 To intNumOfSymbols - 1

            SoftPSKDecode(dblI, dblQ, SampPerSym, intDataPtr, intStartCarBin, intStopCarBin, dblCurPhasesH, dblCurMagH)

            For intCarBin = 0 To intNumCar - 1
                ' Moving the window by intOffset samples rotates bin k's phase by intOffset * k *
                ' pi / (SampPerSym \ 2). Subtracting that leaves only the data phase change.
                ' Without it, every tracking step would show up as a symbol error.
                dblCorrectedH(intCarBin) = (dblPrevPhasesH(intCarBin) - dblCurPhasesH(intCarBin)) - (intOffset * dblWindowsH(intCarBin))

                If dblCorrectedH(intCarBin) < -Math.PI Then
                    dblCorrectedH(intCarBin) += dblTwoPi
                ElseIf dblCorrectedH(intCarBin) > Math.PI Then
                    dblCorrectedH(intCarBin) -= dblTwoPi
                End If

                dblDecodedData((intNumCar * intSymbolCtr) + intCarBin) = dblCorrectedH(intCarBin)
                dblMag((intNumCar * intSymbolCtr) + intCarBin) = dblCurMagH(intCarBin)

            Next

            ' This shares the array rather than copying it. That is correct only because
            ' SoftPSKDecode ReDims its phase argument to a new array on every call, so the next
            ' decode cannot overwrite the previous phases.
            dblPrevPhasesH = dblCurPhasesH

            ' *** Keep track of accumulated symbol correction value within the
            ' *** segment!

            If intSymbolCtr <> intNumOfSymbols - 1 Then
                ' Tracking is skipped after the last symbol. TrackSymbolCorrAllCar nudges
                ' intDataPtr by -1, 0 or +1 in place, and the offset it returns corrects the next
                ' symbol's phase.
                intOffset = TrackSymbolCorrAllCar(intDataPtr, dblI, dblQ, SampPerSym, dblCurPhasesH, intStartCarBin, intNumCar)
                stcConnectedCall.intTotalTrackOffset += intOffset
            End If

            intDataPtr += SampPerSym

        Next

    End Sub

    Public Sub DemodNCar4FSKSymbols(ByRef intDataPtr As Integer, ByRef dblI() As Double, ByRef dblQ() As Double, _
                    ByVal intNumOfSymbols As Integer, ByRef dblDecodedFreq() As Double, ByVal intNumCar As Integer)

        Dim dblRealY(2 * SampPerSym - 1), dblImagY(2 * SampPerSym - 1) As Double
        Dim dblFFTreal(2 * SampPerSym - 1), dblFFTimag(2 * SampPerSym - 1) As Double
        Dim intStartCarBin As Integer
        Dim intSymbolCtr As Integer

        ' The start bin below parses as (3 * SampPerSym) \ 16, because * binds tighter than \.
        ' With SampPerSym = 128 and one carrier, that is bin 24. Output is 4 * intNumCar
        ' magnitudes per symbol.
        ReDim dblDecodedFreq(4 * intNumCar * intNumOfSymbols - 1)

        ' *** Set up a stable window for hard symbol decodes based
        ' *** on where the symbol msg is at this instant.  Convert window locs
        ' *** to window phases.

        intStartCarBin = (3 * SampPerSym \ 16) - (4 * (intNumCar \ 2))

        Dim objFFT As New WMFFT

        For intSymbolCtr = 0 To intNumOfSymbols - 1

            Array.Copy(dblI, intDataPtr, dblRealY, 0, 2 * SampPerSym)
            Array.Copy(dblQ, intDataPtr, dblImagY, 0, 2 * SampPerSym)

            ' Each FSK symbol spans two symbol periods, so this FFT has twice the bin resolution
            ' of the PSK decode.
            objFFT.FourierTransform(2 * SampPerSym, dblRealY, dblImagY, dblFFTreal, dblFFTimag)

            ' *** This hack adjusts for SampPerSym misalignment if necessary!
            ' *** The second set of 2 tones is always just a bit higher in
            ' *** frequency/FFT bin output (greater phase) and probably represents
            ' *** a timing slip in Dayton.  It is always subtracted off if
            ' *** necessary to make an exact 256 bin window to contain the
            ' *** four tones.

            For intCtr = 0 To (4 * intNumCar) - 1
                ' The upper half of the tones is read one bin higher, skipping a bin. For example,
                ' one carrier uses bins s, s+1, s+3 and s+4.
                If intCtr < 2 * intNumCar Then
                    dblDecodedFreq((4 * intNumCar * intSymbolCtr) + intCtr) = _
                                Math.Sqrt((dblFFTreal(intStartCarBin + intCtr) ^ 2) + _
                                (dblFFTimag(intStartCarBin + intCtr) ^ 2))
                Else : dblDecodedFreq((4 * intNumCar * intSymbolCtr) + intCtr) = _
                                Math.Sqrt((dblFFTreal((intStartCarBin + 1) + intCtr) ^ 2) + _
                                (dblFFTimag((intStartCarBin + 1) + intCtr) ^ 2))
                End If
            Next

            intDataPtr += 2 * SampPerSym

        Next

    End Sub

    Public Sub DemodPilot4FSKSymbols(ByRef intDataPtr As Integer, ByRef dblI() As Double, ByRef dblQ() As Double, _
                ByVal intNumOfSymbols As Integer, ByRef dblDecodedFreq() As Double)

        Dim dblRealY(2 * SampPerSym - 1), dblImagY(2 * SampPerSym - 1) As Double
        Dim dblFFTreal(2 * SampPerSym - 1), dblFFTimag(2 * SampPerSym - 1) As Double
        Dim intStartCarBin, intSymbolCtr As Integer

        ' The caller must leave 2 * SampPerSym samples per symbol from intDataPtr, or Array.Copy
        ' throws.
        ReDim dblDecodedFreq(4 * intNumOfSymbols - 1)

        ' *** Set up a stable window for hard symbol decodes based
        ' *** on where the symbol msg is at this instant.  Convert window locs
        ' *** to window phases.

        intStartCarBin = (3 * SampPerSym \ 16) - 1

        ' The pilot tones are 4 adjacent bins from (3 * SampPerSym) \ 16 - 1, with no gap. For
        ' example, with SampPerSym = 128 these are bins 23 to 26.
        Dim objFFT As New WMFFT

        For intSymbolCtr = 0 To intNumOfSymbols - 1

            Array.Copy(dblI, intDataPtr, dblRealY, 0, 2 * SampPerSym)
            Array.Copy(dblQ, intDataPtr, dblImagY, 0, 2 * SampPerSym)

            objFFT.FourierTransform(2 * SampPerSym, dblRealY, dblImagY, dblFFTreal, dblFFTimag)

            ' *** This hack adjusts for SampPerSym misalignment if necessary!
            ' *** The second set of 2 tones is always just a bit higher in
            ' *** frequency/FFT bin output (greater phase) and probably represents
            ' *** a timing slip in Dayton.  It is always subtracted off if
            ' *** necessary to make an exact 256 bin window to contain the
            ' *** four tones.

            For intCtr = 0 To 3
                dblDecodedFreq((4 * intSymbolCtr) + intCtr) = _
                          Math.Sqrt((dblFFTreal(intStartCarBin + intCtr) ^ 2) + _
                          (dblFFTimag(intStartCarBin + intCtr) ^ 2))
            Next

            intDataPtr += 2 * SampPerSym

        Next

    End Sub

    Public Function TrackSymbolCorr1Car(ByRef intPtr As Integer, ByRef dblI() As Double, ByRef dblQ() As Double, _
                                         ByRef intSampPerSym As Integer, ByVal intCarBin As Integer) As Integer

        ' *** This subroutine attempts to phase lock around a bin by
        ' *** testing for the maximum correlation between a set of windows 
        ' *** centered on sliding sample phases.  This maintains timing
        ' *** synchronization by compensating for clock rate differences.

        Dim dblTestPhase, dblPhaseStep As Double
        Dim dblCorrelation As Double
        Dim dblCurrentPhase(0), dblCurMag(0) As Double
        Dim intMaxCorrelationPtr As Integer
        Dim dblMaxCorr As Double

        dblPhaseStep = (intCarBin * Math.PI / (SampPerSym \ 2))

        Try

            ' *** First we establish the "correct" reference phase.

            SoftPSKDecode(dblI, dblQ, SampPerSym, intPtr, intCarBin, intCarBin, dblCurrentPhase, dblCurMag)

            dblMaxCorr = 0

            ' Three window positions are tried: one sample early, on time and one sample late. The
            ' position with the largest correlation magnitude wins, and ties keep the earlier one.
            ' If all correlations are zero, no shift is made.
            For intCorrelationPtr = -1 To 1

                ' *** Take a sinusoid with the specified carrier phase and frequency, 
                ' *** center it on the current reference point +/- delta and compute
                ' *** the vector inner product of the sample buffer and the
                ' *** sinusoid.  We will examine the resulting correlation
                ' *** for a range of sinusoid phases to find the best symbol
                ' *** phase point.

                dblCorrelation = 0
                dblTestPhase = dblCurrentPhase(0)

                For intCtr = 0 To SampPerSym - 1

                    dblCorrelation += Math.Sin(dblTestPhase) * dblRRCosWindow(intCtr) * dblI(intCtr + intPtr + intCorrelationPtr)
                    dblCorrelation += Math.Cos(dblTestPhase) * dblRRCosWindow(intCtr) * dblQ(intCtr + intPtr + intCorrelationPtr)

                    dblTestPhase += dblPhaseStep

                    ' Sin and Cos are periodic, so this wrap affects precision only, not the
                    ' result.
                    If dblTestPhase > 2 * Math.PI Then
                        dblTestPhase -= 2 * Math.PI
                    End If

                Next

                If Math.Abs(dblCorrelation) > dblMaxCorr Then
                    dblMaxCorr = Math.Abs(dblCorrelation)
                    intMaxCorrelationPtr = intCorrelationPtr
                End If

            Next

            ' This reads samples intPtr - 1 through intPtr + SampPerSym. If any are missing, the
            ' Catch returns 0 and leaves intPtr unmoved.
            intPtr += intMaxCorrelationPtr

            stcConnectedCall.intTotalTrackOffset += intMaxCorrelationPtr
            Return intMaxCorrelationPtr

        Catch
            Return (0)
        End Try

    End Function

    Public Function TrackSymbolCorrAllCar(ByRef intPtr As Integer, ByRef dblI() As Double, ByRef dblQ() As Double, _
            ByRef intSampPerSym As Integer, ByVal dblPhase() As Double, ByVal intStartCarBin As Integer, _
            ByVal intNumOfCar As Integer) As Integer

        ' *** This subroutine attempts to phase lock around multiple sinusoids
        ' *** at once. 

        Dim dblCarriersI(SampPerSym - 1), dblCarriersQ(SampPerSym - 1) As Double
        Dim dblCarriersIOut(SampPerSym - 1), dblCarriersQOut(SampPerSym - 1) As Double
        Dim dblCorrelation As Double
        Dim intMaxCorrelationPtr As Integer
        Dim dblMaxCorr As Double

        For intCarBin = 0 To intNumOfCar - 1
            ' Each carrier becomes a unit phasor at its measured phase in its bin. The transform
            ' below turns them into a one-symbol reference waveform.
            dblCarriersI(intStartCarBin + (2 * intCarBin)) = Math.Cos(dblPhase(intCarBin))
            dblCarriersQ(intStartCarBin + (2 * intCarBin)) = Math.Sin(dblPhase(intCarBin))
        Next

        ' *** Adjust window by +/- sample to use a 1-sample slide.  This is horrifically unstable.
        ' *** Do not use oversampled windows with a multi-carrier system.  It cannot be locked
        ' *** for more than two symbols.  I suppose if we found the center carrier at an
        ' *** extremal via DDS we could possibly lock the system up.
        ' ***

        Dim objFFT As New WMFFT

        objFFT.FourierTransform(SampPerSym, dblCarriersI, dblCarriersQ, dblCarriersIOut, dblCarriersQOut, True)

        dblMaxCorr = 0

        For intCorrelationPtr = -1 To 1

            ' *** Take a sinusoid with the specified carrier phase and frequency, 
            ' *** center it on the current reference point +/- delta and compute
            ' *** the vector inner product of the sample buffer and the
            ' *** sinusoid.  We will examine the resulting correlation
            ' *** for a range of sinusoid phases to find the best symbol
            ' *** phase point.

            dblCorrelation = 0

            For intCtr = 0 To SampPerSym - 1

                ' Unlike the single-carrier version there is no Catch here. The caller must
                ' provide samples intPtr - 1 through intPtr + SampPerSym.
                dblCorrelation += dblCarriersIOut(intCtr) * dblRRCosWindow(intCtr) * dblI(intCtr + intPtr + intCorrelationPtr)
                dblCorrelation += dblCarriersQOut(intCtr) * dblRRCosWindow(intCtr) * dblQ(intCtr + intPtr + intCorrelationPtr)

            Next

            If Math.Abs(dblCorrelation) > dblMaxCorr Then
                dblMaxCorr = Math.Abs(dblCorrelation)
                intMaxCorrelationPtr = intCorrelationPtr
            End If

        Next

        intPtr = intPtr + intMaxCorrelationPtr

        Return intMaxCorrelationPtr

    End Function

    Private Function ExtractEnvelope(ByRef intPtr As Integer, ByRef dblI() As Double, ByRef dblQ() As Double) As Integer

        Dim dblMeanPower As Double = 1000000
        Dim dblTestPower As Double
        Dim dblPeakPower As Double
        Dim intPeakPowerLoc As Integer
        Dim dblFilteredI() As Double = {}
        Dim dblFilteredQ() As Double = {}

        ' *** Now we want to extract the envelope from the Hilbert components
        ' *** We want to apply a narrow BPF to extract the PSK peak cluster,
        ' *** that's probably best.  Let's find it and center it.  We will
        ' *** use a cluster amplitude voting algorithm to find the center
        ' *** of the peak.

        FIRbp1125(dblI, dblFilteredI, 1024)
        FIRbp1125(dblQ, dblFilteredQ, 1024)

        ' The filters cover only the first 1024 samples of each array. The location found is an
        ' index into that filtered output.
        For intCtr = 0 To dblFilteredI.Length - 1
            dblTestPower = Math.Sqrt((dblFilteredI(intCtr) ^ 2) + (dblFilteredQ(intCtr) ^ 2))
            If dblTestPower > dblPeakPower Then
                dblPeakPower = dblTestPower
                intPeakPowerLoc = intCtr
            End If
        Next

        ' The comparison sample is 64 samples after the peak, or 64 before when that would run
        ' past 1024.
        If intPeakPowerLoc + 64 < 1024 Then
            dblMeanPower = Math.Sqrt((dblFilteredI(intPeakPowerLoc + 64) ^ 2) + (dblFilteredQ(intPeakPowerLoc + 64) ^ 2))
        Else : dblMeanPower = Math.Sqrt((dblFilteredI(intPeakPowerLoc - 64) ^ 2) + (dblFilteredQ(intPeakPowerLoc - 64) ^ 2))
        End If

        ' This removes the filter delay described in FIRbp1125. A peak within the first Length - 1
        ' samples becomes negative, and the caller treats that as "not found".
        intPeakPowerLoc = intPeakPowerLoc - (dblBP1125x257FIRcoeff.Length - 1)

        ' The peak must stand out from the comparison sample by more than 40%. For example, a peak
        ' of 100 against 50 gives 0.5 and passes. An all-zero input gives 0 / 0 = NaN, which fails
        ' the test and returns -1.
        If (dblPeakPower - dblMeanPower) / dblPeakPower > 0.4 Then
            Return (intPeakPowerLoc)
        End If

        Return (-1)

    End Function

    Public Function AcquireCoarseSymbolFraming( _
                ByRef intPtr As Integer, _
                ByRef dblI() As Double, _
                ByRef dblQ() As Double, _
                ByRef dblNCOCorrection As Double) As Boolean

        Dim intPeakSampleLoc As Integer

        intPeakSampleLoc = ExtractEnvelope(intPtr, dblI, dblQ)

        If intPeakSampleLoc < 0 Then
            Return (False)
        Else
            intPtr = intPtr + (intPeakSampleLoc - 64)
        End If

        ' This is the symbol timing reference. The NCO correction scales the average pilot phase
        ' error, which is in radians.
        intPtrAtSymbolSync = intPtr

        ' *** Estimate phase error at the pilot...
        dblNCOCorrection = 14.92 * ComputeAvgPhaseErrorPilot(intPtr, dblI, dblQ, 8)

        Return (True)

    End Function

    Public Function AcquireFrameType4FSK(ByRef intPtr As Integer, _
                    ByRef dblI() As Double, _
                    ByRef dblQ() As Double, _
                    ByVal intPilot As Integer) As Integer

        ' *** Locates a 4FSK frame on the intPilot carrier, returns
        ' *** Frametype ID code or <0 if error.

        Dim intPointerTemp As Integer

        Dim dblIncr As Double
        Dim intTotalOffset As Integer
        Dim intFrameType As Integer

        Dim dblPreviousPhases(0), dblCurrentPhases(0) As Double


        Dim dblPhaseRef, dblPhaseDelta As Double

        Dim FSKSymbols(15) As Double

        intPointerTemp = intPtr

        dblPhaseDelta = intPilot * Math.PI / (SampPerSym \ 2)

        Try

            ' *** We need to get the first symbol off...

            If intPtr + SampPerSym > dblI.Length Then
                ' Return codes are: frame type 0 or more on success, -1 when the decode distance
                ' is 2 or more, -2 when no phase match is found in the search span or an exception
                ' occurs, and -3 when samples run out.
                Return (-3)
            End If

            SoftPSKDecode(dblI, dblQ, SampPerSym, intPointerTemp, intPilot, intPilot, dblPreviousPhases, dblCurrentPhases)
            dblPhaseRef = dblPreviousPhases(0)
            ' This holds only the latest tracking step (-1, 0 or +1), which is the shift the next
            ' phase difference must undo.
            intTotalOffset = TrackSymbolCorr1Car(intPointerTemp, dblI, dblQ, SampPerSym, intPilot)
            intPointerTemp = intPointerTemp + SampPerSym

            Do
                ' *** Examine symbols, look for a return to the reference phase
                ' *** This is basically a 1/2-symbol acquisition system based on
                ' *** the coarse time synchronization we establish early in the
                ' *** Leader tone this acquisition algorithm can be relatively slopply
                ' *** to run fast inside the demodulator and save CPU load as
                ' *** we screen out Robust-128 frames.

                If intPointerTemp + (SampPerSym + 1) > dblI.Length Then
                    ' The +1 covers the late sample the tracking correlation reads.
                    Return (-3)
                End If

                SoftPSKDecode(dblI, dblQ, SampPerSym, intPointerTemp, intPilot, intPilot, dblPreviousPhases, dblCurrentPhases)
                dblIncr = (dblPhaseRef - dblPreviousPhases(0)) - (intTotalOffset * dblPhaseDelta)
                If dblIncr < -Math.PI Then
                    dblIncr += 2 * Math.PI
                ElseIf dblIncr > Math.PI Then
                    dblIncr -= 2 * Math.PI
                End If
                dblPhaseRef = dblPreviousPhases(0)
                intTotalOffset = TrackSymbolCorr1Car(intPointerTemp, dblI, dblQ, SampPerSym, intPilot)
                intPointerTemp = intPointerTemp + SampPerSym

                ' A phase change within plus or minus 0.4 pi of zero counts as a return to the
                ' reference phase.
                If dblIncr < (0.4 * Math.PI) And dblIncr > (-0.4 * Math.PI) Then

                    ' *** We found a 1/2-cycle or reference symbol phase correlation...
                    ' *** Demodulate 4 FSK symbols.  Start at current location...

                    If intPointerTemp + (8 * SampPerSym) > dblI.Length Then
                        ' This covers 4 FSK symbols of two symbol periods each.
                        Return (-3)
                    End If


                    DemodPilot4FSKSymbols(intPointerTemp, dblI, dblQ, 4, FSKSymbols)
                    ' intPtr moves only here, past the frame-type symbols. Every failure return
                    ' leaves it unchanged.
                    intPtr = intPointerTemp

                    intFrameType = SoftExHammDecode(FSKSymbols, dblDecodeDistance)

                    If dblDecodeDistance < 2 Then
                        If Globals.WMCB.WMDebugLog Then WMLogs.WriteDebug("[AcquireFrameType4FSK] Frame type: " & intFrameType.ToString _
                                  & " @ " & intPtr.ToString & " Hamming distance= " & _
                                  Format(dblDecodeDistance, "0.00"))
                        intPtrAtFrameSync = intPtr
                        Return (intFrameType)
                    End If

                    Return (-1)

                End If

                ' This limit is an absolute index into dblI, not a distance from where the search
                ' began.
                If intPointerTemp > 128 * (intLeaderLength + 16 + 8) Then
                    Return (-2)
                End If

            Loop


        Catch
            Return (-2)
        End Try

    End Function

    Public Function ComputeAvgPhaseErrorPilot(ByRef intPtr As Integer, _
                                                ByRef dblI() As Double, _
                                                ByRef dblQ() As Double, _
                                                ByVal intMaxSymbolCnt As Integer) As Double

        Dim dblPhaseAvgError, dblRemainder, dblDeltaPhase As Double
        Dim intNumOfSymbols As Integer
        Dim intPointer As Integer
        Dim intGoodIncrements As Integer
        Dim dblPreviousPhases(0), dblCurrentPhases(0), dblCurMag(0) As Double
        Dim dblIncr As Double

        intNumOfSymbols = Math.Min(intMaxSymbolCnt, Math.Floor((dblI.Length - intPtr) / SampPerSym))
        dblPhaseAvgError = 0
        ' The measurement uses the pilot symbols that start at the sync point intPtr.
        intPointer = intPtr

        ' Differences are rounded to the nearest multiple of pi. Only remainders under pi / 4
        ' count toward the average.
        dblDeltaPhase = Math.PI    ' *** This assumes pi shift BPSK for now...

        ' Fewer than 2 symbols give no phase difference, so there is no estimate.
        If intNumOfSymbols < 2 Then
            Return (0)
        End If

        For intSymbolCtr = 0 To intNumOfSymbols - 1

            If intSymbolCtr = 0 Then
                SoftPSKDecode(dblI, dblQ, SampPerSym, intPointer, 12, 12, dblPreviousPhases, dblCurMag)
            Else
                SoftPSKDecode(dblI, dblQ, SampPerSym, intPointer, 12, 12, dblCurrentPhases, dblCurMag)
                dblIncr = dblPreviousPhases(0) - dblCurrentPhases(0)
                dblPreviousPhases(0) = dblCurrentPhases(0)

                If dblIncr > Math.PI Then
                    dblIncr = dblIncr - (2 * Math.PI)
                ElseIf dblIncr < -Math.PI Then
                    dblIncr = dblIncr + (2 * Math.PI)
                End If

                dblRemainder = dblIncr - (Math.Round(dblIncr / dblDeltaPhase) * dblDeltaPhase)

                ' *** Reject mis-symbol detection on missed symbols.

                If Math.Abs(dblRemainder) < (0.25 * dblDeltaPhase) Then
                    dblPhaseAvgError += dblRemainder
                    intGoodIncrements += 1
                End If

            End If

            intPointer = intPointer + SampPerSym

        Next

        If intGoodIncrements > 0 Then

            ' *** We return a weighted average of the phase error.  
            ' *** For intGoodIncrements > 1 we should really LSQ-fit to the measured
            ' *** results across the correct number of intervals.

            Dim dblAvgError As Double = dblPhaseAvgError / intGoodIncrements

            ' *** Screen off large outputs that can be caused by erroneous carrier detection
            ' *** on pure noise

            If Math.Abs(dblAvgError) > (0.25 * dblDeltaPhase) Then
                ' This returns 0 when no difference passed, or when the average exceeds a quarter
                ' of the phase step.
                Return (0)
            End If

            Return (dblAvgError)

        Else
            Return (0)
        End If

    End Function

    Public Function ComputeAvgPhaseError1113(ByRef intPtr As Integer, _
                                                ByRef dblI() As Double, _
                                                ByRef dblQ() As Double, _
                                                ByVal intMaxSymbolCnt As Integer, _
                                                ByVal intPhases As Integer) As Double

        Dim dblPhaseAvgError, dblRemainder, dblDeltaPhase As Double
        Dim intNumOfSymbols As Integer
        Dim intPointer As Integer
        Dim intGoodIncrements As Integer
        Dim dblPreviousPhases(0), dblCurrentPhases(0), dblCurMag(0) As Double
        Dim dblIncr As Double

        intNumOfSymbols = Math.Min(intMaxSymbolCnt, Math.Floor((dblI.Length - intPtr) / SampPerSym))
        dblPhaseAvgError = 0

        ' This is the phase step for intPhases states. For example, 4 gives pi / 2, with a
        ' tolerance of pi / 8, and 2 gives pi.
        dblDeltaPhase = Math.PI / (intPhases / 2)

        If intNumOfSymbols < 2 Then
            Return (0)
        End If

        ' Bins 11 and 13 are each measured from intPtr. Their errors are pooled into one average.
        For intTargetCar = 0 To 2 Step 2

            intPointer = intPtr

            For intSymbolCtr = 0 To intNumOfSymbols - 1

                If intSymbolCtr = 0 Then
                    SoftPSKDecode(dblI, dblQ, SampPerSym, intPointer, 11 + intTargetCar, 11 + intTargetCar, dblPreviousPhases, dblCurMag)
                Else
                    SoftPSKDecode(dblI, dblQ, SampPerSym, intPointer, 11 + intTargetCar, 11 + intTargetCar, dblCurrentPhases, dblCurMag)
                    dblIncr = dblPreviousPhases(0) - dblCurrentPhases(0)
                    dblPreviousPhases(0) = dblCurrentPhases(0)

                    If dblIncr > Math.PI Then
                        dblIncr = dblIncr - (2 * Math.PI)
                    ElseIf dblIncr < -Math.PI Then
                        dblIncr = dblIncr + (2 * Math.PI)
                    End If

                    dblRemainder = dblIncr - (Math.Round(dblIncr / dblDeltaPhase) * dblDeltaPhase)

                    ' *** Reject mis-symbol detection on missed symbols.

                    If Math.Abs(dblRemainder) < (0.25 * dblDeltaPhase) Then
                        dblPhaseAvgError += dblRemainder
                        intGoodIncrements += 1
                    End If

                End If

                intPointer = intPointer + SampPerSym

            Next

        Next

        If intGoodIncrements > 0 Then

            ' *** We return a weighted average of the phase error.  
            ' *** For intGoodIncrements > 1 we should really LSQ-fit to the measured
            ' *** results across the correct number of intervals.

            Dim dblAvgError As Double = dblPhaseAvgError / intGoodIncrements

            ' *** Screen off large outputs that can be caused by erroneous carrier detection
            ' *** on pure noise

            If Math.Abs(dblAvgError) > (0.25 * dblDeltaPhase) Then
                Return (0)
            End If

            Return (dblAvgError)

        Else
            Return (0)
        End If

    End Function

    Private Sub BusyDetect(ByRef dblRF() As Double, ByRef dblIF() As Double)

        ' *** This subroutine processes the results of the last FFT to determine if the frequency
        ' *** spectrum is busy.  The average and peak powers within the WINMOR band are compared
        ' *** to computed average and peak powers.  If the band appears active we return an 11 dB
        ' *** higher SNR to force a positive PTT input to the sound card.  An algorithm to detect
        ' *** holes in the band to enable a split spectrum mode potentially.

        Static dblBusyDetect As Double = 0
        Static dblTempAvePwr As Double = 0
        Static dblCurPwr As Double = 0

        Dim dblTempAve As Double
        Dim dblPower As Double
        Dim intPeakBin As Integer
        Dim intLowerLimit, intUpperLimit As Integer

        Dim intBinCtr As Integer
        Dim dblTestPower As Double
        Dim dblTau As Double = 0.05  ' *** The integration time constant is about 10 seconds...

        Dim stcStatusMsg As Status
        Const intBusyDebounceTime As Integer = 3000

        stcStatusMsg.ControlName = "lblBusy"

        ' *** Return a false "not busy detect" if the modem is running
        ' *** We detect our own modem if the internal busy detect is turned on!

        If enmWINMORState <> ConnectionState.Disconnected Then
            ' While in any state other than Disconnected, the status is forced to clear and the
            ' statistics below are left untouched, so the modem's own signal is not counted.
            stcStatusMsg.BackColor = System.Drawing.SystemColors.Control
            queTNCStatus.Enqueue(stcStatusMsg)
            intBusy = 0
            Exit Sub
        End If

        ' *** Next, compute the power in the desired bins, track the peak in the passband
        ' *** and also the average.  

        Select Case Globals.WMCB.Bandwidth
            ' These are bin limits for the 1024-point FFT. Any other bandwidth leaves both limits
            ' at 0. The peak bin then stays 0 and the routine exits without updating.
            Case 500
                intLowerLimit = 105
                intUpperLimit = 151
            Case 1600
                intLowerLimit = 58
                intUpperLimit = 198
        End Select

        For intBinCtr = intLowerLimit To intUpperLimit

            ' *** Compute power spectral level in a bin
            dblTestPower = (dblRF(intBinCtr) ^ 2) + (dblIF(intBinCtr) ^ 2)

            ' *** If this is the largest power found since we started testing, save it
            If dblTestPower > dblPower Then
                dblPower = dblTestPower
                intPeakBin = intBinCtr
            End If

            ' *** Retain the total power in the measurement
            dblTempAve += Math.Sqrt(dblTestPower)

        Next

        ' *** Do some error checking...
        If intPeakBin = 0 Then

            ' *** If the peak power is still zero, this means that we didn't see any power during
            ' *** the integration period.  Bail out...
            Exit Sub

        End If

        ' *** OK, the next task is to find the best 5-bin CNR test stat for the measured bin

        dblPower = Math.Sqrt(dblPower)
        ' The peak and its two neighbours on each side form the signal sum, as magnitudes.
        dblPower += Math.Sqrt((dblRF(intPeakBin - 2) ^ 2) + (dblIF(intPeakBin - 2) ^ 2))
        dblPower += Math.Sqrt((dblRF(intPeakBin - 1) ^ 2) + (dblIF(intPeakBin - 1) ^ 2))
        dblPower += Math.Sqrt((dblRF(intPeakBin + 1) ^ 2) + (dblIF(intPeakBin + 1) ^ 2))
        dblPower += Math.Sqrt((dblRF(intPeakBin + 2) ^ 2) + (dblIF(intPeakBin + 2) ^ 2))

        ' *** Now we modify the total power by subtracting off the measurement 
        dblTempAve = Math.Max(1000, (dblTempAve - dblPower) / (intUpperLimit - intLowerLimit - 5))

        ' *** Perform the running average of the test statistics
        dblBusyDetect = (1 - dblTau) * dblBusyDetect + dblTau * (dblPower / dblTempAve)
        ' Both running averages give each new value a weight of 5%. The level average has a floor
        ' of 1000, so a quiet band cannot drive the ratio to extreme values.
        dblTempAvePwr = 0.95 * dblTempAvePwr + 0.05 * dblTempAve

        ' *** Save the current power.  This signal COULD be normalized to improve the
        ' *** waterfall display performance (sensitive to low). 

        dblCurPwr = dblTempAve

        ' *** Compare the measured CNR to a threshold to determine if the channel is occupied

        If dblBusyDetect > 11 Then

            ' *** If we are not busy then this is the detect threshold (this should be adjustable)
            ' *** Yellow alert if channel is busy.
            ' *** Only queue up a new event if we have made a state change
            stcStatusMsg.BackColor = System.Drawing.Color.LightSalmon
            ' This is "N": the averaged peak-to-average ratio has exceeded 11.
            stcStatusMsg.Text = "Busy (N)"
            queTNCStatus.Enqueue(stcStatusMsg)

            intBusy = 1
            dttLastBusy = Now
        ElseIf dblCurPwr / dblTempAvePwr > 2 Or dblCurPwr / dblTempAvePwr < (1 / 2) Then
            ' *** Detect a significant power change as well
            stcStatusMsg.BackColor = System.Drawing.Color.LightSalmon
            ' This is "W": the current level is more than twice, or less than half, its running
            ' average.
            stcStatusMsg.Text = "Busy (W)"
            queTNCStatus.Enqueue(stcStatusMsg)

            intBusy = 2
            dttLastBusy = Now
        Else
            ' Clear is reported only 3000 ms after the last busy detection. Until then the
            ' previous status stands.
            If Now.Subtract(dttLastBusy).TotalMilliseconds > intBusyDebounceTime Then
                ' *** light green on no change or if we have been idle for more than
                ' *** intBusyDebounceTimems.
                stcStatusMsg.BackColor = System.Drawing.Color.LightGreen
                stcStatusMsg.Text = "Channel Clear"
                queTNCStatus.Enqueue(stcStatusMsg)
                intBusy = 0
                dttLastClear = Now
            End If
        End If

    End Sub

    Private Sub FIRbp1125(ByRef dblIn() As Double, ByRef dblOut() As Double, ByVal intMaxSamples As Integer)

        ' *** Bandpass filter with passband at 1125 Hz
        ' *** 0 - 3.75, 5 - 6.25, 8.75 - 12 kHz stopbands
        ' *** 0.0054 dB loss, -32.3 dB 3.75-5kHz
        ' *** >71 dB loss 8.875-12kHz
        ' *** Filter is symmetric - 257 coeffs (intPhases)

        Dim intModFilterLen As Integer = 2 * dblBP1125x257FIRcoeff.Length - 1
        ' This is a ring buffer of 2 * Length - 1 samples. It is local, so each call starts from
        ' zeros and the first outputs are start-up transient.
        Dim dblLongIn(intModFilterLen - 1) As Double
        Dim intNumOfSamples, intSampleCtr, intInPtr As Integer

        intInPtr = 0

        intNumOfSamples = Math.Min(intMaxSamples, dblIn.Length)

        ' The output is reallocated on every call and holds at most intMaxSamples values.
        ReDim dblOut(intNumOfSamples - 1)

        For intSampleCtr = 0 To dblOut.Length - 1

            dblLongIn(intInPtr) = dblIn(intSampleCtr)

            For intfiltpts = 0 To dblBP1125x257FIRcoeff.Length - 1

                If intfiltpts <> dblBP1125x257FIRcoeff.Length - 1 Then
                    ' The kernel is stored as one half of a symmetric filter. Taps before the last
                    ' one each multiply a pair of samples, one on each side of the centre. The
                    ' last entry is the centre tap and is applied once, so every output lags its
                    ' input by Length - 1 samples.
                    dblOut(intSampleCtr) += dblBP1125x257FIRcoeff(intfiltpts) * _
                        (dblLongIn((intInPtr + intModFilterLen - intfiltpts) Mod intModFilterLen) + _
                    dblLongIn((intInPtr + 1 + intfiltpts) Mod intModFilterLen))
                Else : dblOut(intSampleCtr) += dblBP1125x257FIRcoeff(intfiltpts) * dblLongIn((intInPtr + 1 + intfiltpts) Mod intModFilterLen)
                End If

            Next

            ' The ring pointer advances once per sample and wraps at the buffer length.
            intInPtr = ((intInPtr + 1) Mod intModFilterLen)

        Next

    End Sub

    Public Sub New()
        ' *** This triggers ONCE when the buffer is allocated the first time...
        ' *** so I set the initial reference state here.
        ' *** Recompute the raised-cosine windowing function for a slide of
        ' *** 0 - 127 samples in steps of 1.
        For intCtr As Integer = 0 To SampPerSym - 1
            ' This is a sine window that is 0 at both ends and 1 near the centre. For example,
            ' with 128 points, n = 0 and n = 127 both give 0.
            dblRRCosWindow(intCtr) = Math.Sin(intCtr * Math.PI / (SampPerSym - 1))
        Next
    End Sub

End Class
