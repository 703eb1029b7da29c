''' <summary>
''' Holds the log folder beside the executable and a UTC timestamp for log lines.
''' </summary>
Module Globals
    Public strLogPath As String = System.Windows.Forms.Application.StartupPath & "\Logs"
    Public Function TimestampEx() As String
        Return Format(DateTime.UtcNow, "yyyy/MM/dd HH:mm:ss")
    End Function
End Module
