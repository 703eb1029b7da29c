Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' Runs when an exception escapes the application: it appends one record to a log file,
        ''' then ends the process.
        ''' </summary>
        Private Sub MyUnhandledException(ByVal s As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            Dim strLog As String
            ' A record holds the timestamp, sender, message, stack trace and failing method, with
            ' a blank line after it to separate records.
            strLog = TimestampEx() & " " & s.ToString & ": " & vbCrLf & e.Exception.Message & vbCrLf & e.Exception.StackTrace & vbCrLf & e.Exception.TargetSite.ToString & vbCrLf & vbCrLf
            ' Passing True appends, so earlier crash records are kept.
            My.Computer.FileSystem.WriteAllText(strLogPath & "\Unhandled Exceptions.log", strLog, True)
            End
        End Sub

    End Class

End Namespace
