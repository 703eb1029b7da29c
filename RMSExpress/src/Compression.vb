Imports System.Runtime.InteropServices

Public Class Compression

    ''' <summary>
    ''' Passing the first element ByRef hands the native routine the start of each array. Both
    ''' routines return the number of bytes written.
    ''' </summary>
    Public Declare Function EncodeArray Lib "netlzh32.dll" ( _
           ByRef bytInput As Byte, _
           ByRef bytOutput As Byte, _
           ByVal intInputSize As Integer, _
           ByVal intOutputSize As Integer, _
           ByVal bCRC As Short) As Integer

    Public Declare Function DecodeArray Lib "netlzh32.dll" ( _
           ByRef bytInput As Byte, _
           ByRef bytOutput As Byte, _
           ByVal intInputSize As Integer, _
           ByVal intOutputSize As Integer, _
           ByVal bCRC As Short) As Integer

    ''' <summary>
    ''' Decompresses into a buffer of 1000001 elements and tells the routine it may use 1000000
    ''' bytes. The result is then cut to the returned length. Any exception, including one from an
    ''' empty input array, shows a message box and returns False.
    ''' </summary>
    Public Function Decompress(ByVal bCRC As Boolean, ByRef bytCompressed() As Byte, ByRef bytUncompressed() As Byte) As Boolean
        Try
            Dim intCompressedSize As Integer
            Dim intUncompressedSize As Integer

            intCompressedSize = bytCompressed.Length
            ReDim bytUncompressed(1000000)

            If bCRC = False Then
                ' The last argument is 0 without CRC and -1, Visual Basic's True, with it.
                intUncompressedSize = DecodeArray(bytCompressed(0), bytUncompressed(0), intCompressedSize, 1000000, 0)
            Else
                intUncompressedSize = DecodeArray(bytCompressed(0), bytUncompressed(0), intCompressedSize, 1000000, -1)
            End If

            ' A returned length of 0 gives an empty array, which the length test below rejects.
            ReDim Preserve bytUncompressed(0 To (intUncompressedSize - 1))

            ' Results shorter than 4 bytes are treated as failure.
            If bytUncompressed.Length < 4 Then
                Return False
            Else
                Return True
            End If

        Catch
            MsgBox(Err.Description, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The output buffer is the input size plus 1000. For 5000 input bytes, the array has 6001
    ''' elements and the routine is allowed 6000 bytes.
    ''' </summary>
    Public Function Compress(ByVal bCRC As Boolean, ByRef bytUncompressed() As Byte, ByRef bytCompressed() As Byte) As Boolean
        Try
            Dim intUncompressedSize As Integer
            Dim intCompressedSize As Integer

            intUncompressedSize = bytUncompressed.Length
            ReDim bytCompressed(intUncompressedSize + 1000)

            If bCRC = False Then
                intCompressedSize = EncodeArray(bytUncompressed(0), bytCompressed(0), intUncompressedSize, intUncompressedSize + 1000, 0)
            Else
                intCompressedSize = EncodeArray(bytUncompressed(0), bytCompressed(0), intUncompressedSize, intUncompressedSize + 1000, -1)
            End If

            ' The buffer is cut to the returned length, and results shorter than 4 bytes count as
            ' failure.
            ReDim Preserve bytCompressed(0 To intCompressedSize - 1)

            If bytCompressed.Length < 4 Then
                Return False
            Else
                Return True
            End If

        Catch
            MsgBox(Err.Description, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

End Class
