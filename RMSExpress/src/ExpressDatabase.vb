' Keeps the mail store's message register, per-address destinations, seen message IDs and contacts
' in memory, each backed by an SOH-delimited text file in the data directory, with message bodies
' kept as ".mime" files in the messages directory. The constructor loads the register and
' destinations, then the seen IDs, then the contacts, and finally purges old deleted items. Every
' change either appends one record to its file or rewrites the whole file from memory and, for the
' register and destinations, reloads it. Most members take Globals.objDatabaseLock around the
' shared collections. Option Compare Text makes the = and <> tests below case-insensitive, but it
' does not change how the dictionaries compare keys.
Option Compare Text
Option Explicit On

Imports System
Imports System.IO
Imports System.Text
Imports System.Diagnostics

Public Class ExpressDatabase

    ''' <summary>
    ''' Value is the UTC time AddContact last recorded the contact. The file is written only by
    ''' SaveContacts, so AddContact and RemoveContact change memory alone.
    ''' </summary>
    Dim dicContacts As New SortedDictionary(Of String, DateTime)    ' To data-validate callsigns to send or replies to and detect gateway
    ''' <summary>
    ''' Keys read from the file are trimmed and upper-cased, while AddMidSeen stores the ID as
    ''' passed. The value is the timestamp text, not a parsed date.
    ''' </summary>
    Dim dicMidsSeen As New Dictionary(Of String, String)            ' To reject repeat messages - value is date seen
    ''' <summary>
    ''' Mirrors Registry.txt, with one line of nine SOH-separated fields per entry, in the order
    ''' written by SaveMessage.
    ''' </summary>
    Dim dicRegister As New Dictionary(Of String, RegisterEntry)     ' Key is Message ID, value is a struct with primary data
    ''' <summary>
    ''' Holds one entry per To and Cc address of each saved message. ForwardedTo stays empty until
    ''' Delivered fills it in.
    ''' </summary>
    Dim lstDestinations As New List(Of DestinationEntry)            ' To differentiate between delivered to forwarded - add multiple entries for CC addressees
    Dim blnLocalUsersChanged As Boolean

    ''' <summary>
    ''' Returns Outbox message IDs keyed by a nine-digit sort string. The SortedList orders keys as
    ''' text, and the zero padding makes that match numeric order.
    ''' </summary>
    Friend Function GetOutboxMessageIDList() As SortedList(Of String, String)

        ' Sort out in precedence order, then by size

        Dim lstReply As New SortedList(Of String, String)

        SyncLock Globals.objDatabaseLock
            For Each pair As KeyValuePair(Of String, RegisterEntry) In dicRegister
                ' The match on "Outbox" is case-insensitive under Option Compare Text.
                If pair.Value.Folder = "Outbox" Then
                    Dim intPrecedence As Integer = CInt(pair.Value.Precedence)
                    ' A higher Precedence number gives a smaller weight and so sorts first. For
                    ' example, precedence 2 with size 1200 gives 3*150000+1200 = 451200. Within a
                    ' precedence, smaller messages come first, but only while sizes stay under
                    ' 150000; larger sizes reach into the next band. CInt throws if Precedence or
                    ' CSize is not numeric.
                    Dim intKey As Integer = (5 - intPrecedence) * 150000 + CInt(pair.Value.CSize)
                    Dim i As Integer = 0
                    Dim strKey As String
                    Do
                        ' If two messages produce the same key, the loop bumps the later one by
                        ' one. A second 451200 becomes "000451201", so no message is lost to a
                        ' duplicate key.
                        strKey = Format(intKey + i, "000000000")
                        If lstReply.ContainsKey(strKey) = False Then Exit Do
                        i += 1
                    Loop
                    lstReply.Add(strKey, pair.Key)
                End If
            Next
        End SyncLock
        Return lstReply
    End Function


    ' MODIFIED FOR SUPPORT FOR SINGLE FILE DATABASE ---->
    ' simplification for file creation, new, update, removal of records
    ' changes: refresh, add, remove, and close (record save), plus directory/file assignments

    ' get file path and names
    Private strContactsFilePath As String = Globals.strDataDirectory & "Contacts.txt"
    Private strDestinationsFilePath As String = Globals.strDataDirectory & "Destinations.txt"
    Private strRegisterFilePath As String = Globals.strDataDirectory & "Registry.txt"

    Public Sub New()
        ' The register must be loaded first, because PurgeDeletedItemsTable at the end works from
        ' dicRegister.
        RefreshMessageTableEntries()
        RefreshMidsSeenEntries()
        RefreshContactsTableEntries()
        PurgeDeletedItemsTable()
    End Sub

    ''' <summary>
    ''' Returns the stored MIME text for the ID, or an empty string when no file exists.
    ''' </summary>
    Public Function GetMime(ByVal strMessageId As String) As String
        Dim strReply As String
        If File.Exists(strMessagesDirectory & strMessageId & ".mime") Then
            strReply = My.Computer.FileSystem.ReadAllText(strMessagesDirectory & strMessageId & ".mime")
        Else
            Return ""
        End If
        Return strReply
    End Function

    ' get Registry entry

    Public Function GetRegisterEntry(ByVal strMessageId As String) As RegisterEntry
        ' Look up record in database based on Message ID  

        Dim blnfound As Boolean
        ' The lookup result is a copy of the stored entry. An empty MessageId is the only
        ' not-found signal, so callers must test that field.
        Dim tblRegisterEntry As RegisterEntry '
        SyncLock (Globals.objDatabaseLock)
            ' if record present, get table record    
            If dicRegister.ContainsKey(strMessageId) Then
                tblRegisterEntry = dicRegister.Item(strMessageId)
                blnfound = True
            Else
                tblRegisterEntry.MessageId = ""
            End If
        End SyncLock

        ' Pull file record 
        If blnfound = True Then
            ' fill strReply from table record 
            Return tblRegisterEntry
        Else
            tblRegisterEntry.MessageId = ""   ' flag message number to not found
            Return tblRegisterEntry
        End If

    End Function

    ' Refresh Destination and Registry file data in dictionaries
    Private Sub RefreshMessageTableEntries()   ' was: PopulateMessageTables()
        Dim objRegisterEntry As RegisterEntry
        Dim objDestinationEntry As DestinationEntry

        SyncLock (Globals.objDatabaseLock)
            dicRegister.Clear()
            lstDestinations.Clear()

            ' Process Register file and add values into dictionary 
            If File.Exists(strRegisterFilePath) Then
                ' opens file
                Dim strData As String = My.Computer.FileSystem.ReadAllText(strRegisterFilePath)
                Dim strReader As New StringReader(strData)
                Do
                    Dim strLine As String = strReader.ReadLine
                    If strLine Is Nothing Then Exit Do
                    ' Reading stops at the first blank line, so any records after a blank line are
                    ' never loaded.
                    If strLine = "" Then Exit Do
                    ' pull record from file
                    Dim strSplits() As String = strLine.Split(CType(vbSoh, Char))   ' SOH
                    ' Lines with fewer than nine fields are skipped, and fields past the ninth are
                    ' ignored.
                    If strSplits.Length >= 9 Then
                        objRegisterEntry.MessageId = strSplits(0)
                        objRegisterEntry.Time = strSplits(1)
                        objRegisterEntry.Sender = strSplits(2)
                        objRegisterEntry.Source = strSplits(3)
                        objRegisterEntry.Precedence = strSplits(4)
                        objRegisterEntry.Attachment = strSplits(5)
                        objRegisterEntry.CSize = strSplits(6)
                        objRegisterEntry.Subject = strSplits(7)
                        objRegisterEntry.Folder = strSplits(8)
                        ' Add throws ArgumentException if Registry.txt holds the same message ID
                        ' twice. The lock is released as the exception leaves the SyncLock.
                        dicRegister.Add(objRegisterEntry.MessageId, objRegisterEntry)
                    End If
                Loop
            End If

            ' Process Destination file and add values into list 
            If File.Exists(strDestinationsFilePath) Then
                ' opens file
                Dim strData As String = My.Computer.FileSystem.ReadAllText(strDestinationsFilePath)
                Dim strReader As New StringReader(strData)
                Do
                    Dim strLine As String = strReader.ReadLine
                    If strLine Is Nothing Then Exit Do
                    If strLine = "" Then Exit Do
                    ' pull record from file
                    Dim strSplits() As String = strLine.Split(CType(vbSoh, Char))   ' SOH
                    ' Lines with fewer than four fields are skipped. Duplicate lines are kept,
                    ' because this is a list.
                    If strSplits.Length >= 4 Then

                        objDestinationEntry.MessageId = strSplits(0)
                        objDestinationEntry.Priority = strSplits(1)
                        objDestinationEntry.Destination = strSplits(2)
                        objDestinationEntry.ForwardedTo = strSplits(3)
                        lstDestinations.Add(objDestinationEntry)
                    End If
                Loop
            End If
        End SyncLock

    End Sub

    ' Refresh Mids Seen data in dictionary
    Private Sub RefreshMidsSeenEntries()
        SyncLock (Globals.objDatabaseLock)
            ' When the file is missing, the method returns without clearing the dictionary. Exit
            ' Sub inside SyncLock still releases the lock.
            If File.Exists(strDataDirectory & "Mids Seen.txt") = False Then Exit Sub

            Dim strData As String = My.Computer.FileSystem.ReadAllText(strDataDirectory & "Mids Seen.txt")
            Dim strReader As New StringReader(strData)
            Dim strLine As String
            Dim strParts() As String

            dicMidsSeen.Clear()

            Do
                strLine = strReader.ReadLine
                If strLine Is Nothing Then Exit Do
                strParts = strLine.Split(CType(vbSoh, Char))   ' SOH
                If strParts Is Nothing Then Exit Do
                ' A blank line or a line without a separator ends loading, so later lines are
                ' ignored.
                If strParts.Length < 2 Then Exit Do
                ' Add throws on two lines whose IDs are equal after trimming and upper-casing.
                dicMidsSeen.Add(strParts(0).Trim.ToUpper, strParts(1).Trim)
            Loop
        End SyncLock

    End Sub

    ' refresh contact file and add values into dictionary
    Public Sub RefreshContactsTableEntries()
        SyncLock (Globals.objDatabaseLock)
            Dim strData As String
            Dim strLine As String

            dicContacts.Clear()
            ' Process Contacts file and add values into dictionary 
            If File.Exists(strContactsFilePath) Then
                ' opens file
                strData = My.Computer.FileSystem.ReadAllText(strContactsFilePath)
                Dim strReader As New StringReader(strData)
                Do
                    strLine = strReader.ReadLine
                    If strLine Is Nothing Then Exit Do
                    If strLine = "" Then Exit Do
                    ' pull record from file
                    Dim strSplits() As String = strLine.Split(CType(vbSoh, Char))   ' SOH
                    If strSplits.Length >= 2 Then
                        ' CDate parses the text saved by SaveContacts through Globals.FormatDate.
                        ' An unparseable date or a repeated contact key throws.
                        dicContacts.Add(strSplits(0), CDate(strSplits(1)))
                    End If
                Loop
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' IDs are gathered first because RemoveMessage removes from dicRegister, and changing a
    ''' Dictionary while enumerating it would throw InvalidOperationException.
    ''' </summary>
    Private Sub PurgeDeletedItemsTable()
        ' Removes items from the Deleted Items folder that are more than 30 days old

        Dim lstMessagesToRemove As New List(Of String)
        For Each pair As KeyValuePair(Of String, RegisterEntry) In dicRegister
            Dim objRegisterEntry As RegisterEntry = pair.Value
            ' VB's And does not short-circuit, so CDate runs on every entry's Time, not only on
            ' Deleted Items. An unparseable Time therefore throws here.
            If CDate(objRegisterEntry.Time) < Date.UtcNow.AddDays(-30) _
                        And pair.Value.Folder = "Deleted Items" _
            Then
                lstMessagesToRemove.Add(pair.Value.MessageId)
            End If
        Next
        For Each strMessageId As String In lstMessagesToRemove
            ' Each call rewrites both files and reloads both tables, so the cost grows with the
            ' number of purged messages.
            RemoveMessage(strMessageId)
        Next

    End Sub

    ''' <summary>
    ''' Enqueues the message ID once per destination that is still pending. A message with three
    ''' addresses, one already forwarded, yields a queue of two copies of its ID.
    ''' </summary>
    Private Function PurgeDestinationSelection(ByVal strMessageId As String) As Queue(Of String)
        ' Returns queue of message IDs for destinations matching message ID and forwarded to empty.

        Dim queDestinations As New Queue(Of String)
        Dim objDestinationEntry As DestinationEntry
        SyncLock (Globals.objDatabaseLock)
            For Each objDestinationEntry In lstDestinations
                If objDestinationEntry.MessageId = strMessageId And objDestinationEntry.ForwardedTo = "" Then _
                    queDestinations.Enqueue(objDestinationEntry.MessageId)
            Next
        End SyncLock
        Return queDestinations

    End Function

    ''' <summary>
    ''' Keeps only IDs seen within the last 22 days of local time. It rewrites "Mids Seen.txt" with
    ''' the kept entries, then rebuilds the dictionary by re-parsing the text it just wrote.
    ''' </summary>
    Public Sub PurgeMidsSeenTable()
        Dim strKey As String

        SyncLock (Globals.objDatabaseLock)
            Dim objSB As New StringBuilder

            ' Nesting SyncLock on the same object does not deadlock, because Monitor locks are
            ' re-entrant on one thread.
            SyncLock (Globals.objDatabaseLock)
                For Each strKey In dicMidsSeen.Keys
                    Dim strValue As String = dicMidsSeen(strKey)
                    ' CDate throws on a stored value that is not a date, leaving both the file and
                    ' the dictionary unchanged.
                    Dim dtmValue As Date = CDate(strValue)
                    If dtmValue > Now.AddDays(-22) Then
                        objSB.Append(strKey & vbSoh & Globals.FormatDate(dtmValue) & vbCrLf)
                    End If
                Next
                ' write the new Mids Seen table
                My.Computer.FileSystem.WriteAllText(strDataDirectory & "Mids Seen.txt", objSB.ToString, False)
                ' update the dictionary with remaining values in file
                dicMidsSeen.Clear()
                Dim strReader2 As New StringReader(objSB.ToString)
                Do
                    Dim strLine As String = strReader2.ReadLine
                    If strLine Is Nothing Then Exit Do
                    ' Exit Sub here ends the method just as Exit Do would, because nothing follows
                    ' the loop.
                    If strLine = "" Then Exit Sub
                    Dim strSplits() As String = strLine.Split(CType(vbSoh, Char))
                    If strSplits Is Nothing Then Exit Do
                    If strSplits.Length < 2 Then Exit Sub
                    Dim dtmValue As Date = CDate(strSplits(1).Trim)
                    If dtmValue > Now.AddDays(-22) Then
                        dicMidsSeen.Add(strSplits(0).Trim.ToUpper, strSplits(1).Trim)
                    End If
                Loop
            End SyncLock

        End SyncLock

    End Sub


    ''' <summary>
    ''' An unknown ID still leads to both files being rewritten from memory and reloaded. Nothing or
    ''' an empty ID returns at once.
    ''' </summary>
    Public Sub RemoveMessage(ByVal strMessageId As String)
        ' Remove entries matching Message ID from both dictionary and list entries.
        ' Write out the amended tables and refresh them.

        If strMessageId Is Nothing Then Exit Sub
        If strMessageId = "" Then Exit Sub

        SyncLock (Globals.objDatabaseLock)

            ' remove item from register 
            dicRegister.Remove(strMessageId)

            ' update file
            Dim objSB As New StringBuilder
            For Each pair As KeyValuePair(Of String, RegisterEntry) In dicRegister
                Dim objRegisterEntry As RegisterEntry = pair.Value
                ' Registry.txt is rebuilt from the remaining entries in dictionary enumeration
                ' order, with the same nine-field layout that RefreshMessageTableEntries reads.
                objSB.Append(objRegisterEntry.MessageId & vbSoh & objRegisterEntry.Time & vbSoh & objRegisterEntry.Sender _
                            & vbSoh & objRegisterEntry.Source & vbSoh & objRegisterEntry.Precedence & vbSoh _
                            & objRegisterEntry.Attachment & vbSoh & objRegisterEntry.CSize & vbSoh & objRegisterEntry.Subject _
                            & vbSoh & objRegisterEntry.Folder & vbCrLf)
            Next
            My.Computer.FileSystem.WriteAllText(strRegisterFilePath, objSB.ToString, False)

            ' remove item from destinations 
            Dim objSB2 As New StringBuilder
            For Each objDestinationEntry As DestinationEntry In lstDestinations
                ' Lines for the removed ID are left out of the file only. lstDestinations itself
                ' is left as is until the reload below.
                If objDestinationEntry.MessageId = strMessageId Then Continue For
                objSB2.Append( _
                        objDestinationEntry.MessageId & vbSoh _
                        & objDestinationEntry.Priority & vbSoh _
                        & objDestinationEntry.Destination & vbSoh _
                        & objDestinationEntry.ForwardedTo & vbCrLf)
            Next
            My.Computer.FileSystem.WriteAllText(strDestinationsFilePath, objSB2.ToString, False)

            ' Refresh Registry and Destinations from files
            RefreshMessageTableEntries()

            ' remove mime file from system
            If File.Exists(strMessagesDirectory & strMessageId & ".mime") = True Then
                System.IO.File.Delete(strMessagesDirectory & strMessageId & ".mime")
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Rewrites the whole contacts file from memory as key, SOH and the formatted date, the format
    ''' that RefreshContactsTableEntries parses back with CDate.
    ''' </summary>
    Public Sub SaveContacts()
        SyncLock Globals.objDatabaseLock
            Dim objSB As New StringBuilder
            For Each pair As KeyValuePair(Of String, DateTime) In dicContacts
                objSB.Append(pair.Key & vbSoh & Globals.FormatDate(pair.Value) & vbCrLf)
            Next
            My.Computer.FileSystem.WriteAllText(strContactsFilePath, objSB.ToString, False)
        End SyncLock

    End Sub

    Public Sub ChangeFolder(ByVal strMessageId As String, ByVal strNewFolder As String)

        ' An unknown ID makes Item throw KeyNotFoundException. The Catch only logs it, so neither
        ' memory nor the file changes.
        SyncLock (Globals.objDatabaseLock)
            Try
                ' update records in memory
                Dim objRegisterEntry As RegisterEntry
                objRegisterEntry = dicRegister.Item(strMessageId)
                objRegisterEntry.Folder = strNewFolder  ' add additional values
                ' The copy is removed and re-added so the dictionary holds the entry with its new
                ' folder.
                dicRegister.Remove(strMessageId)
                dicRegister.Add(strMessageId, objRegisterEntry)
                ' For error check - added 20110114 - Added new feature to write debug logs with new processes
                If IsMIDInFolder(strMessageId, strNewFolder) = False Then
                    WMLogs.Exception("[ExpressDatabase.ChangeFolder] MID: " & strMessageId & " not found in folder " & strNewFolder)
                ElseIf Globals.WMCB.WMDebugLog Then
                    WMLogs.WriteDebug("[ExpressDatabase.ChangeFolder] MID: " & strMessageId & " moved to " & strNewFolder)
                End If

                ' write new records out to file    
                Dim objSB As New StringBuilder
                For Each pair As KeyValuePair(Of String, RegisterEntry) In dicRegister
                    Dim objThisRegisterEntry As RegisterEntry = pair.Value
                    ' writes out record with new folder assignment
                    objSB.Append(objThisRegisterEntry.MessageId & vbSoh & objThisRegisterEntry.Time & vbSoh _
                                 & objThisRegisterEntry.Sender & vbSoh & objThisRegisterEntry.Source & vbSoh & objThisRegisterEntry.Precedence _
                                 & vbSoh & objThisRegisterEntry.Attachment & vbSoh & objThisRegisterEntry.CSize & vbSoh & objThisRegisterEntry.Subject _
                                 & vbSoh & objThisRegisterEntry.Folder & vbCrLf)
                    ' The file is rewritten on each pass with the text built so far, so after the
                    ' last pass it holds every entry.
                    My.Computer.FileSystem.WriteAllText(strRegisterFilePath, objSB.ToString, False)
                Next
                Exit Sub
            Catch
                ' For error check - added 20110114 - Added new feature to write debug logs with new processes
                If Globals.WMCB.WMDebugLog Then
                    WMLogs.WriteDebug("[ExpressDatabase.ChangeFolders] " & Err.Description)
                End If
                If Globals.WMCB.WMDebugLog Then
                    WMLogs.WriteDebug("[ExpressDatabase.ChangeFolders] " & strMessageId & " " & strNewFolder)
                End If
                WMLogs.Exception("[ExpressDatabase.ChangeFolders] " & Err.Description)
                WMLogs.Exception("[ExpressDatabase.ChangeFolders] " & strMessageId & " " & strNewFolder)
            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Only contacts need saving here, because register, destination and seen-ID changes are
    ''' written to disk as they happen.
    ''' </summary>
    Public Sub Close()
        SaveContacts()
    End Sub

    Public Function SaveMessage(ByVal objMessage As Message, ByVal strFolder As String) As Integer  ' replaces EncodeAndSaveMessage, renamed from SaveMime

        ' Both steps run before any field is read from the message, so the register and the
        ' ".mime" file reflect the encoded message.
        objMessage.EncodeMime()
        objMessage.B2AssembleMessage()  ' Assemble B2F headers if any

        Dim objRegisterEntry As RegisterEntry
        SyncLock Globals.objDatabaseLock

            ' Load values into Registry table and write it out
            objRegisterEntry.MessageId = objMessage.MessageId
            objRegisterEntry.Time = Globals.Timestamp
            objRegisterEntry.Sender = objMessage.Sender
            If objMessage.Source Is Nothing Then
                objRegisterEntry.Source = ""
            Else
                objRegisterEntry.Source = objMessage.Source
            End If
            ' Precedence is stored as its integer text, which GetOutboxMessageIDList later
            ' converts back with CInt.
            objRegisterEntry.Precedence = CInt(objMessage.Precedence).ToString
            objRegisterEntry.Attachment = (objMessage.Attachments.Count > 0).ToString
            objRegisterEntry.CSize = objMessage.FormattedSize.ToString
            objRegisterEntry.Subject = objMessage.Subject
            objRegisterEntry.Folder = strFolder


            ' Add throws ArgumentException for a message ID already in the register, before any
            ' file is touched.
            dicRegister.Add(objMessage.MessageId, objRegisterEntry)

            Dim strField As String = objRegisterEntry.MessageId & vbSoh & objRegisterEntry.Time & vbSoh _
            & objRegisterEntry.Sender & vbSoh & objRegisterEntry.Source _
            & vbSoh & objRegisterEntry.Precedence & vbSoh & objRegisterEntry.Attachment _
            & vbSoh & objRegisterEntry.CSize & vbSoh & objRegisterEntry.Subject _
            & vbSoh & objRegisterEntry.Folder & vbCrLf
            ' Appends one register line, so unlike RemoveMessage it does not rewrite or reload the
            ' file.
            My.Computer.FileSystem.WriteAllText(strRegisterFilePath, strField, True)

            ' Load values into Destination table and write it out
            Dim strPriority As String = ((5 - CInt(objMessage.Precedence)) * 150000 + objMessage.FormattedSize).ToString     ' To prioritize sending
            Dim objDestinationEntry As DestinationEntry
            ' Each To address gets its own pending destination record, appended to memory and to
            ' the file.
            For Each strAddress As String In objMessage.ToAddresses
                objDestinationEntry.MessageId = objMessage.MessageId
                objDestinationEntry.Priority = strPriority
                objDestinationEntry.Destination = strAddress
                objDestinationEntry.ForwardedTo = ""
                lstDestinations.Add(objDestinationEntry)
                strField = objDestinationEntry.MessageId & vbSoh & objDestinationEntry.Priority _
                & vbSoh & objDestinationEntry.Destination _
                & vbSoh & objDestinationEntry.ForwardedTo _
                & vbCrLf
                My.Computer.FileSystem.WriteAllText(strDestinationsFilePath, strField, True)
            Next

            ' Cc addresses get the same records, so Delivered can track each copy separately.
            For Each strAddress As String In objMessage.CcAddresses
                objDestinationEntry.MessageId = objMessage.MessageId
                objDestinationEntry.Priority = strPriority
                objDestinationEntry.Destination = strAddress
                objDestinationEntry.ForwardedTo = ""
                lstDestinations.Add(objDestinationEntry)
                strField = objDestinationEntry.MessageId & vbSoh & objDestinationEntry.Priority _
                & vbSoh & objDestinationEntry.Destination _
                & vbSoh & objDestinationEntry.ForwardedTo _
                & vbCrLf
                My.Computer.FileSystem.WriteAllText(strDestinationsFilePath, strField, True)
            Next

            ' Write out mime file
            My.Computer.FileSystem.WriteAllText(strMessagesDirectory & objRegisterEntry.MessageId & ".mime", objMessage.Mime, False)

        End SyncLock

        ' Runs after the lock is released and takes it again, recording the saved message's ID so
        ' that IsMidSeen returns True for it.
        AddMidSeen(objRegisterEntry.MessageId)

    End Function

    Public Sub AddMidSeen(ByVal strMid As String)
        SyncLock (Globals.objDatabaseLock)
            Dim strDateSeen As String = Timestamp()
            ' An ID already present is neither re-timed nor written again. The check is exact and
            ' case-sensitive.
            If dicMidsSeen.ContainsKey(strMid) = False Then
                dicMidsSeen.Add(strMid, strDateSeen)
                Dim strLine As String = strMid & vbSoh & strDateSeen & vbCrLf
                My.Computer.FileSystem.WriteAllText(strDataDirectory & "Mids Seen.txt", strLine, True)
            End If
        End SyncLock

    End Sub

    Public Sub AddContact(ByVal strContact As String)
        SyncLock (Globals.objDatabaseLock)
            ' Addresses containing "@" are lower-cased, and other contacts keep their case.
            ' Removing and re-adding the key refreshes the contact's UTC time.
            If strContact.IndexOf("@") <> -1 Then
                strContact = strContact.ToLower
            End If
            If dicContacts.ContainsKey(strContact) Then dicContacts.Remove(strContact)
            dicContacts.Add(strContact, Date.UtcNow)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The match is an exact key match, so an address with "@" must be passed in lower case to be
    ''' found.
    ''' </summary>
    Public Sub RemoveContact(ByVal strContact As String)
        SyncLock (Globals.objDatabaseLock)
            If dicContacts.ContainsKey(strContact) Then dicContacts.Remove(strContact)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns the live dictionary rather than a copy. Code that enumerates or changes it does so
    ''' outside objDatabaseLock.
    ''' </summary>
    Public ReadOnly Property GetContacts() As SortedDictionary(Of String, DateTime)
        Get
            Return dicContacts
        End Get
    End Property

    ''' <summary>
    ''' Builds a report of a header line and then one "destination / forwarded-to" line per address,
    ''' for example "ABC / &lt;Pending&gt;" while undelivered. An unknown ID gives only the header.
    ''' </summary>
    Public Function GetForwardedToList(ByVal strMessageId As String) As String
        Dim objSB As New StringBuilder
        ' Under VB string comparison, Nothing equals "", so a Nothing ID also returns an empty
        ' string.
        If strMessageId = "" Then Return ""

        Dim objDestinationEntry As DestinationEntry
        SyncLock Globals.objDatabaseLock
            objSB.Append("Destination / Forwarded To" & vbCrLf)
            For Each objDestinationEntry In lstDestinations
                If objDestinationEntry.MessageId Is Nothing Then Continue For
                If objDestinationEntry.MessageId = "" Then Continue For
                If objDestinationEntry.MessageId <> strMessageId Then Continue For

                Dim strForwardedTo As String = objDestinationEntry.ForwardedTo.Trim
                If strForwardedTo = "" Then strForwardedTo = "<Pending>"

                objSB.Append(objDestinationEntry.Destination & " / " & strForwardedTo & vbCrLf)
            Next
        End SyncLock

        Return objSB.ToString
    End Function

    ''' <summary>
    ''' The result depends only on whether strMyPassword is non-empty. The callsign argument is not
    ''' used.
    ''' </summary>
    Public Function IsSecureLogin(ByVal strCallsign As String) As Boolean
        Return (strMyPassword <> "")
    End Function

    ''' <summary>
    ''' A plain key lookup. Because loaded keys are upper-case, the result depends on the case of
    ''' strMid.
    ''' </summary>
    Public Function IsMidSeen(ByVal strMid As String) As Boolean
        SyncLock Globals.objDatabaseLock
            IsMidSeen = dicMidsSeen.ContainsKey(strMid)
        End SyncLock
    End Function

    ''' <summary>
    ''' Rewrites every destination line and sets ForwardedTo on each entry whose ID and destination
    ''' match, case-insensitively. It then rebuilds lstDestinations from the written text. With no
    ''' match, the file is rewritten unchanged.
    ''' </summary>
    Public Sub Delivered(ByVal strMessageId As String, ByVal strForwardedTo As String, ByVal strDestination As String)

        SyncLock (Globals.objDatabaseLock)

            ' Update Destinations file and reload the list
            Dim objSB As New StringBuilder

            Dim objDestinationEntry As DestinationEntry
            For Each objDestinationEntry In lstDestinations
                If objDestinationEntry.MessageId = strMessageId And objDestinationEntry.Destination = strDestination Then
                    objSB.Append(strMessageId & vbSoh & objDestinationEntry.Priority & vbSoh _
                    & strDestination & vbSoh & strForwardedTo & vbCrLf)
                Else
                    objSB.Append(objDestinationEntry.MessageId & vbSoh & objDestinationEntry.Priority & vbSoh _
                    & objDestinationEntry.Destination & vbSoh & objDestinationEntry.ForwardedTo & vbCrLf)
                End If
            Next

            My.Computer.FileSystem.WriteAllText(strDestinationsFilePath, objSB.ToString, False)

            lstDestinations.Clear()
            Dim objTextReader As New StringReader(objSB.ToString)
            Do
                Dim strLine As String = objTextReader.ReadLine
                If strLine Is Nothing Then Exit Do
                ' The built text ends every line with vbCrLf, and ReadLine returns Nothing at its
                ' end rather than an empty line, so the loop normally finishes through Exit Do.
                If strLine = "" Then Exit Sub
                Dim strSplits() As String = strLine.Split(CType(vbSoh, Char))
                If strSplits.Length >= 4 Then
                    Dim objLoadedEntry As DestinationEntry
                    objLoadedEntry.MessageId = strSplits(0)
                    objLoadedEntry.Priority = strSplits(1)
                    objLoadedEntry.Destination = strSplits(2)
                    objLoadedEntry.ForwardedTo = strSplits(3)
                    lstDestinations.Add(objLoadedEntry)
                End If
            Loop

        End SyncLock

    End Sub

    ''' <summary>
    ''' An empty folder name returns every register entry. Otherwise entries are matched by folder,
    ''' case-insensitively. The result is a new list of entry copies.
    ''' </summary>
    Public ReadOnly Property Directory(ByVal strFolderName As String) As List(Of RegisterEntry)
        Get
            Dim lstRows As New List(Of RegisterEntry)
            SyncLock (Globals.objDatabaseLock)
                For Each pair As KeyValuePair(Of String, RegisterEntry) In dicRegister
                    If strFolderName = "" Then lstRows.Add(pair.Value) : Continue For
                    If pair.Value.Folder = strFolderName Then lstRows.Add(pair.Value)
                Next
            End SyncLock
            Return lstRows
        End Get
    End Property

    ' maintenance code to verify if a message ID is in the subject folder 
    Public Function IsMIDInFolder(ByVal strMID As String, ByVal strFolder As String) As Boolean

        If strMID = "" Then Return False

        If dicRegister.ContainsKey(strMID) = False Then Return False
        'compare values
        Return (dicRegister(strMID).Folder = strFolder)

    End Function

End Class
