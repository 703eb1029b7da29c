Option Compare Text
Option Explicit On

''' <summary>Writes 16-bit PCM sample bytes as a RIFF (WAV) file or stream.</summary>
Public Class WMWaveTools

    Public Sub WriteRIFF(ByVal strFileName As String, ByVal intSampleRate As Integer, ByVal intBitsPerSample As Integer, ByRef bytSamples() As Byte)
        Throw New NotImplementedException("WMWaveTools.WriteRIFF")
    End Sub

    Public Function WriteRIFFStream(ByRef objStream As IO.MemoryStream, ByVal intSampleRate As Integer, ByVal intBitsPerSample As Integer, ByRef bytSamples() As Byte) As Boolean
        Throw New NotImplementedException("WMWaveTools.WriteRIFFStream")
    End Function

End Class
