''' <summary>
''' The rules the message center rests on, through the program's own classes on a data folder of
''' the test's own.
''' </summary>
Public Class RulesTests

    ''' <summary>
    ''' A folder under the temp path named by a fresh GUID, so each test instance works on files no
    ''' other test has touched; the trailing separator lets the constructor and the tests append
    ''' names directly.
    ''' </summary>
    Private ReadOnly strFolder As String = Path.Combine(Path.GetTempPath, "rms-" & Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test. It points the
    ''' program's shared directory globals at the fresh folder and only then creates the database,
    ''' because opening the database reads its files from those directories, as the purge check
    ''' further down relies on.
    ''' </summary>
    Public Sub New()
        For Each strSub As String In {"Data", "Messages", "Logs"}
            Directory.CreateDirectory(strFolder & strSub)
        Next
        strExecutionDirectory = strFolder
        strDataDirectory = strFolder & "Data" & Path.DirectorySeparatorChar
        strMessagesDirectory = strFolder & "Messages" & Path.DirectorySeparatorChar
        strLogsDirectory = strFolder & "Logs" & Path.DirectorySeparatorChar
        objExpressDatabase = New ExpressDatabase
    End Sub

    ''' <summary>
    ''' Builds an unsaved message from a fixed sender, with each address in strTo added as a To
    ''' address; tests add Cc addresses afterwards with AddAddress's second argument set to True.
    ''' The date is the current UTC time, fractional seconds included.
    ''' </summary>
    Private Function NewMessage(ByVal strSubject As String, ByVal enmPrecedence As MessagePrecedence, ByVal strBody As String, ParamArray ByVal strTo() As String) As RMS_Express.Message
        Dim objMessage As New RMS_Express.Message
        objMessage.Sender = "W1TST"
        objMessage.Source = "W1TST"
        For Each strAddress As String In strTo
            objMessage.AddAddress(strAddress)
        Next
        objMessage.Subject = strSubject
        objMessage.Body = strBody
        objMessage.Precedence = enmPrecedence
        objMessage.MessageDate = Date.UtcNow
        Return objMessage
    End Function

    <Fact>
    Public Sub RegisterDestinationsAndMidsSeenAreWrittenAndReadBack()
        ' The first message has two To addresses and one Cc, the second one To, so the
        ' destinations file ends up with 2 + 1 + 1 = 4 lines.
        Dim objFirst As RMS_Express.Message = NewMessage("One", MessagePrecedence.enmBasic, "first", "K2ABC", "n0call@example.org")
        objFirst.AddAddress("W3XYZ", True)
        Dim objSecond As RMS_Express.Message = NewMessage("Two", MessagePrecedence.enmBasic, "second", "K2ABC")
        objExpressDatabase.SaveMessage(objFirst, "Outbox")
        objExpressDatabase.SaveMessage(objSecond, "Outbox")

        ' Each register line splits into nine fields on ChrW(1), the same layout the hand-written
        ' old entry further down uses.
        Assert.All(File.ReadAllLines(strDataDirectory & "Registry.txt"), Sub(l) Assert.Equal(9, l.Split(ChrW(1)).Length))
        Assert.Equal(4, File.ReadAllLines(strDataDirectory & "Destinations.txt").Length)
        ' Saving also writes the message's MIME text as <MessageId>.mime in the messages
        ' directory.
        Assert.True(File.Exists(strMessagesDirectory & objFirst.MessageId & ".mime"))

        ' Three changes that must all reach the files: the first message moves to Sent Items and
        ' is marked delivered for K2ABC through K2ABC-10, and the second is removed.
        objExpressDatabase.ChangeFolder(objFirst.MessageId, "Sent Items")
        objExpressDatabase.Delivered(objFirst.MessageId, "K2ABC-10", "K2ABC")
        objExpressDatabase.RemoveMessage(objSecond.MessageId)

        ' A new instance knows only what the files hold.
        objExpressDatabase = New ExpressDatabase
        ' The folder is asked for in lower case and still found, so folder names match without
        ' regard to case.
        Assert.Equal({objFirst.MessageId}, objExpressDatabase.Directory("sent items").Select(Function(r) r.MessageId).ToArray)
        Assert.Empty(objExpressDatabase.Directory("Outbox"))
        ' A header line, then one "destination / forwarded to" line per destination, the Cc
        ' included, each ending in CRLF; only K2ABC, marked delivered above, names a station,
        ' while the others read <Pending>.
        Assert.Equal("Destination / Forwarded To" & vbCrLf & "K2ABC / K2ABC-10" & vbCrLf & "n0call@example.org / <Pending>" & vbCrLf & "W3XYZ / <Pending>" & vbCrLf,
                     objExpressDatabase.GetForwardedToList(objFirst.MessageId))
        ' A removed message's MID still counts as seen after reopening, while its MIME reads back
        ' as an empty string and its destination lines are gone.
        Assert.True(objExpressDatabase.IsMidSeen(objSecond.MessageId))
        Assert.Equal("", objExpressDatabase.GetMime(objSecond.MessageId))
        Assert.DoesNotContain(objSecond.MessageId, File.ReadAllText(strDataDirectory & "Destinations.txt"))

        ' Deleted Items older than 30 days are purged when the database opens.
        File.AppendAllText(strDataDirectory & "Registry.txt", String.Join(ChrW(1), {"OLDMID", FormatDate(Date.UtcNow.AddDays(-31)), "K2ABC", "", "0", "False", "100", "Old", "Deleted Items"}) & vbCrLf)
        ' The hand-written entry is 31 days old and in Deleted Items, one day past the limit, so
        ' opening drops it while the younger first message stays.
        objExpressDatabase = New ExpressDatabase
        ' An unknown MID gives an entry whose MessageId is empty rather than Nothing, which is
        ' what these checks compare against.
        Assert.Equal("", objExpressDatabase.GetRegisterEntry("OLDMID").MessageId)
        Assert.Equal(objFirst.MessageId, objExpressDatabase.GetRegisterEntry(objFirst.MessageId).MessageId)

        ' A save waits while another thread holds the database lock, as a register rewrite does.
        Dim objThird As RMS_Express.Message = NewMessage("Three", MessagePrecedence.enmBasic, "third", "K2ABC")
        Dim tskSave As Threading.Tasks.Task
        ' The test thread takes objDatabaseLock itself, so the save started on another thread must
        ' block; Wait(1000) returning False shows it has not finished after a second, and the
        ' register still lacks the third message.
        SyncLock objDatabaseLock
            tskSave = Threading.Tasks.Task.Run(Sub() objExpressDatabase.SaveMessage(objThird, "Outbox"))
            Assert.False(tskSave.Wait(1000))
            Assert.Equal("", objExpressDatabase.GetRegisterEntry(objThird.MessageId).MessageId)
        End SyncLock
        ' Once the lock is released, the waiting save gets up to ten seconds to finish and files
        ' the message in Outbox.
        Assert.True(tskSave.Wait(10000))
        Assert.Equal("Outbox", objExpressDatabase.GetRegisterEntry(objThird.MessageId).Folder)
    End Sub

    <Fact>
    Public Sub TheOutboxIsOrderedByPrecedenceThenSize()
        ' Four Outbox messages of different precedence and size, saved in an order unlike the
        ' expected one, so insertion order cannot explain the result.
        Dim objLongRoutine As RMS_Express.Message = NewMessage("Long routine", MessagePrecedence.enmRoutine, New String("x"c, 3000), "K2ABC")
        Dim objFlash As RMS_Express.Message = NewMessage("Flash", MessagePrecedence.enmFlash, New String("y"c, 5000), "K2ABC")
        Dim objShortRoutine As RMS_Express.Message = NewMessage("Short routine", MessagePrecedence.enmRoutine, "short", "K2ABC")
        Dim objBasic As RMS_Express.Message = NewMessage("Basic", MessagePrecedence.enmBasic, "short", "K2ABC")
        For Each objMessage In {objLongRoutine, objBasic, objFlash, objShortRoutine}
            objExpressDatabase.SaveMessage(objMessage, "Outbox")
        Next
        ' A Flash message in Drafts must stay out of the Outbox list, although by precedence it
        ' would come first.
        objExpressDatabase.SaveMessage(NewMessage("Draft", MessagePrecedence.enmFlash, "", "K2ABC"), "Drafts")

        ' GetOutboxMessageIDList is private, so it is reached through reflection. The values of
        ' the returned SortedList are MIDs in send order: Flash first, then the two Routine
        ' messages with the smaller one first, then Basic. A SortedList orders by key, so the keys
        ' carry that order.
        Assert.Equal({objFlash.MessageId, objShortRoutine.MessageId, objLongRoutine.MessageId, objBasic.MessageId},
                     CType(GetType(ExpressDatabase).GetMethod("GetOutboxMessageIDList", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(objExpressDatabase, Nothing), SortedList(Of String, String)).Values.ToArray)
    End Sub

    <Fact>
    Public Sub MimeRoundTripsAddressesFoldedOverLinesAndAttachments()
        Dim objMessage As RMS_Express.Message = NewMessage("Folded", MessagePrecedence.enmBasic, "Line one" & vbCrLf & "Line two", "K2ABC", "n0call@example.org", "W3XYZ")
        objMessage.AddAddress("KB4Q", True)
        objMessage.AddAddress("ops@example.net", True)
        ' 300 bytes holding 0 to 255 and then 0 to 43, so the attachment contains every byte
        ' value, zero, CR and LF included, which the MIME encoding must carry unchanged.
        Dim bytBinary(299) As Byte
        For intIndex As Integer = 0 To 299
            bytBinary(intIndex) = CByte(intIndex Mod 256)
        Next
        For Each objFile In {("notes.txt", GetBytes("plain text")), ("data.bin", bytBinary)}
            Dim objAttachment As Attachment
            objAttachment.FileName = objFile.Item1
            objAttachment.Image = objFile.Item2
            objMessage.Attachments.Add(objAttachment)
        Next
        Assert.True(objMessage.EncodeMime())
        ' The To header is folded: each address after the first goes on a continuation line
        ' starting with a space, and commas end all but the last. Bare callsigns get the domain
        ' shown appended, while the internet address stays as written.
        Assert.Contains("To: K2ABC@winlink.org," & vbCrLf & " n0call@example.org," & vbCrLf & " W3XYZ@winlink.org" & vbCrLf, objMessage.Mime)

        Dim objRead As New RMS_Express.Message
        objRead.Mime = objMessage.Mime
        Assert.True(objRead.DecodeMime())
        ' Decoding strips that domain again, so the callsigns come back bare and in their original
        ' order, with the Cc addresses kept apart from To.
        Assert.Equal({"K2ABC", "n0call@example.org", "W3XYZ"}, objRead.ToAddresses.ToArray)
        Assert.Equal({"KB4Q", "ops@example.net"}, objRead.CcAddresses.ToArray)
        Assert.Equal(objMessage.MessageId, objRead.MessageId)
        Assert.Equal("W1TST", objRead.Sender)
        Assert.Equal("Folded", objRead.Subject)
        Assert.Equal("Line one" & vbCrLf & "Line two", objRead.Body)
        ' Dates are compared only to the second, because the header holds no fractional seconds
        ' while UtcNow had them.
        Assert.Equal(objMessage.MessageDate.ToString("yyyy/MM/dd HH:mm:ss"), objRead.MessageDate.ToString("yyyy/MM/dd HH:mm:ss"))
        Assert.Equal({"notes.txt", "data.bin"}, objRead.Attachments.Select(Function(a) a.FileName).ToArray)
        Assert.Equal(bytBinary, objRead.Attachments(1).Image)

        ' A body whose lines end in bare line feeds keeps its line breaks.
        Dim objBareLf As RMS_Express.Message = NewMessage("Bare LF", MessagePrecedence.enmBasic, "Line one" & vbLf & "Line two", "K2ABC")
        Assert.True(objBareLf.EncodeMime())
        objRead = New RMS_Express.Message With {.Mime = objBareLf.Mime}
        Assert.True(objRead.DecodeMime())
        ' The bare line feed comes back as CRLF, so decoding normalises line ends rather than
        ' losing the break.
        Assert.Equal("Line one" & vbCrLf & "Line two", objRead.Body)
    End Sub

    <Fact>
    Public Sub SavedPropertiesGiveDefaultsAndKeepEveryWrite()
        ' The properties file lives in the test folder, so every instance over that folder sees
        ' only what earlier writes left there.
        Dim objProperties As New SavedProperties(strFolder)
        ' Neither key exists yet, so both getters return the supplied default.
        Assert.Equal(600, objProperties.GetInteger("Main Form", "Height", 600))
        Assert.True(objProperties.GetBoolean("Winmor", "CW ID", True))
        objProperties.WriteInteger("Main Form", "Height", 480)
        objProperties.WriteString("Home", "Remote Callsign", "K1RMS")
        ' A non-numeric value under a key that is later read as an integer; the reread falls back
        ' to the default 7 instead of failing.
        objProperties.WriteString("Winmor", "Modulation Mode", "not a number")
        objProperties.WriteBoolean("Telnet", "Use RMS Relay", True)

        ' Another instance reads the file as each write left it.
        Dim objReread As New SavedProperties(strFolder)
        ' Section and key are given in a different case than written and still match.
        Assert.Equal(480, objReread.GetInteger("main form", "HEIGHT", 600))
        Assert.True(objReread.GetBoolean("Telnet", "Use RMS Relay", False))
        Assert.Equal(7, objReread.GetInteger("Winmor", "Modulation Mode", 7))
        ' DeleteKey with only a section name removes that section's keys, so a fresh instance
        ' returns the default for Remote Callsign.
        objReread.DeleteKey("Home")
        Assert.Equal("gone", New SavedProperties(strFolder).GetString("Home", "Remote Callsign", "gone"))
    End Sub

    <Fact>
    Public Sub AddressesAreCheckedAsCallsignsOrTacticalAndInternetAddresses()
        ' The valid forms include an SSID suffix (-10), a prefix that starts with a digit (2E0ABC)
        ' and the MARS form AAR1AB.
        For Each strCallsign As String In {"W1AW", "K2ABC-10", "VE3XYZ", "2E0ABC", "AAR1AB"}
            Assert.True(IsValidRadioCallsign(strCallsign), strCallsign)
        Next
        ' Refused: empty, too short (W1), no digit (ABCDEF), an SSID of 16 where 10 passed, and an
        ' internet address.
        For Each strBad As String In {"", "W1", "ABCDEF", "K2ABC-16", "n0call@example.org"}
            Assert.False(IsValidRadioCallsign(strBad), strBad)
        Next
        ' Internet addresses and non-callsign words such as EOC-NORTH count as tactical; a valid
        ' callsign does not, and neither does text containing a space.
        Assert.True(IsTacticalAddress("n0call@example.org"))
        Assert.True(IsTacticalAddress("EOC-NORTH"))
        Assert.False(IsTacticalAddress("K2ABC"))
        Assert.False(IsTacticalAddress("a b@c"))
        ' AAR1AB is a MARS callsign while AA1AB is not, so the AA prefix alone is not enough.
        Assert.True(IsMARSCallsign("AAR1AB"))
        Assert.False(IsMARSCallsign("AA1AB"))
    End Sub

    <Fact>
    Public Sub DatesRoundTripThroughTheirTextForms()
        Dim dttDate As New Date(2026, 3, 7, 14, 5, 9)
        ' The RFC 822 text gives the weekday, a two-digit day and a -0000 zone, and parsing it
        ' back yields the same Date to the second.
        Assert.Equal("Sat, 07 Mar 2026 14:05:09 -0000", DateToRFC822Date(dttDate))
        Assert.Equal(dttDate, RFC822DateToDate(DateToRFC822Date(dttDate)))
        ' Parsing applies the zone: 14:05:09 at -0200 becomes 16:05:09 at zero offset, and a day
        ' with no weekday or leading zero is accepted.
        Assert.Equal(New Date(2026, 3, 7, 16, 5, 9), RFC822DateToDate("7 Mar 2026 14:05:09 -0200"))
        ' A two-digit year 06 becomes 2006, and a date already in four-digit form passes through
        ' unchanged.
        Assert.Equal("2006/10/03 17:08", ReformatDate("06/10/03 17:08"))
        Assert.Equal("2006/10/03 17:08", ReformatDate("2006/10/03 17:08"))
        ' FormatDate keeps the minutes but not the seconds, so 14:05:09 reads back through CDate
        ' as 14:05:00.
        Assert.Equal(New Date(2026, 3, 7, 14, 5, 0), CDate(FormatDate(dttDate)))
    End Sub

    ''' <summary>
    ''' Builds the message the B2 tests send: two To addresses, a two-line body and a 2000-byte
    ''' attachment. (i * 7) Mod 256 runs through all 256 byte values in every 256 bytes, because 7
    ''' and 256 share no factor.
    ''' </summary>
    Private Function WithAttachment() As RMS_Express.Message
        Dim objMessage As RMS_Express.Message = NewMessage("Binary run", MessagePrecedence.enmBasic, "Body text" & vbCrLf & "second line", "K2ABC", "n0call@example.org")
        Dim objAttachment As Attachment
        objAttachment.FileName = "photo.jpg"
        objAttachment.Image = Enumerable.Range(0, 2000).Select(Function(i) CByte((i * 7) Mod 256)).ToArray
        objMessage.Attachments.Add(objAttachment)
        Return objMessage
    End Function

    ''' <summary>
    ''' Pushes the frame into B2BinaryInput one byte at a time and keeps every return code; the
    ''' tests read 1 as a complete frame, -1 as a block error and -2 as a checksum error.
    ''' </summary>
    Private Function Feed(ByVal objMessage As RMS_Express.Message, ByVal bytFrame() As Byte) As List(Of Integer)
        Return bytFrame.Select(Function(b) objMessage.B2BinaryInput(b)).ToList
    End Function

    <Fact>
    Public Sub AB2MessageIsFramedCompressedAndReadBackWithItsAttachment()
        Dim objOut As RMS_Express.Message = WithAttachment()
        Assert.True(objOut.B2AssembleMessage())
        Dim bytFrame() As Byte = objOut.B2Output(0)
        ' The header takes 2 + subject length + 3 bytes, followed by the byte the block test
        ' overwrites and then the block length, so here the length sits at 2 + 10 + 3 + 1 = 16.
        Assert.Equal(1, bytFrame(0))
        ' Blocks of at most 250 bytes; the checksum makes the data bytes sum to zero.
        Assert.Equal(250, bytFrame(2 + "Binary run".Length + 3 + 1))

        Dim objIn As New RMS_Express.Message
        Dim lstResults As List(Of Integer) = Feed(objIn, bytFrame)
        ' The final byte completes the frame with 1, and no earlier byte reported an error.
        Assert.Equal(1, lstResults.Last)
        Assert.DoesNotContain(lstResults, Function(r) r < 0)
        Assert.Equal("Binary run", objIn.Subject)
        ' Once the frame checks pass, Decompress has to succeed before B2DecodeMessage can split
        ' the text into header fields, body and attachment.
        Assert.True(objIn.Decompress(True))
        Assert.True(objIn.B2DecodeMessage())
        Assert.Equal(objOut.MessageId, objIn.MessageId)
        Assert.Equal("W1TST", objIn.Sender)
        Assert.Equal({"K2ABC", "n0call@example.org"}, objIn.ToAddresses.ToArray)
        Assert.Equal("Body text" & vbCrLf & "second line", objIn.Body)
        Assert.Equal("photo.jpg", objIn.Attachments.Single.FileName)
        Assert.Equal(objOut.Attachments(0).Image, objIn.Attachments(0).Image)
    End Sub

    <Fact>
    Public Sub CorruptedFramesAndDataAreRefused()
        Dim objOut As RMS_Express.Message = WithAttachment()
        objOut.B2AssembleMessage()
        Dim bytFrame() As Byte = objOut.B2Output(0)
        ' The offset of the first data byte, past the header, the block's leading byte and the
        ' length byte: 2 + 10 + 3 + 2 = 17.
        Dim intFirstData As Integer = 2 + "Binary run".Length + 3 + 2

        Dim bytBadSum() As Byte = CType(bytFrame.Clone, Byte())
        ' Flipping the low bit of the last byte, the checksum, breaks the zero sum, and the final
        ' return code is -2.
        bytBadSum(bytBadSum.Length - 1) = CByte(bytBadSum(bytBadSum.Length - 1) Xor 1)
        Assert.Equal(-2, Feed(New RMS_Express.Message, bytBadSum).Last)

        Dim bytBadBlock() As Byte = CType(bytFrame.Clone, Byte())
        ' The byte two before the data, just ahead of the block length, is set to 5, which must
        ' draw a -1 somewhere in the results.
        bytBadBlock(intFirstData - 2) = 5
        Assert.Contains(-1, Feed(New RMS_Express.Message, bytBadBlock))

        ' A changed byte that the checksum does not catch is caught by the CRC.
        Dim bytBadData() As Byte = CType(bytFrame.Clone, Byte())
        bytBadData(intFirstData + 40) = CByte(bytBadData(intFirstData + 40) Xor &H10)
        ' The checksum moves opposite to the data change, so the sum still comes to zero. If bit 4
        ' was clear, the data byte rose by 16 and the checksum drops by 16; if it was set, the
        ' byte fell by 16 and -16 + 32 raises the checksum by 16. For example, 0x05 becomes 0x15
        ' and a checksum of 0x40 becomes 0x30.
        bytBadData(bytBadData.Length - 1) = CByte((bytBadData(bytBadData.Length - 1) + 256 - &H10 + If((bytFrame(intFirstData + 40) And &H10) = 0, 0, 32)) Mod 256)
        Dim objIn As New RMS_Express.Message
        ' The frame is accepted whole, yet Decompress returns False.
        Assert.Equal(1, Feed(objIn, bytBadData).Last)
        Assert.False(objIn.Decompress(True))
    End Sub

    <Fact>
    Public Sub TheViterbiDecoderUsesTheSoftInformationOfWeakSymbols()
        Dim objViterbi As New Viterbi
        objViterbi.GenerateMetrics(100, 5, 0, 4)
        ' Each symbol only 2 steps from the middle, on the right side; zero bytes flush the encoder.
        Dim bytData() As Byte = GetBytes("CQ de W1AW")
        ' Two zero bytes are appended before encoding. Each symbol bit becomes a soft byte, 1 as
        ' 130 and 0 as 126, and only the first bytes up to the data length are compared, so the
        ' decoded flush bytes are ignored.
        Dim bytWeak() As Byte = objViterbi.EncodeBytesToSymbolBits(bytData.Concat({CByte(0), CByte(0)}).ToArray, False).Select(Function(s) CByte(If(s = 1, 130, 126))).ToArray
        Assert.Equal(bytData, objViterbi.DecodeFromSymbolBits(bytWeak).Take(bytData.Length).ToArray)
    End Sub

    <Fact>
    Public Sub TheFourierTransformIsUnscaledForwardAndScaledByOneOverNBack()
        Dim objFFT As New WMFFT
        ' A fixed seed gives the same random inputs, and so the same outcome, on every run.
        Dim objRandom As New Random(5)
        For Each intN As Integer In {128, 256, 1024}
            Dim dblRe(intN - 1), dblIm(intN - 1), dblFreqRe(intN - 1), dblFreqIm(intN - 1), dblBackRe(intN - 1), dblBackIm(intN - 1) As Double
            For intIndex As Integer = 0 To intN - 1
                dblRe(intIndex) = objRandom.NextDouble - 0.5
                dblIm(intIndex) = objRandom.NextDouble - 0.5
            Next
            ' The copy shows the forward transform leaves its input arrays unchanged, which the
            ' round-trip comparison depends on.
            Dim dblKeptRe() As Double = CType(dblRe.Clone, Double())
            objFFT.FourierTransform(intN, dblRe, dblIm, dblFreqRe, dblFreqIm)
            ' True selects the inverse, which divides by N, so forward and then back returns the
            ' input to nine decimal places for each size.
            objFFT.FourierTransform(intN, dblFreqRe, dblFreqIm, dblBackRe, dblBackIm, True)
            Assert.Equal(dblKeptRe, dblRe)
            For intIndex As Integer = 0 To intN - 1
                Assert.Equal(dblRe(intIndex), dblBackRe(intIndex), 9)
                Assert.Equal(dblIm(intIndex), dblBackIm(intIndex), 9)
            Next

            ' A cosine of amplitude 1 at bin 16 gives N/2 at bins 16 and N - 16.
            Dim dblZero(intN - 1) As Double
            For intIndex As Integer = 0 To intN - 1
                dblRe(intIndex) = Math.Cos(2 * Math.PI * 16 * intIndex / intN)
            Next
            objFFT.FourierTransform(intN, dblRe, dblZero, dblFreqRe, dblFreqIm)
            ' For N = 128 that is 64 at bins 16 and 112; bin 17 stays at zero because exactly 16
            ' whole cycles fit the window, so nothing leaks into neighbouring bins.
            Assert.Equal(intN / 2, dblFreqRe(16), 6)
            Assert.Equal(intN / 2, dblFreqRe(intN - 16), 6)
            Assert.Equal(0, dblFreqRe(17), 6)
        Next
    End Sub

    <Fact>
    Public Sub AFrameMadeByWMModulateIsFoundAndReadBackByWMDemodulate()
        Dim objCodec As New WMFrameCodec
        intLeaderLength = 32
        intLeaderExtension = 12
        enmWINMORState = WMGlobals.ConnectionState.Disconnected
        For Each intCarriers As Integer In {2, 8}
            ' An upper bound of 16 * carriers + 1 gives 16 bytes per carrier plus two: 34 bytes
            ' for two carriers and 130 for eight.
            Dim bytData(16 * intCarriers + 1) As Byte
            ' Seeded by the carrier count, so every run encodes the same bytes.
            Call New Random(intCarriers).NextBytes(bytData)
            Assert.True(objCodec.Encode(3, bytData, intCarriers))
            ' Encode left its audio in the global memWaveStream.
            Dim bytWave() As Byte = memWaveStream.ToArray
            ' 700 silent samples come before the frame and 600 after it, so the decoder has to
            ' find the frame rather than find it at the start.
            Dim lstSamples As New List(Of Short)(New Short(699) {})
            ' Skips the 44-byte WAV header and reads 16-bit little-endian samples two bytes at a
            ' time.
            For intIndex As Integer = 44 To bytWave.Length - 2 Step 2
                lstSamples.Add(BitConverter.ToInt16(bytWave, intIndex))
            Next
            lstSamples.AddRange(New Short(599) {})
            ' For a given frame type, the decoder asks this delegate for the byte count and the
            ' carrier count; here every type gets the encoded length and carrier count.
            Dim fnShape As WMFrameCodec.FrameShape = Function(intFrameType As Integer, ByRef intFrameCarriers As Integer)
                                                         intFrameCarriers = intCarriers
                                                         Return bytData.Length
                                                     End Function
            Dim intType As Integer
            Dim bytRead() As Byte = Nothing
            ' With only the first half of the samples the result is 0, taken here as "not complete
            ' yet"; the full buffer gives 1, type 3 and the bytes that went in.
            Assert.Equal(0, objCodec.Decode(lstSamples.Take(lstSamples.Count \ 2).ToArray, fnShape, intType, bytRead))
            Assert.Equal(1, objCodec.Decode(lstSamples.ToArray, fnShape, intType, bytRead))
            Assert.Equal(3, intType)
            Assert.Equal(bytData, bytRead)
            ' Noise over a stretch of the body fails the check; the type is still read.
            Dim objNoise As New Random(9)
            ' Noise covers indices Count - 4600 to Count - 1600, 3001 samples ending about a
            ' thousand samples short of the frame's end, since the last 600 are padding.
            For intIndex As Integer = lstSamples.Count - 4600 To lstSamples.Count - 1600
                lstSamples(intIndex) = CShort(objNoise.Next(-16000, 16000))
            Next
            Assert.Equal(-2, objCodec.Decode(lstSamples.ToArray, fnShape, intType, bytRead))
            Assert.Equal(3, intType)

            ' Heard 5 Hz high, the pilot at the sync point asks the NCO for 5 Hz less.
            Dim objDemodulate As New WMDemodulate
            Dim dblI() As Double = {}
            Dim dblQ() As Double = {}
            Dim dblPeak, dblCorrection As Double
            objDemodulate.NCOMixIQ(dblI, dblQ, dblPeak, WMFrameCodec.SampleBytes(lstSamples.ToArray), WMFrameCodec.NCOFrequency + 5, 12000)
            Assert.True(objDemodulate.AcquireCoarseSymbolFraming(0, dblI, dblQ, dblCorrection))
            ' The correction must be -5 Hz when rounded to one decimal place.
            Assert.Equal(-5, dblCorrection, 1)
        Next

        ' Peaks past the limit are softened alike on both sides.
        Dim fnSoftClip As Reflection.MethodInfo = GetType(WMModulate).GetMethod("SoftClip", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        For Each intSample As Integer In {15000, 20000, 30000}
            Assert.Equal(-CInt(fnSoftClip.Invoke(New WMModulate, {intSample, 16000})), CInt(fnSoftClip.Invoke(New WMModulate, {-intSample, 16000})))
        Next
    End Sub

End Class
