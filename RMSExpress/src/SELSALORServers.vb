' Tracks which of five CMS hosts answer and picks one to use. A background thread (Cycle) wakes
' every 10 seconds and, at intervals that depend on whether any host was last found available,
' starts one probe thread per site. Each probe (ServerTest) uses SELSALORServerTest to exchange a
' "#" message on port 8772 and then on 8775, and records the outcome in blnCMSState.
' IsCMSAvailable and GetNextCMSHost read those flags, confirm a host with a plain connect on 8775,
' and rotate intCurrentSiteIndex. The flags, the index and intTicks are written by the cycle
' thread, the probe threads and callers alike.
Option Compare Text
Option Strict Off
Option Explicit On 

Imports nsoftware.IPWorks

Public Class SELSALORServers

    Private IPAddresses As New System.Collections.Hashtable
    Private thrCycle As System.Threading.Thread
    Private thrServer_1 As System.Threading.Thread
    Private thrServer_2 As System.Threading.Thread
    Private thrServer_3 As System.Threading.Thread
    Private thrServer_4 As System.Threading.Thread
    Private thrServer_5 As System.Threading.Thread
    ''' <summary>
    ''' Slots 1 to 5 match CMSSites and slot 0 is unused; all start False, so no site counts as
    ''' available until a probe round has finished.
    ''' </summary>
    Private blnCMSState(5) As Boolean
    Private blnUseExternalDNS As Boolean
    ''' <summary>
    ''' 0 means no site is chosen; otherwise it indexes CMSSites from 1 to 5.
    ''' </summary>
    Private intCurrentSiteIndex As Integer = 0
    ''' <summary>
    ''' Starting at 9999 makes the first Cycle pass exceed either timeout, so probes start at once
    ''' unless a session is active; TestServers sets it back to force a round on the next wake-up.
    ''' </summary>
    Private intTicks As Integer = 9999
    Private CMSSites(5) As String

    Public Property UseExternalDNS() As Boolean
        Get
            Return blnUseExternalDNS
        End Get
        Set(value As Boolean)
            blnUseExternalDNS = value
        End Set
    End Property

    Public Sub New()

        IPAddresses.Clear()

        ' Hashtable keys are matched case-sensitively (Option Compare Text does not apply), so
        ' "halifax.tortatra.org" finds no entry and MyDNS returns it unchanged.
        IPAddresses.Add("Tortatra.org", "203.0.113.10")
        IPAddresses.Add("Halifax.Tortatra.org", "203.0.113.11")
        IPAddresses.Add("Perth.Tortatra.org", "203.0.113.12")
        IPAddresses.Add("SanDiego.Tortatra.org", "203.0.113.13")
        IPAddresses.Add("Washington.Tortatra.org", "203.0.113.14")
        IPAddresses.Add("Wien.Tortatra.org", "203.0.113.15")

        CMSSites(1) = "Halifax.Tortatra.org"
        CMSSites(2) = "Perth.Tortatra.org"
        CMSSites(3) = "SanDiego.Tortatra.org"
        CMSSites(4) = "Washington.Tortatra.org"
        CMSSites(5) = "Wien.Tortatra.org"

        ' Read before the probe thread starts, so no probe goes to the fixed addresses above when
        ' the setting is on.
        blnUseExternalDNS = objSavedProperties.GetBoolean("Telnet", "Use External DNS", False)


        ' Cycle never exits its loop; only Close stops this thread.
        thrCycle = New Threading.Thread(New Threading.ThreadStart(AddressOf Me.Cycle))
        thrCycle.Priority = Threading.ThreadPriority.BelowNormal
        thrCycle.Start()


    End Sub

    Public Sub Close()

        If thrCycle IsNot Nothing Then
            thrCycle.Abort()
        End If

    End Sub

    ''' <summary>
    ''' Returns the fixed address for a known name and otherwise the name itself, which also turns
    ''' an empty name into "".
    ''' </summary>
    Public Function MyDNS(ByVal strHostName As String) As String

        If blnUseExternalDNS Then
            Return strHostName
        End If

        If IPAddresses.ContainsKey(strHostName) Then
            Return CStr(IPAddresses.Item(strHostName))
        Else
            Return strHostName
        End If

    End Function

    ''' <summary>
    ''' The flag check only decides whether to try. For example, with the index at 0 and only site 3
    ''' flagged, the current host is "", TestServer fails, and GetNextCMSHost walks 1, 2, 3 and
    ''' returns True if site 3 connects. If it finds nothing, every flag is cleared, so the
    ''' remaining iterations also fail.
    ''' </summary>
    Public Function IsCMSAvailable() As Boolean

        For i As Integer = 1 To 5
            If blnCMSState(i) Then
                If TestServer(MyDNS(GetCurrentCMSHost())) Then
                    Return True
                Else
                    If GetNextCMSHost() <> "" Then
                        Return True
                    End If
                End If
            End If
        Next


        Return False

    End Function

    Public Function IsWLWAvailable() As Boolean

        Return TestServer(MyDNS("Tortatra.org"))

    End Function
    Public Function GetCurrentCMSHost() As String

        If intCurrentSiteIndex = 0 Then
            Return ""
        End If

        Return CMSSites(intCurrentSiteIndex)


    End Function

    ''' <summary>
    ''' Cuts the host at its first dot, e.g. "Perth.Tortatra.org" gives "Perth".
    ''' </summary>
    Public Function GetCurrentCMSCity() As String

        ' Read once: the cycle thread may set the index back to 0 meanwhile.
        Dim intSiteIndex As Integer = intCurrentSiteIndex
        If intSiteIndex = 0 Then
            Return ""
        End If

        Dim strCity As String
        Dim strParts() As String

        strCity = CMSSites(intSiteIndex)

        strParts = strCity.Split(CChar("."))

        ' Under Option Compare Text this match ignores case.
        If strParts(0) = "SanDiego" Then
            strParts(0) = "San Diego"
        End If

        Return strParts(0)


    End Function

    ''' <summary>
    ''' Starts at the slot after the current one and wraps 5 to 1, trying at most five slots, so the
    ''' current site comes last: from 4 it tries 5, 1, 2, 3, 4.
    ''' </summary>
    Public Function GetNextCMSHost() As String

        For i As Integer = 1 To 5
            intCurrentSiteIndex += 1
            If intCurrentSiteIndex > 5 Then
                intCurrentSiteIndex = 1
            End If
            If blnCMSState(intCurrentSiteIndex) Then
                If TestServer(MyDNS(CMSSites(intCurrentSiteIndex))) Then
                    Return CMSSites(intCurrentSiteIndex)
                Else
                    ' Cleared so that later calls skip this site until a probe round sets it
                    ' again.
                    blnCMSState(intCurrentSiteIndex) = False
                End If
            End If
        Next

        ' No flagged site connected, so the selection goes back to "none".
        intCurrentSiteIndex = 0
        Return ""

    End Function

    Public Sub TestServers()

        intTicks = 9999

    End Sub

    ''' <summary>
    ''' A bare TCP connect on port 8775 with no data exchanged; any exception from Connect counts as
    ''' unreachable.
    ''' </summary>
    Public Function TestServer(ByVal strIPAddress As String) As Boolean

        If strIPAddress = "" Then
            Return False
        End If

        Dim objIPPort As nsoftware.IPWorks.Ipport

        Try

            objIPPort = New nsoftware.IPWorks.Ipport
            objIPPort.Config("AbsoluteTimeout=True")
            objIPPort.Timeout = 12

            With objIPPort

                .Connect(strIPAddress, 8775)

            End With
        Catch ex As Exception
            objIPPort.Dispose()

            objIPPort = Nothing

            Return False

        End Try

        If objIPPort IsNot Nothing Then
            objIPPort.Disconnect()
        End If

        objIPPort.Dispose()
        objIPPort = Nothing

        Return True

    End Function

