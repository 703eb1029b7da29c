' Stores, edits and deletes named WINMOR channel definitions (remote callsign, center frequency,
' busy hold) in objSavedProperties, one section per channel name. All channel names are kept in
' strWMChannelNames as one string with a "|" after each name. That string is written to the
' "Winmor"/"Channel Names" property and split back into the name combo after each add or delete.
' On load, a station list file fills strSelectedMBOs and the callsign combo, and choosing a
' callsign fills the frequency combo from that station's entry. Update is a delete followed by an
' add under the current name.
Option Compare Text
Imports System.IO
Public Class WinmorChannels
    Dim stcWMChannel As WMChannel
    ''' <summary>
    ''' Set by SetRMSList; each entry is a callsign followed by comma-separated frequencies, which
    ''' cmbCallsigns_SelectedIndexChanged looks up by callsign prefix.
    ''' </summary>
    Dim strSelectedMBOs() As String
    Private Sub AddChannel()

        cmbWMChannelName.Text = cmbWMChannelName.Text.Trim
        cmbWMChannelName.Text = cmbWMChannelName.Text.Replace("|", "")
        ' The leading "|" makes every name sit between two separators, so only whole names match:
        ' "Home|Field|" becomes "|Home|Field|", which contains "|Field|" but not "|ield|". IndexOf
        ' is case-sensitive even under Option Compare Text.
        If ("|" & strWMChannelNames).IndexOf("|" & cmbWMChannelName.Text & "|") <> -1 Then
            MsgBox(cmbWMChannelName.Text & " is in use...", MsgBoxStyle.Information)
            cmbWMChannelName.Focus()
            Return
        End If

        ' Process center frequency
        Dim intLen As Integer
        Dim intHertz As Integer
        Dim stcWMChannel As WMChannel

        Dim strTemp As String = cmbCenterFrequencies.Text.Trim.ToLower
        ' Everything from the first "w" on is dropped before conversion, so "7103.5w" is converted
        ' from "7103.5"; with no "w" the whole text is used.
        intLen = strTemp.IndexOf("w")
        If intLen = -1 Then
            intLen = strTemp.Length
        End If
        intHertz = KHzToHz(strTemp.Substring(0, intLen))

        ' Both bounds are accepted: 1,800,000 and 54,000,000 Hz pass, while 1,799,999 is refused
        ' and nothing is saved.
        If intHertz < 1800000 Or intHertz > 54000000 Then
            MsgBox("Center frequency must be greater than 1800 and less than 54000 KHz", MsgBoxStyle.Critical)
            cmbCenterFrequencies.Focus()
            Return
        End If

        stcWMChannel.Name = cmbWMChannelName.Text
        stcWMChannel.RemoteCallsign = cmbCallSigns.Text.Trim.ToUpper
        stcWMChannel.Hertz = intHertz
        stcWMChannel.BusyHold = chkBusyHold.Checked


        ' Each channel's values live in a section named after the channel, which DeleteChannel
        ' removes with DeleteKey.
        objSavedProperties.WriteString(stcWMChannel.Name, "Channel Name", stcWMChannel.Name)
        objSavedProperties.WriteString(stcWMChannel.Name, "Remote Callsign", stcWMChannel.RemoteCallsign)
        objSavedProperties.WriteInteger(stcWMChannel.Name, "Center Frequency", stcWMChannel.Hertz)
        objSavedProperties.WriteBoolean(stcWMChannel.Name, "Busy Hold", stcWMChannel.BusyHold)


        ' The trailing "|" means Split always yields an empty last element, which the loop below
        ' skips.
        strWMChannelNames &= stcWMChannel.Name & "|"
        objSavedProperties.WriteString("Winmor", "Channel Names", strWMChannelNames)

        Dim Names As String() = strWMChannelNames.Split("|"c)
        cmbWMChannelName.Items.Clear()
        For Each Name As String In Names
            If Name <> "" Then
                cmbWMChannelName.Items.Add(Name)
            End If
        Next
        ' The name is now stored, so it can only be deleted or updated until the user types a new
        ' one.
        btnAdd.Enabled = False
        btnDelete.Enabled = True
        btnUpdate.Enabled = True

    End Sub

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        AddChannel()
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        ' Remembered so the next WinmorChannels_Load can reselect this channel.
        objSavedProperties.WriteString("Winmor", "Last Channel", cmbWMChannelName.Text)
        Me.Close()
    End Sub

    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        DeleteChannel()
        ' Clearing the name fires cmbChannelName_TextChanged, which exits early because "||" never
        ' occurs in the name list. The blank name is then saved as the last channel.
        cmbWMChannelName.Text = ""
        cmbCallSigns.Text = ""
        cmbCenterFrequencies.Items.Clear()
        cmbCenterFrequencies.Text = "0.0"
        objSavedProperties.WriteString("Winmor", "Last Channel", cmbWMChannelName.Text)
        btnAdd.Enabled = False
        btnDelete.Enabled = False
        btnUpdate.Enabled = False
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        ' Delete must run first, because AddChannel refuses a name that is still listed. A
        ' frequency that AddChannel would refuse is caught before, so the channel is kept.
        Dim intHertz As Integer = KHzToHz(cmbCenterFrequencies.Text.Trim.ToLower.Split("w"c)(0))
        If intHertz < 1800000 Or intHertz > 54000000 Then
            MsgBox("Center frequency must be greater than 1800 and less than 54000 KHz", MsgBoxStyle.Critical)
            cmbCenterFrequencies.Focus()
            Return
        End If
        DeleteChannel()
        AddChannel()
    End Sub

    Private Sub cmbCallsigns_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbCallSigns.SelectedIndexChanged
        Dim intSite As Integer
        Dim strFrequencies() As String
        Dim intIndex As Integer
        For intSite = 0 To strSelectedMBOs.Length - 1
            ' The appended comma stops a shorter callsign from matching a longer one, such as
            ' "W1A" matching "W1AB,...".
            If strSelectedMBOs(intSite).StartsWith(cmbCallSigns.Text & ",") Then
                strFrequencies = strSelectedMBOs(intSite).Split(","c)
                If strFrequencies.Length > 1 Then
                    cmbCenterFrequencies.Items.Clear()
                    cmbCenterFrequencies.Text = ""
                    For intIndex = 1 To strFrequencies.Length - 1
                        ' Field 0 is the callsign, so frequencies start at index 1; "#" characters
                        ' are stripped from each one.
                        cmbCenterFrequencies.Items.Add(strFrequencies(intIndex).Replace("#", ""))
                    Next
                End If
                ' Retain the first entry in the combo box
                cmbCenterFrequencies.SelectedIndex = 0
                Exit For
            End If
        Next
        ' Work around to pickup a change in the selected text (Changing the drop down)
        WMCB.Channel.RemoteCallsign = cmbCallSigns.Text
    End Sub

    Private Sub cmbChannelName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbWMChannelName.TextChanged

        ' Saved values load only when the text equals a listed name exactly, so partially typed
        ' names change nothing.
        If ("|" & strWMChannelNames).IndexOf("|" & cmbWMChannelName.Text & "|") = -1 Then
            Exit Sub
        End If

        cmbCallSigns.Text = objSavedProperties.GetString(cmbWMChannelName.Text, "Remote Callsign", "")
        ' A channel with no stored frequency shows HzToKHz(0).
        cmbCenterFrequencies.Text = HzToKHz(objSavedProperties.GetInteger(cmbWMChannelName.Text, "Center Frequency", 0))
        chkBusyHold.Checked = objSavedProperties.GetBoolean(cmbWMChannelName.Text, "Busy Hold", False)

    End Sub

    ''' <summary>
    ''' TextUpdate is raised only by user typing, not by code setting Text, so a typed name is
    ''' treated as a new channel that can only be added.
    ''' </summary>
    Private Sub cmbChannelName_TextUpdate(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbWMChannelName.TextUpdate
        btnAdd.Enabled = True
        btnDelete.Enabled = False
        btnUpdate.Enabled = False
        cmbCallSigns.Text = ""
        cmbCenterFrequencies.Items.Clear()
        cmbCenterFrequencies.Text = "0.0"
    End Sub

    Private Sub DeleteChannel()

        objSavedProperties.DeleteKey(cmbWMChannelName.Text)
        ' Example: "Home|Field|" becomes "|Home|Field|", then "|Field|" is replaced by "|" to give
        ' "|Home|", and Substring(1) leaves "Home|". Every occurrence of the name is removed; an
        ' unlisted name leaves the list unchanged.
        strWMChannelNames = ("|" & strWMChannelNames).Replace("|" & cmbWMChannelName.Text & "|", "|").Substring(1)
        objSavedProperties.WriteString("Winmor", "Channel Names", strWMChannelNames)
        Dim Names As String() = strWMChannelNames.Split("|"c)
        cmbWMChannelName.Items.Clear()
        For Each Name As String In Names
            If Name <> "" Then
                cmbWMChannelName.Items.Add(Name)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns False after a message when the needed list file is absent, leaving strSelectedMBOs
    ''' and the combos untouched; WinmorChannels_Load ignores the result.
    ''' </summary>
    Private Function SetRMSList() As Boolean

        Dim arrRMS() As String

        ' MARS callsigns read only MARSPMBOs.txt; others read PublicPMBOs.txt plus EmCommPMBOs.txt
        ' when that file exists.
        If IsMARSCallsign(strMyCallsign) Then
            ' MARS Member
            If File.Exists(strExecutionDirectory & "MARSPMBOs.txt") Then
                arrRMS = WMGlobals.GetRMSList(strExecutionDirectory & "MARSPMBOs.txt")
            Else
                MsgBox("No MARSPMBOs.txt file!" & vbCr & "This is not an Error...there just aren't any WINMOR enabled PMBOs/RMSs yet!", MsgBoxStyle.Information, "No MARS PMBO File")
                Return False
            End If
        Else
            If File.Exists(strExecutionDirectory & "PublicPMBOs.txt") Then
                arrRMS = WMGlobals.GetRMSList(strExecutionDirectory & "PublicPMBOs.txt")
                ' Handle EmComm directories
                If File.Exists(strExecutionDirectory & "EmCommPMBOs.txt") Then
                    Dim arrEmComm() As String = WMGlobals.GetRMSList(strExecutionDirectory & "EmCommPMBOs.txt")
                    Dim intOriginal As Integer = arrRMS.Length
                    ' Appends the EmComm entries after the public ones: 10 public and 3 EmComm
                    ' entries give indices 0 to 12, with copying starting at index 10.
                    ReDim Preserve arrRMS(arrRMS.Length + arrEmComm.Length - 1)
                    Array.Copy(arrEmComm, 0, arrRMS, intOriginal, arrEmComm.Length)
                End If
            Else
                MsgBox("No PublicPMBOs.txt file!" & vbCr & "This is not an Error...there just aren't any WINMOR enabled PMBOs/RMSs yet!", MsgBoxStyle.Information, "No Public PMBO File")
                Return False
            End If
        End If

        ' arrRMS Now Contains Stations and Frequencies, but uses # instead of decimal point
        If arrRMS.Length > 0 Then
            strSelectedMBOs = arrRMS
            cmbCallSigns.Items.Clear()

            For Each strPMBO As String In arrRMS
                ' The callsign is the text before the first comma, so each entry must contain a
                ' comma for Substring to get a valid length.
                cmbCallSigns.Items.Add(strPMBO.Substring(0, strPMBO.IndexOf(",")))
            Next

            ' Shows the current WMCB channel; WinmorChannels_Load may then overwrite these texts
            ' with the last saved channel.
            cmbCallSigns.Text = WMCB.Channel.RemoteCallsign
            cmbCenterFrequencies.Text = HzToKHz(WMCB.Channel.Hertz)
        Else
            cmbCallSigns.Items.Clear()
            cmbCallSigns.Text = WMCB.Channel.RemoteCallsign
            cmbCenterFrequencies.Items.Clear()
            cmbCenterFrequencies.Text = HzToKHz(WMCB.Channel.Hertz)
        End If
        Return True

    End Function

    ''' <summary>
    ''' Order matters: the station list fills the callsign combo first, then the saved names are
    ''' loaded, then the last channel's values overwrite the combo texts.
    ''' </summary>
    Private Sub WinmorChannels_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        SetRMSList()

        Dim strChanName As String = ""

        strWMChannelNames = objSavedProperties.GetString("Winmor", "Channel Names", "")

        Dim Names As String() = strWMChannelNames.Split("|"c)
        cmbWMChannelName.Sorted = True
        For Each Name As String In Names
            If Name <> "" Then
                cmbWMChannelName.Items.Add(Name)
            End If
        Next

        ' Listed alphabetically
        strChanName = objSavedProperties.GetString("Winmor", "Last Channel", "")
        If strChanName = "" Then
            Return
        End If

        ' Setting Text fires cmbChannelName_TextChanged for a listed name. The explicit reads
        ' below also apply when the last channel is no longer listed.
        cmbWMChannelName.Text = strChanName
        cmbCallSigns.Text = objSavedProperties.GetString(strChanName, "Remote Callsign", "")
        cmbCenterFrequencies.Text = HzToKHz(objSavedProperties.GetInteger(strChanName, "Center Frequency", 0))
        chkBusyHold.Checked = objSavedProperties.GetBoolean(strChanName, "Busy Hold", False)

        ' An empty callsign is taken to mean the last channel has no usable saved data, so the
        ' name is cleared and every button is disabled.
        If cmbCallSigns.Text <> "" Then
            btnDelete.Enabled = True
            btnUpdate.Enabled = True
        Else
            cmbWMChannelName.Text = ""
            btnAdd.Enabled = False
            btnDelete.Enabled = False
            btnUpdate.Enabled = False
        End If

    End Sub

    Private Sub cmbWMChannelName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbWMChannelName.SelectedIndexChanged

    End Sub

    Private Sub cmbCenterFrequencies_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbCenterFrequencies.SelectedIndexChanged

    End Sub
End Class
