Option Compare Text
Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Holds one message as fields plus three byte forms. bytUncompressed is the text header, body and
''' attachments. bytCompressed is that data after Compress. bytFormatted is the compressed data
''' framed into SOH/STX/EOT blocks for sending. MIME text is a separate form, converted through
''' EncodeMime and DecodeMime.
''' </summary>
Public Class Message

     ' B2F Message Format, documented in the SELSALOR Radio Email V2 Developers Specification

     ' MID: 123123123
     ' Date: RFC822 style date
     ' Type: Private
     ' From: <sender callsign>
     ' To: <callsign or address>
     ' Cc: <callsign or address>
     ' Subject: This is the subject
     ' Mbo: Mailbox source
     ' Body: nnn  ( byte size of the uncompressed body text )
     ' File: nnn Filename   ( byte count follows on )
     ' File: nnn Filename2

     ' <blank line>


     Private objCompression As New Compression
     ''' <summary>
     ''' To and Cc recipients. AddAddress and DecodeHeader normalize case, with callsigns upper and
     ''' addresses containing @ lower, while B2DecodeMessage stores them as received.
     ''' </summary>
     Private lstToAddresses As New List(Of String)
     Private lstCcAddresses As New List(Of String)
     Public Sender As String = ""
     Public Source As String

#Region " Winlink 2000 Message Properties and Variables "

     Public ReplyTo As String
     Public CMSSite As String
     Public Subject As String
     ''' <summary>
     ''' Each new instance gets a fresh ID from GetNewRandomMid; decoding replaces it with the ID
     ''' read from the message.
     ''' </summary>
     Public MessageId As String = GetNewRandomMid()
     Public Precedence As MessagePrecedence
     ''' <summary>
     ''' Assigning "00:00" converts to midnight on the earliest date, so both dates start equal to
     ''' Date.MinValue. EncodeHeader then stamps the current UTC time, and omits X-Cancel until an
     ''' expiration later than the message date is set.
     ''' </summary>
     Private dttExpirationDate As DateTime = "00:00"
     Private dttMessageDate As DateTime = "00:00"

#End Region

#Region " Message Body Variables "

     Public Body As String
     Public Header As String
     Public Mime As String

     ''' <summary>
     ''' Both byte arrays start with one element. UncompressedSize and CompressedSize treat a length
     ''' of 1 or less as not yet built and call B2AssembleMessage.
     ''' </summary>
     Private bytUncompressed() As Byte = New Byte(0) {}
     Private bytCompressed() As Byte = New Byte(0) {}
     ''' <summary>
     ''' Stays Nothing until B2FormatForBinaryTransmission runs; FormattedSize builds it on demand
     ''' with offset 0.
     ''' </summary>
     Private bytFormatted() As Byte


#End Region

#Region " Attachments "

     Public Attachments As New List(Of Attachment)

#End Region


#Region " Message ID and Version "

     ''' <summary>
     ''' Framing bytes: SOH starts the header, NUL ends the subject and offset strings, STX starts
     ''' each data block and EOT precedes the checksum byte.
     ''' </summary>
     Private Const NUL As Byte = 0
     Private Const SOH As Byte = 1
     Private Const STX As Byte = 2
     Private Const EOT As Byte = 4

#End Region


#Region " Decode State Enumeration "

     ''' <summary>
     ''' Position of B2BinaryInput within the incoming frame; it starts at GetStartOfHeader, where
     ''' only an SOH byte begins a message.
     ''' </summary>
     Private enmState As DecodeState = DecodeState.GetStartOfHeader
     Private Enum DecodeState As Integer
          GetStartOfHeader
          GetHeaderCount
          GetSubject
          GetOffset
          GetStartOfBlock
          GetBlockCount
          GetDataBlock
          GetChecksum
     End Enum

#End Region


     ''' <summary>
     ''' Strips an optional SMTP: prefix, matched in any case because of ToUpper, then lowercases
     ''' anything containing @ and uppercases a bare callsign. Example: "smtp:aaa " becomes "AAA".
     ''' Trimming happens after the prefix test, so leading spaces hide the prefix.
     ''' </summary>
     Public Sub AddAddress(ByVal strAddress As String, Optional ByVal blnCc As Boolean = False)

          If strAddress.ToUpper.StartsWith("SMTP:") Then
               strAddress = strAddress.Substring(5)
          End If

          If strAddress.IndexOf("@") <> -1 Then
               strAddress = strAddress.ToLower.Trim()
          Else
               strAddress = strAddress.ToUpper.Trim()
          End If

          If Not blnCc Then
               lstToAddresses.Add(strAddress)
          Else
               lstCcAddresses.Add(strAddress)
          End If

     End Sub


     ''' <summary>
     ''' Builds bytUncompressed as header lines, a blank line and the body, then, if there are
     ''' attachments, each image preceded by CR LF plus a final CR LF. It then compresses the whole
     ''' into bytCompressed. B2Proposal, GetMessage and the size properties depend on it; the result
     ''' is whatever Compress returns.
     ''' </summary>
     Public Function B2AssembleMessage() As Boolean

          Dim sb As New Text.StringBuilder

          ' Message is assembled for both storage and for proposal.  

          ' Offset should be the uncompressed header + uncompressed body size of the message.

          ' File length counters should be in uncompressed data

          sb.Append("MID: " & MessageId & vbCrLf)
          ' An unset date is Date.MinValue here and is written through FormatDate as is.
          sb.Append("Date: " & FormatDate(dttMessageDate) & vbCrLf)
          sb.Append("Type: Private" & vbCrLf)
          sb.Append("From: " & Me.Sender & vbCrLf)
          For Each strAddress As String In lstToAddresses
               sb.Append("To: " & strAddress & vbCrLf)
          Next
          For Each strAddress As String In lstCcAddresses
               sb.Append("Cc: " & strAddress & vbCrLf)
          Next
          sb.Append("Subject: " & Me.Subject & vbCrLf)
          sb.Append("Mbo: " & Me.Source & vbCrLf)
          ' Body: carries the character count of Body; B2DecodeMessage reads exactly that many
          ' bytes back as characters.
          sb.Append("Body: " & Me.Body.Length.ToString() & vbCrLf)
          For Each at As Attachment In Attachments
               ' One File: line per attachment, in the same order the images are appended below,
               ' because B2DecodeMessage pairs sizes with data by position.
               sb.Append("File: " & at.Image.Length.ToString & " " & at.FileName & vbCrLf)
          Next
          sb.Append(vbCrLf & Me.Body)

          ReDim bytUncompressed(0)
          ' The text part is converted by GetBytes; attachment bytes are then copied in raw, with
          ' no text conversion.
          bytUncompressed = GetBytes(sb.ToString)

          ' Add attachments, if any.

          Dim k As Integer
          ' Required length is the text, plus 2 per attachment separator and the image lengths,
          ' plus 2 for the final CR LF. Example: 100 text bytes and one 50-byte image give intPos
          ' = 100 + 2 + (2 + 50) = 154.
          If Attachments.Count > 0 Then
               ' k starts just past the text, so the first CR LF directly follows the last body
               ' character.
               k = bytUncompressed.Length
               Dim intPos As Integer = bytUncompressed.Length + 2
               For Each att As Attachment In Attachments
                    intPos += (2 + att.Image.Length)
               Next
               ReDim Preserve bytUncompressed(intPos)

               ' Terminate the header

               For Each att As Attachment In Attachments
                    bytUncompressed(k) = 13
                    k += 1
                    bytUncompressed(k) = 10
                    k += 1
                    For Each b As Byte In att.Image
                         bytUncompressed(k) = b
                         k += 1
                    Next
               Next

               ' Terminate the attachments

               bytUncompressed(k) = 13
               k += 1
               bytUncompressed(k) = 10

          End If

          ' Attachments are all tacked on to the end of the uncompressed message.

          If Compress(True) Then
               Return True
          Else
               Return False
          End If

     End Function

     ''' <summary>
     ''' Count of compressed bytes received so far; it is reset at each SOH and serves as the write
     ''' index into bytCompressed.
     ''' </summary>
     Private intProgress As Integer
     ''' <summary>
     ''' Feeds one received byte at a time through the frame states. Returns 2 after the header and
     ''' at the end of each data block, and 0 inside a block or for bytes that only advance state.
     ''' Returns 1 when the checksum after EOT matches, -1 when something other than STX or EOT
     ''' appears where a block should start, and -2 on checksum mismatch. On 1, bytCompressed holds
     ''' exactly the received data, ready for Decompress.
     ''' </summary>
     Public Function B2BinaryInput(ByVal bytSingle As Byte) As Integer

          ' Static locals in an instance method belong to that instance and survive between calls,
          ' which keeps the subject text, offset string and running sum across bytes. intMaxSize
          ' is not reset at SOH, so a buffer grown for one message starts larger for the next.
          Static sb As New Text.StringBuilder
          Static intMaxSize As Integer = 130000
          Static strOffsets As String
          Static intChecksum As Integer
          Static intHeaderCount, intBlockCount As Integer

          Select Case enmState

               Case DecodeState.GetStartOfHeader
                    If bytSingle = SOH Then
                         sb.Length = 0
                         strOffsets = ""
                         intChecksum = 0
                         intProgress = 0
                         ' Preallocates the receive buffer; it grows in 10000-byte steps and is
                         ' trimmed to the exact size at the checksum.
                         ReDim bytCompressed(intMaxSize)
                         enmState = DecodeState.GetHeaderCount
                    End If

               Case DecodeState.GetHeaderCount
                    ' Not the length, just save it 

                    intHeaderCount = bytSingle
                    enmState = DecodeState.GetSubject

               Case DecodeState.GetSubject
                    If bytSingle <> NUL Then
                         ' Subject bytes map one to one to characters through Chr until the NUL
                         ' terminator.
                         sb.Append(Chr(bytSingle))
                    Else
                         Me.Subject = sb.ToString
                         ' An empty subject is replaced with "---", the same placeholder
                         ' DecodeHeader uses.
                         If Me.Subject = "" Then
                              Me.Subject = "---" ' No subject line
                         End If
                         enmState = DecodeState.GetOffset
                    End If
               Case DecodeState.GetOffset
                    If bytSingle <> NUL Then
                         strOffsets &= Chr(bytSingle)
                    Else

                         ' We are done with the header, take care of the block.

                         enmState = DecodeState.GetStartOfBlock
                         ' Tells the caller the header is complete before any block arrives.
                         Return 2
                    End If

                    ' Block decoder

               Case DecodeState.GetStartOfBlock
                    Select Case bytSingle
                         Case STX
                              enmState = DecodeState.GetBlockCount
                         Case EOT
                              enmState = DecodeState.GetChecksum
                         Case Else
                              Return -1
                    End Select

               Case DecodeState.GetBlockCount
                    ' A count byte of 0 stands for a 256-byte block, since a byte cannot hold 256.
                    intBlockCount = bytSingle
                    If intBlockCount = 0 Then
                         intBlockCount = 256
                    End If
                    enmState = DecodeState.GetDataBlock

               Case DecodeState.GetDataBlock
                    bytCompressed(intProgress) = bytSingle
                    ' Sum of every data byte across all blocks; only its low 8 bits matter at the
                    ' checksum.
                    intChecksum += bytSingle
                    intProgress += 1

                    ' Test for overrun

                    If intProgress > UBound(bytCompressed) Then
                         intMaxSize += 10000
                         ReDim Preserve bytCompressed(intMaxSize)
                    End If

                    ' If at end of block, go looking for next start of block

                    intBlockCount -= 1
                    If intBlockCount = 0 Then
                         enmState = DecodeState.GetStartOfBlock
                         Return 2
                    Else
                         Return 0
                    End If

               Case DecodeState.GetChecksum
                    ' Trims the buffer to intProgress bytes, dropping the preallocated slots that
                    ' were never filled.
                    ReDim Preserve bytCompressed(intProgress - 1)

                    ' Negates the low byte modulo 256, so the data sum plus the checksum is a
                    ' multiple of 256. Example: a sum of 0x1234 keeps 0x34 (52) and gives 204, and
                    ' 52 + 204 = 256.
                    intChecksum = ((intChecksum And &HFF) * -1) And &HFF
                    If bytSingle = intChecksum Then
                         Return 1
                    Else
                         Return -2
                    End If

          End Select

     End Function

     ''' <summary>
     ''' Parses bytUncompressed, normally filled by Decompress, into MessageId, MessageDate, Sender,
     ''' the To and Cc lists, Source, Body and appended Attachments. Header lines end at CR, LF is
     ''' ignored, and the first empty line ends the header. Returns False if bytCompressed has fewer
     ''' than 11 elements, or if a declared body or file size runs past the data.
     ''' </summary>
     Public Function B2DecodeMessage() As Boolean
          ' Given a compressed message, decode and set internal variables to represent it.

          ' NOTE - any attachments are already in uncompressed part of message immediately following the header.

          ' Length check on bytCompressed.  

          If UBound(bytCompressed) < 10 Then
               If WMCB.WMDebugLog Then
                    WMLogs.WriteDebug("[B2DecodeMessage bytCompressed.len=" & bytCompressed.Length.ToString)
               End If
               Return False
          End If

          Dim sb As New Text.StringBuilder
          Dim intBodyLength, intPosition As Integer
          Dim colFilenames As New Collection
          Dim colFileSizes As New Collection

          lstToAddresses.Clear()
          lstCcAddresses.Clear()

          ' intPosition counts bytes consumed, so after the blank line's CR it is the index of the
          ' LF that follows. Example: "MID: X" CR LF CR LF then the body; the second CR is index
          ' 8, intPosition is 9, and the body starts at 10.
          For Each b As Byte In bytUncompressed

               ' Read header lines delimited by newlines.

               intPosition += 1

               If b = 10 Then  ' Ignore Newline
               ElseIf b = 13 Then   ' Line terminator

                    ' Only this uppercased copy is used to match field names. From, To, Cc and
                    ' file names are cut from sb, so their case is kept, while MID and Mbo values
                    ' come out uppercased.
                    Dim strTmp As String = sb.ToString.ToUpper

                    ' An empty line, a CR with nothing collected since the previous line, ends the
                    ' header.
                    If strTmp = "" Then Exit For  ' This ends the line up to the next newline, which will end the header

                    If strTmp.IndexOf("DATE:") = 0 Then
                         Dim strDate = strTmp.Substring(5)

                         ' Need to try to parse for NNTP versus any others possible here.  
                         ' In the future, assume RFC822 or others.

                         ' Date: 2006/10/03 17:08
                         ' Date: 12/1/2006 2:19:08 PM
                         ' Date: 09/01/2005 12:37:17

                         strDate = Replace(strDate, ".", "/")
                         strDate = Replace(strDate, "-", "/")

                         strDate = Globals.ReformatDate(strDate)

                         Try
                              MessageDate = CType(strDate, Date)    ' This has a spankin' bug.  It treats 2006/10/3 correctly to Oct 3, 2006.  But 06/10/03
                         Catch                                      ' FREAKS OUT because it changes the two digit date to 1906/10/3, not 2006/10/3.  How stupid.
                              MessageDate = Date.UtcNow
                         End Try

                    ElseIf strTmp.IndexOf("MID:") = 0 Then
                         MessageId = (Trim(strTmp.Substring(4)))

                    ElseIf strTmp.IndexOf("FROM:") = 0 Then
                         Me.Sender = Trim(sb.ToString.Substring(5))

                    ElseIf strTmp.IndexOf("TO:") = 0 Then
                         lstToAddresses.Add(Trim(sb.ToString.Substring(3)))  ' Preserve case

                    ElseIf strTmp.IndexOf("CC:") = 0 Then
                         lstCcAddresses.Add(Trim(sb.ToString.Substring(3)))

                    ElseIf strTmp.IndexOf("BODY:") = 0 Then
                         ' Body length in bytes, used below to cut the body out of the data that
                         ' follows the header.
                         intBodyLength = CType(strTmp.Substring(5), Integer)

                    ElseIf strTmp.IndexOf("MBO:") = 0 Then
                         Me.Source = Trim(strTmp.Substring(4))

                    ElseIf strTmp.IndexOf("FILE:") = 0 Then
                         ' For "File: 123 name.txt", astrTemp(1) is "123" and the name starts at
                         ' index 7 + 3 = 10 of the original line, past "File: ", the digits and
                         ' one space. Names containing spaces stay whole.
                         Dim astrTemp() As String = strTmp.Split(" ")
                         colFilenames.Add(Trim(sb.ToString.Substring(7 + astrTemp(1).Length)))
                         colFileSizes.Add(CType(astrTemp(1), Integer))

                    End If

                    ' Clears the line buffer so the next header line starts empty.
                    sb.Length = 0

               Else
                    sb.Append(Chr(b))
               End If
          Next

          ' At the end of the loop, sb should be empty; the intPosition variable contains the start position + 1

          sb.Length = 0

          ' Load message body

          Dim intStartBody As Integer
          intStartBody = intPosition + 1
          ' Rejects a negative size, or one extending past the end of the data, before any body
          ' byte is read.
          If intBodyLength < 0 OrElse intBodyLength > bytUncompressed.Length - intStartBody Then Return False
          ' Each byte becomes one character through Chr, matching the character count that
          ' B2AssembleMessage writes in Body:.
          For intPosition = intStartBody To intStartBody + intBodyLength - 1
               sb.Append(Chr(bytUncompressed(intPosition)))
          Next
          Body = sb.ToString

          ' Extract attachments, if any.

          If colFilenames.Count = 0 Then Return True

          ' Names and sizes are paired by index, in the same order as the File: lines.
          Dim att As Attachment
          For intCtr As Integer = 1 To colFilenames.Count
               att.FileName = CType(colFilenames.Item(intCtr), String)
               Dim intFileSize As Integer = CType(colFileSizes.Item(intCtr), Integer)
               ' After the body, intPosition points at the CR of the separator; the check allows
               ' for the two separator bytes before the image.
               If intFileSize < 0 OrElse intFileSize > bytUncompressed.Length - intPosition - 2 Then Return False
               ReDim att.Image(intFileSize - 1)
               ' Skips the CR LF that B2AssembleMessage writes before each attachment image.
               intPosition += 2   ' Skip CR/LF after message body
               For intCtr2 As Integer = 0 To intFileSize - 1
                    att.Image(intCtr2) = bytUncompressed(intPosition)
                    intPosition += 1
               Next
               ' Adds to the existing Attachments list, which this method does not clear.
               Attachments.Add(att)
          Next

          colFilenames.Clear()
          colFilenames = Nothing
          colFileSizes.Clear()
          colFileSizes = Nothing

          Return True

     End Function


#Region "B2 Send"

     ''' <summary>
     ''' Lays out bytFormatted as SOH, a count byte, and the subject and offset strings, each
     ''' NUL-terminated. Then come the compressed data from intOffset onward in STX blocks of up to
     ''' 250 bytes, then EOT and a checksum over every data byte sent. Returns True only when the
     ''' last byte written lands on the final array slot, confirming the precomputed size.
     ''' </summary>
     Private Function B2FormatForBinaryTransmission(ByVal intOffset As Integer) As Boolean

          ' Offset indicates uncompressed start that follows uncompressed header.  if offset is 0, 
          ' then we include uncompressed header

          ' Offset = uncompressed header size + uncompressed message body size.

          ' In a public service multiple proposal scenario, we may have to split a message into 
          ' it's compressed and uncompressed form - given that we know the uncompressed and compressed
          ' version of the message, find the offset where the compressed version starts.  

          Dim intCtr, intCount, intPosition, intBlocks, intRemainder, intRunningCRC As Integer
          Dim intSize As Integer
          Dim ch As Char

          ' Example with 600 data bytes: intBlocks = 600 \ 250 + 1 = 3 and intRemainder = 100,
          ' giving blocks of 250, 250 and 100. With exactly 500 bytes, intBlocks is also 3 but
          ' intRemainder is 0, and the loop skips the empty third block.
          intBlocks = (UBound(bytCompressed) + 1 - intOffset) \ 250 + 1
          intRemainder = (UBound(bytCompressed) + 1 - intOffset) Mod 250
          Dim strOffset As String = intOffset.ToString()

          Try
               If intRemainder <> 0 Then
                    ' ReDim takes an upper bound, one less than the total size. The total is SOH,
                    ' the count byte, two NULs, EOT and the checksum (6 bytes), plus 2 per block,
                    ' the subject, the offset digits and the data. Example: a 10-character
                    ' subject, offset "0" and 600 data bytes give 6 + 10 + 6 + 1 + 599 = 622, for
                    ' 623 bytes.
                    intSize = 6 + Subject.Length + intBlocks * 2 + strOffset.Length + UBound(bytCompressed) - intOffset
               Else
                    ' With no remainder, the last counted block is never sent, so its 2 header
                    ' bytes come off: 4 instead of 6.
                    intSize = 4 + Subject.Length + intBlocks * 2 + strOffset.Length + UBound(bytCompressed) - intOffset
               End If
               If intOffset > 0 Then
                    ' Room for the extra STX, count byte and six data bytes written below.
                    intSize += 8
               End If
               ReDim bytFormatted(intSize)

               ' Message ID
               bytFormatted(intPosition) = SOH
               intPosition += 1

               ' Subject
               bytFormatted(intPosition) = CType(Subject.Length + strOffset.Length + 2, Byte)
               intPosition += 1
               For Each ch In Subject
                    bytFormatted(intPosition) = CType(Asc(ch), Byte)
                    intPosition += 1
               Next
               bytFormatted(intPosition) = NUL
               intPosition += 1

               ' Offset
               For Each ch In strOffset
                    bytFormatted(intPosition) = CType(Asc(ch), Byte)
                    intPosition += 1
               Next
               bytFormatted(intPosition) = NUL
               intPosition += 1

               ' Block
               If intOffset > 0 Then
                    bytFormatted(intPosition) = STX
                    intPosition += 1
                    bytFormatted(intPosition) = 6
                    intPosition += 1
                    For intCtr = 0 To 5
                         bytFormatted(intPosition) = bytCompressed(intCtr)
                         intPosition += 1
                         intRunningCRC += bytCompressed(intCtr)
                    Next
               End If

          Catch myEx As Exception
               WMLogs.Exception("[Message.B2FormatForBinaryTransmission]1 Err: " & myEx.ToString)
               Return False
          End Try

          ' Data blocks read bytCompressed starting at intOffset.
          intCount = intOffset  ' First byte of remainder

          Try
               Do
                    ' Process length line

                    If intBlocks = 1 And intRemainder = 0 Then
                         intBlocks -= 1
                    Else
                         bytFormatted(intPosition) = STX
                         intPosition += 1
                         If intBlocks > 1 Then
                              bytFormatted(intPosition) = 250
                              intCtr = 249
                         Else
                              bytFormatted(intPosition) = CType(intRemainder, Byte)
                              intCtr = intRemainder - 1
                         End If

                         intBlocks -= 1
                         intPosition += 1

                         For intCtr2 As Integer = 0 To intCtr
                              bytFormatted(intPosition) = bytCompressed(intCount)
                              intRunningCRC += bytCompressed(intCount)
                              intPosition += 1
                              intCount += 1
                         Next
                    End If

                    If intBlocks = 0 Then
                         bytFormatted(intPosition) = EOT
                         intPosition += 1
                         ' Same modulo-256 negation that B2BinaryInput checks on receipt.
                         ' intPosition is left on the checksum slot, hence the equality test with
                         ' UBound.
                         bytFormatted(intPosition) = CType(((intRunningCRC And &HFF) * -1) And &HFF, Byte)
                         If intPosition = UBound(bytFormatted) Then Return True
                         Return False
                    End If

               Loop

          Catch myEx As Exception
               WMLogs.Exception("[Message.B2FormatForBinaryTransmission]2 Err: " & myEx.ToString)
               Return False
          End Try

     End Function

     ''' <summary>
     ''' Returns a one-element array when formatting fails, so callers get an array either way.
     ''' </summary>
     Public Function B2Output(ByVal intOffset As Integer) As Byte()

          If B2FormatForBinaryTransmission(intOffset) Then
               Return bytFormatted
          Else
               Return New Byte(0) {}
          End If

     End Function

     ''' <summary>
     ''' After reassembling, returns "FC EM", the ID, the uncompressed length, the compressed length
     ''' and 0. Returns "" when MessageId is empty or assembly fails.
     ''' </summary>
     Public Function B2Proposal() As String

          If MessageId.Length <> 0 Then

               If Me.B2AssembleMessage Then
                    Return "FC EM " & Me.MessageId & " " & Me.bytUncompressed.Length.ToString & " " & Me.bytCompressed.Length.ToString & " 0"
               End If

          End If

          Return ""

     End Function

