Option Compare Text
Option Explicit On

Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

''' <summary>
''' State and helpers shared by the whole program. The directories end with a separator and are
''' set by Main_Load; the settings are loaded there from objSavedProperties.
''' </summary>
Public Module Globals

    ''' <summary>The field separator of the database files (SOH).</summary>
    Public Const vbSoh As String = ChrW(1)

    ' Locks
    Public objDatabaseLock As New Object
    Public objCompressionLock As New Object

    ' Shared objects
    Public objExpressDatabase As ExpressDatabase
    Public objSavedProperties As SavedProperties
    Public objSELSALORServers As SELSALORServers
    Public objAutoupdate As Autoupdate
    Public WMCB As WMControlBlock

    ' Directories
    Public strExecutionDirectory As String = ""
    Public strDataDirectory As String = ""
    Public strLogsDirectory As String = ""
    Public strMessagesDirectory As String = ""

    ' Site properties
    Public strMyCallsign As String = ""
    Public strMyGridSquare As String = ""
    Public strMyPassword As String = ""

    ' Telnet settings
    Public blnUseRMSRelay As Boolean
    Public strRMSRelayHost As String = "localhost"
    Public blnTelnetAutoforward As Boolean
    Public intTelnetAutoforwardInterval As Integer = 60

    ' WINMOR channel names, each followed by "|"
    Public strWMChannelNames As String = ""

    ' Session flags
    Public blnMARS As Boolean
    Public blnSessionActive As Boolean
    Public blnNewMessageReceived As Boolean
    Public blnProgramClosing As Boolean
    Public blnTelnetAutoforwardInProgress As Boolean

    ''' <summary>The date format of the database files and B2 headers, e.g. "2026/12/15 19:00".</summary>
    Public Function FormatDate(ByVal dttDate As Date) As String
        Return dttDate.ToString("yyyy/MM/dd HH:mm", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Puts a B2 "Date:" value into year-first order with a four-digit year, so that a two-digit
    ''' year such as "06/10/03 17:08" is read as 2006/10/03 17:08. Other forms pass unchanged.
    ''' </summary>
    Public Function ReformatDate(ByVal strDate As String) As String
        Dim objMatch As Match = Regex.Match(strDate.Trim, "^(\d{2})/(\d{1,2})/(\d{1,2})(\s.*)?$")
        If Not objMatch.Success Then Return strDate.Trim
        Return "20" & objMatch.Groups(1).Value & "/" & objMatch.Groups(2).Value & "/" & objMatch.Groups(3).Value & objMatch.Groups(4).Value
    End Function

    ''' <summary>The current UTC time as FormatDate writes it.</summary>
    Public Function Timestamp() As String
        Return FormatDate(Date.UtcNow)
    End Function

    ''' <summary>The current UTC time with seconds, for logs.</summary>
    Public Function TimestampEx() As String
        Return Date.UtcNow.ToString("yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>One byte per character: the low eight bits of each.</summary>
    Public Function GetBytes(ByVal strText As String) As Byte()
        Dim bytResult(strText.Length - 1) As Byte
        For intIndex As Integer = 0 To strText.Length - 1
            bytResult(intIndex) = CByte(AscW(strText(intIndex)) And &HFF)
        Next
        Return bytResult
    End Function

    ''' <summary>
    ''' MARS callsigns (Army AAx, Air Force AFx, Navy-Marine Corps NNN, then a digit), with or
    ''' without an SSID.
    ''' </summary>
    Public Function IsMARSCallsign(ByVal strCallsign As String) As Boolean
        Return Regex.IsMatch(strCallsign.Trim.ToUpper, "^(AA[A-Z]|AF[A-Z]|NNN)[0-9][A-Z0-9]*(-[0-9]{1,2})?$")
    End Function

    ''' <summary>
    ''' An amateur or MARS callsign: a prefix of one to three characters, a digit, a suffix of one
    ''' to four letters, and an optional SSID from -1 to -15.
    ''' </summary>
    Public Function IsValidRadioCallsign(ByVal strCallsign As String) As Boolean
        Return Regex.IsMatch(strCallsign.Trim.ToUpper, "^([A-Z]{1,3}|[A-Z][0-9]|[0-9][A-Z])[0-9][A-Z]{1,4}(-([1-9]|1[0-5]))?$")
    End Function

    ''' <summary>
    ''' An address that is not a radio callsign: an Internet address (name@domain.tld) or a
    ''' tactical name of 3 to 12 letters, digits and hyphens starting with a letter.
    ''' </summary>
    Public Function IsTacticalAddress(ByVal strAddress As String) As Boolean
        strAddress = strAddress.Trim
        If Regex.IsMatch(strAddress, "^[^@\s;,]+@[^@\s;,]+\.[^@\s;,]+$") Then Return True
        Return Regex.IsMatch(strAddress, "^[A-Za-z][A-Za-z0-9-]{2,11}$") And Not IsValidRadioCallsign(strAddress)
    End Function

    ''' <summary>A new message ID: 12 random upper-case letters and digits.</summary>
    Public Function GetNewRandomMid() As String
        Const strChars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
        Dim bytRandom(11) As Byte
        Using objRandom As RandomNumberGenerator = RandomNumberGenerator.Create()
            objRandom.GetBytes(bytRandom)
        End Using
        Dim sbdMid As New System.Text.StringBuilder
        For Each bytNext As Byte In bytRandom
            sbdMid.Append(strChars(bytNext Mod strChars.Length))
        Next
        Return sbdMid.ToString
    End Function

    ''' <summary>A UTC date as an RFC 822 date, e.g. "Tue, 15 Dec 2026 19:00:00 -0000".</summary>
    Public Function DateToRFC822Date(ByVal dttDate As Date) As String
        Return dttDate.ToString("ddd, dd MMM yyyy HH:mm:ss", CultureInfo.InvariantCulture) & " -0000"
    End Function

    ''' <summary>
    ''' An RFC 822 date as UTC. The day name is optional; a numeric zone is applied. A date that
    ''' cannot be read gives the current UTC time.
    ''' </summary>
    Public Function RFC822DateToDate(ByVal strDate As String) As Date
        Dim objMatch As Match = Regex.Match(strDate, "(\d{1,2}\s+[A-Za-z]{3}\s+\d{2,4}\s+\d{1,2}:\d{2}(:\d{2})?)\s*([+-]\d{4})?")
        Dim dttResult As Date
        If objMatch.Success AndAlso Date.TryParse(objMatch.Groups(1).Value, CultureInfo.InvariantCulture, DateTimeStyles.None, dttResult) Then
            If objMatch.Groups(3).Success Then
                Dim intZone As Integer = CInt(objMatch.Groups(3).Value)
                dttResult = dttResult.AddMinutes(-((intZone \ 100) * 60 + intZone Mod 100))
            End If
            Return dttResult
        End If
        Return Date.UtcNow
    End Function

    ''' <summary>This program's B2 SID: name, version and the B2F features.</summary>
    Public Function MySID() As String
        Return "[" & Application.ProductName.Replace("-", "") & "-" & Application.ProductVersion & "-B2FHM$]"
    End Function

    ''' <summary>Hertz as kilohertz text, e.g. 14105000 gives "14105.0".</summary>
    Public Function HzToKHz(ByVal intHertz As Integer) As String
        Return (intHertz / 1000).ToString("0.0##", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Kilohertz text as hertz, e.g. "14105.0" gives 14105000. Text that is no number gives 0.</summary>
    Public Function KHzToHz(ByVal strKHz As String) As Integer
        Return CInt(Val(strKHz) * 1000)
    End Function

    ''' <summary>
    ''' Opens a file with the program associated with it. Mono on Linux does not do that for
    ''' Process.Start(file), so there the desktop's xdg-open is asked, with the program's "\"
    ''' separators (MONO_IOMAP) made "/" for it.
    ''' </summary>
    Public Sub OpenWithAssociatedProgram(ByVal strFile As String)
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            Process.Start("xdg-open", """" & strFile.Replace("\"c, "/"c) & """")
        Else
            Process.Start(strFile)
        End If
    End Sub

End Module

''' <summary>One message in the register (Registry.txt), all fields as text.</summary>
Public Structure RegisterEntry
    Dim MessageId As String
    Dim Time As String
    Dim Sender As String
    Dim Source As String
    Dim Precedence As String
    Dim Attachment As String
    Dim CSize As String
    Dim Subject As String
    Dim Folder As String
End Structure

''' <summary>One addressee of a message (Destinations.txt); ForwardedTo is "" while pending.</summary>
Public Structure DestinationEntry
    Dim MessageId As String
    Dim Priority As String
    Dim Destination As String
    Dim ForwardedTo As String
End Structure

Public Structure Attachment
    Dim FileName As String
    Dim Image() As Byte
End Structure

''' <summary>
''' Message precedence; higher numbers are sent first. Registry.txt stores the numbers, so they
''' must not change.
''' </summary>
Public Enum MessagePrecedence As Integer
    enmBasic = 0
    enmMarsGram = 1
    enmRoutine = 2
    enmPriority = 3
    enmImmediate = 4
    enmFlash = 5
End Enum
