''' <summary>
''' The station's callsign, grid square and password, saved under "Properties". Update refuses a
''' missing or invalid callsign; Cancel leaves everything as it was.
''' </summary>
Public Class SiteProperties

    Private Sub SiteProperties_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The fields show the values currently in use.
        txtCallsign.Text = strMyCallsign
        txtGridSquare.Text = strMyGridSquare
        txtPassword.Text = strMyPassword
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        ' " w1aw " is checked and stored as "W1AW".
        Dim strCallsign As String = txtCallsign.Text.Trim.ToUpper
        If strCallsign = "" Then
            MsgBox("A callsign is required...", MsgBoxStyle.Information)
            txtCallsign.Focus()
            Exit Sub
        End If
        If Not IsValidRadioCallsign(strCallsign) Then
            MsgBox(strCallsign & " is not a valid radio callsign...", MsgBoxStyle.Information)
            txtCallsign.Focus()
            Exit Sub
        End If
        ' The values in use change only after both checks pass. Each WriteString then rewrites the
        ' settings file.
        strMyCallsign = strCallsign
        strMyGridSquare = txtGridSquare.Text.Trim
        strMyPassword = txtPassword.Text.Trim
        objSavedProperties.WriteString("Properties", "Callsign", strMyCallsign)
        objSavedProperties.WriteString("Properties", "Grid Square", strMyGridSquare)
        objSavedProperties.WriteString("Properties", "Password", strMyPassword)
        Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Close()
    End Sub

End Class
