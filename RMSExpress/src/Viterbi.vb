' Convolutional encoder and Viterbi decoder for a rate 1/2 code
''' <summary>
''' Rate 1/2 code with a 7-bit encoder window and 64 decoder states. GenerateMetrics must run first:
''' it fills the decode table and sets the amplitude the encoder maps symbols to.
''' </summary>
Public Class Viterbi


    ' Soft decision metric table, indexed by symbol value (0 or 1) and quantized level
    Private aryMettab(1, 255) As Integer
    Private dblSQRT2 As Double = Math.Sqrt(2)
    Private dblLog2E As Double = 1.4426950408889634
    Private intPolyA As Integer = &H6D
    Private intPolyB As Integer = &H4F
    ''' <summary>
    ''' Quantized zero level: a 0 symbol is expected near 128 - amplitude and a 1 symbol near 128 +
    ''' amplitude.
    ''' </summary>
    Private intOffset As Integer = &H80
    Private dblLn2 As Double = Math.Log(2)
    ''' <summary>
    ''' Erf(2) takes the series branch, so it does not read this field before it is set.
    ''' </summary>
    Private dblErf2 As Double = Erf(2)
    Private intEncState As Integer = 0
    Private intBitIndex As Integer = 7
    Private intAmplitude As Integer               ' Expected amplitude of voltage signal constellation (bipolar)

    ' Parity of each byte value, 256 element array
    Private bytPartab() As Byte = {0, 1, 1, 0, 1, 0, 0, 1, _
                           1, 0, 0, 1, 0, 1, 1, 0, _
                           1, 0, 0, 1, 0, 1, 1, 0, _
                           0, 1, 1, 0, 1, 0, 0, 1, _
                           1, 0, 0, 1, 0, 1, 1, 0, _
                           0, 1, 1, 0, 1, 0, 0, 1, _
                           0, 1, 1, 0, 1, 0, 0, 1, _
                           1, 0, 0, 1, 0, 1, 1, 0, _
                           1, 0, 0, 1, 0, 1, 1, 0, _
                           0, 1, 1, 0, 1, 0, 0, 1, _
                           0, 1, 1, 0, 1, 0, 0, 1, _
                           1, 0, 0, 1, 0, 1, 1, 0, _
                           0, 1, 1, 0, 1, 0, 0, 1, _
                           1, 0, 0, 1, 0, 1, 1, 0, _
                           1, 0, 0, 1, 0, 1, 1, 0, _
                           0, 1, 1, 0, 1, 0, 0, 1, _
                           1, 0, 0, 1, 0, 1, 1, 0, _
                           0, 1, 1, 0, 1, 0, 0, 1, _
                           0, 1, 1, 0, 1, 0, 0, 1, _
                           1, 0, 0, 1, 0, 1, 1, 0, _
                           0, 1, 1, 0, 1, 0, 0, 1, _
                           1, 0, 0, 1, 0, 1, 1, 0, _
                           1, 0, 0, 1, 0, 1, 1, 0, _
                           0, 1, 1, 0, 1, 0, 0, 1, _
                           0, 1, 1, 0, 1, 0, 0, 1, _
                           1, 0, 0, 1, 0, 1, 1, 0, _
                           1, 0, 0, 1, 0, 1, 1, 0, _
                           0, 1, 1, 0, 1, 0, 0, 1, _
                           1, 0, 0, 1, 0, 1, 1, 0, _
                           0, 1, 1, 0, 1, 0, 0, 1, _
                           0, 1, 1, 0, 1, 0, 0, 1, _
                           1, 0, 0, 1, 0, 1, 1, 0}

    ' Branch metric index for each butterfly
    Private bytBtfIndx() As Byte = {0, 1, 3, 2, 3, 2, 0, 1, _
                                    0, 1, 3, 2, 3, 2, 0, 1, _
                                    2, 3, 1, 0, 1, 0, 2, 3, _
                                    2, 3, 1, 0, 1, 0, 2, 3}


    Public Sub ResetEncoder()
        intEncState = 0
        intBitIndex = 7
    End Sub

    Private Function Normal(ByVal dblX As Double) As Double
        Return 0.5 + 0.5 * Erf(dblX / dblSQRT2)
    End Function


    Private Function Erf(ByVal dblZ As Double) As Double
        Dim dblY As Double
        Dim dblTerm As Double
        Dim dblGnz As Double
        Dim dblSumsq As Double
        Dim intK As Integer

        ' The error function is computed via its Taylor series; beyond +/-2 it is
        ' approximated from Erf(2).

        dblSumsq = dblZ
        dblGnz = dblZ * dblZ
        dblTerm = dblZ
        dblY = 1

        ' Beyond 2 the value is interpolated toward 1 without reaching it; for z = 4 it is Erf(2)
        ' plus half the remaining gap to 1.
        If dblZ > +2 Then Return dblErf2 + (dblZ - 2) / dblZ * (1 - dblErf2)
        If dblZ < -2 Then Return -(dblErf2 + (dblZ + 2) / dblZ * (1 - dblErf2))

        ' Taylor series
        For intK = 1 To 20
            ' dblY holds k!, so each term is z^(2k+1) / (k! (2k+1)) with alternating sign.
            dblY = dblY * Math.Max(intK, 1)
            dblTerm *= dblGnz
            If intK Mod 2 = 0 Then
                dblSumsq += dblTerm / (dblY * (2 * intK + 1))
            Else
                dblSumsq -= dblTerm / (dblY * (2 * intK + 1))
            End If
        Next intK

        ' Normalize
        dblSumsq = dblSumsq * 2.0 / Math.Sqrt(Math.PI)

        Return dblSumsq
    End Function

    Private Function Log2(ByVal dblX As Double) As Double
        Return Math.Log(dblX) / dblLn2
    End Function


    Public Function GenerateMetrics(ByVal intAmp As Integer, ByVal dblSNdb As Double, _
                              ByVal dblBias As Double, ByVal intScale As Integer) As Integer

        Dim dblSigmasq, dblDenom As Double
        Dim dblNormLim, dblConstDbl0, dblConstDbl1 As Double
        Dim i As Integer                  ' Voltage bin index
        Dim dblMetric(1, 255) As Double   ' Decision metric

        intAmplitude = intAmp
        ' Example: 10 dB gives 10, noise power 0.05 and sigma about 0.224; dblSigmasq holds sigma
        ' from here on.
        dblDenom = Math.Pow(10, (dblSNdb / 10)) ' dB to linear conversion
        dblSigmasq = 0.5 / dblDenom             ' Calculate noise power
        dblSigmasq = Math.Sqrt(dblSigmasq)      ' Sigma

        ' Bin 0 is an open lower tail, covering any voltage below its upper edge. Voltages are
        ' normalized so the symbol levels sit at -1 and +1; with amplitude 100 the edge is -1.275.
        dblNormLim = ((0 - intOffset) + 0.5) / intAmp
        dblNormLim = (dblNormLim - 1) / dblSigmasq
        dblConstDbl1 = Normal(dblNormLim)

        dblNormLim = ((0 - intOffset) + 0.5) / intAmp
        dblNormLim = (dblNormLim + 1) / dblSigmasq
        dblConstDbl0 = Normal(dblNormLim)

        ' Metric is log2 of this symbol's probability over the mean of both, less the bias; it is
        ' rounded only after intScale is applied.
        dblMetric(0, 0) = Log2(2 * dblConstDbl0 / (dblConstDbl1 + dblConstDbl0)) - dblBias
        dblMetric(1, 0) = Log2(2 * dblConstDbl1 / (dblConstDbl1 + dblConstDbl0)) - dblBias

        For i = 1 To 255
            ' Probability mass of bin i, one quantization step wide, under a 1 symbol; the next
            ' pair does the same for a 0 symbol.
            dblNormLim = (((i - intOffset) + 0.5) / intAmp - 1) / dblSigmasq
            dblConstDbl1 = Normal(dblNormLim)
            dblNormLim = (((i - intOffset) - 0.5) / intAmp - 1) / dblSigmasq
            dblConstDbl1 = dblConstDbl1 - Normal(dblNormLim)

            dblNormLim = (((i - intOffset) + 0.5) / intAmp + 1) / dblSigmasq
            dblConstDbl0 = Normal(dblNormLim)

            dblNormLim = (((i - intOffset) - 0.5) / intAmp + 1) / dblSigmasq
            dblConstDbl0 = dblConstDbl0 - Normal(dblNormLim)

            dblMetric(0, i) = Log2(2 * dblConstDbl0 / (dblConstDbl1 + dblConstDbl0)) - dblBias
            dblMetric(1, i) = Log2(2 * dblConstDbl1 / (dblConstDbl1 + dblConstDbl0)) - dblBias

        Next i

        ' Floor(x + 0.5) rounds halves up. Every entry, 255 included, is written.
        Dim n As Integer = 0
        Do While (n < 256)

            ' Floor: Returns the largest integer less than or equal to the specified double-precision floating-point number
            aryMettab(0, n) = Math.Floor(dblMetric(0, n) * intScale + 0.5)
            aryMettab(1, n) = Math.Floor(dblMetric(1, n) * intScale + 0.5)

            n = n + 1

        Loop


    End Function

    ' Path metric and decision history of one decoder state
    Private Structure stcState
        ''' <summary>
        ''' Path is a register of survivor decisions, newest in bit 0; only the last 32 are kept.
        ''' </summary>
        Dim metric As Integer
        Dim path As UInt32
    End Structure


    ' Viterbi decoder
    ' * input is an array of quantized soft symbols, two symbols per data bit.
    ' * the output has (input array length \ 16) - 1 bytes
    Public Function DecodeFromSymbolBits(ByVal bytSymbolBits() As Byte) As Byte()

        Dim bytDecodeBytes() As Byte
        Dim le, met0, state0, CurIndx As Integer
        Dim intBestMetric As Integer = 0
        Dim j As Integer = 0
        Dim intByteIndex As Integer = 0
        Dim bmv(3) As Integer                  ' Branch metrics
        Dim stcBtfState(1, 63) As stcState     ' Current and next states
        Dim in0in1, intNext As Integer
        Dim tmp0, tmp1, itb As Integer

        ' Output is one byte less than the symbols cover; the last 16-symbol group is never read.
        ' The final four writes need at least 80 symbols. Example: 160 symbols give 9 bytes.
        ReDim bytDecodeBytes(((bytSymbolBits.Length) \ 16) - 2)

        ' Initialize time T=0 metrics; clear history
        CurIndx = 0
        in0in1 = 0
        intNext = 1
        j = 0
        stcBtfState(in0in1, 0).metric = 0
        ' Only state 0 starts live, matching an encoder that starts from zero; the large negative
        ' metric keeps other states off the early paths.
        For le = 1 To 63
            stcBtfState(in0in1, le).metric = -999999
        Next le

        stcBtfState(in0in1, 0).path = 0


        ' Decode one bit per pass
        For CurIndx = 0 To 8 * bytDecodeBytes.Length - 1

            ' Branch metrics for the four possible symbol pairs
            bmv(0) = aryMettab(0, bytSymbolBits(j)) + aryMettab(0, bytSymbolBits(j + 1))
            bmv(1) = aryMettab(0, bytSymbolBits(j)) + aryMettab(1, bytSymbolBits(j + 1))
            bmv(2) = aryMettab(1, bytSymbolBits(j)) + aryMettab(0, bytSymbolBits(j + 1))
            bmv(3) = aryMettab(1, bytSymbolBits(j)) + aryMettab(1, bytSymbolBits(j + 1))
            j = j + 2       '2 symbols per data bit

            ' Add-compare-select: add new branch metric to all path metrics,
            ' then select maximum, keep decisions
            For le = 0 To 31
                ' Predecessors le and le + 32 both lead to states 2le and 2le + 1. itb is the
                ' expected symbol pair from le (bit 1 first symbol, bit 0 second); the le + 32
                ' branch expects its complement, 3 Xor itb.
                itb = bytBtfIndx(le)     ' Precomputed index table
                tmp0 = stcBtfState(in0in1, le).metric + bmv(itb)
                tmp1 = stcBtfState(in0in1, le + 32).metric + bmv(3 Xor itb)
                ' Ties go to the le + 32 predecessor, recorded as a 1 decision.
                If (tmp0 > tmp1) Then   'Compare, first state
                    ' and store the highest
                    stcBtfState(intNext, (2 * le)).metric = tmp0
                    ' The decision bit is the oldest bit leaving the 6-bit state, so path bits lag
                    ' the current bit by six.
                    stcBtfState(intNext, (2 * le)).path = stcBtfState(in0in1, le).path << 1
                Else
                    stcBtfState(intNext, (2 * le)).metric = tmp1
                    stcBtfState(intNext, (2 * le)).path = (stcBtfState(in0in1, le + 32).path << 1) Or 1UI
                End If

                tmp0 = stcBtfState(in0in1, le).metric + bmv(3 Xor itb)
                tmp1 = stcBtfState(in0in1, le + 32).metric + bmv(itb)
                If (tmp0 > tmp1) Then 'Compare, second state
                    ' and store the highest
                    stcBtfState(intNext, ((2 * le) + 1)).metric = tmp0
                    stcBtfState(intNext, ((2 * le) + 1)).path = stcBtfState(in0in1, le).path << 1
                Else
                    stcBtfState(intNext, ((2 * le) + 1)).metric = tmp1
                    stcBtfState(intNext, ((2 * le) + 1)).path = (stcBtfState(in0in1, le + 32).path << 1) Or 1UI
                End If
            Next

            ' Swap histories
            If ((CurIndx And 1) > 0) Then
                in0in1 = 0
                intNext = 1
            Else
                in0in1 = 1
                intNext = 0
            End If

            If CurIndx > (bytSymbolBits.Length - 7) Then
                For le = 1 To 63 Step 2
                    stcBtfState(in0in1, le).metric = -9999999
                Next le
            End If

            ' Output the top byte of the best path
            If ((CurIndx Mod 8) = 5) And (CurIndx > 32) Then
                met0 = stcBtfState(in0in1, 0).metric
                state0 = 0
                For le = 1 To 63
                    If stcBtfState(in0in1, le).metric > met0 Then
                        met0 = stcBtfState(in0in1, le).metric
                        state0 = le
                    End If
                Next le

                ' At CurIndx = 8k + 5, path bit 0 is data bit 8k - 1, so the top byte is data byte
                ' k - 4; the first output, at CurIndx = 37, is byte 0.
                bytDecodeBytes(intByteIndex) = CByte(stcBtfState(in0in1, state0).path >> 24)

                intByteIndex = intByteIndex + 1
            End If

        Next CurIndx


        ' After the loop CurIndx is 8 times the output length, so this shifts by 6. State 0 means
        ' the last six bits were zero, so shifting in zeros leaves the path holding exactly the
        ' last four bytes; the last byte's low six bits always come out 0.
        If (CurIndx Mod 8) <> 6 Then
            stcBtfState(in0in1, 0).path = stcBtfState(in0in1, 0).path << (6 - (CurIndx Mod 8))
        End If

        ' Chain back from state 0 and output the remaining bytes
        bytDecodeBytes(intByteIndex) = CByte(stcBtfState(in0in1, 0).path >> 24)
        intByteIndex = intByteIndex + 1
        ' Shift binds tighter than And; the mask keeps CByte from overflowing on values above 255.
        bytDecodeBytes(intByteIndex) = CByte(&HFFUL And stcBtfState(in0in1, 0).path >> 16)
        intByteIndex = intByteIndex + 1
        bytDecodeBytes(intByteIndex) = CByte(&HFFUL And stcBtfState(in0in1, 0).path >> 8)
        intByteIndex = intByteIndex + 1
        bytDecodeBytes(intByteIndex) = CByte(&HFFUL And stcBtfState(in0in1, 0).path)

        intBestMetric = stcBtfState(in0in1, 0).metric


        Return bytDecodeBytes

    End Function


    ' Viterbi encoder
    ' * input is an array of bytes of data to encode.
    '   * bytData = the array of bytes to encode
    '   * blnMod = whether the symbol bits are mapped to amplitude levels
    ' * each data bit gives two symbols, one per polynomial

    Public Function EncodeBytesToSymbolBits(ByRef bytData() As Byte, Optional ByVal blnMod As Boolean = True) As Byte()

        ' Sixteen symbols per input byte and no flush bits; the encoder state always starts at
        ' zero here.
        Dim bytSymbols(bytData.Length * 16 - 1) As Byte  ' symbols from the input bytes
        Dim intSymState As Integer = 0                   ' Accumulated symbol state
        Dim i As Integer = 0                             ' index of the input byte
        Dim intBits As Integer                           ' Number of input bits
        Dim bytSymMask As Byte = 1

        '******** encode the message input

        For i = 0 To bytData.Length - 1          ' encode each byte of the message

            For intBits = 7 To 0 Step -1  ' encode 8 bits of the current byte. 7 0 -1 here means run 8 times
                intSymState = intSymState << 1
                ' Bits enter most significant first. Only the low 7 bits are read through the
                ' masks; bits shifted past bit 31 are dropped without an overflow error.
                intSymState = intSymState Or ((bytData(i) >> (intBits And 7)) And bytSymMask)

                ' Parity of the masked window is the modulo-2 sum of the taps; the polyA symbol
                ' comes first, matching the first symbol in the decoder's branch index.
                bytSymbols(i * 16 + 2 * (7 - intBits)) = bytPartab(intSymState And intPolyA)
                bytSymbols(i * 16 + 2 * (7 - intBits) + 1) = bytPartab(intSymState And intPolyB)
            Next intBits

        Next i

        ' Map symbol bits to amplitude levels around the offset
        If blnMod Then
            For i = 0 To bytSymbols.Length - 1
                ' With amplitude 100, 0 becomes 28 and 1 becomes 228. The result must fit a Byte,
                ' so amplitude must be at most 127; before GenerateMetrics it is 0 and every
                ' symbol becomes 128.
                bytSymbols(i) = intOffset - intAmplitude + 2 * intAmplitude * bytSymbols(i)
            Next i
        End If

        Return bytSymbols
    End Function


End Class
