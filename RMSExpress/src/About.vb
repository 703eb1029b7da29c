''' <summary>
''' Fills the About label on load with the product name, version and a one-line description.
''' </summary>
Public Class About

    Private Sub About_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblAbout.Text = Application.ProductName & vbCrLf & "Version " & Application.ProductVersion & vbCrLf & vbCrLf & "Radio e-mail over Telnet and WINMOR"
    End Sub

End Class