#Region "Server Tests"

    ''' <summary>
    ''' The wait is 90 ticks (about 15 minutes) while a host is available and 12 (about 2 minutes)
    ''' while none is. When the availability changes, the tick count is reset so the new interval
    ''' runs in full: after a loss, ticks go 1, 2 … and reach 13 &gt; 12 on the 13th wake-up, about
    ''' 130 seconds later.
    ''' </summary>
    Private Sub Cycle()

        Dim blnStatus As Boolean
        Dim intTimeOut As Integer

        Do
            intTicks += 1

            If IsCMSAvailable() Then

                If Not blnStatus Then
                    intTicks = 0
                End If
                blnStatus = True
                intTimeOut = 90

            Else

                If blnStatus Then
                    intTicks = 0
                End If
                blnStatus = False
                intTimeOut = 12

            End If

            ' Probes run only while blnSessionActive is False; otherwise the ticks keep growing
            ' and a round starts as soon as the session ends.
            If intTicks > intTimeOut And blnSessionActive = False Then
                intTicks = 0
                ' A probe still running from an earlier round is not started again; each Server_n
                ' clears its own field when ServerTest returns.
                If thrServer_1 Is Nothing Then
                    thrServer_1 = New Threading.Thread(AddressOf Server_1)
                    thrServer_1.Start()
                End If

                If thrServer_2 Is Nothing Then
                    thrServer_2 = New Threading.Thread(AddressOf Server_2)
                    thrServer_2.Start()
                End If

                If thrServer_3 Is Nothing Then
                    thrServer_3 = New Threading.Thread(AddressOf Server_3)
                    thrServer_3.Start()
                End If

                If thrServer_4 Is Nothing Then
                    thrServer_4 = New Threading.Thread(AddressOf Server_4)
                    thrServer_4.Start()
                End If

                If thrServer_5 Is Nothing Then
                    thrServer_5 = New Threading.Thread(AddressOf Server_5)
                    thrServer_5.Start()
                End If

            End If

            Threading.Thread.Sleep(10000)

        Loop


    End Sub

    Private Sub Server_1()
        ServerTest(1)
        thrServer_1 = Nothing
    End Sub

    Private Sub Server_2()
        ServerTest(2)
        thrServer_2 = Nothing
    End Sub

    Private Sub Server_3()
        ServerTest(3)
        thrServer_3 = Nothing
    End Sub

    Private Sub Server_4()
        ServerTest(4)
        thrServer_4 = Nothing
    End Sub

    Private Sub Server_5()
        ServerTest(5)
        thrServer_5 = Nothing
    End Sub

    ''' <summary>
    ''' Only hosts containing "Tortatra.org" are probed. Port 8772 is polled up to 81 times at 100
    ''' ms (about 8 s); only if it answers is 8775 polled up to 89 times (about 9 s). The flag
    ''' becomes True only when both answer.
    ''' </summary>
    Private Function ServerTest(ByVal intIndex As Integer) As Boolean

        Dim objServer As SELSALORServerTest
        Dim intTimeout As Integer
        Dim blnSuccess As Boolean

        If CMSSites(intIndex).IndexOf("Tortatra.org") <> -1 Then
            objServer = New SELSALORServerTest(MyDNS(CMSSites(intIndex)), 8772)
            Do While intTimeout <= 80
                If objServer.Success Then
                    blnSuccess = True
                    Exit Do
                End If
                Threading.Thread.Sleep(100)
                intTimeout += 1
            Loop
            objServer.Close()

            If blnSuccess Then

                intTimeout = 0
                objServer = New SELSALORServerTest(MyDNS(CMSSites(intIndex)), 8775)
                Do While intTimeout <= 88
                    If objServer.Success Then
                        objServer.Close()
                        objServer = Nothing
                        blnCMSState(intIndex) = True
                        Return True
                    End If
                    Threading.Thread.Sleep(100)
                    intTimeout += 1
                Loop
                objServer.Close()
                objServer = Nothing

            End If

        End If

        blnCMSState(intIndex) = False
        Return False

    End Function


#End Region

End Class

''' <summary>
''' Opens the connection in its constructor, sends "#" and CR when the socket is ready to send, and
''' flags Success when a reply starting with "#" arrives; callers poll Success and then call Close.
''' </summary>
Public Class SELSALORServerTest

    Private WithEvents objIPPort As nsoftware.IPWorks.Ipport
    Private blnSuccess As Boolean

    Public Sub New(ByVal strHost As String, ByVal intPort As Integer)

        blnSuccess = False

        Try


            objIPPort = New nsoftware.IPWorks.Ipport
            objIPPort.Config("AbsoluteTimeout=True")
            objIPPort.Timeout = 12
            objIPPort.Connect(strHost, intPort)
        Catch ex As Exception
            blnSuccess = False
        End Try

    End Sub

    Public ReadOnly Property Success() As Boolean
        Get
            Return blnSuccess
        End Get
    End Property

    Public Sub Close()

        If objIPPort IsNot Nothing Then

            objIPPort.Disconnect()
            objIPPort.Dispose()
            objIPPort = Nothing

        End If
    End Sub

    Private Sub Connected(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportConnectedEventArgs) Handles objIPPort.OnConnected

        ' A nonzero status code means the connect failed, so Success stays False.
        If e.StatusCode <> 0 Then
            blnSuccess = False
            objIPPort.Disconnect()
        End If
    End Sub

    Private Sub ReadyToSend(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportReadyToSendEventArgs) Handles objIPPort.OnReadyToSend
        objIPPort.DataToSend = "#" & vbCr
    End Sub

    Private Sub DataIn(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportDataInEventArgs) Handles objIPPort.OnDataIn

        ' Each data chunk is checked on its own, so Success becomes True when any chunk begins
        ' with "#".
        If e.Text.StartsWith("#") Then
            blnSuccess = True
        End If

    End Sub

End Class
