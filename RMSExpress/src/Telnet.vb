' Runs one client session with a remote message server over TCP port 8772 on an IPWorks Ipport.
' The session connects, answers the callsign and password prompts (with a challenge reply if the
' server asks for one), then exchanges messages using B2 proposals. OnDataIn only queues raw
' chunks under objDataInputLock. tmrPoll_Tick drains the queue, splitting it into CR-terminated
' lines for ProtocolCommands, or passing raw bytes to B2MessageInbound while messages stream in.
' enmState tracks the login stages and enmB2State tracks the exchange. Disconnect only arms
' tmrDisconnect, whose tick drops the socket.
Option Compare Text

Imports System.Text
Imports nsoftware.IPWorks

Public Class Telnet

    ''' <summary>
    ''' Login stages held in enmState. Connect waits while the value is Connecting, OnConnected
    ''' moves it to Callsign, and ProtocolCommands steps it through Password, Accepted and Commands.
    ''' Only Commands hands lines to the B2 dispatch.
    ''' </summary>
    Public Enum ELinkStates
        Undefined = 0
        Initialized = 1
        Connecting = 2
        Callsign = 3
        Password = 4
        Accepted = 5
        Commands = 6
        Disconnecting = 7
        Disconnected = 8
    End Enum

    ''' <summary>
    ''' Exchange stages held in enmB2State once login reaches Commands. ProtocolCommands dispatches
    ''' on it, and tmrPoll_Tick sends raw bytes to B2MessageInbound instead of the line splitter
    ''' only while it is ReceivingB2Messages.
    ''' </summary>
    Public Enum B2States
        WaitingForNewCommand ' Prompt Sent
        ReceivingB2Proposal  ' FC message received
        ReceivingB2Messages  ' FS response with proposal acceptance
        SendingB2Proposal    ' Proposal received/Waiting for Acceptance
        ReceivingB2Acceptance
        SendingB2Messages
        WaitingForAcknowledgement
        Disconnecting
    End Enum

    ''' <summary>
    ''' Changed through StateChange throughout this class so the status label follows it.
    ''' </summary>
    Private enmB2State As B2States

    Private enmState As ELinkStates = ELinkStates.Undefined

    ''' <summary>
    ''' When True, an FC or FF arriving while waiting for a new command first confirms the previous
    ''' outbound block through B2ConfirmSentMessages.
    ''' </summary>
    Private blnNeedAcknowledgement As Boolean
    ''' <summary>
    ''' Set by OnConnected and cleared by OnDisconnected. tmrPoll_Tick uses it to enable the menu
    ''' items, and Telnet_FormClosing refuses to close while it is True.
    ''' </summary>
    Private blnConnected As Boolean
    ''' <summary>
    ''' True after the last Connect failed; mnuReconnect_Click then retests the servers before
    ''' trying again, unless the relay is in use.
    ''' </summary>
    Private blnRetry As Boolean

    ''' <summary>
    ''' Set once a numeric ";PQ:" challenge arrives, so that a ";PR:" reply follows our SID at the
    ''' prompt.
    ''' </summary>
    Private blnSecureLogin As Boolean = False
    ''' <summary>
    ''' Running checksum shared by proposal sending and receiving: B2OutboundProposal resets it per
    ''' block, and B2InboundProposal resets it on the first FC of a block.
    ''' </summary>
    Private intCheckSum As Integer
    Private intInboundMessageCount As Integer
    Private intInboundProposalIndex As Integer
    ''' <summary>
    ''' Number of proposals in the last outbound block. B2Acceptance and B2ConfirmSentMessages rely
    ''' on it matching both the front of lstPendingOutboundMessages and the entries of
    ''' lstAcceptance.
    ''' </summary>
    Private intProposed As Integer
    Private strChallengePhrase As String = ""
    Private strRemoteHostCity As String
    ''' <summary>
    ''' Upper-cased last line seen in the Commands stage. When it starts with FF and nothing is left
    ''' to send, the session ends with FQ instead of answering FF.
    ''' </summary>
    Private strLastCommandReceived As String
    Private strRemoteHost As String
    Private strSecureReply As String = ""

    ''' <summary>
    ''' Message ids answered with Y in the last FS reply, in proposal order.
    ''' </summary>
    Private lstInboundMessageIDs As New List(Of String)
    ''' <summary>
    ''' Outbox as loaded by GetPendingOutboundMessages; its first intProposed entries are the last
    ''' proposal block, in the order proposed.
    ''' </summary>
    Private lstPendingOutboundMessages As New List(Of Message)

    ''' <summary>
    ''' Message being assembled from incoming bytes; it persists across calls to B2MessageInbound
    ''' because one message can span several received chunks.
    ''' </summary>
    Private objMessageInbound As Message

    ''' <summary>
    ''' Guards queDataInput between the socket's data event and the poll timer that drains it.
    ''' </summary>
    Private objDataInputLock As New Object
    ''' <summary>The remote's answers to the last outbound block, one per proposal.</summary>
    Private lstAcceptance As New List(Of Integer)
    ''' <summary>
    ''' Raw received chunks in arrival order, consumed only by tmrPoll_Tick.
    ''' </summary>
    Private queDataInput As New Queue(Of Byte())

    ''' <summary>
    ''' Native helper that turns the challenge phrase and password into a number in intPassword; a
    ''' reply is sent only when it returns True.
    ''' </summary>
    Public Declare Ansi Function CHALLENGED_PASSWORD Lib "VBSUPPORT.DLL" (ByVal strChallengePhrase As String, ByVal strPassword As String, ByRef intPassword As UInt32) As Boolean

    ''' <summary>
    ''' Handles the remote's FS line while ReceivingB2Acceptance. Each entry of lstAcceptance pairs
    ''' with the pending message at the same index. An entry of 0 or more sends that message's B2
    ''' output starting at that offset; -1 files it in Sent Items at once; -2 is only logged.
    ''' Example: three proposals answered "FS +-=" give [0, -1, -2], so the first is sent from
    ''' offset 0, the second is filed, and the third is logged.
    ''' </summary>
    Private Sub B2Acceptance(ByVal strText As String)
        ' Parses an FS message - see SELSALOR User Requests for FBB.doc
        ' The modem responded to Inbound Proposal with a
        ' string of + - = and H R for messages to send.
        ' This is followed by one or more messages
        Dim intStreamIndex As Integer
        Dim intMessageCount As Integer
        Dim intMessageIndex As Integer

        ' This should never happen, but use it to control index
        ' in case the list and string ever get out of sync.
        intMessageCount = intProposed
        ' Same cap of five that B2OutboundProposal applies when building the block.
        If intMessageCount > 5 Then intMessageCount = 5

        lstAcceptance = B2ParseAcceptance(strText)

        ' A count mismatch means the entries cannot be paired with messages, so the session is
        ' ended rather than sending the wrong ones.
        If lstAcceptance.Count = intMessageCount Then
            ' Sending messages...
            StateChange(B2States.SendingB2Messages)

            For intMessageIndex = 0 To intMessageCount - 1
                intStreamIndex = lstAcceptance(intMessageIndex)
                Dim msgSend As Message = lstPendingOutboundMessages(intMessageIndex)

                Dim bytOutBound() As Byte
                If intStreamIndex >= 0 Then  ' Marked for sending...
                    bytOutBound = msgSend.B2Output(intStreamIndex)
                    ' An output shorter than six bytes is treated as an encoding failure; the
                    ' session is ended before anything more is sent.
                    If bytOutBound.Length < 6 Then
                        TelnetLog("*** Protocol error - Message Id: " + msgSend.MessageId + " Offset: " + intStreamIndex.ToString + " Failure to encode B2 format..." + vbCrLf)
                        Disconnect(5000)
                        Exit Sub
                    End If
                    TelnetLog("*** Sending " + msgSend.MessageId + "..." & vbCrLf)
                    DataToSend(bytOutBound)
                    ' The state is left at WaitingForAcknowledgement if any message went out,
                    ' which makes the block below skip and defers filing to B2ConfirmSentMessages.
                    StateChange(B2States.WaitingForAcknowledgement)
                ElseIf intStreamIndex = -1 Then ' Rejected Proposal...
                    TelnetLog("***  Message Id: " + msgSend.MessageId + " Rejected, move to sent Items folder.")
                    objExpressDatabase.ChangeFolder(msgSend.MessageId, "Sent Items")
                Else
                    TelnetLog("*** Protocol error - Message Id: " + msgSend.MessageId + " Failure to Parse B2Acceptance: " & strText & vbCrLf)
                End If
            Next intMessageIndex
        Else
            TelnetLog("*** [418] Protocol error - response to proposals does not match..." & vbCrLf)
            enmState = ELinkStates.Disconnecting
            Disconnect(5000)
            Exit Sub
        End If

        ' Reached only when nothing was sent. The outbox is reloaded so that messages just filed
        ' drop out, then the turn passes back to the remote.
        If enmB2State <> B2States.WaitingForAcknowledgement Then
            GetPendingOutboundMessages()
            StateChange(B2States.WaitingForNewCommand)

            ' This is done in B2OutboundProposal, but we need to do it here
            ' if pending Outbound messages happen to be empty to avoid
            ' a command lost condition.
            If strLastCommandReceived IsNot Nothing AndAlso strLastCommandReceived.StartsWith("FF") Then
                Send("FQ", True)
                TelnetLog("*** Session End" & vbCrLf)
                enmState = ELinkStates.Disconnecting
                Disconnect(5000)
            Else
                Send("FF", True)  ' No more messages from CMS
            End If
        End If

    End Sub

    ''' <summary>
    ''' Moves the accepted ones among the first intProposed entries to Sent Items, so a deferred one
    ''' stays in the outbox, then drops them all from the front of the list. The list must still
    ''' hold at least that many entries.
    ''' </summary>
    Private Sub B2ConfirmSentMessages()
        ' Because each pass removes entry 0, pass i always sees the i-th proposed message, which
        ' lines up with lstAcceptance(i).
        Dim intMessageIndex As Integer
        Dim intMessageCount As Integer

        ' This should never happen, but use it to control index
        ' in case the list and string ever get out of sync.
        intMessageCount = intProposed
        If intMessageCount > 5 Then intMessageCount = 5

        For intMessageIndex = 0 To intMessageCount - 1
            ' Move first message in queue to Sent when it was accepted
            Dim msgNext As Message = lstPendingOutboundMessages(0)
            If lstAcceptance(intMessageIndex) >= 0 Then objExpressDatabase.ChangeFolder(msgNext.MessageId, "Sent Items")
            lstPendingOutboundMessages.RemoveAt(0)
        Next intMessageIndex

        StateChange(B2States.WaitingForNewCommand)

    End Sub

    ''' <summary>
    ''' Builds up one inbound proposal block line by line. The Static list keeps the FC lines across
    ''' calls, and blnNew (passed on the first FC of a block) clears it together with the checksum.
    ''' Each FC line adds its character codes plus 13 for the CR. The closing "F&gt;" line must
    ''' carry the low byte of the negated sum in hex. Example: a sum of 300 gives (0 - 300) And 255
    ''' = 212 = &amp;HD4, so "F&gt; D4" passes.
    ''' </summary>
    Private Sub B2InboundProposal(ByVal strText As String, Optional ByVal blnNew As Boolean = False)
        ' Receive a B2 proposal from the other host
        Static objProposals As New List(Of String)

        If blnNew Then
            intCheckSum = 0
            objProposals.Clear()
        End If

        If strText.StartsWith("FC") Then
            ' Add Proposal to list
            objProposals.Add(strText)

            ' Incremental CheckSum Calculation of Proposal
            Dim chrNext As Char

            For Each chrNext In strText
                intCheckSum += Asc(chrNext)
            Next chrNext
            intCheckSum = intCheckSum + 13

        ElseIf strText.StartsWith("F>") Then
            ' The checksum is the second space-separated field; it is parsed as hex through Val
            ' with an "&H" prefix.
            Dim strSplit() As String = strText.Split(" "c)
            intCheckSum = (0 - intCheckSum) And 255
            If strSplit.Length < 2 OrElse Val("&H" & strSplit(1)) <> intCheckSum Then
                Send("[201] Protocol error - inbound checksum does not match", True)
                Disconnect(5000)
                Return
            End If
            ' Look for B2 messages that we do not already have...
            intInboundMessageCount = 0
            lstInboundMessageIDs.Clear()
            Dim strBuild As New StringBuilder("FS ")
            Dim strLine As String
            For Each strLine In objProposals
                ' The third space-separated field of an FC line is taken as the message id. The FS
                ' reply has one letter per proposal in order, N for ids already seen and Y
                ' otherwise; for example, two proposals where only the second was seen give "FS
                ' YN".
                Dim strParts() As String = strLine.Split(" "c)
                If strParts.Length < 3 Then
                    TelnetLog("*** Protocol error - Disconnecting" & vbCrLf)
                    Disconnect(5000)
                    Return
                End If
                If objExpressDatabase.IsMidSeen(strParts(2)) Then
                    strBuild.Append("N")
                Else
                    strBuild.Append("Y")
                    lstInboundMessageIDs.Add(strParts(2))
                    intInboundMessageCount += 1
                End If
            Next strLine
            Send(strBuild.ToString, True)
            ' With nothing wanted, the state returns to waiting, and the remote's next line
            ' carries the session on.
            If intInboundMessageCount > 0 Then
                intInboundProposalIndex = 0
                StateChange(B2States.ReceivingB2Messages)
            Else
                StateChange(B2States.WaitingForNewCommand)
                Exit Sub
            End If
        Else
            ' Any line other than FC or F> inside a proposal block ends the session.
            TelnetLog("*** Protocol error - Disconnecting" & vbCrLf)
            Disconnect(5000)
        End If

    End Sub

    ''' <summary>
    ''' Feeds received bytes one at a time into the inbound message. B2BinaryInput returns 1 when a
    ''' message is complete and a negative value on error; 2 and 0 both move on to the next byte.
    ''' Each completed message is decompressed, decoded and saved to the InBox. After the last
    ''' message accepted in FS, the turn switches to our own proposals.
    ''' </summary>
    Private Sub B2MessageInbound(ByVal bytInbound() As Byte)
        ' In this stage messages stream in.
        Dim intByteIndex As Integer = 0
        Dim intReceived As Integer

        For Each bytByte As Byte In bytInbound
            If objMessageInbound Is Nothing Then
                objMessageInbound = New Message()
            End If
            intByteIndex += 1
            intReceived = objMessageInbound.B2BinaryInput(bytByte)
            If intReceived = 2 Then Continue For
            If intReceived = 1 Then
                ' Message Complete
                If Not objMessageInbound.Decompress(True) Then
                    Send("[207] Protocol Error - Unable to decompress received binary compressed message...", True)
                    Disconnect(5000)
                    SyncLock objDataInputLock
                        queDataInput.Clear()
                    End SyncLock
                    objMessageInbound = Nothing
                    Exit For
                End If
                If Not objMessageInbound.B2DecodeMessage Then
                    Send("[208] Protocol Error - Unable to decode received binary compressed message...", True)
                    Disconnect(5000)
                    SyncLock objDataInputLock
                        queDataInput.Clear()
                    End SyncLock
                    objMessageInbound = Nothing
                    Exit For
                End If
                intInboundProposalIndex += 1
                intInboundMessageCount -= 1
                objMessageInbound.CMSSite = "Telnet"
                objExpressDatabase.SaveMessage(objMessageInbound, "InBox")
                TelnetLog("*** " & objMessageInbound.MessageId & " - " & objMessageInbound.UncompressedSize.ToString & "/" & objMessageInbound.CompressedSize.ToString & " bytes received" & vbCrLf)
                ' Flag read outside this class to signal that mail arrived.
                blnNewMessageReceived = True
                ' Go back to sending...
                If intInboundMessageCount = 0 Then
                    objMessageInbound.Close()
                    objMessageInbound = Nothing
                    StateChange(B2States.SendingB2Proposal)
                    B2OutboundProposal()
                    Exit For
                Else
                    objMessageInbound.Close()
                    objMessageInbound = Nothing
                End If
            ElseIf intReceived < 0 Then
                Send("*** Protocol Error - Problem receiving B2 message...", True)
                Disconnect(5000)
                SyncLock objDataInputLock
                    queDataInput.Clear()
                End SyncLock
                objMessageInbound = Nothing
                Exit For
            End If
        Next bytByte
    End Sub

    ''' <summary>
    ''' Proposes up to the first five pending messages. It sends each one's B2Proposal line, summing
    ''' the character codes plus 13 per line, then sends "F&gt;" with the two-digit hex checksum and
    ''' waits for acceptance. An empty outbox instead ends the turn: FQ if the remote's last command
    ''' was FF, otherwise FF.
    ''' </summary>
    Private Sub B2OutboundProposal()
        ' Send B2 Proposals for pending outbound messages
        Dim intMessageCount As Integer
        Dim intTotalBytes As Integer

        intMessageCount = lstPendingOutboundMessages.Count
        intTotalBytes = 0
        intCheckSum = 0
        intProposed = 0

        If intMessageCount = 0 Then
            If strLastCommandReceived IsNot Nothing AndAlso strLastCommandReceived.StartsWith("FF") Then
                StateChange(B2States.WaitingForNewCommand)
                Send("FQ", True)
                TelnetLog(" *** Session End" & vbCrLf)
                Disconnect(5000)
                Exit Sub
            Else
                StateChange(B2States.WaitingForNewCommand)
                Send("FF", True)
                Exit Sub
            End If
        End If

        If intMessageCount > 5 Then intMessageCount = 5
        For intIndex As Integer = 0 To intMessageCount - 1
            Dim msgOut As Message = lstPendingOutboundMessages(intIndex)
            If intIndex = 0 Then
                intTotalBytes = msgOut.CompressedSize
            Else
                intTotalBytes += msgOut.CompressedSize
            End If
            intProposed += 1
            Dim strResult As String = msgOut.B2Proposal
            If strResult <> "" Then
                Dim chrNext As Char
                For Each chrNext In strResult
                    intCheckSum += Asc(chrNext)
                Next chrNext
                intCheckSum = intCheckSum + 13
                Send(strResult, True)
            End If
        Next intIndex

        intCheckSum = (0 - intCheckSum)
        ' Masking with 255 keeps the value between 0 and FF, and Right pads it to two digits.
        ' Example: a sum of 244 gives -244 And 255 = 12, so Hex gives "C" and the result is "0C".
        Dim strCheckSum As String = Strings.Right("0" & Hex(intCheckSum And 255), 2)
        StateChange(B2States.ReceivingB2Acceptance)
        Send("F> " & strCheckSum, True)
    End Sub

    Private Function B2ParseAcceptance(ByVal strText As String) As List(Of Integer)
        ' Parses the response to proposals, a series of + - = H Y R N L ! for each proposal.
        ' followed by numbers for those messages desired.
        '  + Y H - accepted
        '  - N R = rejected
        '  = L Refused because already have or other error
        '
        ' Returning a list of integers
        '  >= 0 stream position to start of message to send
        '  = -1 Proposal was Rejected
        '  = -2 Proposal was reagrded as error.

        Dim lstResponse As New List(Of Integer)
        Dim bldDigits As New StringBuilder

        For Each chrDigit As Char In strText
            Select Case chrDigit
                Case "+"c, "H"c, "Y"c
                    If bldDigits.Length > 0 Then
                        lstResponse.Add(CInt(bldDigits.ToString))
                        bldDigits.Length = 0
                    End If
                    lstResponse.Add(0)
                Case "-"c, "N"c, "R"c
                    If bldDigits.Length > 0 Then
                        lstResponse.Add(CInt(bldDigits.ToString))
                        bldDigits.Length = 0
                    End If
                    lstResponse.Add(-1)
                Case "="c, "L"c
                    If bldDigits.Length > 0 Then
                        lstResponse.Add(CInt(bldDigits.ToString))
                        bldDigits.Length = 0
                    End If
                    lstResponse.Add(-2)
                Case "!"c
                    If bldDigits.Length > 0 Then
                        lstResponse.Add(CInt(bldDigits.ToString))
                    End If
                    bldDigits.Length = 0
                Case "0"c, "1"c, "2"c, "3"c, "4"c, "5"c, "6"c, "7"c, "8"c, "9"c
                    bldDigits.Append(chrDigit)
                Case Else
                    Continue For
            End Select
        Next chrDigit

        If bldDigits.Length > 0 Then
            lstResponse.Add(CInt(bldDigits.ToString))
        End If

        Return lstResponse

    End Function

    Private Function ChallengePhrase() As String
        ' Rnd is below 1, so after CInt rounding the number runs from 0 through 100000000.
        Return (";PQ: " & CInt(Rnd() * 100000000).ToString & vbCr)
    End Function

    ''' <summary>
    ''' Picks the relay host or the current server from objSELSALORServers. It replaces any previous
    ''' port with a fresh Ipport wired to this form's handlers and connects to port 8772. It then
    ''' pumps events for up to 30 seconds until OnConnected moves the state to Callsign. It returns
    ''' True only in that case; otherwise it resets the state to Undefined and drops the socket.
    ''' </summary>
    Private Function Connect() As Boolean
        ' Attempt to establish a connection.

        blnRetry = False
        ' Cleared so that FF/FQ decisions in the new session do not see the previous session's
        ' last command.
        strLastCommandReceived = ""

        If Not blnUseRMSRelay Then
            If Not objSELSALORServers.IsCMSAvailable Then
                TelnetLog("*** No CMS telnet server available" & vbCrLf)
                Return False
            Else
                strRemoteHost = objSELSALORServers.GetCurrentCMSHost
                strRemoteHostCity = objSELSALORServers.GetCurrentCMSCity
            End If
        Else
            strRemoteHost = strRMSRelayHost
            strRemoteHostCity = "RMS Relay"
        End If

        If Not objTCPPort Is Nothing Then
            If Not objTCPPort Is Nothing Then
                objTCPPort.Connected = False
            End If
            objTCPPort.Dispose()
            objTCPPort = Nothing
        End If

        objTCPPort = New nsoftware.IPWorks.Ipport
        objTCPPort.Timeout = 30
        objTCPPort.Linger = True

        AddHandler objTCPPort.OnConnected, AddressOf OnConnected
        AddHandler objTCPPort.OnDataIn, AddressOf OnDataIn
        AddHandler objTCPPort.OnDisconnected, AddressOf OnDisconnected
        AddHandler objTCPPort.OnError, AddressOf OnError

        enmState = ELinkStates.Connecting
        objTCPPort.Linger = True    ' Allow time to send
        Dim dtmStart As DateTime = Now
        TelnetLog("*** Requesting connection to " & strRemoteHostCity & vbCrLf)
        Try
            objTCPPort.Connect(strRemoteHost, 8772)
        Catch
            TelnetLog("*** " + Err.Description)
            Return False
        End Try
        ' The wait also ends early when OnError sets Disconnected. DoEvents lets the port raise
        ' its events while this loop blocks.
        While Now.Subtract(dtmStart).TotalSeconds < 30 And enmState = ELinkStates.Connecting
            Threading.Thread.Sleep(100)
            objTCPPort.DoEvents()
        End While

        If enmState = ELinkStates.Callsign Then
            TelnetLog("*** Connected to " & strRemoteHostCity & vbCrLf)
            Return True
        Else
            objTCPPort.Linger = False
            If Not objTCPPort Is Nothing Then
                objTCPPort.Connected = False
            End If

            TelnetLog("*** No Connection to any telnet server" & vbCrLf)
            enmState = ELinkStates.Undefined
            objTCPPort.Linger = False
            If Not objTCPPort Is Nothing Then
                objTCPPort.Connected = False
            End If
            Return False
        End If

    End Function

    Private Sub DataToSend(ByVal strOutput As String)
        DataToSend(GetBytes(strOutput))
    End Sub

    ''' <summary>
    ''' Hands bytes to the port. If the port reports "Operation would block", the prefix already
    ''' sent (BytesSent) is cut off and the rest is retried after a second, up to 20 times. Example:
    ''' 100 bytes with 40 sent leaves a 60-byte array copied from index 40. Any other error leaves
    ''' the method without raising.
    ''' </summary>
    Private Sub DataToSend(ByVal bytOutput() As Byte)
        On Error GoTo ErrorHandler
        objTCPPort.DataToSendB = bytOutput
        Exit Sub
ErrorHandler:
        Dim intSent As Integer
        Dim intTries As Integer
        If intTries < 20 And Err.Description.StartsWith("Operation would block") Then
            intSent = objTCPPort.BytesSent
            If intSent > 0 Then
                Dim bytSecond(bytOutput.Length - (intSent + 1)) As Byte
                Array.Copy(bytOutput, intSent, bytSecond, 0, bytSecond.Length)
                bytOutput = bytSecond
            End If
            Threading.Thread.Sleep(1000)
            Application.DoEvents()
            intTries += 1
            Resume
        End If
    End Sub

    ''' <summary>
    ''' Marks the link Disconnecting but leaves the socket open; tmrDisconnect_Tick closes it after
    ''' intInterval milliseconds.
    ''' </summary>
    Private Sub Disconnect(Optional ByVal intInterval As Integer = 5000)
        enmState = ELinkStates.Disconnecting
        tmrDisconnect.Interval = intInterval
        tmrDisconnect.Start()
    End Sub

    ''' <summary>
    ''' Rebuilds the list in the order of the sorted id list's values; ids whose GetMessage returns
    ''' False are skipped.
    ''' </summary>
    Private Sub GetPendingOutboundMessages()

        ' This function assumes that all pending outbound messages
        ' need be sent.

        Dim msgNext As Message
        Dim strMID As String

        lstPendingOutboundMessages.Clear()

        Dim sl As SortedList(Of String, String) = objExpressDatabase.GetOutboxMessageIDList
        For Each strMID In sl.Values
            msgNext = New Message
            If msgNext.GetMessage(strMID) Then
                lstPendingOutboundMessages.Add(msgNext)
            End If
        Next

    End Sub

    Private Sub mnuClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuClose.Click
        Me.Close()
    End Sub

    Private Sub mnuDisconnect_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDisconnect.Click
        If Not objTCPPort Is Nothing Then
            objTCPPort.Connected = False
        End If
        Return
    End Sub

    ''' <summary>
    ''' Stops any pending forced disconnect and clears the session text before a fresh attempt; the
    ''' result sets blnRetry for the next click.
    ''' </summary>
    Private Sub mnuReconnect_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuReconnect.Click
        tmrDisconnect.Stop()
        txtTelnetSession.Clear()
        If blnRetry And Not blnUseRMSRelay Then
            TelnetLog("*** Retesting for CMS telnet servers" & vbCrLf)
            objSELSALORServers.TestServers()
        End If
        blnRetry = Not Connect()
    End Sub

    Private Sub OnConnected(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportConnectedEventArgs)
        ' A status code of 0 means the connection succeeded; moving to Callsign is what ends
        ' Connect's wait loop.
        If e.StatusCode = 0 Then
            blnConnected = True
            enmState = ELinkStates.Callsign
        Else
            blnConnected = False
        End If
    End Sub

    ''' <summary>
    ''' Raised by the port; it only queues the chunk, and tmrPoll_Tick does all parsing.
    ''' </summary>
    Private Sub OnDataIn(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportDataInEventArgs)
        SyncLock objDataInputLock
            queDataInput.Enqueue(e.TextB)
        End SyncLock
    End Sub

    Private Sub OnDisconnected(ByVal sender As Object, ByVal e As nsoftware.IPWorks.IpportDisconnectedEventArgs)
        blnConnected = False
        enmState = ELinkStates.Disconnected
        ' An empty entry writes just a line break to the log file.
        TelnetLog("")
        ' During autoforward the form closes itself once the link drops.
        If blnTelnetAutoforwardInProgress Then
            Me.Close()
        End If
    End Sub

    Private Sub OnError(ByVal sender As Object, ByVal e As nsoftware.IPWorks.IpportErrorEventArgs)
        Try
            objTCPPort.Linger = False
            objTCPPort.Disconnect()
        Catch
        End Try
        ' Setting Disconnected also ends Connect's wait loop and the poll timer's login timeout
        ' check.
        enmState = ELinkStates.Disconnected
        Return
    End Sub

    ''' <summary>
    ''' The SID's last dash-separated field must contain "B2". Example: "[ABC-1.0-B2FHM$]" ends in
    ''' "B2FHM$]" and passes; otherwise the session ends.
    ''' </summary>
    Private Sub ParseInboundSID(ByVal strText As String)
        Dim strSplit() As String = strText.Split("-"c)
        Dim strSID = strSplit(UBound(strSplit))
        If strSID.IndexOf("B2") = -1 Then
            Send("B2F protocol required", True)
            Disconnect(5000)
        End If
    End Sub

    ''' <summary>
    ''' Handles each complete text line. strTempText is upper-cased for matching, while the original
    ''' line is passed to the B2 parsers. Login runs in stages: a line containing "Callsign" gets
    ''' "." plus our callsign, a line containing "Password" gets the password, and in Accepted the
    ''' server's SID, its challenge and finally its prompt are handled. Past login, enmB2State
    ''' selects how a line is read.
    ''' </summary>
    Private Sub ProtocolCommands(ByVal strText As String)
        TelnetLog(strText & vbCrLf)
        Dim strTempText As String = strText.ToUpper
        Select Case enmState
            Case ELinkStates.Callsign
                If InStr(strTempText, "Callsign", CompareMethod.Text) Then
                    objTCPPort.Send(GetBytes("." & strMyCallsign & vbCr))
                    TelnetLog("   " + strMyCallsign + vbCrLf)
                    enmState = ELinkStates.Password
                    Return
                End If
            Case ELinkStates.Password
                If InStr(strTempText, "Password", CompareMethod.Text) Then
                    If IsMARSCallsign(strMyCallsign) Then
                        objTCPPort.Send(GetBytes("MARS_PASSWORD_PLACEHOLDER" & vbCr))
                        TelnetLog("   ***********" + vbCrLf)
                    Else
                        objTCPPort.Send(GetBytes("CMSTelnet" & vbCr))
                        TelnetLog("   CMSTelnet" + vbCrLf)
                    End If
                    enmState = ELinkStates.Accepted
                    Return
                End If
            Case ELinkStates.Accepted
                If strTempText.StartsWith("[") And strText.EndsWith("]") Then
                    ParseInboundSID(strText)
                    GetPendingOutboundMessages()
                    Return
                ElseIf strText.EndsWith(">") Then
                    ' Now at point where secureinfo can be sent
                    enmState = ELinkStates.Commands
                    Send(MySID, True)
                    If blnSecureLogin Then
                        Dim uintPassword As UInt32
                        If CHALLENGED_PASSWORD(strChallengePhrase, strMyPassword, uintPassword) Then
                            ' The number is padded to ten digits and eight are taken from index 2.
                            ' Example: 1234567 becomes "0001234567", then "01234567".
                            strSecureReply = ";PR: " & Format(uintPassword, "0000000000").Substring(2, 8)
                            Send(strSecureReply, True)
                        End If
                    End If
                    Send("; SELSALOR DE " & strMyCallsign & " (" & strMyGridSquare & ")", True)
                    StateChange(B2States.WaitingForNewCommand)
                    B2OutboundProposal()
                ElseIf strTempText.StartsWith(";PQ: ") Then
                    ' Substring(4) starts at the space after ";PQ:", which Trim removes; a
                    ' non-numeric phrase ends the session.
                    strChallengePhrase = strTempText.Substring(4).Trim
                    If Not IsNumeric(strChallengePhrase) Then
                        TelnetLog("*** Non-numeric challange phrase - ending connection" & vbCrLf)
                        Disconnect(5000)
                    Else
                        blnSecureLogin = True
                    End If
                    Return
                Else
                    Return
                End If
            Case ELinkStates.Commands
                ' Every line in this stage is recorded, remarks included.
                strLastCommandReceived = strTempText
                Select Case enmB2State
                    ' The branch order matters: the FC, FF and FQ tests come before the catch-all
                    ' tests on "S" and "B", and any line not matched ends the session.
                    Case B2States.WaitingForNewCommand
                        If strTempText.StartsWith(";") Then
                            ' Ignore remarks?
                            Return

                        ElseIf strTempText.StartsWith("***") Then
                            ' Ignore messages from CMS
                            Return

                        ElseIf strTempText.StartsWith("FC") Then
                            If blnNeedAcknowledgement Then
                                B2ConfirmSentMessages()
                            End If
                            StateChange(B2States.ReceivingB2Proposal)
                            B2InboundProposal(strText, True)
                            Return

                        ElseIf strTempText.StartsWith("FF") Then
                            ' No message proposals from CMS
                            If blnNeedAcknowledgement Then
                                B2ConfirmSentMessages()
                            End If
                            B2OutboundProposal()
                            Return

                        ElseIf strTempText.StartsWith("S") Then
                            Send("*** Command: '" + strTempText + "' not recognized - disconnecting", True)
                            Disconnect(5000)
                            Return

                        ElseIf strTempText.StartsWith("B") Then
                            TelnetLog("*** Session End")
                            Disconnect(5000)
                            Return

                        ElseIf strTempText.StartsWith("FQ") Then
                            ' Finished with this host
                            TelnetLog("*** Session End")
                            Disconnect(2000)
                            Return

                        ElseIf strTempText.EndsWith(">") Then
                            ' ignore ... still sending stuff...
                            Return

                        ElseIf strTempText.StartsWith("*** Reconnected to") Then
                            ' ... next host... do not reset retry logic
                            TelnetLog("*** Session End")
                            Disconnect(5000)
                            Return

                        Else
                            Send("*** Command: '" & strTempText & "'  not recognized - disconnecting", True)
                            Disconnect(5000)
                            Return
                        End If

                    ' The line after our "F>" checksum is the remote's FS answer.
                    Case B2States.ReceivingB2Acceptance
                        B2Acceptance(strText)
                        Return

                    Case B2States.SendingB2Messages
                        Return

                    ' Any FC, FF or FQ line or a prompt here counts as acknowledgement of the sent
                    ' block, so B2ConfirmSentMessages runs before the line is acted on.
                    Case B2States.WaitingForAcknowledgement

                        If strTempText.StartsWith(";") Then
                            ' Report progress.
                            Return

                        ElseIf strTempText.StartsWith("***") Then
                            ' Ignore messages from CMS
                            Return

                        ElseIf strTempText.StartsWith("FC") Then
                            B2ConfirmSentMessages()
                            StateChange(B2States.ReceivingB2Proposal)
                            B2InboundProposal(strText, True)
                            Return

                        ElseIf strTempText.StartsWith("FF") Then
                            B2ConfirmSentMessages()
                            B2OutboundProposal()
                            Return

                        ElseIf strTempText.StartsWith("FQ") Then
                            ' This is most likely a cancel from CMS
                            B2ConfirmSentMessages()
                            TelnetLog("*** Session End")
                            Disconnect(2000)
                            Return

                        ElseIf strTempText.EndsWith(">") Then
                            B2ConfirmSentMessages()
                            B2OutboundProposal()
                            Return

                        ElseIf strTempText.StartsWith("S") Then
                            Send("*** Command: '" + strTempText + "' not recognized - disconnecting", True)
                            Disconnect(5000)
                            Return

                        ElseIf strTempText.StartsWith("B") Then
                            TelnetLog("*** Session End")
                            Disconnect(5000)
                            Return

                        ElseIf strTempText.StartsWith("*** Reconnected to") Then
                            ' Another host
                            TelnetLog("*** Session End")
                            Disconnect(5000)
                            Return
                        Else
                            Send("*** Command: '" & strTempText & "'  not recognized - disconnecting", True)
                            Disconnect(5000)
                            Return
                        End If

                    ' Further FC lines and the closing "F>" of an inbound block.
                    Case B2States.ReceivingB2Proposal
                        B2InboundProposal(strText)
                        Return

                    ' A text line here means binary message data was expected but a line arrived
                    ' instead.
                    Case B2States.ReceivingB2Messages
                        ' Bytes should have already arrived...
                        Send("*** Protocol error while receiving binary data - disconnecting", True)
                        Disconnect(5000)

                    Case Else
                        Return
                End Select

            Case Else
                Return

        End Select

    End Sub

    ''' <summary>
    ''' Outbound text is logged with a three-space indent so it stands apart from received lines.
    ''' </summary>
    Private Sub Send(ByVal strText As String, Optional ByVal blnCR As Boolean = True)
        If blnCR Then
            TelnetLog("   " + strText + vbCrLf)
            DataToSend(strText & vbCr)
        Else
            TelnetLog("   " + strText)
            DataToSend(strText)
        End If
    End Sub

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
                ' Waiting for acknowledgement shows the same label as sending.
                lblStatus.Text = "Sending Messages"
            Case B2States.WaitingForNewCommand
                lblStatus.Text = "Waiting for Command"
        End Select


    End Sub

    ''' <summary>
    ''' Stops both timers so no tick runs after close, and drops the socket. The bounds are saved
    ''' only in the Normal window state, so minimized or maximized sizes are never stored.
    ''' </summary>
    Private Sub Telnet_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' Save window position information.

        tmrDisconnect.Stop()
        tmrPoll.Stop()

        If Not objTCPPort Is Nothing Then
            objTCPPort.Linger = False
            objTCPPort.Connected = False
        End If

        If Me.WindowState = FormWindowState.Normal Then
            objSavedProperties.WriteInteger("Telnet", "Top", Me.Top)
            objSavedProperties.WriteInteger("Telnet", "Left", Me.Left)
            objSavedProperties.WriteInteger("Telnet", "Height", Me.Height)
            objSavedProperties.WriteInteger("Telnet", "Width", Me.Width)
        End If

        blnSessionActive = False    ' So query thread can start a new connection.

    End Sub

    Private Sub Telnet_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        ' Closing is refused while connected; during autoforward OnDisconnected closes the form
        ' once the link drops.
        If blnConnected Then
            ' Do not exit when still connected
            e.Cancel = True
            Return
        Else
            If Not objTCPPort Is Nothing Then
                objTCPPort.Connected = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Restores the saved bounds (defaults: 100, 100, 600 by 600) and starts the poll timer, whose
    ''' first tick starts the connection.
    ''' </summary>
    Private Sub Telnet_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        blnSessionActive = True
        blnNewMessageReceived = False
        Me.Top = objSavedProperties.GetInteger("Telnet", "Top", 100)
        Me.Left = objSavedProperties.GetInteger("Telnet", "Left", 100)
        Me.Width = objSavedProperties.GetInteger("Telnet", "Width", 600)
        Me.Height = objSavedProperties.GetInteger("Telnet", "Height", 600)

        enmState = ELinkStates.Undefined

        tmrPoll.Start() ' Used to check for incoming FBB B2F sessions

    End Sub

    Private Sub tmrDisconnect_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrDisconnect.Tick
        ' In failure cases make sure a disconnect happens.
        tmrDisconnect.Stop()
        ' Disconnect restarts this timer at 5000 ms, so the tick repeats until the form closes or
        ' a reconnect stops it.
        Disconnect(5000)
        If Not objTCPPort Is Nothing Then
            objTCPPort.Connected = False
        End If
    End Sub

    ''' <summary>
    ''' Each tick updates the menu items, applies a login timeout, drains the input queue, and on
    ''' the first tick starts the connection. The Static objPollResponse holds a partial line across
    ''' chunks and ticks. Connect blocks inside that first tick for up to 30 seconds.
    ''' </summary>
    Private Sub tmrPoll_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrPoll.Tick

        Static blnRunning As Boolean
        Static objPollResponse As New StringBuilder
        Static intNoConnectTimer As Integer

        If blnConnected Then
            mnuDisconnect.Enabled = True
            mnuReconnect.Enabled = False
        Else
            mnuDisconnect.Enabled = False
            mnuReconnect.Enabled = True
        End If

        ' True for the Initialized, Connecting, Callsign, Password and Accepted stages; only ticks
        ' spent in those stages count toward the timeout.
        If enmState <> ELinkStates.Undefined And _
            enmState <> ELinkStates.Commands And _
            enmState <> ELinkStates.Disconnecting And _
            enmState <> ELinkStates.Disconnected And _
            enmState <> ELinkStates.Disconnecting Then
            intNoConnectTimer += 1
            ' On the 201st such tick the counter is reset and the connection is abandoned.
            If intNoConnectTimer > 200 Then
                intNoConnectTimer = 0
            Else
                GoTo DoBytes
            End If
            TelnetLog("*** No connection to SELSALOR Telnet (" & objSELSALORServers.GetCurrentCMSHost & ") at " & Format(Date.UtcNow, "yyyy/MM/dd HH:mm UTC") & vbCrLf)
            objTCPPort.Connected = False
            objTCPPort.Dispose()
            enmState = ELinkStates.Disconnected
        End If

DoBytes:
        Do While queDataInput.Count > 0
            Dim bytNext As Byte()
            ' A failed Dequeue ends the drain for this tick.
            Try
                SyncLock objDataInputLock
                    bytNext = queDataInput.Dequeue
                End SyncLock
            Catch
                Exit Do
            End Try

            ' While messages stream in, the whole chunk goes to the binary parser, not the line
            ' splitter.
            If enmB2State = B2States.ReceivingB2Messages Then
                B2MessageInbound(bytNext)
                Continue Do
            End If

            For Each bytDigit As Byte In bytNext
                ' LF and NUL bytes are ignored, CR ends a line (empty lines are skipped), and any
                ' other byte is appended through Chr.
                Select Case bytDigit
                    Case Is = 10
                    Case Is = 13
                        If objPollResponse.Length = 0 Then
                            Continue For
                        Else
                            ProtocolCommands(objPollResponse.ToString)
                            objPollResponse.Length = 0
                        End If
                    Case Is = 0
                    Case Else
                        objPollResponse.Append(Chr(bytDigit))
                        Continue For
                End Select

            Next bytDigit
        Loop

        ' blnRunning stays True once set, so only the first tick ever calls Connect; later
        ' attempts go through the reconnect menu.
        If blnRunning Then Return

        blnRunning = True

        txtTelnetSession.Clear()

        Dim blnOK As Boolean = Connect()

        blnRetry = Not blnOK

        ' During autoforward a failed connection closes the form instead of waiting for a manual
        ' retry.
        If Not blnOK And blnTelnetAutoforwardInProgress Then
            blnTelnetAutoforwardInProgress = False
            TelnetLog("")
            Me.Close()  ' Give up...
        End If

    End Sub

    ''' <summary>
    ''' A non-empty entry goes to the session box and to a daily file named by the UTC date,
    ''' prefixed with a timestamp and the product version. An empty entry writes only a line break
    ''' to the file.
    ''' </summary>
    Private Sub TelnetLog(ByVal strEntry As String)

        ' Append current message being processed to the logfile.
        ' Log file is name "Telnet yyyyMMdd.log" in logfile directory

        If strEntry <> "" Then
            txtTelnetSession.AppendText(strEntry)
            My.Computer.FileSystem.WriteAllText(strLogsDirectory & "Telnet " & Format(Date.UtcNow, "yyyyMMdd") & ".log", TimestampEx() & " " & Application.ProductVersion & " " & strEntry, True)
        Else
            My.Computer.FileSystem.WriteAllText(strLogsDirectory & "Telnet " & Format(Date.UtcNow, "yyyyMMdd") & ".log", vbCrLf, True)
        End If

    End Sub

End Class
