Option Compare Text
Option Explicit On

Imports System.IO

''' <summary>Writes mono PCM sample bytes (16-bit little-endian) as a RIFF (WAV) file or stream.</summary>
Public Class WMWaveTools

    Public Sub WriteRIFF(ByVal strFileName As String, ByVal intSampleRate As Integer, ByVal intBitsPerSample As Integer, ByRef bytSamples() As Byte)
        Using objFile As New FileStream(strFileName, FileMode.Create, FileAccess.Write)
            WriteWave(objFile, intSampleRate, intBitsPerSample, bytSamples)
        End Using
    End Sub

    ''' <summary>
    ''' Replaces what the stream held with one WAV, from position 0. A stream that was disposed
    ''' (the session and setup windows dispose it when they close) is replaced by a new one.
    ''' </summary>
    Public Function WriteRIFFStream(ByRef objStream As IO.MemoryStream, ByVal intSampleRate As Integer, ByVal intBitsPerSample As Integer, ByRef bytSamples() As Byte) As Boolean
        If objStream Is Nothing OrElse Not objStream.CanWrite Then objStream = New MemoryStream
        objStream.SetLength(0)
        WriteWave(objStream, intSampleRate, intBitsPerSample, bytSamples)
        objStream.Position = 0
        Return True
    End Function

    Private Sub WriteWave(ByVal objStream As Stream, ByVal intSampleRate As Integer, ByVal intBitsPerSample As Integer, ByVal bytSamples() As Byte)
        Dim objWriter As New BinaryWriter(objStream)
        Dim intBlockAlign As Integer = intBitsPerSample \ 8
        objWriter.Write(System.Text.Encoding.ASCII.GetBytes("RIFF"))
        objWriter.Write(36 + bytSamples.Length)
        objWriter.Write(System.Text.Encoding.ASCII.GetBytes("WAVEfmt "))
        objWriter.Write(16)
        objWriter.Write(CShort(1))                              ' PCM
        objWriter.Write(CShort(1))                              ' mono
        objWriter.Write(intSampleRate)
        objWriter.Write(intSampleRate * intBlockAlign)
        objWriter.Write(CShort(intBlockAlign))
        objWriter.Write(CShort(intBitsPerSample))
        objWriter.Write(System.Text.Encoding.ASCII.GetBytes("data"))
        objWriter.Write(bytSamples.Length)
        objWriter.Write(bytSamples)
        objWriter.Flush()
    End Sub

End Class
