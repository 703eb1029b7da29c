Option Compare Text
Option Explicit On

''' <summary>Complex Fourier transform of N points.</summary>
Public Class WMFFT

    Public Sub FourierTransform(ByVal intN As Integer, ByVal dblRealIn() As Double, ByVal dblImagIn() As Double, ByVal dblRealOut() As Double, ByVal dblImagOut() As Double, Optional ByVal blnInverse As Boolean = False)
        Throw New NotImplementedException("WMFFT.FourierTransform")
    End Sub

End Class
