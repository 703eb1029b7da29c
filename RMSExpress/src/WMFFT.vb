Option Compare Text
Option Explicit On

''' <summary>
''' Complex Fourier transform of N points (a power of two: 128, 256 and 1024 are used). The inputs
''' are left unchanged; the forward transform is unscaled and the inverse is scaled by 1/N, so one
''' after the other gives the input back.
''' </summary>
Public Class WMFFT

    Public Sub FourierTransform(ByVal intN As Integer, ByVal dblRealIn() As Double, ByVal dblImagIn() As Double, ByVal dblRealOut() As Double, ByVal dblImagOut() As Double, Optional ByVal blnInverse As Boolean = False)
        Dim intBits As Integer = CInt(Math.Log(intN, 2))
        ' Bit-reversed copy of the input.
        For intIndex As Integer = 0 To intN - 1
            Dim intReversed As Integer = 0
            For intBit As Integer = 0 To intBits - 1
                If (intIndex And (1 << intBit)) <> 0 Then intReversed = intReversed Or (1 << (intBits - 1 - intBit))
            Next
            dblRealOut(intReversed) = dblRealIn(intIndex)
            dblImagOut(intReversed) = dblImagIn(intIndex)
        Next
        ' Butterflies, doubling the block size each pass.
        Dim dblSign As Double = If(blnInverse, 1.0, -1.0)
        Dim intSize As Integer = 2
        While intSize <= intN
            Dim dblStep As Double = dblSign * 2 * Math.PI / intSize
            For intStart As Integer = 0 To intN - 1 Step intSize
                For intK As Integer = 0 To intSize \ 2 - 1
                    Dim dblCos As Double = Math.Cos(dblStep * intK)
                    Dim dblSin As Double = Math.Sin(dblStep * intK)
                    Dim intEven As Integer = intStart + intK
                    Dim intOdd As Integer = intEven + intSize \ 2
                    Dim dblRe As Double = dblRealOut(intOdd) * dblCos - dblImagOut(intOdd) * dblSin
                    Dim dblIm As Double = dblRealOut(intOdd) * dblSin + dblImagOut(intOdd) * dblCos
                    dblRealOut(intOdd) = dblRealOut(intEven) - dblRe
                    dblImagOut(intOdd) = dblImagOut(intEven) - dblIm
                    dblRealOut(intEven) += dblRe
                    dblImagOut(intEven) += dblIm
                Next
            Next
            intSize *= 2
        End While
        If blnInverse Then
            For intIndex As Integer = 0 To intN - 1
                dblRealOut(intIndex) /= intN
                dblImagOut(intIndex) /= intN
            Next
        End If
    End Sub

End Class
