Option Compare Text
Option Explicit On

Imports System.Text

''' <summary>
''' Builds the MIME form of a message as it is stored in Messages\*.mime: the header as Message
''' made it (folded address lines kept), then a multipart/mixed body with the text as its first
''' part and each attachment as a base64 part.
''' </summary>
Public Class MimeEncoder

    Public MessageId As String = ""
    Public Header As String = ""
    Public Attachments As New List(Of Attachment)
    Public Mime As String = ""
    Private strBody As String = ""

    Public Sub AddMessageBody(ByVal strText As String)
        strBody = If(strText, "")
    End Sub

    Public Function EncodeMime() As Boolean
        Dim strBoundary As String = "boundary_" & MessageId & "_" & Guid.NewGuid.ToString("N")
        Dim sbdMime As New StringBuilder(Header)
        sbdMime.Append("Content-Type: multipart/mixed; boundary=""" & strBoundary & """" & vbCrLf & vbCrLf)
        sbdMime.Append("--" & strBoundary & vbCrLf)
        sbdMime.Append("Content-Type: text/plain; charset=""iso-8859-1""" & vbCrLf)
        sbdMime.Append("Content-Transfer-Encoding: 8bit" & vbCrLf & vbCrLf)
        sbdMime.Append(strBody & vbCrLf)
        For Each objAttachment As Attachment In Attachments
            sbdMime.Append("--" & strBoundary & vbCrLf)
            sbdMime.Append("Content-Type: application/octet-stream; name=""" & objAttachment.FileName & """" & vbCrLf)
            sbdMime.Append("Content-Transfer-Encoding: base64" & vbCrLf)
            sbdMime.Append("Content-Disposition: attachment; filename=""" & objAttachment.FileName & """" & vbCrLf & vbCrLf)
            sbdMime.Append(Convert.ToBase64String(If(objAttachment.Image, New Byte() {}), Base64FormattingOptions.InsertLineBreaks) & vbCrLf)
        Next
        sbdMime.Append("--" & strBoundary & "--" & vbCrLf)
        Mime = sbdMime.ToString
        Return True
    End Function

    Public Sub Close()
        Attachments = Nothing
    End Sub

End Class

''' <summary>
''' Reads what MimeEncoder writes: Header is the header section as it stands (folded lines kept,
''' ending with CR LF), Body the first text part, AttachmentCollection the parts with a file name.
''' A message that is not multipart has its whole body as text.
''' </summary>
Public Class MimeDecoder

    Public Header As String = ""
    Public Body As String = ""
    Public AttachmentCollection As New List(Of Attachment)

    Public Function DecodeMime(ByVal strMime As String) As Boolean
        Dim intEnd As Integer = strMime.IndexOf(vbCrLf & vbCrLf)
        If intEnd = -1 Then Return False
        Header = strMime.Substring(0, intEnd + 2)
        Dim strContent As String = strMime.Substring(intEnd + 4)
        Dim intType As Integer = Header.LastIndexOf("Content-Type:")
        Dim strBoundary As String = If(intType = -1, "", HeaderParameter(Header.Substring(intType), "boundary"))
        If strBoundary = "" Then
            Body = strContent.TrimEnd(vbCr(0), vbLf(0))
            Return True
        End If

        Dim strParts() As String = strContent.Split(New String() {"--" & strBoundary}, StringSplitOptions.None)
        Dim blnBodyFound As Boolean
        ' Part 0 is the preamble; the last is what follows the closing "--".
        For intPart As Integer = 1 To strParts.Length - 1
            Dim strPart As String = strParts(intPart)
            If strPart.StartsWith("--") Then Exit For
            Dim intPartEnd As Integer = strPart.IndexOf(vbCrLf & vbCrLf)
            If intPartEnd = -1 Then Continue For
            Dim strPartHeader As String = strPart.Substring(0, intPartEnd + 2)
            ' The CR LF before the next boundary belongs to the boundary.
            Dim strData As String = strPart.Substring(intPartEnd + 4)
            If strData.EndsWith(vbCrLf) Then strData = strData.Substring(0, strData.Length - 2)
            Dim strFileName As String = HeaderParameter(strPartHeader, "filename")
            If strFileName = "" Then strFileName = HeaderParameter(strPartHeader, "name")
            Dim blnBase64 As Boolean = strPartHeader.IndexOf("Content-Transfer-Encoding: base64") <> -1
            If strFileName <> "" Then
                Dim objAttachment As Attachment
                objAttachment.FileName = strFileName
                objAttachment.Image = If(blnBase64, Convert.FromBase64String(strData), Globals.GetBytes(strData))
                AttachmentCollection.Add(objAttachment)
            ElseIf Not blnBodyFound Then
                Body = If(blnBase64, Encoding.GetEncoding(28591).GetString(Convert.FromBase64String(strData)), strData)
                blnBodyFound = True
            End If
        Next
        Return True
    End Function

    ''' <summary>The value of a name="value" (or name=value) parameter in a header section.</summary>
    Private Function HeaderParameter(ByVal strHeader As String, ByVal strName As String) As String
        Dim objMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(strHeader,
            "[;\s]" & strName & "=(""([^""]*)""|([^;\s]+))", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        If Not objMatch.Success Then Return ""
        Return If(objMatch.Groups(2).Success, objMatch.Groups(2).Value, objMatch.Groups(3).Value)
    End Function

    Public Sub Close()
        AttachmentCollection = Nothing
    End Sub

End Class
