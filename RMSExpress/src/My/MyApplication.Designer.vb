Option Strict On
Option Explicit On


Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' Not single-instance: two copies of the program, each in its own folder, may run at once
        ''' (two WINMOR stations on one machine).
        ''' </summary>
        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.SaveMySettingsOnExit = False
            Me.ShutDownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.RMS_Express.Main
        End Sub
    End Class
End Namespace