#End Region

     ''' <summary>
     ''' Returns the live list, so changes made by callers affect this message.
     ''' </summary>
     Public ReadOnly Property CcAddresses() As List(Of String)
          Get
               Return lstCcAddresses
          End Get
     End Property

     ''' <summary>
     ''' Releases the lists and attachments; any later call on this instance that touches them
     ''' throws, so Close must come last.
     ''' </summary>
     Public Sub Close()

          objCompression = Nothing
          lstToAddresses.Clear()
          lstToAddresses = Nothing
          lstCcAddresses.Clear()
          lstCcAddresses = Nothing
          Sender = Nothing
          Me.Attachments.Clear()
          Me.Attachments = Nothing

     End Sub

     ''' <summary>
     ''' Compression from bytUncompressed into bytCompressed runs under objCompressionLock, so only
     ''' one compression or decompression on that lock runs at a time.
     ''' </summary>
     Public Function Compress(ByVal blnCRC As Boolean) As Boolean

          SyncLock objCompressionLock
               Return objCompression.Compress(blnCRC, bytUncompressed, bytCompressed)
          End SyncLock

     End Function

     Public ReadOnly Property CompressedSize() As Integer
          Get
               ' A buffer of 0 or 1 element counts as never assembled, so reading the size builds
               ' the message first.
               If bytCompressed.Length <= 1 Then B2AssembleMessage()
               Return bytCompressed.Length
          End Get
     End Property

     Public Function Decompress(ByVal blnCRC As Boolean) As Boolean

          SyncLock objCompressionLock
               ' Reverse direction of Compress, filling bytUncompressed from bytCompressed under
               ' the same lock.
               Return objCompression.Decompress(blnCRC, bytCompressed, bytUncompressed)
          End SyncLock

     End Function

     ''' <summary>
     ''' Parses the MIME Header into the message fields. Field names are matched with StartsWith,
     ''' which is case-sensitive, and addresses go through ReformatAddress.
     ''' </summary>
     Private Sub DecodeHeader()

          lstToAddresses.Clear()
          lstCcAddresses.Clear()

          ' Address lists that EncodeHeader folded across lines as a comma, CR LF and a space are
          ' joined with ";" first. Example: "To: AAA," CR LF " BBB" becomes "To: AAA;BBB" and
          ' splits into two entries.
          Dim strHeaderLines() As String = Regex.Split(Me.Header.Replace("," & vbCrLf & " ", ";"), vbCrLf)
          Dim adrrTo() As String
          Dim strTo As String
          Dim adrrCc() As String
          Dim strCc As String

          For Each strLine As String In strHeaderLines
               If strLine.StartsWith("From:") Then
                    Me.Sender = ReformatAddress(Trim(strLine.Substring(5)))
               ElseIf strLine.StartsWith("Sender:") Then
                    Me.Sender = ReformatAddress(Trim(strLine.Substring(7)))
               ElseIf strLine.StartsWith("To:") Then
                    strLine = Trim(strLine.Substring(3))
                    adrrTo = strLine.Split(";")
                    For Each strTo In adrrTo
                         lstToAddresses.Add(ReformatAddress(strTo))
                    Next
               ElseIf strLine.StartsWith("Cc:") Then
                    strLine = Trim(strLine.Substring(3))
                    adrrCc = strLine.Split(";")
                    For Each strCc In adrrCc
                         lstCcAddresses.Add(ReformatAddress(strCc))
                    Next
               ElseIf strLine.StartsWith("Subject:") Then
                    Me.Subject = Trim(strLine.Substring(8))
                    If Me.Subject = "" Then
                         Me.Subject = "---" ' No subject line
                    End If
               ElseIf strLine.StartsWith("Date:") Then
                    ' RFC822DateToDate does the parsing; the result is stored as returned.
                    MessageDate = RFC822DateToDate(Trim(strLine.Substring(5)))
               ElseIf strLine.StartsWith("Message-ID:") Then
                    Me.MessageId = Trim(strLine.Substring(11)).ToUpper
               ElseIf strLine.StartsWith("X-Cancel:") Then
                    ' The conversion throws on an unparseable X-Cancel value; DecodeMime catches
                    ' that and returns False.
                    Me.ExpirationDate = CType(Trim(strLine.Substring(9)), Date)
               ElseIf strLine.StartsWith("X-Source:") Then
                    Me.Source = ReformatAddress(Trim(strLine.Substring(9)))
               ElseIf strLine.StartsWith("X-CMS:") Then
                    Me.CMSSite = Trim(strLine.Substring(6))
               End If
          Next

     End Sub

     ''' <summary>
     ''' Returns False for an empty Mime string, or when the decoder fails or throws. On success,
     ''' Header, Body and Attachments are replaced and DecodeHeader fills the remaining fields. The
     ''' decoder is closed on every path.
     ''' </summary>
     Public Function DecodeMime() As Boolean

          ' Given a message in MIME format, fill in the required RMS Express message fields.


          If Mime = "" Then Return False

          ' Don't apply listener lock to this.

          ' Normally, we only decode MIME when handling an incoming message, so no need to lock.

          Dim objDecoder As New MimeDecoder
          Dim blnResult As Boolean

          Try
               blnResult = objDecoder.DecodeMime(Mime)
               If blnResult Then
                    Header = objDecoder.Header
                    Body = objDecoder.Body
                    Attachments.Clear()
                    Dim att As Attachment
                    For Each att In objDecoder.AttachmentCollection
                         Attachments.Add(att)
                    Next
                    DecodeHeader()
               End If
               objDecoder.Close()
               objDecoder = Nothing
               Return blnResult
          Catch
               objDecoder.Close()
               objDecoder = Nothing
               Return False
          End Try

     End Function

     ''' <summary>
     ''' Plain-text view with one labelled line per field; the Cc and CMS Site lines appear only
     ''' when they have content.
     ''' </summary>
     Public Function DisplayFormat() As String

          ' Given a message loaded into memory, produce a dsiplay version for printing or for display
          ' in a WebBrowser control.


          Dim sb As New Text.StringBuilder
          Const strCrLf As String = vbCrLf

          sb.Append("Message ID: " & Me.MessageId & strCrLf)
          sb.Append("Date: " & FormatDate(dttMessageDate) & strCrLf)
          sb.Append("From: " & Me.Sender & strCrLf)
          sb.Append("To: ")
          If lstToAddresses.Count > 0 Then
               For Each strAddress As String In lstToAddresses
                    sb.Append(strAddress & "; ")
               Next
               ' Removes the semicolon of the final "; ", leaving a trailing space before the line
               ' break.
               sb.Remove(sb.Length - 2, 1)
          End If
          sb.Append(strCrLf)

          If lstCcAddresses.Count > 0 Then
               sb.Append("Cc: ")
               For Each strAddress As String In lstCcAddresses
                    sb.Append(strAddress & "; ")
               Next
               sb.Remove(sb.Length - 2, 1)
               sb.Append(strCrLf)
          End If

          sb.Append("Source: " & Me.Source & strCrLf)
          If CMSSite IsNot Nothing Then
               If CMSSite.Trim() <> "" Then sb.Append("CMS Site: " & CMSSite & strCrLf)
          End If
          sb.Append("Subject: " & Me.Subject & strCrLf & strCrLf)
          sb.Append(Me.Body)

          Return sb.ToString

     End Function

     ''' <summary>
     ''' Builds Header for EncodeMime; bare callsigns gain a fixed domain through
     ''' FormatAddressForMime. Multiple To or Cc addresses go one per line, each but the last ending
     ''' in a comma and each continuation starting with a space, which is the layout DecodeHeader
     ''' joins back together.
     ''' </summary>
     Private Sub EncodeHeader()

          ' Header section of mime message.

          Const strCrLf As String = vbCrLf

          Dim sb As New Text.StringBuilder

          ' An unset date (Date.MinValue, the initial value) becomes the current UTC time in the
          ' header only; dttMessageDate itself is unchanged.
          If MessageDate <> Date.MinValue Then
               sb.Append("Date: " & DateToRFC822Date(MessageDate) & strCrLf)
          Else
               sb.Append("Date: " & DateToRFC822Date(Date.UtcNow) & strCrLf)
          End If

          If Not Sender = "" Then
               sb.Append("From: " & FormatAddressForMime(Me.Sender) & strCrLf)
          End If

          If Not ReplyTo = "" Then
               sb.Append("Reply-To: " & FormatAddressForMime(Me.ReplyTo) & strCrLf)
          End If

          If Not Subject = "" Then
               sb.Append("Subject: " & Me.Subject & strCrLf)
          End If

          If lstToAddresses.Count = 0 Then
          ElseIf lstToAddresses.Count = 1 Then
               sb.Append("To: " & FormatAddressForMime(lstToAddresses(0)) & strCrLf)
          Else
               For intCtr As Integer = 0 To lstToAddresses.Count - 1
                    If intCtr = 0 Then
                         sb.Append("To: " & FormatAddressForMime(lstToAddresses(0)) & "," & strCrLf)
                    ElseIf intCtr = lstToAddresses.Count - 1 Then
                         sb.Append(" " & FormatAddressForMime(lstToAddresses(intCtr)) & strCrLf)
                    Else
                         sb.Append(" " & FormatAddressForMime(lstToAddresses(intCtr)) & "," & strCrLf)
                    End If
               Next
          End If

          If lstCcAddresses.Count = 0 Then
          ElseIf lstCcAddresses.Count = 1 Then
               sb.Append("Cc: " & FormatAddressForMime(lstCcAddresses(0)) & strCrLf)
          Else
               For intCtr As Integer = 0 To lstCcAddresses.Count - 1
                    If intCtr = 0 Then
                         sb.Append("Cc: " & FormatAddressForMime(lstCcAddresses(0)) & "," & strCrLf)
                    ElseIf intCtr = lstCcAddresses.Count - 1 Then
                         sb.Append(" " & FormatAddressForMime(lstCcAddresses(intCtr)) & strCrLf)
                    Else
                         sb.Append(" " & FormatAddressForMime(lstCcAddresses(intCtr)) & "," & strCrLf)
                    End If
               Next
          End If

          If Not MessageId = "" Then
               sb.Append("Message-ID: " & MessageId & strCrLf)
          End If

          ' X-Cancel is written only when the expiration is later than the message date, so the
          ' equal initial values produce no line.
          If dttExpirationDate > Me.dttMessageDate Then
               sb.Append("X-Cancel: " & FormatDate(dttExpirationDate) & strCrLf)
          End If

          If Me.CMSSite IsNot Nothing Then
               If Me.CMSSite <> "" Then sb.Append("X-CMS: " & Me.CMSSite & strCrLf)
          End If

          If Not Source = "" Then
               sb.Append("X-Source: " & Me.Source & strCrLf)
          End If

          sb.Append("MIME-Version: 1.0" & strCrLf)

          Header = sb.ToString
          sb = Nothing

     End Sub

     ''' <summary>
     ''' Normalizes Body in place, then builds Header, so both the stored Body and the MIME output
     ''' carry the cleaned text. Mime is set only on success.
     ''' </summary>
     Public Function EncodeMime() As Boolean

          ' Given this message, create a message in MIME format.

          ReformatMessageBody()
          EncodeHeader()

          Dim objEncoder As New MimeEncoder
          objEncoder.MessageId = MessageId
          objEncoder.AddMessageBody(Body)
          objEncoder.Header = Header
          objEncoder.Attachments = Attachments

          If objEncoder.EncodeMime Then
               Mime = objEncoder.Mime
               objEncoder.Close()
               objEncoder = Nothing
               Return True
          End If

          objEncoder.Close()
          objEncoder = Nothing
          Return False

     End Function

     Public Property ExpirationDate() As DateTime
          Get
               Return dttExpirationDate
          End Get
          Set(ByVal Value As DateTime)
               dttExpirationDate = Value
          End Set
     End Property

     ''' <summary>
     ''' Appends the fixed domain to a bare callsign; addresses already containing @ pass through
     ''' unchanged. ReformatAddress strips that same domain again on decode.
     ''' </summary>
     Private Function FormatAddressForMime(ByVal strAddress As String) As String

          If strAddress.IndexOf("@") <> -1 Then
               Return strAddress
          Else
               Return strAddress & "@winlink.org"
          End If

     End Function

     Public ReadOnly Property FormattedSize() As Integer
          Get
               ' Formats once on demand with offset 0, after reassembling. Later reads return the
               ' cached length, even if fields have changed since.
               If bytFormatted Is Nothing OrElse bytFormatted.Length = 0 Then
                    B2AssembleMessage()
                    B2FormatForBinaryTransmission(0)
               End If
               Return bytFormatted.Length
          End Get
     End Property

     ''' <summary>
     ''' Loads the stored .mime file for the ID from the Messages folder under
     ''' strExecutionDirectory, decodes it and rebuilds the byte forms. ReadAllText throws if the
     ''' file is missing.
     ''' </summary>
     Public Function GetMessage(ByVal strMessageId As String) As Boolean

          Mime = My.Computer.FileSystem.ReadAllText(strExecutionDirectory & "Messages\" & strMessageId & ".mime")
          Me.MessageId = strMessageId

          If Not DecodeMime() Then Return False

          Return B2AssembleMessage()

     End Function

     ''' <summary>
     ''' Compared with =, which Option Compare Text makes case-insensitive. With no Cc entries,
     ''' lstToAddresses(0) needs at least one To address or it throws.
     ''' </summary>
     Public Function IsOnlyAddressee(ByVal strCallsign As String) As Boolean

          ' Returns True if Callsign is the only addressee on the message.  Used to determine
          ' if an acknowledgement message is required in response to a good message delivery.

          If lstCcAddresses.Count > 0 Then Return False
          If lstToAddresses.Count > 1 Then Return False

          Return (lstToAddresses(0) = strCallsign)

     End Function

     Public Property MessageDate() As DateTime    ' Message Date.

          ' Maintains UTC internally

          Get
               Return dttMessageDate
          End Get
          Set(ByVal Value As DateTime)
               ' Stored as given, with no time-zone conversion.
               dttMessageDate = Value
          End Set
     End Property

     Public Sub New()

        ' Constructor does nothing at this time.

     End Sub

     ''' <summary>
     ''' Uppercases first, so the SMTP: test and the domain removal ignore case. If an @ remains
     ''' afterwards the whole address is lowercased; otherwise the bare callsign stays uppercase.
     ''' </summary>
     Private Function ReformatAddress(ByVal strAddress As String) As String

          ' Reformats email addressed to be consistent in how they're
          ' stored in the database and file store.  All addresses are kept
          ' in ALLUPPER case, without smtp: prefix, and without the leading
          ' "@winlink.org" suffix.

          strAddress = strAddress.ToUpper
          If strAddress.StartsWith("SMTP:") Then
               strAddress = strAddress.Substring(5)
          End If

          strAddress = strAddress.Replace("@WINLINK.ORG", "").Trim

          If strAddress.IndexOf("@") = -1 Then
               Return strAddress
          Else
               Return strAddress.ToLower
          End If

     End Function

     ''' <summary>
     ''' Trims Body, normalizes line breaks, then collapses runs of blank lines. Converting CR LF to
     ''' CR before bare LF keeps a CR LF pair from turning into two breaks.
     ''' </summary>
     Private Sub ReformatMessageBody()

          ' Replace any occurance of 
          '   more than 2 consecutive newlines with 2 newlines
          '   strip off leading/trailing newlines, spaces

          Body = Body.Trim

          ' Fix newlines: CR LF, a bare LF and a bare CR each become CR LF
          Body = Body.Replace(vbCrLf, vbCr).Replace(vbLf, vbCr)
          Body = Body.Replace(vbCr, vbCrLf)

          ' Strip multiple consecutive newlines
          ' Implement without REGEX.
          ' Result should be MAX one empty newline.

          Do While Body.IndexOf(vbCrLf & vbCrLf & vbCrLf) <> -1
               ' One Replace pass handles only non-overlapping triples, so the loop repeats; four
               ' breaks become three, then two, leaving at most one empty line.
               Body = Body.Replace(vbCrLf & vbCrLf & vbCrLf, vbCrLf & vbCrLf)
          Loop

     End Sub

     ''' <summary>
     ''' Removes the database record first, then the .mime file if present; a missing file is not
     ''' treated as an error.
     ''' </summary>
     Public Sub RemoveMessage()

          ' No one, neither sender or receiver, intends to use the message again.

          ' Remove from database
          ' Remove the file from the messages directory.

          objExpressDatabase.RemoveMessage(Me.MessageId)
          If File.Exists(strExecutionDirectory & "Messages\" & Me.MessageId & ".mime") Then
               File.Delete(strExecutionDirectory & "Messages\" & Me.MessageId & ".mime")
          End If

     End Sub

     ''' <summary>
     ''' Uses Option Compare Text comparisons on Sender and the first To address, so "service" also
     ''' matches. Routine rules apply first. A precedence above zero then stops the search;
     ''' otherwise the first //MARS tag found, in R, P, M, O, Z order, sets the precedence and moves
     ''' the tag to the front of the subject.
     ''' </summary>
     Private Sub SetMessagePrecedence()

          ' Default is basic
          ' Intuitively set precedence based on To and Subject/
          ' Precedence names are from ICS-213

          Dim intPos As Integer
          Dim strTmp As String
          Dim strUpperSubject As String = Subject.ToUpper

          If Sender = "SERVICE" Then Precedence = MessagePrecedence.enmRoutine
          If Sender = "SYSTEM" Then Precedence = MessagePrecedence.enmRoutine

          ' Needs at least one To address or it throws.
          strTmp = lstToAddresses(0)
          If strTmp = "INQUIRY" _
          Or strTmp = "OPTIONS" _
          Or strTmp = "QTH" _
          Or (strTmp = "SYSTEM" And Subject.ToUpper = "OPTIONS") _
            Then
               Precedence = MessagePrecedence.enmRoutine
          End If

          If strUpperSubject.StartsWith("USER STATS AT") Then Precedence = MessagePrecedence.enmRoutine

          If Me.Precedence > 0 Then Return

          ' Now, look for embedded //MARS [PRIORITY]/...
          '  Legal values for MARS precedence 
          '      O=Immediate, M=Mars Gram, Z=Flash,R=Routine,P=Priority

          intPos = strUpperSubject.IndexOf("//MARS R/")
          If Not intPos = -1 Then
               ' Text before the tag is dropped, and text after it is trimmed. Example: "Fw:
               ' //mars r/  Test" finds the tag at index 4 and becomes "//MARS R/Test".
               Subject = "//MARS R/" & Subject.Substring(intPos + 9).Trim()
               Precedence = MessagePrecedence.enmRoutine
               Return
          End If

          intPos = strUpperSubject.IndexOf("//MARS P/")
          If Not intPos = -1 Then
               Subject = "//MARS P/" & Subject.Substring(intPos + 9).Trim()
               Precedence = MessagePrecedence.enmPriority
               Return
          End If

          intPos = strUpperSubject.IndexOf("//MARS M/")
          If Not intPos = -1 Then
               Subject = "//MARS M/" & Subject.Substring(intPos + 9).Trim()
               Precedence = MessagePrecedence.enmMarsGram
               Return
          End If

          intPos = strUpperSubject.IndexOf("//MARS O/")
          If Not intPos = -1 Then
               Subject = "//MARS O/" & Subject.Substring(intPos + 9).Trim()
               Precedence = MessagePrecedence.enmImmediate
               Return
          End If

          intPos = strUpperSubject.IndexOf("//MARS Z/")
          If Not intPos = -1 Then
               Subject = "//MARS Z/" & Subject.Substring(intPos + 9).Trim()
               Precedence = MessagePrecedence.enmFlash
               Return
          End If

          ' With no tag found, a precedence still at enmBasic and a sender without @ that
          ' IsMARSCallsign rejects get the routine tag prepended to the uppercased subject.
          If Precedence = MessagePrecedence.enmBasic Then
               If Sender.IndexOf("@") = -1 Then
                    ' Possibly a MARS call
                    If Not IsMARSCallsign(Sender) Then
                         Subject = "//MARS R/" & strUpperSubject
                         Precedence = MessagePrecedence.enmRoutine
                    End If
               End If
          End If

     End Sub

     ''' <summary>
     ''' Returns the live list, so changes made by callers affect this message.
     ''' </summary>
     Public ReadOnly Property ToAddresses() As List(Of String)
          Get
               Return lstToAddresses
          End Get
     End Property

     Public ReadOnly Property UncompressedSize() As Integer
          Get
               ' Same on-demand assembly as CompressedSize, triggered by the initial one-element
               ' buffer.
               If bytUncompressed.Length <= 1 Then B2AssembleMessage()
               Return bytUncompressed.Length
          End Get
     End Property

End Class
