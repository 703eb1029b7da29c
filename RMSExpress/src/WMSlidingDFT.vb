Public Class WMSlidingDFT

    Private dblCombSamples() As Double  'Previous samples buffer for comb filter
    Private intCombSamplePtr As Integer  'Buffer pointer

    ''' <summary>
    ''' Initialize must run first. The output is the input minus the sample from intSize calls
    ''' earlier, which stays zero until the buffer has filled once.
    ''' </summary>
    Public Function Comb(ByVal dblNewSample As Double) As Double

        ' Comb filter: difference between the new sample and the sample delayed by the buffer length.

        Dim dblCurSample As Double  'Current sample
        dblCurSample = dblNewSample - dblCombSamples(intCombSamplePtr)  'Comb filter on input sample (difference with delayed sample)
        dblCombSamples(intCombSamplePtr) = dblNewSample  'Update the history buffer
        intCombSamplePtr = intCombSamplePtr + 1  'Update the history buffer pointer
        If intCombSamplePtr > dblCombSamples.Length - 1 Then intCombSamplePtr = 0  'Wrap around
        Return dblCurSample  'Return the new result

    End Function

    Public Sub ComplexResonator(ByVal dblNewSample As Double, ByVal intN As Integer, ByVal intM As Integer, ByRef dblMag As Double, ByRef dblAngle As Double)

        Dim realPart As Double  'Real part of output phasor
        Dim imagPart As Double  'Imaginary part of output phasor

        'Calculate updated magnitude and angle

        realPart = dblMag * Math.Cos(dblAngle) + dblNewSample
        imagPart = dblMag * Math.Sin(dblAngle)

        dblMag = Math.Sqrt(Math.Pow(realPart, 2) + Math.Pow(imagPart, 2))

        ' With both parts zero, the angle becomes -pi/2, which does no harm because dblMag is
        ' zero.
        If realPart = 0 Then
            If imagPart > 0 Then
                dblAngle = Math.PI / 2
            Else
                dblAngle = -Math.PI / 2
            End If
        Else
            dblAngle = Math.Atan2(imagPart, realPart)
        End If

        ' Advances the phase by one bin step. For example, N = 64 and M = 8 adds pi/4 per sample.
        ' intN must be nonzero.
        dblAngle = dblAngle + 2 * Math.PI * intM / intN  'Rotate
        If dblAngle > (2 * Math.PI) Then dblAngle = dblAngle - 2 * Math.PI

    End Sub

    Public Sub Initialize(ByVal intSize As Integer)

        ReDim dblCombSamples(intSize - 1)
        intCombSamplePtr = 0

    End Sub

End Class
