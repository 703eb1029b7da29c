' Runs one WINMOR radio mail session from a form: the user picks a channel, station and frequency,
' and the form connects through a WMInterface and swaps messages with the remote in the B2
' forwarding exchange. Received chunks are queued by the WMReceivedData handler and drained on the
' UI thread by tmrPoll. In the binary message state a chunk goes to B2MessageInbound; otherwise
' its bytes are cut at each CR into lines for ProtocolCommands. ProtocolCommands dispatches on two
' shared state values: enmState for the link handshake, and enmB2State for the proposal,
' acceptance and transfer steps. Outbound proposals, acceptance answers and confirmations share
' lstPendingOutboundMessages, lstAcceptance, intProposed and intCheckSum, so they must run in the
' order the remote's commands drive.
Option Compare Text
Imports System.Text
Imports System.Security.Cryptography
''' <summary>
''' Under Option Compare Text, the = and &lt;&gt; string tests in this class ignore case.
''' StartsWith, EndsWith and IndexOf stay case-sensitive, which is why ProtocolCommands upper-cases
''' each line before testing its prefix.
''' </summary>
Public Class Winmor

    ''' <summary>
    ''' Steps of the B2 exchange. The current value decides how ProtocolCommands handles a text
    ''' line, and whether tmrPoll passes a chunk to binary assembly (ReceivingB2Messages) or parses
    ''' it as text.
    ''' </summary>
    Enum B2States As Integer
        WaitingForNewCommand = 0
        ReceivingB2Proposal = 1
        ReceivingB2Messages = 2
        SendingB2Proposal = 3
        ReceivingB2Acceptance = 4
        SendingB2Messages = 5
        WaitingForAcknowledgement = 6
        Disconnecting = 7
    End Enum

    ''' <summary>
    ''' Link-level progress. Accepted means connected with the handshake still running; Commands
    ''' means the B2 exchange is live. Disconnecting is set before each disconnect request, so
    ''' ProtocolCommands ignores any lines that arrive afterwards.
    ''' </summary>
    Enum ELinkStates As Integer
        Undefined = 0
        Initialized = 1
        Connecting = 2
        Accepted = 3
        Commands = 4
        Disconnecting = 5
        Disconnected = 6
    End Enum

    ''' <summary>
    ''' Assigned only inside StateChange, so the status label always matches it.
    ''' </summary>
    Private enmB2State As B2States
    Private enmState As ELinkStates = ELinkStates.Undefined
    Private blnNeedAcknowledgement As Boolean
    ''' <summary>
    ''' Set when a ";PQ:" challenge arrives before the prompt; on the prompt a ";PR:" reply is then
    ''' sent.
    ''' </summary>
    Private blnSecureLogin As Boolean
    Private blnStarted As Boolean
    ''' <summary>
    ''' Records whether our SID and greeting line have been sent. The answering side sends them on
    ''' connect; the calling side sends them when the remote's prompt arrives.
    ''' </summary>
    Private blnSIDSent As Boolean = False
    ''' <summary>
    ''' Taken from the remote SID. When set, GetPendingOutboundMessages keeps only messages whose
    ''' single addressee is the connected callsign.
    ''' </summary>
    Private blnPeerToPeer As Boolean = False
    ''' <summary>
    ''' Number of messages answered "Y" in our last FS line that have not yet arrived.
    ''' B2MessageInbound counts it down, and at zero it turns the session to proposing our own
    ''' messages.
    ''' </summary>
    Private intInboundMessageCount As Integer
    Private intInboundProposalIndex As Integer
    ''' <summary>
    ''' Number of proposals in the last outbound block. B2Acceptance and B2ConfirmSentMessages cap
    ''' it at 5, the same as B2OutboundProposal, so all three walk the same front slice of the
    ''' pending list.
    ''' </summary>
    Private intProposed As Integer
    ''' <summary>The remote's answers to the last outbound block, one per proposal.</summary>
    Private lstAcceptance As New List(Of Integer)
    ''' <summary>
    ''' Running modulo-256 sum used for both directions of proposals. B2OutboundProposal resets it,
    ''' and so does the first FC line of an inbound block.
    ''' </summary>
    Private intCheckSum As Integer
    ''' <summary>
    ''' Message being rebuilt from binary bytes. It is created lazily on the next byte and closed
    ''' and cleared after each complete message or error.
    ''' </summary>
    Private objMessageInbound As Message
    Private objMain As Main
    ''' <summary>
    ''' WithEvents lets WMReceivedData and WMStatus from the interface reach the handlers below.
    ''' </summary>
    Private WithEvents objWMInterface As WMInterface
    ''' <summary>
    ''' IDs of the inbound proposals answered "Y", rebuilt each time a proposal block is checked.
    ''' </summary>
    Private lstInboundMessageIDs As New List(Of String)
    ''' <summary>
    ''' Outbox messages in database order. The first few are proposed; B2Acceptance reads them by
    ''' index in parallel with lstAcceptance; B2ConfirmSentMessages removes them from the front.
    ''' </summary>
    Private lstPendingOutboundMessages As New List(Of Message)
    ''' <summary>
    ''' The Synchronized wrapper makes each Enqueue, Dequeue, Count and Clear call individually
    ''' thread-safe between the event handler and the timer tick.
    ''' </summary>
    Public queReceivedData As Queue = Queue.Synchronized(New Queue)
    ''' <summary>
    ''' The digits that followed ";PQ:", passed to CHALLENGED_PASSWORD when the prompt arrives.
    ''' </summary>
    Private strChallengePhrase As String
    ''' <summary>
    ''' Upper-cased copy of the last line handled in the Commands state. B2OutboundProposal looks
    ''' for "FF" here to decide between ending the session and handing over the turn.
    ''' </summary>
    Private strLastCommandReceived As String
    Private strSecureReply As String
    ''' <summary>
    ''' Lines from the station list files, each a callsign followed by comma-separated frequencies;
    ''' a '#' in a frequency is removed when it is shown.
    ''' </summary>
    Private strSelectedRMSSites() As String
    ''' <summary>
    ''' Gathers text bytes across chunks until a CR ends the line, so a command split over two
    ''' chunks arrives whole.
    ''' </summary>
    Private sbdData As New StringBuilder

    ''' <summary>
    ''' External routine that turns the challenge and password into the number sent in the ";PR:"
    ''' reply. The number is written back through intPassword, and the Boolean result gates the
    ''' reply.
    ''' </summary>
    Public Declare Ansi Function CHALLENGED_PASSWORD Lib "VBSUPPORT.DLL" (ByVal strChallengePhrase As String, ByVal strPassword As String, ByRef intPassword As UInteger) As Boolean

    ''' <summary>
    ''' Handles the remote's FS answer to our block. It checks one answer per proposal, then streams
    ''' each accepted message from its given offset and files rejected ones as sent. If anything was
    ''' sent, it waits for the remote's next command to confirm; otherwise it hands over the turn at
    ''' once.
    ''' </summary>
    Private Sub B2Acceptance(ByVal strText As String)

        Dim intMessagesProposed As Integer = intProposed

        ' The cap must match B2OutboundProposal, which never proposes more than 5.
        If intMessagesProposed > 5 Then intMessagesProposed = 5
        lstAcceptance = B2ParseAcceptance(strText)
        ' Example: three proposals answered "FS YY" parse to two entries, so the link is dropped
        ' instead of pairing answers with the wrong messages.
        If lstAcceptance.Count <> intMessagesProposed Then
            WinmorLog("*** [418] Protocol error - response to proposals does not match..." & vbCrLf)
            enmState = ELinkStates.Disconnecting
            objWMInterface.NormalDisconnect()
            Exit Sub
        End If
        StateChange(B2States.SendingB2Messages)
        Dim intIndex1 As Integer
        For intIndex1 = 0 To intMessagesProposed - 1
            ' 0 or more means send, using the value as the offset passed to B2Output. -1 means
            ' rejected, and the message is filed as sent. Any other value, such as a deferral
            ' (-2), is only logged and the message stays in the outbox.
            Dim intStreamIndex As Integer = lstAcceptance.Item(intIndex1)
            ' Answer i belongs to pending message i, because the list has not been reordered since
            ' the proposal.
            Dim objOutboundMessage As Message = lstPendingOutboundMessages(intIndex1)
            If intStreamIndex >= 0 Then
                Dim bytOutBound() As Byte = objOutboundMessage.B2Output(intStreamIndex)
                ' An output of fewer than 6 bytes counts as an encoding failure, and the link is
                ' closed instead of sending a truncated stream.
                If bytOutBound.Length < 6 Then
                    WinmorLog("*** Protocol error - Message Id: " & objOutboundMessage.MessageId & " Offset: " & intStreamIndex.ToString & " Failure to encode B2 format..." & vbCrLf)
                    enmState = ELinkStates.Disconnecting
                    objWMInterface.NormalDisconnect()
                    Exit Sub
                End If
                WinmorLog("*** Sending " & objOutboundMessage.MessageId & "..." & vbCrLf)
                objWMInterface.DataToSend(bytOutBound)
                WMGlobals.blnSendingB2Message = True
                ' Setting this state marks that at least one message went out; the check after the
                ' loop depends on it.
                StateChange(B2States.WaitingForAcknowledgement)
            ElseIf intStreamIndex = -1 Then
                WinmorLog("***  Message Id: " & objOutboundMessage.MessageId & " Rejected, move to sent Items folder." & vbCrLf)
                ' The message stays in lstPendingOutboundMessages until the next rebuild or
                ' confirmation removes it.
                Globals.objExpressDatabase.ChangeFolder(objOutboundMessage.MessageId, "Sent Items")
            Else
                WinmorLog("*** Protocol error - Message Id: " & objOutboundMessage.MessageId & " Failure to Parse B2Acceptance: " & strText & vbCrLf)
            End If
        Next
        ' Something was sent, so confirmation waits for the remote's next command (FC, FF, FQ or a
        ' prompt), which ProtocolCommands routes to B2ConfirmSentMessages.
        If enmB2State = B2States.WaitingForAcknowledgement Then Exit Sub
        ' Nothing went out, so the pending list is rebuilt from the database, leaving out messages
        ' just moved to Sent Items.
        GetPendingOutboundMessages()
        StateChange(B2States.WaitingForNewCommand)
        If strLastCommandReceived IsNot Nothing AndAlso strLastCommandReceived.StartsWith("FF") Then
            Send("FQ")
            WinmorLog("*** Session End" & vbCrLf)
            enmState = ELinkStates.Disconnecting
            objWMInterface.NormalDisconnect()
        Else
            Send("FF")
        End If

    End Sub

    ''' <summary>
    ''' Files the accepted ones among the first intProposed messages (at most 5) as sent, so a
    ''' deferred one stays in the outbox, and removes them all from the front of the pending list.
    ''' This relies on the list order being unchanged since the proposal was sent.
    ''' </summary>
    Private Sub B2ConfirmSentMessages()

        Dim intMessagesProposed As Integer = intProposed

        If intMessagesProposed > 5 Then intMessagesProposed = 5
        Dim intIndex1 As Integer
        For intIndex1 = 0 To intMessagesProposed - 1
            ' Item 0 is always the right one, because each pass removes the front entry. The list
            ' must hold at least as many items as were proposed.
            Dim objOutboundMessage As Message = lstPendingOutboundMessages.Item(0)
            ' Uses the answers stored by the last B2Acceptance, where 0 or more meant the message
            ' was streamed.
            If lstAcceptance(intIndex1) >= 0 Then Globals.objExpressDatabase.ChangeFolder(objOutboundMessage.MessageId, "Sent Items")
            lstPendingOutboundMessages.RemoveAt(0)
        Next
        StateChange(B2States.WaitingForNewCommand)

    End Sub

    ''' <summary>
    ''' Collects an inbound proposal block line by line. ProtocolCommands calls it with blnNew True
    ''' for the first FC, then for each later line while the state is ReceivingB2Proposal. On F&gt;
    ''' it checks the checksum, answers FS with Y or N per proposal, and either starts binary
    ''' reception or waits for a command.
    ''' </summary>
    Private Sub B2InboundProposal(ByVal strText As String, Optional ByVal blnNew As Boolean = False)

        ' Static, so the block survives between calls; it is cleared only when a new block starts.
        Static lstInboundProposals As New List(Of String)

        If blnNew Then
            intCheckSum = 0
            lstInboundProposals.Clear()
        End If

        If strText.StartsWith("FC") Then
            ' Field 2 is the message ID checked later, so a line needs at least three
            ' space-separated fields.
            If strText.Split(" ").Length < 3 Then
                WinmorLog("*** Protocol error - Disconnecting" & vbCrLf)
                enmState = ELinkStates.Disconnecting
                objWMInterface.NormalDisconnect()
                Exit Sub
            End If
            lstInboundProposals.Add(strText)
            Dim chrNext As Char
            ' Every character is added, plus 13 for the CR that tmrPoll stripped. Example: a line
            ' "AB" adds 65 + 66 + 13 = 144.
            For Each chrNext In strText
                intCheckSum += Asc(chrNext)
            Next
            intCheckSum += 13
        ElseIf strText.StartsWith("F>") Then
            Dim strChecksum() As String = strText.Split(" ")
            ' Two's-complement negation of the low byte, so the line sums plus the checksum total
            ' 0 mod 256. Continuing the example, (-144) And &HFF = 112 = &H70, so the remote must
            ' send "F> 70".
            intCheckSum = (-intCheckSum) And &HFF
            ' Val with an "&H" prefix reads the field as hex. A missing field or a different value
            ' ends the link.
            If strChecksum.Length < 2 OrElse Val("&H" & strChecksum(1)) <> intCheckSum Then
                Send("[201] Protocol error - inbound checksum does not match", True)
                enmState = ELinkStates.Disconnecting
                objWMInterface.NormalDisconnect()
                Exit Sub
            End If
            intInboundMessageCount = 0
            lstInboundMessageIDs.Clear()
            Dim sbdResponse As New StringBuilder
            sbdResponse.Append("FS ")
            Dim strProposal As String
            Dim InboundField() As String
            For Each strProposal In lstInboundProposals
                InboundField = strProposal.Split(" ")
                If InboundField.Length < 3 Then
                    WinmorLog("*** Protocol error - Disconnecting" & vbCrLf)
                    enmState = ELinkStates.Disconnecting
                    objWMInterface.NormalDisconnect()
                    Exit Sub
                End If
                ' An ID already seen is refused with "N"; any other is accepted with "Y" and
                ' counted. Example: two proposals, the first already seen, give "FS NY" and a
                ' count of 1.
                If Globals.objExpressDatabase.IsMidSeen(InboundField(2)) Then
                    sbdResponse.Append("N")
                Else
                    sbdResponse.Append("Y")
                    lstInboundMessageIDs.Add(InboundField(2))
                    intInboundMessageCount += 1
                End If
            Next
            Send(sbdResponse.ToString, True)
            If intInboundMessageCount > 0 Then
                intInboundProposalIndex = 0
                StateChange(B2States.ReceivingB2Messages)
                ' Any partly built message is discarded so the first binary byte starts a fresh
                ' Message.
                If Not IsNothing(objMessageInbound) Then
                    objMessageInbound.Close()
                    objMessageInbound = Nothing
                End If
            Else
                ' Every proposal was refused, so no binary follows, and the remote's next command
                ' is awaited.
                StateChange(B2States.WaitingForNewCommand)
                Exit Sub
            End If
        Else
            ' While a block is being collected, any line that is neither FC nor F> ends the link.
            WinmorLog("*** Protocol error - Disconnecting" & vbCrLf)
            enmState = ELinkStates.Disconnecting
            objWMInterface.NormalDisconnect()
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Receives binary chunks while the state is ReceivingB2Messages. It feeds them one byte at a
    ''' time to the Message parser, where 0 or 2 means more is needed, 1 means a message is
    ''' complete, and a negative value means a stream error. Each complete message is decompressed,
    ''' decoded and saved to the InBox. After the last expected one, it starts our own proposal. Any
    ''' failure drops the link at once and clears the queue.
    ''' </summary>
    Private Sub B2MessageInbound(ByVal bytInbound() As Byte)

        Dim intBytesProcessed As Integer = 0
        Dim intB2Result As Integer

        Try
            Dim bytInboundByte As Byte
            For Each bytInboundByte In bytInbound
                ' Created per byte as needed, so bytes after one message in the same chunk begin
                ' the next one.
                If objMessageInbound Is Nothing Then
                    objMessageInbound = New Message
                End If
                intBytesProcessed += 1
                intB2Result = objMessageInbound.B2BinaryInput(bytInboundByte)
                Select Case intB2Result
                    Case 0, 2
                        Continue For
                    Case 1
                        'Process the message 
                        If Not objMessageInbound.Decompress(True) Then
                            If Globals.WMCB.WMDebugLog Then WMLogs.WriteDebug("[B2MessageInbound] Unable to Decompress received binary")
                            Send("[207] Protocol Error - Unable to decompress received binary compressed message...", True)
                            If Globals.WMCB.WMDebugLog Then WMLogs.WriteDebug("[207] Protocol Error - Unable to decompress received binary compressed message...")
                            enmState = ELinkStates.Disconnecting
                            objWMInterface.ImmediateDisconnect()
                            ' Queued chunks are discarded so they are not parsed after the drop.
                            queReceivedData.Clear()
                            objMessageInbound.Close()
                            objMessageInbound = Nothing
                            Exit Sub
                        End If

                        If Not objMessageInbound.B2DecodeMessage() Then
                            If Globals.WMCB.WMDebugLog Then WMLogs.WriteDebug("[B2MessageInbound] Unable to Decode received binary message...")
                            Send("[208] Protocol Error - Unable to decode received binary compressed message...", True)
                            If Globals.WMCB.WMDebugLog Then WMLogs.WriteDebug("[208] Protocol Error - Unable to decode received binary compressed message...")
                            enmState = ELinkStates.Disconnecting
                            objWMInterface.ImmediateDisconnect()
                            queReceivedData.Clear()
                            objMessageInbound.Close()
                            objMessageInbound = Nothing
                            Exit Sub
                        End If

                        ' One fewer message is awaited; the index records how many have arrived.
                        intInboundProposalIndex += 1
                        intInboundMessageCount -= 1

                        '***** This is where we must save the message
                        objMessageInbound.CMSSite = "WINMOR"
                        ' A failed save is logged and the link is dropped at once, so the remote
                        ' gets no next command that would acknowledge the message and keeps it.
                        Try
                            Globals.objExpressDatabase.SaveMessage(objMessageInbound, "InBox")
                        Catch Ex As Exception
                            WMLogs.Exception("[B2MessageInbound] Save message to Express Data base, Err: " & Ex.ToString)
                            WinmorLog("*** Failure saving message " & objMessageInbound.MessageId & " to data base.")
                            enmState = ELinkStates.Disconnecting
                            objWMInterface.ImmediateDisconnect()
                            queReceivedData.Clear()
                            objMessageInbound.Close()
                            objMessageInbound = Nothing
                            Exit Sub
                        End Try

                        WinmorLog("*** " & objMessageInbound.MessageId & " - " & objMessageInbound.UncompressedSize.ToString & "/" & objMessageInbound.CompressedSize.ToString & " bytes received" & vbCrLf)
                        ' The flag and the refresh let the main form show the new message while
                        ' the session continues.
                        Globals.blnNewMessageReceived = True
                        objMain.RefreshInbox()

                        ' The last expected message has arrived, so it is our turn.
                        ' B2OutboundProposal moves the state out of ReceivingB2Messages, and
                        ' tmrPoll then parses later chunks as text.
                        If intInboundMessageCount = 0 Then
                            objMessageInbound.Close()
                            objMessageInbound = Nothing
                            StateChange(B2States.SendingB2Proposal)
                            B2OutboundProposal()
                            Exit Sub
                        Else
                            objMessageInbound.Close()
                            objMessageInbound = Nothing
                            'Return to received proposal state
                            Continue For
                        End If
                    ' The error text is sent to the remote only when debug logging is on; the
                    ' immediate disconnect happens for every negative result.
                    Case Is < 0
                        'Protocol error
                        If intB2Result = -1 And Globals.WMCB.WMDebugLog Then
                            WMLogs.WriteDebug("[B2MessageInbound] Protocol Error: Received data stream not correct format...")
                            Send("*** Protocol Error - Received data stream not correct format...", True)
                        ElseIf intB2Result = -2 And Globals.WMCB.WMDebugLog Then
                            WMLogs.WriteDebug("[B2MessageInbound] Check sum failure - failed to assemble correct binary image")
                            Send("*** Check sum failure - failed to assemble correct binary image", True)
                        End If
                        enmState = ELinkStates.Disconnecting
                        objWMInterface.ImmediateDisconnect()
                        queReceivedData.Clear()
                        objMessageInbound.Close()
                        objMessageInbound = Nothing
                        Exit Sub
                End Select
            Next

        Catch Ex As Exception
            ' An unexpected exception is logged and swallowed, leaving the state and any partial
            ' message as they were.
            WMLogs.Exception("[B2MessageInbound] Err: " & Ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Proposes the next outbound block, or hands over or ends the session when nothing is pending.
    ''' Up to 5 messages from the front of the pending list are proposed while their compressed
    ''' sizes fit within 10000 bytes; the first message is always allowed. Each FC line adds to the
    ''' checksum sent in F&gt;, and the state then becomes ReceivingB2Acceptance.
    ''' </summary>
    Private Sub B2OutboundProposal()

        Dim intMessagesToSend As Integer = lstPendingOutboundMessages.Count
        Dim intSize As Integer = 0
        Dim blnMaxReached As Boolean = False
        intCheckSum = 0
        intProposed = 0
        If intMessagesToSend = 0 Then
            ' Both sides are empty when the remote's last command was FF, so FQ closes the
            ' session. Otherwise FF gives the remote its turn.
            If strLastCommandReceived IsNot Nothing AndAlso strLastCommandReceived.StartsWith("FF") Then
                StateChange(B2States.WaitingForNewCommand)
                Send("FQ")
                WinmorLog("*** Session End" & vbCrLf)
                enmState = ELinkStates.Disconnecting
                objWMInterface.NormalDisconnect()
                Exit Sub
            Else
                StateChange(B2States.WaitingForNewCommand)
                Send("FF")
                Exit Sub
            End If
        End If
        If intMessagesToSend > 5 Then intMessagesToSend = 5
        Dim intIndex0 As Integer
        For intIndex0 = 0 To intMessagesToSend - 1
            Dim objOutboundMessage As Message = lstPendingOutboundMessages(intIndex0)
            ' Example with compressed sizes 4000, 5000 and 3000: 4000, then 9000 fits, then 12000
            ' exceeds 10000, so the loop stops with intProposed = 2. Messages after the first that
            ' does not fit are not tried.
            If intIndex0 = 0 Then
                intSize = objOutboundMessage.CompressedSize
            ElseIf intSize + objOutboundMessage.CompressedSize > 10000 Then
                blnMaxReached = True
            Else
                intSize += objOutboundMessage.CompressedSize
            End If
            If intMessagesToSend = 1 Then blnMaxReached = False
            If blnMaxReached Then Exit For
            intProposed += 1
            Dim strResult As String = objOutboundMessage.B2Proposal
            ' A message whose proposal text is empty adds nothing to the block or the checksum,
            ' although it was already counted in intProposed.
            If strResult = "" Then Continue For
            Dim chrNext As Char
            For Each chrNext In strResult
                intCheckSum += Asc(chrNext)
            Next
            ' The same rule as inbound: character codes plus 13 for the CR that Send appends.
            intCheckSum += 13
            Send(strResult)
        Next
        intCheckSum = -intCheckSum
        ' Low byte in two hex digits. A sum of 144 gives "70", and a result of 5 is padded to
        ' "05".
        Dim strCheckSum As String = Strings.Right("0" & Hex(intCheckSum And &HFF), 2)
        ' The state is set before F> is sent, so the remote's answer is routed to B2Acceptance.
        StateChange(B2States.ReceivingB2Acceptance)
        Send("F> " & strCheckSum)

    End Sub

    ''' <summary>
    ''' Turns the FS answer into one entry per proposal: 0 means accept, -1 reject and -2 defer. A
    ''' run of digits becomes that number through implicit string-to-Integer conversion, and letters
    ''' such as F and S and spaces are skipped. Example: "FS Y!120N" gives {0, 120, -1}.
    ''' B2Acceptance uses 120 as the resume offset.
    ''' </summary>
    Private Function B2ParseAcceptance( _
                    ByVal strText As String) As List(Of Integer)
        '+ or H or Y = message was accepted (H corresponds to + and Y to H)
        '- or R or N = message was rejected (N corresponds to -, R corresponds to RMS Express's “- Reject (Have)”)
        '= or L = message was deferred (L corresponds to =, RMS Express's “= Reject (Later)")
        '! = message was aborted 
        '0,1,2,3,4,5,6,7,8,9 digits 0-9 specify the server message # in the server's waiting queue

        'This routine takes an input of a B2 acceptance string  in strText 
        '   and returns the integer list of 0s, positive values or -1s

        Dim lstResult As New List(Of Integer)
        Dim sbdNumber As New StringBuilder
        Dim chrDigit As Char
        For Each chrDigit In strText
            Select Case chrDigit
                Case "+"c, "H"c, "Y"c
                    If sbdNumber.Length > 0 Then
                        ' A digit run is closed off when the next code character arrives, so a
                        ' number collected after "!" is stored before the new answer.
                        lstResult.Add(sbdNumber.ToString)
                        sbdNumber.Length = 0
                    End If
                    lstResult.Add(0)
                Case "-"c, "N"c, "R"c
                    If sbdNumber.Length > 0 Then
                        lstResult.Add(sbdNumber.ToString)
                        sbdNumber.Length = 0
                    End If
                    lstResult.Add(-1)
                Case "="c, "L"c
                    If sbdNumber.Length > 0 Then
                        lstResult.Add(sbdNumber.ToString)
                        sbdNumber.Length = 0
                    End If
                    lstResult.Add(-2)

                Case "!"c
                    If sbdNumber.Length > 0 Then
                        lstResult.Add(sbdNumber.ToString)
                    End If
                    sbdNumber.Length = 0
                Case "0"c, "1"c, "2"c, "3"c, "4"c, "5"c, "6"c, "7"c, "8"c, "9"c
                    sbdNumber.Append(chrDigit)
            End Select
        Next
        If sbdNumber.Length > 0 Then lstResult.Add(sbdNumber.ToString)

        Return lstResult

    End Function

    ''' <summary>
    ''' Asks for confirmation before closing whenever the global WINMOR state is anything other than
    ''' Disconnected or Offline.
    ''' </summary>
    Private Sub btnClose_Click(ByVal sender As System.Object, _
                               ByVal e As System.EventArgs) Handles btnClose.Click
        If WMGlobals.enmWINMORState <> WMGlobals.ConnectionState.Disconnected And WMGlobals.enmWINMORState <> WMGlobals.ConnectionState.Offline Then
            If MsgBox("A WINMOR session is active!" & vbCr & "Continue with close?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                Exit Sub
            End If
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Checks the callsign, a frequency between 1800000 and 54000000 Hz, and a busy channel. It
    ''' then stores the remote callsign and frequency in the channel block and asks the interface to
    ''' connect. The session log is cleared first, so each attempt starts a fresh display.
    ''' </summary>
    Private Sub btnStart_Click(ByVal sender As System.Object, _
                               ByVal e As System.EventArgs) Handles btnStart.Click

        Dim intHertz As Integer

        If IsValidRadioCallsign(cmbCallsigns.Text) = False Then
            MsgBox(cmbCallsigns.Text & " is not a valid radio callsign...", MsgBoxStyle.Information)
            cmbCallsigns.Focus()
            Exit Sub
        End If
        intHertz = KHzToHz(cmbCenterFrequencies.Text)
        If intHertz < 1800000 Or intHertz > 54000000 Then
            MsgBox("Not a valid frequency. Select frequency from selected RMS or enter a frequency between 1800.0 and 54000.0 KHz.", MsgBoxStyle.Information)
            cmbCenterFrequencies.Focus()
            Exit Sub
        End If

        If WMGlobals.intBusy > 0 Then
            If MsgBox("The channel appears busy!" & vbCrLf & "Two WINMOR sessions cannot operate on the same frequency." & vbCr & vbCr & _
                      "                       Continue with connect?", MsgBoxStyle.YesNo, "Busy Channel Detected!") = MsgBoxResult.No Then
                Exit Sub
            End If
        End If

        Globals.WMCB.Channel.RemoteCallsign = cmbCallsigns.Text.Trim.ToUpper
        ' A 'w' marker in the frequency text is removed before the kHz value is converted.
        Globals.WMCB.Channel.Hertz = KHzToHz(cmbCenterFrequencies.Text.Replace("w", ""))

        txtWinmorSession.Text = ""
        txtWinmorSession.TextAlign = HorizontalAlignment.Left
        WinmorLog("*** Connect Request to " & Globals.WMCB.Channel.RemoteCallsign & " at " & TimestampEx() & vbCrLf)

        ' Now, indicate state change to WMControlBlock()
        If Not objWMInterface.Connect() Then
            WMLogs.Exception("[btnStart.click]   objWMInterface.Connect() returned False")
        Else
            ' Clearing the CW ID flag after a successful connect request lets a new ID be sent for
            ' this session.
            WMGlobals.blnCWIDSent = False
        End If

    End Sub

    Private Sub btnStop_Click(ByVal sender As System.Object, _
                              ByVal e As System.EventArgs) Handles btnStop.Click

        ' Disabled at once so a second click cannot repeat the disconnect while it is in progress.
        btnStop.Enabled = False
        If objWMInterface IsNot Nothing Then
            enmState = ELinkStates.Disconnecting
            objWMInterface.ImmediateDisconnect()
            WinmorLog("*** Stop request at " & TimestampEx() & "  ... Timeout in 15 seconds." & vbCrLf)
        End If

    End Sub

    Private Function ChallengePhrase() As String
        'Create a 8 digit decimal string to be sent to remote system as challenge/response
        Dim bytRandom(3) As Byte
        Using objRandom As RandomNumberGenerator = RandomNumberGenerator.Create()
            objRandom.GetBytes(bytRandom)
        End Using
        Return ";PQ: " & (BitConverter.ToUInt32(bytRandom, 0) Mod 100000001UI).ToString & vbCr
    End Function

    Private Sub cmbCallsigns_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbCallsigns.Leave
        cmbCallsigns.Text = cmbCallsigns.Text.ToUpper.Trim
    End Sub

    Private Sub cmbCallsigns_SelectedIndexChanged(ByVal sender As Object,
                                                  ByVal e As System.EventArgs) Handles cmbCallsigns.SelectedIndexChanged

        Dim strFrequencies() As String
        Dim intSite As Integer
        Dim intIndex As Integer

        ' Finds the station line starting with the selected callsign plus a comma, and lists its
        ' remaining fields as frequencies with '#' removed, selecting the first.
        For intSite = 0 To strSelectedRMSSites.Length - 1
            If strSelectedRMSSites(intSite).StartsWith(cmbCallsigns.Text & ",") Then
                strFrequencies = strSelectedRMSSites(intSite).Split(",")
                If strFrequencies.Length > 1 Then
                    cmbCenterFrequencies.Items.Clear()
                    cmbCenterFrequencies.Text = ""
                    For intIndex = 1 To strFrequencies.Length - 1
                        cmbCenterFrequencies.Items.Add(strFrequencies(intIndex).Replace("#", ""))
                    Next
                End If
                cmbCenterFrequencies.SelectedIndex = 0
                Exit For
            End If
        Next
        ' Stored whether or not a matching station line was found.
        Globals.WMCB.Channel.RemoteCallsign = cmbCallsigns.Text

    End Sub

    Private Sub cmbCenterFrequencies_Leave(sender As Object, e As System.EventArgs) Handles cmbCenterFrequencies.Leave
        cmbCenterFrequencies.Text = cmbCenterFrequencies.Text.Trim
    End Sub

    ''' <summary>
    ''' Shows the dial frequency 1.5 kHz below the entered center, for USB. Example: "7102.0" shows
    ''' "USB Dial Frequency: 7100.5 kHz". Text that is not numeric, or is outside 1800 to 54000 kHz,
    ''' shows "---".
    ''' </summary>
    Private Sub cmbCenterFrequencies_TextChanged(sender As Object, e As System.EventArgs) Handles cmbCenterFrequencies.TextChanged, cmbCenterFrequencies.SelectedIndexChanged

        Dim dblKHz As Double

        If Not IsNumeric(cmbCenterFrequencies.Text.Replace("w", "")) Then
            lblDialFrequency.Text = "---"
            Exit Sub
        End If
        ' Implicit string-to-Double conversion; IsNumeric above has already accepted the text.
        dblKHz = cmbCenterFrequencies.Text.Replace("w", "")
        If dblKHz < 1800 Or dblKHz > 54000 Then
            lblDialFrequency.Text = "---"
        Else
            lblDialFrequency.Text = "USB Dial Frequency: " & Format(dblKHz - 1.5, "0.0 kHz")
        End If
        Globals.WMCB.Channel.Hertz = KHzToHz(cmbCenterFrequencies.Text)

    End Sub

    Private Sub cmbChannelNames_TextChanged(sender As Object, e As System.EventArgs) Handles cmbChannelNames.TextChanged

        If cmbChannelNames.Text.Trim = "" Then Exit Sub
        ' Applies a saved channel only when the typed text names a section whose stored "Channel
        ' Name" equals it. Under Option Compare Text this comparison ignores case.
        If cmbChannelNames.Text.Trim <> Globals.objSavedProperties.GetString(cmbChannelNames.Text.Trim, "Channel Name", "") Then Exit Sub

        Globals.WMCB.Channel.Name = cmbChannelNames.Text.Trim
        Globals.WMCB.Channel.BusyHold = Globals.objSavedProperties.GetBoolean(cmbChannelNames.Text.Trim, "Busy Hold", False)
        cmbCallsigns.Text = Globals.objSavedProperties.GetString(cmbChannelNames.Text.Trim, "Remote Callsign", "")
        ' The stored center frequency is in Hz and is shown in kHz.
        cmbCenterFrequencies.Text = HzToKHz(Globals.objSavedProperties.GetInteger(cmbChannelNames.Text.Trim, "Center Frequency", 0))

    End Sub

    ''' <summary>
    ''' Rebuilds the pending list from the database outbox in the SortedList's key order. Messages
    ''' that fail to load are skipped. In a peer-to-peer session, only messages addressed solely to
    ''' the connected callsign are kept.
    ''' </summary>
    Private Sub GetPendingOutboundMessages()

        Dim objMessage As Message
        lstPendingOutboundMessages.Clear()

        ' Get list of all unsent messages
        Dim strOutboundMID As String
        Dim sl As SortedList(Of String, String)
        ' Note;  only get new messages - ignore results of FBB forward requests...
        sl = Globals.objExpressDatabase.GetOutboxMessageIDList()

        For Each strOutboundMID In sl.Values
            objMessage = New Message
            If Not objMessage.GetMessage(strOutboundMID) Then
                Continue For
            End If
            If blnPeerToPeer Then
                If objMessage.IsOnlyAddressee(WMGlobals.stcConnectedCall.strCallsign) Then
                    If Globals.WMCB.WMDebugLog Then WMLogs.WriteDebug("[GetPendingOutboundMessages] MID: " & strOutboundMID & " For: " & WMGlobals.stcConnectedCall.strCallsign)
                    lstPendingOutboundMessages.Add(objMessage)
                End If
            Else
                lstPendingOutboundMessages.Add(objMessage)
            End If

        Next

    End Sub

    Private Sub OnWMReceivedData(ByVal bytNewData As Byte()) Handles objWMInterface.WMReceivedData

        ' Only queues the data. Parsing happens in tmrPoll_Tick on the form's thread, which keeps
        ' all state changes in one place.
        queReceivedData.Enqueue(bytNewData)

    End Sub

    ''' <summary>
    ''' Reacts to connection status text meant for lblConnectedCall. "Connected to" resets the
    ''' buffers and enters Accepted; on the answering side it also sends our SID and a greeting
    ''' ending in "&gt;", which the caller takes as the prompt. Empty text marks a disconnect once
    ''' and logs the statistics. Text containing "Failure" marks a failed attempt.
    ''' </summary>
    Private Sub OnWMStatus(ByVal stcStatus As WMGlobals.Status) Handles objWMInterface.WMStatus
        ' Process status messages from other routines
        ' Need to find out if this is for me.  

        ' For now, this is Winmor specific since systems only used for Winmor
        If stcStatus.ControlName = "lblConnectedCall" Then
            ' Now, decode connectstatus and set state for this instance
            If (stcStatus.Text.IndexOf("Connected to") <> -1) Then
                ' I'm connected.  Save my state, report
                WinmorLog("*** " & stcStatus.Text & " at " & TimestampEx() & vbCrLf)
                WMGlobals.intWINMORConnects += 1
                WMGlobals.blnCWIDSent = False     ' Flag for allowing interval transmission of CW ID
                ' Leftover bytes from an earlier session must not be parsed as part of this one.
                queReceivedData.Clear()
                sbdData.Length = 0
                StateChange(B2States.WaitingForNewCommand)
                enmState = ELinkStates.Accepted
                If Not WMGlobals.stcConnectedCall.blnInitiatedConnection Then
                    Send(MySID)
                    Send("; " & WMGlobals.stcConnectedCall.strCallsign & " DE " & strMyCallsign & " (" & strMyGridSquare & ") >")
                    blnSIDSent = True
                Else
                    blnSIDSent = False
                End If
                StateChange(B2States.WaitingForNewCommand)

            ElseIf stcStatus.Text.Trim = "" Then  ' Empty string?
                ' I'm not connected.  If this is a state change, save it
                If enmState <> ELinkStates.Disconnected Then
                    WinmorLog("*** Disconnected at " & TimestampEx() & vbCrLf)
                    LogStats()
                    enmState = ELinkStates.Disconnected
                    StateChange(B2States.WaitingForNewCommand)
                    lblStatus.Text = "Disconnected"
                    Me.Refresh()
                    blnSIDSent = False

                End If

            ElseIf (stcStatus.Text.IndexOf("Failure") <> -1) Then
                ' I'm not connected.  Connection attempt failure
                WinmorLog("*** " & stcStatus.Text & " at " & TimestampEx() & vbCrLf)
                enmState = ELinkStates.Disconnected
                StateChange(B2States.WaitingForNewCommand)
                blnSIDSent = False
                lblStatus.Text = "Disconnected"
                Me.Refresh()
            Else
                ' Unknown status message.  Ignore for now.
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes a summary of the finished session to the log. Clearing blnStatsValid at the end
    ''' ensures each session is summarized only once.
    ''' </summary>
    Private Sub LogStats()
        ' Just output statistics
        Dim sbdStats As New StringBuilder

        ' Test for valid statistics
        If Not WMGlobals.stcSessionStats.blnStatsValid Then Exit Sub

        sbdStats.Append("[Session Stats:]   Duration: " & Format(Now.Subtract(WMGlobals.stcSessionStats.dttSessionStart).TotalMinutes, "##0.00") & " min" & vbCrLf)
        sbdStats.Append(("   Bandwidth:         " & WMGlobals.stcSessionStats.intSessionBandwidth.ToString).PadRight(30) & "   ISS Mode Shifts:       " & WMGlobals.stcSessionStats.intGearShifts.ToString & vbCrLf)
        sbdStats.Append("   Decode Attempts:   " & WMGlobals.stcSessionStats.intDecodeAttempts.ToString & vbCrLf)
        sbdStats.Append(("   Weak R-S Decodes :  " & WMGlobals.stcSessionStats.intWeakRSDecodes.ToString).PadRight(30) & "   Weak R-S Sums:      " & WMGlobals.stcSessionStats.intWeakRSSumDecodes.ToString & vbCrLf)
        sbdStats.Append(("   Strong R-S Decodes: " & WMGlobals.stcSessionStats.intStrongRSDecodes.ToString).PadRight(30) & "   Strong R-S Sums:    " & WMGlobals.stcSessionStats.intStrongRSSumDecodes.ToString & vbCrLf)
        sbdStats.Append(("   Bytes Sent :       " & WMGlobals.stcConnectedCall.intBytesConfirmed.ToString).PadRight(30) & "   Bytes Received:    " & WMGlobals.stcConnectedCall.intBytesSequenced.ToString & vbCrLf)
        ' Total bytes both ways per minute. Example: 3000 sent and 6000 received over 3 minutes
        ' give 3000.
        sbdStats.Append("   Throughput(bytes/min)  Session Avg: " & CInt((WMGlobals.stcConnectedCall.intBytesConfirmed + WMGlobals.stcConnectedCall.intBytesSequenced) / Now.Subtract(WMGlobals.stcSessionStats.dttSessionStart).TotalMinutes).ToString)
        sbdStats.Append("   Max 1 min Avg: " & WMGlobals.stcSessionStats.intMax1MinThruput.ToString & vbCrLf)
        ' The added 1 keeps the divisor above zero. Example: an offset of 2 over 1000 symbols
        ' gives 1000000 * 2 / 128001, about 15.6, which CInt rounds to 16.
        sbdStats.Append("   Estimated Sample Rate Offset (ppm): " & CInt(1000000 * WMGlobals.stcConnectedCall.intTotalTrackOffset / (1 + WMGlobals.stcConnectedCall.intTotalSymbols * 128)).ToString & vbCrLf & vbCrLf)

        WinmorLog(sbdStats.ToString)
        WMGlobals.stcSessionStats.blnStatsValid = False

    End Sub

    ''' <summary>
    ''' Splits the remote SID on '-' and requires the last field to contain "B2"; otherwise it
    ''' refuses and disconnects. Example: "[ABC-1.0-B2FHM$]" gives the last field "B2FHM$]", so the
    ''' link continues. The peer test uses IndexOf, so it is case-sensitive.
    ''' </summary>
    Private Sub ParseInboundSID(ByVal strText As String)
        Dim strRemote As String
        Dim SID() As String

        SID = strText.Split("-")
        strRemote = SID(UBound(SID))

        If strRemote.IndexOf("B2") = -1 Then
            WinmorLog("*** B2F Protocol Required - Disconnecting" & vbCrLf)
            Send("B2F protocol required")
            enmState = ELinkStates.Disconnecting
            objWMInterface.NormalDisconnect()
        Else
            ' Remember whether the remote software is a peer client when making protocol decisions
            blnPeerToPeer = SID(0).Trim.IndexOf("RMS Express") <> -1
        End If

    End Sub

    ''' <summary>
    ''' Dispatches one CR-terminated line. In Accepted it handles the SID, the ";PQ:" challenge and
    ''' the prompt ending in "&gt;". In Commands it routes the line by enmB2State to the proposal,
    ''' acceptance and confirmation routines. Every other link state ignores the line.
    ''' </summary>
    Private Sub ProtocolCommands(ByVal strText As String)
        ' Note: subroutine performs side effects...
        Dim intPasswordChallenge As UInteger
        If Globals.WMCB.WMDebugLog Then WMLogs.WriteDebug("[Winmor.ProtocolCommands] B2State:" & enmB2State.ToString & " Command:" & strText)

        WinmorLog(strText & vbCr & vbLf)

        Dim strCommand As String = strText.ToUpper
        Select Case enmState
            Case ELinkStates.Accepted
                '[the SID prompt]
                '; Remote De Local >

                If strCommand.StartsWith("[") And strText.EndsWith("]") Then
                    ' The calling side stays in Accepted after the SID until the remote's prompt
                    ' arrives; the answering side moves to Commands here.
                    ParseInboundSID(strText)
                    strLastCommandReceived = strCommand
                    GetPendingOutboundMessages()
                    If WMGlobals.stcConnectedCall.blnInitiatedConnection = False Then
                        enmState = ELinkStates.Commands
                    End If

                ElseIf strText.EndsWith(">") Then

                    enmState = ELinkStates.Commands
                    If blnSIDSent = False Then
                        Send(MySID)
                    End If
                    If blnSecureLogin = True Then
                        If CHALLENGED_PASSWORD(strChallengePhrase, strMyPassword, intPasswordChallenge) Then
                            ' Ten-digit zero padding, then the last eight digits are kept.
                            ' Example: 1234567890 gives "34567890", and 42 gives "00000042".
                            strSecureReply = ";PR: " & Format(intPasswordChallenge, "0000000000").Substring(2, 8)
                            Send(strSecureReply)
                        End If
                    End If
                    If blnSIDSent = False Then
                        Send("; " & WMGlobals.stcConnectedCall.strCallsign & " DE " & strMyCallsign & " (" & strMyGridSquare & ")")
                        blnSIDSent = True
                    End If
                    StateChange(B2States.WaitingForNewCommand)
                    ' On the calling side the prompt means it proposes first.
                    B2OutboundProposal()

                ElseIf strCommand.StartsWith(";PQ: ") Then
                    ' Process secure login reply
                    strChallengePhrase = strCommand.Substring(4).Trim
                    If Not IsNumeric(strChallengePhrase) Then
                        WinmorLog("*** Non-numeric challange phrase - ending connection" & vbCr & vbLf)
                        enmState = ELinkStates.Disconnecting
                        objWMInterface.NormalDisconnect()
                    Else
                        blnSecureLogin = True
                    End If
                End If
            Case ELinkStates.Commands
                ' Stored for every line in this state, so B2OutboundProposal can tell when the
                ' remote has just sent FF.
                strLastCommandReceived = strCommand
                Select Case enmB2State

                    Case B2States.WaitingForNewCommand
                        ' Comment lines starting with ";" and status lines starting with "***" are
                        ' ignored.
                        If strCommand.StartsWith(";") Then
                        ElseIf strCommand.StartsWith("***") Then
                        ElseIf strCommand.StartsWith("FC") Then
                            ' Parse inbound proposal
                            If blnNeedAcknowledgement Then B2ConfirmSentMessages()
                            StateChange(B2States.ReceivingB2Proposal)
                            B2InboundProposal(strText, True)
                        ElseIf strCommand.StartsWith("FF") Then
                            If blnNeedAcknowledgement Then B2ConfirmSentMessages()
                            B2OutboundProposal()
                        ElseIf strCommand.StartsWith("S") Then
                            ' Secure login - for now, do not allow
                            Send("*** Command: '" & strCommand & "' not recognized - disconnecting")
                            enmState = ELinkStates.Disconnecting
                            objWMInterface.NormalDisconnect()
                        ElseIf strCommand.StartsWith("B") Then
                            ' Should not be seeing BYE in this state.
                            enmState = ELinkStates.Disconnecting
                            WinmorLog("*** Command " & strCommand & " ... Disconnecting")
                            objWMInterface.NormalDisconnect()
                        ElseIf strCommand.StartsWith("FQ") Then
                            enmState = ELinkStates.Disconnecting
                            objWMInterface.NormalDisconnect()
                        ElseIf strCommand.EndsWith(">") Then
                            ' Discard timeout message.   Ignore
                        Else
                            Send("*** Command: '" & strCommand & "'  not recognized - disconnecting")
                            objWMInterface.NormalDisconnect()
                        End If
                    Case B2States.ReceivingB2Acceptance
                        B2Acceptance(strText)
                    Case B2States.SendingB2Messages
                        ' Should not be receiving anything in this state
                    Case B2States.WaitingForAcknowledgement
                        ' Any of FC, FF, FQ or a prompt shows the remote received the streamed
                        ' block, so the accepted messages are filed as sent before the session
                        ' moves on.
                        If strCommand.StartsWith(";") Then
                        ElseIf strCommand.StartsWith("***") Then
                        ElseIf strCommand.StartsWith("FC") Then
                            ' Parse inbound proposal
                            B2ConfirmSentMessages()
                            StateChange(B2States.ReceivingB2Proposal)
                            B2InboundProposal(strText, True)
                        ElseIf strCommand.StartsWith("FF") Then
                            B2ConfirmSentMessages()
                            B2OutboundProposal()
                        ElseIf strCommand.StartsWith("FQ") Then
                            B2ConfirmSentMessages()
                            enmState = ELinkStates.Disconnecting
                            objWMInterface.NormalDisconnect()
                        ElseIf strCommand.EndsWith(">") Then
                            ' Discard timeout message.   Ignore
                            B2ConfirmSentMessages()
                            B2OutboundProposal()
                        ElseIf strCommand.StartsWith("S") Then
                            ' Secure login - for now, do not allow
                            Send("*** Command: '" & strCommand & "' not recognized - disconnecting")
                            enmState = ELinkStates.Disconnecting
                            objWMInterface.NormalDisconnect()
                        ElseIf strCommand.StartsWith("B") Then
                            ' Should not be seeing BYE in this state.
                            WinmorLog("*** Command: " & strCommand & " ...Disconnecting")
                            enmState = ELinkStates.Disconnecting
                            objWMInterface.NormalDisconnect()
                        ElseIf strCommand.StartsWith("*** Reconnected to") Then
                            enmState = ELinkStates.Disconnecting
                            objWMInterface.NormalDisconnect()
                        Else
                            ' Unknown command - disconnect for now and evaluate
                            Send("*** Command: '" & strCommand & "'  not recognized - disconnecting")
                            enmState = ELinkStates.Disconnecting
                            objWMInterface.NormalDisconnect()
                        End If

                    Case B2States.ReceivingB2Proposal
                        B2InboundProposal(strText)
                    ' Reached when more text lines follow the F> in the same received chunk,
                    ' because tmrPoll picks the binary path once per chunk.
                    Case B2States.ReceivingB2Messages
                        ' Should not be trying to deal with commands while receiving binary data
                        Send("*** Protocol error while receiving binary data - disconnecting")
                        If Globals.WMCB.WMDebugLog Then WMLogs.WriteDebug("[ProtocolCommands] *** Protocol error while receiving binary data - disconnecting")
                        enmState = ELinkStates.Disconnecting
                        objWMInterface.ImmediateDisconnect()
                    Case B2States.Disconnecting
                        ' Don't deal with anything while we are terminating the call
                End Select
            Case ELinkStates.Connecting
                ' Nothing to do here...
            Case ELinkStates.Disconnecting
                ' Not much to do here...
            Case ELinkStates.Disconnected
                ' How did we get here?   
            Case ELinkStates.Initialized
                ' How did we get here?   
            Case ELinkStates.Undefined
                ' How did we get here?   
            Case Else
                ' Not sure how we got here...

        End Select

    End Sub

    ''' <summary>
    ''' Logs the text indented and sends it, appending a CR unless blnCR is False.
    ''' </summary>
    Private Sub Send(ByVal strText As String, Optional ByVal blnCR As Boolean = True)

        If blnCR Then
            WinmorLog("   " & strText & vbCr & vbLf)
            objWMInterface.DataToSend(GetBytes(strText & Chr(13)))

        Else
            WinmorLog("   " & strText)
            objWMInterface.DataToSend(GetBytes(strText))

        End If

    End Sub

    ''' <summary>
    ''' Loads the station list: the MARS file for a MARS callsign, otherwise the public file with
    ''' the EmComm file appended when present. It fills the callsign list with the text before each
    ''' line's first comma and restores the saved callsign and frequency. It returns False when the
    ''' required file is missing.
    ''' </summary>
    Private Function SetRMSList() As Boolean

        Dim strRMSList() As String
        Dim strLine As String

        'First read the list of RMS stations and build the Stations selection buttons
        If IsMARSCallsign(strMyCallsign) Then
            If IO.File.Exists(strExecutionDirectory & "MARSPMBOs.txt") Then
                strRMSList = GetRMSList(strExecutionDirectory & "MARSPMBOs.txt")
            Else
                MsgBox("No MARSPMBOs.txt file!" & vbCr & "This is not an Error...there just aren't any WINMOR enabled PMBOs/RMSs yet!", MsgBoxStyle.Information, "No MARS PMBO File")
                Return False
            End If
        Else
            If IO.File.Exists(strExecutionDirectory & "PublicPMBOs.txt") Then
                strRMSList = GetRMSList(strExecutionDirectory & "PublicPMBOs.txt")
                'Check to see if we have EMcomm Qualifications
                If IO.File.Exists(strExecutionDirectory & "EmCommPMBOs.txt") Then
                    'Append the specialized EMCOMM sites
                    Dim strEMCOMMSites() As String = GetRMSList(strExecutionDirectory & "EmCommPMBOs.txt")
                    Dim intPublicSites As Integer = strRMSList.Length
                    ' Example: 10 public and 3 EmComm lines grow the array to 13, and the copy
                    ' starts at index 10.
                    ReDim Preserve strRMSList(strRMSList.Length + strEMCOMMSites.Length - 1)
                    Array.Copy(strEMCOMMSites, 0, strRMSList, intPublicSites, strEMCOMMSites.Length)
                End If
            Else
                MsgBox("No PublicPMBOs.txt file!" & vbCr & "This is not an Error...there just aren't any WINMOR enabled PMBOs/RMSs yet!", MsgBoxStyle.Information, "No Public PMBO File")
                Return False
            End If

        End If

        If strRMSList.Length > 0 Then
            strSelectedRMSSites = strRMSList
            cmbCallsigns.Items.Clear()
            For Each strLine In strRMSList
                cmbCallsigns.Items.Add(strLine.Substring(0, strLine.IndexOf(",")))
            Next
            cmbCallsigns.Text = Globals.WMCB.Channel.RemoteCallsign
            cmbCenterFrequencies.Text = HzToKHz(Globals.WMCB.Channel.Hertz)
        Else
            cmbCallsigns.Items.Clear()
            cmbCallsigns.Text = Globals.WMCB.Channel.RemoteCallsign
            cmbCenterFrequencies.Items.Clear()
            cmbCenterFrequencies.Text = HzToKHz(Globals.WMCB.Channel.Hertz)

        End If

        Return True

    End Function

    ''' <summary>
    ''' The only place enmB2State is set. WaitingForAcknowledgement deliberately shows the same text
    ''' as SendingB2Messages. Refresh repaints at once, because these changes happen inside the
    ''' timer tick.
    ''' </summary>
    Private Sub StateChange(ByVal enmNewState As B2States)
        enmB2State = enmNewState
        Select Case enmNewState
            Case B2States.Disconnecting
                lblStatus.Text = "Disconnecting"
            Case B2States.ReceivingB2Acceptance
                lblStatus.Text = "Receiving Acceptance"
            Case B2States.ReceivingB2Messages
                lblStatus.Text = "Receiving Messages"
            Case B2States.ReceivingB2Proposal
                lblStatus.Text = "Receiving Proposal"
            Case B2States.SendingB2Proposal
                lblStatus.Text = "Sending Proposal"
            Case B2States.SendingB2Messages
                lblStatus.Text = "Sending Messages"
            Case B2States.WaitingForAcknowledgement
                lblStatus.Text = "Sending Messages"
            Case B2States.WaitingForNewCommand
                lblStatus.Text = "Waiting for Command"
        End Select
        Me.Refresh()
    End Sub

    Private Sub tmrPoll_Tick(sender As System.Object, e As System.EventArgs) Handles tmrPoll.Tick

        Dim b As Byte
        Dim bytData() As Byte

        ' Stopped during the tick so it cannot re-enter while a long receive or dispatch runs; it
        ' is restarted at the end.
        tmrPoll.Stop()

        If blnStarted Then
            ' Don't do the after startup initialization...
        Else
            ' Set before initialization, so a later tick never repeats it, even after the early
            ' exit below.
            blnStarted = True

            SetRMSList()

            If Globals.WMCB.Channel.Name IsNot Nothing AndAlso Globals.WMCB.Channel.Name <> "" Then
                cmbCallsigns.Text = Globals.objSavedProperties.GetString(Globals.WMCB.Channel.Name, "Remote Callsign", "")
                cmbCenterFrequencies.Text = HzToKHz(Globals.objSavedProperties.GetString(Globals.WMCB.Channel.Name, "Center Frequency", "0"))
                If Not IsNumeric(cmbCenterFrequencies.Text) Then
                    lblDialFrequency.Text = "---"
                End If
                Dim intHertz As Integer = KHzToHz(cmbCenterFrequencies.Text)
                If intHertz < 1800000 Or intHertz > 54000000 Then
                    ' With a saved frequency out of range, this tick ends before the cursor reset,
                    ' the button updates and the queue drain, and the next tick does the rest.
                    tmrPoll.Start()
                    Exit Sub
                End If
                Globals.WMCB.Channel.Hertz = KHzToHz(cmbCenterFrequencies.Text)
            End If

            Me.Cursor = Cursors.Default
        End If

        ' Initialization should be complete.   Set enable flags for session buttons  
        btnStart.Enabled = WMGlobals.enmWINMORState = WMGlobals.ConnectionState.Disconnected
        btnStop.Enabled = WMGlobals.enmWINMORState = WMGlobals.ConnectionState.Connecting _
            Or WMGlobals.enmWINMORState = WMGlobals.ConnectionState.ConnectPending _
            Or WMGlobals.enmWINMORState = WMGlobals.ConnectionState.IRStoISS _
            Or WMGlobals.enmWINMORState = WMGlobals.ConnectionState.IRS _
            Or WMGlobals.enmWINMORState = WMGlobals.ConnectionState.IRSModeShift _
            Or WMGlobals.enmWINMORState = WMGlobals.ConnectionState.ISS _
            Or WMGlobals.enmWINMORState = WMGlobals.ConnectionState.ISSModeShift

        ' Process received data
        While queReceivedData.Count > 0
            Try
                bytData = queReceivedData.Dequeue
            Catch
                WMLogs.Exception("[tmrPoll.Tick] queReceivedData Err: " & Err.Description)
                Exit While
            End Try
            ' The binary path is chosen per chunk, so bytes arriving while messages are expected
            ' never reach the text parser.
            If enmB2State = B2States.ReceivingB2Messages Then
                B2MessageInbound(bytData)
                Continue While
            End If

            For Each b In bytData
                Select Case b
                    ' LF and NUL bytes are dropped. CR ends a line, and consecutive CRs do not
                    ' produce empty commands.
                    Case 10
                    Case 13
                        If sbdData.Length = 0 Then Continue For
                        ProtocolCommands(sbdData.ToString)
                        sbdData.Length = 0
                    Case 0
                    Case Else
                        sbdData.Append(Chr(b))
                End Select
            Next

        End While

        tmrPoll.Start()

    End Sub

    ''' <summary>
    ''' Releases the timer, wave stream, interface and PTT port. The window geometry is saved only
    ''' when the form is not minimized and the values are usable.
    ''' </summary>
    Private Sub Winmor_FormClosed(ByVal sender As Object, _
                                  ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        'Disable further control activity
        btnClose.Enabled = False
        ' Stop the callback process
        tmrPoll.Stop()
        'Free up timer resources
        tmrPoll.Dispose()
        'Free up Memory resources
        memWaveStream.Dispose()
        memWaveStream = Nothing

        If objWMInterface IsNot Nothing Then objWMInterface.Close()
        objWMInterface = Nothing

        If objPTTSerialPort IsNot Nothing Then
            If objPTTSerialPort.IsOpen Then objPTTSerialPort.Close()
        End If
        objPTTSerialPort = Nothing

        If Me.WindowState <> FormWindowState.Minimized Then
            If Me.Top >= 0 Then objSavedProperties.WriteInteger("Winmor", "Top", Me.Top)
            If Me.Left >= 0 Then objSavedProperties.WriteInteger("Winmor", "Left", Me.Left)
            If Me.Width > 0 Then objSavedProperties.WriteInteger("Winmor", "Width", Me.Width)
            If Me.Height > 0 Then objSavedProperties.WriteInteger("Winmor", "Height", Me.Height)
        End If

        blnSessionActive = False

    End Sub

    Private Sub Winmor_FormClosing(ByVal sender As Object, _
                                   ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' Check to see if we're expecting an ack for some data before closing.  If so, reject close
        If btnClose.Enabled = False Then
            ' Don't close while the link is still active
            MsgBox("Radio link must be stopped first...", MsgBoxStyle.Information)
            e.Cancel = True
        End If
        objWMInterface.Close()

    End Sub

    ''' <summary>
    ''' Restores the window geometry, sets a non-zero leader extension when PTT is VOX, loads the
    ''' saved channel names split on '|', and creates and shows the interface. Both session buttons
    ''' stay disabled until the first timer tick finishes initialization.
    ''' </summary>
    Private Sub Winmor_Load(ByVal sender As System.Object, _
                            ByVal e As System.EventArgs) Handles MyBase.Load
        ' Want to change the cursor when loading is happening
        Me.Cursor = Cursors.WaitCursor
        Me.Top = objSavedProperties.GetInteger("Winmor", "Top", 100)
        Me.Left = objSavedProperties.GetInteger("Winmor", "Left", 100)
        Me.Width = objSavedProperties.GetInteger("Winmor", "Width", 548)
        Me.Height = objSavedProperties.GetInteger("Winmor", "Height", 433)


        ' Disable start and stop buttons while doing one time initialization
        btnStop.Enabled = False
        btnStart.Enabled = False

        blnSessionActive = True
        blnNewMessageReceived = False

        If WMCB.PTTPort = "VOX" Then
            ' initialize leader extension to start transmitting audio output 
            '  when using vox.
            intLeaderExtension = 12
        Else
            intLeaderExtension = 0
        End If

        ' Set up Memory stream waveform data
        If IsNothing(memWaveStream) Then
            memWaveStream = New IO.MemoryStream
        End If

        Dim strTmp As String
        Dim strLine As String
        'load combobox channel names from saved channel names
        strTmp = objSavedProperties.GetString("Winmor", "Channel Names", "")
        For Each strLine In strTmp.Split("|")
            cmbChannelNames.Items.Add(strLine.Trim)
        Next
        cmbChannelNames.Text = objSavedProperties.GetString("Winmor", "Last Channel", "")

        txtWinmorSession.Text = vbCrLf & "*** Listen for a clear channel before transmitting! ***" & vbCrLf

        txtWinmorSession.AppendText(vbCrLf)
        txtWinmorSession.AppendText("*** Initializing the WINMOR virtual TNC" & vbCrLf)
        Me.objWMInterface = New RMS_Express.WMInterface
        objWMInterface.Show()

        tmrPoll.Start()

    End Sub

    ''' <summary>
    ''' Appends to a daily log file named by UTC date. An empty entry writes only a line break to
    ''' the file and nothing on screen; any other entry also goes to the session box, prefixed in
    ''' the file by a timestamp and the product version.
    ''' </summary>
    Private Sub WinmorLog(ByVal strEntry As String)
        If strEntry = "" Then
            My.Computer.FileSystem.WriteAllText(strLogsDirectory & "Winmor " & Format(DateTime.UtcNow, "yyyyMMdd") & ".log", vbCrLf, True)
        Else
            txtWinmorSession.AppendText(strEntry)
            My.Computer.FileSystem.WriteAllText(strLogsDirectory & "Winmor " & Format(DateTime.UtcNow, "yyyyMMdd") & ".log", TimestampEx() & " " & Application.ProductVersion & " " & strEntry, True)
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.WindowState = FormWindowState.Minimized
    End Sub

    Public Sub New(ByVal objMainForm As Main)

        InitializeComponent()
        ' Kept so B2MessageInbound can refresh the main form's inbox after each saved message.
        objMain = objMainForm

    End Sub

End Class
