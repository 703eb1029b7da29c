' Appends lines stamped with the UTC time and application version to exception and debug log
' files, one per UTC day under the Logs folder, with both writers sharing one lock.
Option Compare Text
Option Explicit On
Option Strict On

Public Class WMLogs

    ''' <summary>
    ''' Shared by both methods, so their file appends never run at the same time.
    ''' </summary>
    Private Shared objWMLogLock As New Object

    Public Shared Sub Exception(strText As String)

        SyncLock objWMLogLock

            My.Computer.FileSystem.WriteAllText(Globals.strExecutionDirectory & "Logs\WM Exceptions " & Format(DateTime.UtcNow, "yyyyMMdd") & ".log",
                                                Globals.TimestampEx() & " [" & Application.ProductVersion & "] " & strText & vbCrLf,
                                                True)

        End SyncLock

    End Sub

    Public Shared Sub WriteDebug(strText As String)

        SyncLock objWMLogLock

            Dim dtNow As DateTime = DateTime.UtcNow
            ' Keeps the first two digits of the zero-padded milliseconds, e.g. 7 gives "00" and
            ' 456 gives "45", truncating to hundredths.
            Dim strTimeStamp As String = Format(dtNow, "yyyy/MM/dd HH:mm:ss") & "." & Format(dtNow.Millisecond, "000").Substring(0, 2)

            My.Computer.FileSystem.WriteAllText(Globals.strExecutionDirectory & "Logs\WM Debug " & Format(dtNow, "yyyyMMdd") & ".log",
                                                strTimeStamp & " [" & Application.ProductVersion & "] " & strText & vbCrLf,
                                                True)

        End SyncLock

    End Sub

End Class
