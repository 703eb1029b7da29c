Option Compare Text
Option Explicit On

Imports System.IO

''' <summary>
''' The program's settings: a plain text file "RMS Express.ini" in the program's folder, made of
''' "[Section]" lines each followed by "Key=Value" lines. Sections and keys are matched without
''' regard to case. Every Write and DeleteKey rewrites the file at once, since the program can end
''' with End; a Get returns the default when the value is missing or cannot be read.
''' </summary>
Public Class SavedProperties

    ''' <summary>
    ''' strDirectory is joined without a separator, so it must end with one.
    ''' </summary>
    Private ReadOnly strFilePath As String
    ''' <summary>
    ''' Both levels ignore case, so "[properties]" and "Properties" reach the same section.
    ''' </summary>
    Private ReadOnly dicSections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Guards the dictionaries and the file rewrite. The constructor does not lock, since it runs
    ''' before the object is shared.
    ''' </summary>
    Private ReadOnly objLock As New Object

    Public Sub New(ByVal strDirectory As String)
        strFilePath = strDirectory & Application.ProductName & ".ini"
        ' With no file, every Get returns its default until the first Write creates the file.
        If Not File.Exists(strFilePath) Then Exit Sub
        Dim dicSection As Dictionary(Of String, String) = Nothing
        For Each strLine As String In File.ReadAllLines(strFilePath)
            strLine = strLine.Trim
            ' Key lines before any section header are dropped, and so are lines with no "=" or
            ' with "=" first (an empty key).
            If strLine.StartsWith("[") And strLine.EndsWith("]") Then
                dicSection = Section(strLine.Substring(1, strLine.Length - 2))
            ElseIf dicSection IsNot Nothing And strLine.IndexOf("=") > 0 Then
                ' The key is trimmed and the value is taken as it stands after the first "=", so
                ' "A=b=c" gives key A, value "b=c". A later duplicate key wins.
                dicSection(strLine.Substring(0, strLine.IndexOf("=")).Trim) = strLine.Substring(strLine.IndexOf("=") + 1)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Creates a missing section on demand. Only the constructor and WriteString call it, so
    ''' reading never adds a section.
    ''' </summary>
    Private Function Section(ByVal strSection As String) As Dictionary(Of String, String)
        If Not dicSections.ContainsKey(strSection) Then
            dicSections(strSection) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        End If
        Return dicSections(strSection)
    End Function

    Public Function GetString(ByVal strSection As String, ByVal strKey As String, ByVal strDefault As String) As String
        SyncLock objLock
            If dicSections.ContainsKey(strSection) AndAlso dicSections(strSection).ContainsKey(strKey) Then
                Return dicSections(strSection)(strKey)
            End If
            Return strDefault
        End SyncLock
    End Function

    Public Function GetInteger(ByVal strSection As String, ByVal strKey As String, ByVal intDefault As Integer) As Integer
        Dim intValue As Integer
        ' A missing key gives "", which fails to parse, so the default comes back; "abc" does the
        ' same.
        If Integer.TryParse(GetString(strSection, strKey, ""), intValue) Then Return intValue
        Return intDefault
    End Function

    Public Function GetBoolean(ByVal strSection As String, ByVal strKey As String, ByVal blnDefault As Boolean) As Boolean
        Dim blnValue As Boolean
        ' Boolean.TryParse accepts "True" and "False" in any case, the form Boolean.ToString
        ' writes in WriteBoolean.
        If Boolean.TryParse(GetString(strSection, strKey, ""), blnValue) Then Return blnValue
        Return blnDefault
    End Function

    Public Sub WriteString(ByVal strSection As String, ByVal strKey As String, ByVal strValue As String)
        SyncLock objLock
            ' Line breaks would split the value across lines and corrupt the file: "a" & vbCrLf &
            ' "b" is stored as "ab".
            Section(strSection)(strKey) = strValue.Replace(vbCr, "").Replace(vbLf, "")
            Save()
        End SyncLock
    End Sub

    Public Sub WriteInteger(ByVal strSection As String, ByVal strKey As String, ByVal intValue As Integer)
        WriteString(strSection, strKey, intValue.ToString)
    End Sub

    Public Sub WriteBoolean(ByVal strSection As String, ByVal strKey As String, ByVal blnValue As Boolean)
        WriteString(strSection, strKey, blnValue.ToString)
    End Sub

    ''' <summary>Removes a whole section with its keys.</summary>
    Public Sub DeleteKey(ByVal strSection As String)
        SyncLock objLock
            ' Removing a section that does not exist does nothing, but the file is still
            ' rewritten.
            dicSections.Remove(strSection)
            Save()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Always called under objLock. It rewrites the whole file from the dictionaries, so lines the
    ''' constructor skipped are not kept.
    ''' </summary>
    Private Sub Save()
        Dim sbdFile As New System.Text.StringBuilder
        For Each kvpSection In dicSections
            sbdFile.Append("[" & kvpSection.Key & "]" & vbCrLf)
            For Each kvpValue In kvpSection.Value
                sbdFile.Append(kvpValue.Key & "=" & kvpValue.Value & vbCrLf)
            Next
        Next
        File.WriteAllText(strFilePath, sbdFile.ToString)
    End Sub

End Class
