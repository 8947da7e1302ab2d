''' <summary>
''' The radio session forms, opened as the main window's Start Session does, against the TNC
''' stand-ins of stubs/TncHosts with the message-server stand-in (stubs/MessageServer) behind the
''' radio link, both on free ports of this machine. The ARDOP and WINMOR forms start their TNC program,
''' so a copy of the stand-in takes that program's place. Callsign N0CALL in a fresh program
''' folder; the main window is never shown.
''' </summary>
<Collection("Globals")>
Public Class SessionTncTests
    Implements IDisposable

    Private ReadOnly strFolder As String
    Private ReadOnly frmMain As Main
    Private ReadOnly lstProcesses As New List(Of System.Diagnostics.Process)
    Private ReadOnly intServerPort As Integer = FreePort()
    Private ReadOnly strOutboxId As String
    ' Closes the offer to update propagation estimates and a message box, noting their titles
    Private objDialogs As ModalAnswerer

    Public Sub New()
        strFolder = OpenProgramFolder("SessionTnc")
        objUsageStats = New UsageStats
        frmMain = New Main
        objMain = frmMain
        objDialogs = New ModalAnswerer(Nothing)

        ' The TNC stand-ins, also the one a form starts, find the message server through this setting.
        Environment.SetEnvironmentVariable("TNCHOSTS_SERVER", "127.0.0.1:" & intServerPort.ToString)
        StartStandIn("MessageServer", intServerPort.ToString & " """ & Path.Combine(strFolder, "mailboxes") & """", 0, lstProcesses)

        ' One message waits for N0CALL at the server, in the B2 message form; one waits in the Outbox.
        Directory.CreateDirectory(Path.Combine(strFolder, "mailboxes", "N0CALL"))
        File.WriteAllText(Path.Combine(strFolder, "mailboxes", "N0CALL", "SESSIONTNC01.b2f"),
                          "Mid: SESSIONTNC01" & vbCrLf & "Date: 2026/12/18 12:00" & vbCrLf & "Type: Private" & vbCrLf & "From: W1AW" & vbCrLf &
                          "To: N0CALL" & vbCrLf & "Subject: From W1AW" & vbCrLf & "Mbo: W1AW" & vbCrLf & "Body: 5" & vbCrLf & vbCrLf & "Hello" & vbCrLf)
        Dim objMessage As New Message
        With objMessage
            .MessageDate = Date.UtcNow
            .Sender = strMyCallsign
            .Source = strMyCallsign
            .Subject = "Over the radio"
            .Body = "Test body"
            .RoutingFlag = "C"
        End With
        objMessage.AddAddress("W1AW")
        Assert.True(objMessage.EncodeMime())
        objExpressDatabase.SaveMessage(objMessage, "Outbox", False, False, False)
        objExpressDatabase.SetMessageSendPending(objMessage.MessageId, True, True)
        strOutboxId = objMessage.MessageId
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        objDialogs.Dispose()
        CloseProgramFolder(strFolder, lstProcesses, frmMain)
    End Sub

    Private Shared Function FindItem(frmForm As System.Windows.Forms.Form, strName As String) As System.Windows.Forms.ToolStripItem
        For Each objControl As System.Windows.Forms.Control In frmForm.Controls
            If TypeOf objControl Is System.Windows.Forms.ToolStrip Then
                Dim arrFound() As System.Windows.Forms.ToolStripItem = CType(objControl, System.Windows.Forms.ToolStrip).Items.Find(strName, True)
                If arrFound.Length > 0 Then Return arrFound(0)
            End If
        Next
        Return Nothing
    End Function

    ' Opens the session type as the main window's Start Session does, waits until the form can
    ' call, and calls.
    Friend Function StartCall(strType As String) As System.Windows.Forms.Form
        frmMain.cmbSessionType.Text = strType
        frmMain.StartSession()
        ' The WINMOR form is no Session; it is found among the open forms.
        Dim frmSession As System.Windows.Forms.Form = If(CType(objSession, System.Windows.Forms.Form), System.Windows.Forms.Application.OpenForms("WINMORSession"))
        Dim mnuStart As System.Windows.Forms.ToolStripItem = FindItem(frmSession, "mnuStart")
        Assert.True(WaitFor(Function() mnuStart.Enabled, 30), "the TNC was not ready")
        mnuStart.PerformClick()
        Return frmSession
    End Function

    ' The main window was never shown; closed, it stays out of the way when a session closes.
    Friend Sub CloseSession(frmSession As System.Windows.Forms.Form)
        frmMain.Dispose()
        frmSession.Close()
    End Sub

    ' The message waiting at the server comes in, the Outbox message goes out, the link ends.
    Friend Sub AssertExchange(frmSession As System.Windows.Forms.Form)
        Assert.True(WaitFor(Function() objExpressDatabase.IsMIDInFolder("SESSIONTNC01", "Inbox"), 60), "no message received")
        Assert.True(File.Exists(Path.Combine(strFolder, "mailboxes", "W1AW", strOutboxId & ".b2f")), "no message sent")
        Assert.Equal(0, objExpressDatabase.CheckPendingOutboundMessages())
        Dim mnuStart As System.Windows.Forms.ToolStripItem = FindItem(frmSession, "mnuStart")
        Assert.True(WaitFor(Function() mnuStart.Enabled, 30), "the link did not end")
    End Sub

    ' Starts the TNC stand-in for one kind of TNC on a free port and waits until it listens.
    Friend Function StartTncHosts(strKind As String) As Integer
        Dim intPort As Integer = FreePort()
        StartStandIn("TncHosts", strKind & "=" & intPort.ToString, intPort, lstProcesses)
        Return intPort
    End Function

    Private Sub UseArdopStandIn()
        File.Copy(Path.Combine(strStubs, "TncHosts", "bin", "Debug", "TncHosts.exe"), Path.Combine(strFolder, strArdopProgramName))
        objINIFile.WriteInteger("Ardop TNC", "TCP Port", FreePort())
        objINIFile.WriteString(CallsignAndQualifier, "Ardop SELSALOR Remote Callsign", "W1AW-10")
        objINIFile.WriteString(CallsignAndQualifier, "Ardop SELSALOR Center Frequency", "7102.500")
    End Sub

    <Fact>
    Public Sub ArdopCallExchangesMessagesThroughTheTnc()
        UseArdopStandIn()
        Dim frmSession As System.Windows.Forms.Form = StartCall("Ardop Tortatra")
        Try
            AssertExchange(frmSession)
        Finally
            CloseSession(frmSession)
        End Try
    End Sub

    <Fact>
    Public Sub ArdopCallThatNoStationAnswersFailsAndKeepsTheOutbox()
        UseArdopStandIn()
        lstProcesses(0).Kill()
        lstProcesses(0).WaitForExit()
        Dim frmSession As System.Windows.Forms.Form = StartCall("Ardop Tortatra")
        Try
            Dim mnuStart As System.Windows.Forms.ToolStripItem = FindItem(frmSession, "mnuStart")
            Assert.True(WaitFor(Function() mnuStart.Enabled, 30), "the failed call did not end")
            Assert.Contains("*** Failure connecting to W1AW-10", frmSession.Controls.Find("txtArdopSession", True)(0).Text)
            Assert.Equal(1, objExpressDatabase.CheckPendingOutboundMessages())
        Finally
            CloseSession(frmSession)
        End Try
    End Sub

    ' Without its TNC program the form says so and closes; it launches nothing after that.
    <Fact>
    Public Sub ArdopFormWithoutItsTncProgramClosesAndGoesNoFurther()
        frmMain.cmbSessionType.Text = "Ardop Tortatra"
        frmMain.StartSession()
        Dim frmSession As System.Windows.Forms.Form = CType(objSession, System.Windows.Forms.Form)
        Assert.True(WaitFor(Function() frmSession.IsDisposed, 30), "the form did not close")
        Assert.Contains("is not found in the program directory", objDialogs.lstShown(0))
        For Each strLog As String In Directory.GetFiles(strLogsDirectory, "SOLRITRA Express Exceptions *.log")
            Assert.DoesNotContain("ArdopSession", File.ReadAllText(strLog))
        Next
    End Sub

    <Fact>
    Public Sub VaraCallExchangesMessagesThroughTheTnc()
        Dim intPort As Integer = StartTncHosts("vara")
        objINIFile.WriteInteger("Vara TNC", "TCP Port", intPort)
        objINIFile.WriteBoolean("Vara TNC", "Auto Launch Vara", False)
        objINIFile.WriteString(CallsignAndQualifier, "Vara SELSALOR Remote Callsign", "W1AW-10")
        objINIFile.WriteString(CallsignAndQualifier, "Vara SELSALOR Center Frequency", "7102.500")
        Dim frmSession As System.Windows.Forms.Form = StartCall("Vara HF Tortatra")
        Try
            AssertExchange(frmSession)
        Finally
            CloseSession(frmSession)
        End Try
    End Sub

    <Fact>
    Public Sub VaraTncThatDoesNotAnswerLeavesStartOff()
        objINIFile.WriteInteger("Vara TNC", "TCP Port", FreePort())
        objINIFile.WriteBoolean("Vara TNC", "Auto Launch Vara", False)
        frmMain.cmbSessionType.Text = "Vara HF Tortatra"
        frmMain.StartSession()
        Dim frmSession As System.Windows.Forms.Form = CType(objSession, System.Windows.Forms.Form)
        Try
            Assert.True(WaitFor(Function() FindItem(frmSession, "lblStatus").Text = "Vara TNC initialization failed", 30), "no failure shown")
            Assert.Contains("Unable to open Vara command port", objDialogs.lstTitles)
            Assert.Contains("*** Failure to open Command Port", frmSession.Controls.Find("txtVaraSession", True)(0).Text)
            Assert.False(FindItem(frmSession, "mnuStart").Enabled)
        Finally
            CloseSession(frmSession)
        End Try
    End Sub

    ' The WINMOR form starts "WINMOR TNC.exe <address> <port>"; a copy of the stand-in takes its
    ' place. There is no sound device here: any name stands for one.
    Private Function UseWinmorStandIn() As Integer
        Dim intPort As Integer = FreePort()
        File.Copy(Path.Combine(strStubs, "TncHosts", "bin", "Debug", "TncHosts.exe"), Path.Combine(strFolder, "WINMOR TNC.exe"))
        objINIFile.WriteInteger("WINMOR TNC", "TCP Port", intPort)
        objINIFile.WriteString("WINMOR TNC", "Capture Device", "Stand-in")
        objINIFile.WriteString("WINMOR TNC", "Playback Device", "Stand-in")
        objINIFile.WriteString("WINMOR SELSALOR", "Remote Callsign", "W1AW-10")
        objINIFile.WriteString("WINMOR SELSALOR", "Center Frequency", "7102.500")
        Return intPort
    End Function

    ' The WINMOR form without its TNC program also says so and closes, and launches nothing after that.
    <Fact>
    Public Sub WinmorFormWithoutItsTncProgramClosesAndGoesNoFurther()
        objINIFile.WriteString("WINMOR TNC", "Capture Device", "Stand-in")
        objINIFile.WriteString("WINMOR TNC", "Playback Device", "Stand-in")
        frmMain.cmbSessionType.Text = "WINMOR SELSALOR"
        frmMain.StartSession()
        Assert.True(WaitFor(Function() System.Windows.Forms.Application.OpenForms("WINMORSession") Is Nothing, 30), "the form did not close")
        Assert.Contains("is not found in the program directory", objDialogs.lstShown(0))
        For Each strLog As String In Directory.GetFiles(strLogsDirectory, "SOLRITRA Express Exceptions *.log")
            Assert.DoesNotContain("WINMORSession", File.ReadAllText(strLog))
        Next
    End Sub

    <Fact>
    Public Sub WinmorCallExchangesMessagesThroughTheTnc()
        UseWinmorStandIn()
        Dim frmSession As System.Windows.Forms.Form = StartCall("WINMOR SELSALOR")
        Try
            AssertExchange(frmSession)
        Finally
            CloseSession(frmSession)
        End Try
    End Sub

    ' The port is held by a program that never answers CMD; the stand-in the form starts leaves it be.
    <Fact>
    Public Sub WinmorTncThatDoesNotAnswerLeavesStartOff()
        Dim objSilent As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, UseWinmorStandIn())
        objSilent.Start()
        Try
            frmMain.cmbSessionType.Text = "WINMOR SELSALOR"
            frmMain.StartSession()
            Dim frmSession As System.Windows.Forms.Form = System.Windows.Forms.Application.OpenForms("WINMORSession")
            Try
                Assert.True(WaitFor(Function() FindItem(frmSession, "lblStatus").Text = "TNC initialization failed", 30), "no failure shown")
                Assert.Contains("*** Failure to open Command Port", frmSession.Controls.Find("txtWINMORSession", True)(0).Text)
                Assert.False(FindItem(frmSession, "mnuStart").Enabled)
            Finally
                CloseSession(frmSession)
            End Try
        Finally
            objSilent.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub PacketCallExchangesMessagesThroughTheKissTnc()
        objINIFile.WriteString("Packet TNC", "Packet TNC", "KISS")
        objINIFile.WriteString("Packet TNC", "Packet Serial Port", "TCP")
        objINIFile.WriteInteger("Packet TNC", "TCPPort", StartTncHosts("kiss"))
        objINIFile.WriteString(CallsignAndQualifier, "Packet SELSALOR Remote Callsign", "W1AW-10")
        Dim frmSession As System.Windows.Forms.Form = StartCall("Packet Tortatra")
        Try
            AssertExchange(frmSession)
        Finally
            CloseSession(frmSession)
        End Try
    End Sub

End Class
