Option Compare Text
Option Explicit On

''' <summary>
''' The virtual WINMOR TNC that the session window (Winmor.vb) drives. The link itself is written
''' by the WINMOR session work.
''' </summary>
Public Class WMInterface
    Inherits System.Windows.Forms.Form

    Public Event WMReceivedData(ByVal bytData() As Byte)
    Public Event WMStatus(ByVal stcStatus As WMGlobals.Status)

    Public Function Connect() As Boolean
        Throw New NotImplementedException("WMInterface.Connect")
    End Function

    Public Sub DataToSend(ByVal bytData() As Byte)
        Throw New NotImplementedException("WMInterface.DataToSend")
    End Sub

    Public Sub NormalDisconnect()
        Throw New NotImplementedException("WMInterface.NormalDisconnect")
    End Sub

    Public Sub ImmediateDisconnect()
        Throw New NotImplementedException("WMInterface.ImmediateDisconnect")
    End Sub

End Class
