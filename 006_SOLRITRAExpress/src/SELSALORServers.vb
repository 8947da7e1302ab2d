' Picks one of four CMS hosts on demand and tracks which ones are up. The constructor starts a
' background loop that wakes every 10 seconds. Once enough passes have gone by, the loop starts
' one probe thread per site, and each probe writes its result into CMSState. GetNextCMSHost walks
' the sites round-robin and takes only a site that is marked up and also accepts a direct connect.
' Arrays use indexes 1 to 4, and a current index of 0 means no site.
Option Compare Text

Imports nsoftware.IPWorks

Public Class SELSALORServers

    ' This module is called to manage the selection of a SELSALOR CMS server on demand

    Public CMSSites(4) As String
    ''' <summary>
    ''' CMSState(i) is the last known state of CMSSites(i). All entries start False, so no site is
    ''' chosen until a probe succeeds.
    ''' </summary>
    Public CMSState(4) As Boolean
    Private blnUseExternalDNS As Boolean
    ''' <summary>
    ''' 0 means no current site, and the getters then return "".
    ''' </summary>
    Private intCurrentSiteIndex As Integer = 0
    Private ReadOnly objSiteLock As New Object
    ''' <summary>
    ''' This value is above every test interval, so the first pass probes at once. TestServers sets
    ''' it again to force a round.
    ''' </summary>
    Private intTicks As Integer = 9999
    Private IPAddresses As Hashtable
    Private thrCycle As System.Threading.Thread
    ''' <summary>
    ''' Each field is Nothing while no probe for that site runs. Cycle starts a probe only then, and
    ''' the thread clears its own field when done.
    ''' </summary>
    Private thrServer_1 As System.Threading.Thread
    Private thrServer_2 As System.Threading.Thread
    Private thrServer_3 As System.Threading.Thread
    Private thrServer_4 As System.Threading.Thread

    Public Sub Close()

        If Not thrCycle Is Nothing Then
            thrCycle.Abort()
        End If

    End Sub

    Private Sub Cycle()

        Dim blnIsAvailable As Boolean
        Dim intTestInterval As Integer

        ' Passes are 10 seconds apart. While a site is up, probes run every 91 passes (about 15
        ' minutes); while none is, every 13 passes (about 130 seconds). A change of state restarts
        ' the count.
        Do

            intTicks += 1

            If IsCMSAvailable() Then
                If blnIsAvailable = False Then
                    intTicks = 0
                End If
                blnIsAvailable = True
                intTestInterval = 90

            Else
                If blnIsAvailable Then
                    intTicks = 0
                End If
                blnIsAvailable = False
                intTestInterval = 12
            End If


            If intTicks > intTestInterval Then

                intTicks = 0

                If thrServer_1 Is Nothing Then
                    thrServer_1 = New System.Threading.Thread(AddressOf Server_1)
                    thrServer_1.Start()
                End If

                If thrServer_2 Is Nothing Then
                    thrServer_2 = New System.Threading.Thread(AddressOf Server_2)
                    thrServer_2.Start()
                End If

                If thrServer_3 Is Nothing Then
                    thrServer_3 = New System.Threading.Thread(AddressOf Server_3)
                    thrServer_3.Start()
                End If

                If thrServer_4 Is Nothing Then
                    thrServer_4 = New System.Threading.Thread(AddressOf Server_4)
                    thrServer_4.Start()
                End If

            End If

            System.Threading.Thread.Sleep(10000)

        Loop

    End Sub

    Public Function GetCurrentCMSCity() As String

        Dim strParts() As String

        ' For example, "Perth.radiomail.example" gives "Perth". The match on "SanDiego" ignores
        ' case under Option Compare Text.
        If intCurrentSiteIndex = 0 Then
            Return ""
        End If

        strParts = CMSSites(intCurrentSiteIndex).Split(".")
        If strParts(0) = "SanDiego" Then
            strParts(0) = "San Diego"
        End If

        Return strParts(0)

    End Function

    Public Function GetCurrentCMSHost() As String

        If intCurrentSiteIndex = 0 Then
            Return ""
        Else
            Return CMSSites(intCurrentSiteIndex)
        End If

    End Function

    Public Function GetNextCMSHost() As String

        ' Each site is tried once, starting after the current one: from 2 it checks 3, 4, 1, 2,
        ' and from 0 it starts at 1. A failed direct connect marks a site down until a probe marks
        ' it up again.
        SyncLock objSiteLock
        For intLoops As Integer = 1 To 4

            ' One assignment, so a reader on another thread never sees an index past 4.
            intCurrentSiteIndex = intCurrentSiteIndex Mod 4 + 1

            If CMSState(intCurrentSiteIndex) Then
                If TestServer(MyDNS(CMSSites(intCurrentSiteIndex))) Then
                    Return CMSSites(intCurrentSiteIndex)
                Else
                    CMSState(intCurrentSiteIndex) = False
                End If
            End If

        Next intLoops

        ' No site qualified.
        intCurrentSiteIndex = 0

        Return ""
        End SyncLock

    End Function

    Public Function IsCMSAvailable() As Boolean

        For intLoops As Integer = 1 To 4
            If CMSState(intLoops) Then
                ' The host tested is the current one, whatever intLoops is. With no current site
                ' the host is "", TestServer fails at once, and the search moves to
                ' GetNextCMSHost.
                If TestServer(MyDNS(GetCurrentCMSHost())) Then
                    Return True
                Else
                    ' It is not available so get the next non-null result
                    If Not GetNextCMSHost() = "" Then
                        Return True
                    Else
                        ' No more going forward
                    End If
                End If
            End If
        Next intLoops

        Return False

    End Function

    Public Function IsWLWAvailable() As Boolean

        ' The bare name skips MyDNS, leaving name resolution to the connection component.
        Return TestServer("radiomail.example")

    End Function

    Public Function MyDNS(ByVal strHostName As String) As String

        If blnUseExternalDNS Then
            Return strHostName
        End If

        ' Hashtable keys compare with case and are unaffected by Option Compare Text. Unknown
        ' names pass through unchanged.
        If IPAddresses.ContainsKey(strHostName) Then
            Return CType(IPAddresses(strHostName), String)
        End If

        Return strHostName

    End Function

    Public Sub New()

        ' The table and site list are filled before the cycle thread starts, since its first pass
        ' probes every site.
        IPAddresses = New Hashtable

        IPAddresses.Clear()
        IPAddresses.Add("radiomail.example", "203.0.113.10")
        IPAddresses.Add("Halifax.radiomail.example", "203.0.113.11")
        IPAddresses.Add("Perth.radiomail.example", "203.0.113.12")
        IPAddresses.Add("SanDiego.radiomail.example", "203.0.113.13")
        IPAddresses.Add("Wien.radiomail.example", "203.0.113.14")

        CMSSites(1) = "Halifax.radiomail.example"
        CMSSites(2) = "Perth.radiomail.example"
        CMSSites(3) = "SanDiego.radiomail.example"
        CMSSites(4) = "Wien.radiomail.example"

        ' Start the thread to update the status on all of the servers
        thrCycle = New System.Threading.Thread(AddressOf Me.Cycle)
        thrCycle.Priority = Threading.ThreadPriority.BelowNormal
        thrCycle.Start()

    End Sub

    Private Sub Server_1()

        ServerTest(1)

        ' Clearing the field lets Cycle start the next probe for this site.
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

    ''' <summary>
    ''' Port 8772 must answer within about 8.1 seconds (81 polls of 100 ms), then port 8775 within
    ''' about 8.9 seconds (89 polls). Only passing both marks the site up; otherwise it is marked
    ''' down and the default False is returned.
    ''' </summary>
    Private Function ServerTest(ByVal intIndex As Integer) As Boolean

        Const c_intWritingPort As Integer = 8775

        Dim blnFirstTest As Boolean
        Dim intMS As Integer
        Dim objWWTest As SELSALORServerTest

        If Not CMSSites(intIndex).IndexOf("radiomail.example") = -1 Then

            objWWTest = New SELSALORServerTest(MyDNS(CMSSites(intIndex)), 8772)
            Do

                If intMS > 80 Then
                    blnFirstTest = False
                    Exit Do
                End If

                If objWWTest.Success Then
                    blnFirstTest = True
                    Exit Do
                End If

                System.Threading.Thread.Sleep(100)
                intMS += 1

            Loop
            objWWTest.Close()

            If blnFirstTest Then

                intMS = 0

                ' Need to keep testing to see if it is up in order to toggle the sub toolbox icon back to open
                objWWTest = New SELSALORServerTest(MyDNS(CMSSites(intIndex)), c_intWritingPort)
                Do

                    If intMS > 88 Then ' Changed to 88 for every second test instead of 10 MS.  Otherwise when starting SOLRITRA Express it can take 9 seconds for the green to turn on
                        Exit Do
                    End If


                    If objWWTest.Success Then

                        objWWTest.Close()
                        objWWTest = Nothing

                        CMSState(intIndex) = True

                        Return True

                    End If


                    System.Threading.Thread.Sleep(100)
                    intMS += 1

                Loop
                objWWTest.Close()
                objWWTest = Nothing

            End If

        End If

        CMSState(intIndex) = False

    End Function

    ''' <summary>
    ''' True only means port 8775 accepted a TCP connection within the 12-second timeout; no data is
    ''' exchanged. An empty address or a connect exception gives False.
    ''' </summary>
    Public Function TestServer(ByVal strIPAddress As String) As Boolean

        Const c_intWritingPort As Integer = 8775

        If strIPAddress = "" Then Return False

        Dim objIPPort As nsoftware.IPWorks.Ipport = Nothing
        Try
            objIPPort = New nsoftware.IPWorks.Ipport
            objIPPort.Config("AbsoluteTimeout=True")
            objIPPort.Timeout = 12
            objIPPort.Connect(strIPAddress, c_intWritingPort)

        Catch ex As Exception
            If Not objIPPort Is Nothing Then objIPPort.Dispose()
            objIPPort = Nothing
            Return False

        End Try

        If Not objIPPort Is Nothing Then
            objIPPort.Disconnect()
        End If

        objIPPort.Dispose()
        objIPPort = Nothing

        Return True

    End Function

    Public Sub TestServers()

        ' The next pass, within 10 seconds, launches a probe round, unless availability changes on
        ' that same pass and resets the count.
        intTicks = 9999

    End Sub

    Public Property UseExternalDNS() As Boolean
        Get
            Return blnUseExternalDNS
        End Get
        Set(ByVal Value As Boolean)
            blnUseExternalDNS = Value
        End Set
    End Property

End Class
