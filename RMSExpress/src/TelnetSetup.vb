''' <summary>
''' Dialog for the Telnet relay and autoforward options, backed by shared variables defined
''' elsewhere. On load it copies those variables into its controls. On close it copies the control
''' values back and writes them to the "Telnet" section of objSavedProperties.
''' </summary>
Public Class TelnetSetup

    Private Sub DialogTelnet_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' FormClosed runs however the form closes, so the edits are always kept and saved; there
        ' is no cancel path.
        blnUseRMSRelay = chkUseRMSRelay.Checked
        blnTelnetAutoforward = chkAutoforward.Checked
        strRMSRelayHost = txtRMSRelayHost.Text.Trim
        intTelnetAutoforwardInterval = numAutoforward.Value
        objSavedProperties.WriteBoolean("Telnet", "Use RMS Relay", blnUseRMSRelay)
        objSavedProperties.WriteBoolean("Telnet", "Telnet Autoforward", blnTelnetAutoforward)
        objSavedProperties.WriteInteger("Telnet", "Telnet Autoforward Interval", intTelnetAutoforwardInterval)
        objSavedProperties.WriteString("Telnet", "RMS Relay Host", strRMSRelayHost)
    End Sub

    Private Sub DialogTelnet_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        chkUseRMSRelay.Checked = blnUseRMSRelay
        chkAutoforward.Checked = blnTelnetAutoforward
        txtRMSRelayHost.Text = strRMSRelayHost
        ' A stored interval below 10 is raised to 10 (for example 0 becomes 10), and that value is
        ' saved on close.
        If intTelnetAutoforwardInterval < 10 Then intTelnetAutoforwardInterval = 10
        numAutoforward.Value = intTelnetAutoforwardInterval
    End Sub

    Private Sub chkUseRMSRelay_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkUseRMSRelay.CheckedChanged
        ' Disabling the host box leaves its text in place, so the host is still saved when the
        ' relay is off.
        If chkUseRMSRelay.Checked Then
            lblRMSRelay.Enabled = True
            txtRMSRelayHost.Enabled = True
        Else
            lblRMSRelay.Enabled = False
            txtRMSRelayHost.Enabled = False
        End If
    End Sub
    
    Private Sub chkAutoforward_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAutoforward.CheckedChanged
        If chkAutoforward.Checked Then
            lblAutoforward.Enabled = True
            numAutoforward.Enabled = True
        Else
            lblAutoforward.Enabled = False
            numAutoforward.Enabled = False
        End If
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        ' Closing raises FormClosed, which saves the settings.
        Me.Close()
    End Sub

End Class
