''' <summary>
''' A P2P session form answering a call from a second copy of the program. The second copy
''' (W2XYZ) runs as a Mono process of its own from a copied program folder and opens its P2P
''' session at start, as its INI setting [W2XYZ] Auto Open Session asks, listening through one
''' TNC of a TncHosts process (stubs/TncHosts); this copy (N0CALL, the program's globals in the
''' test process, as in SessionTncTests) calls it through the other TNC of that process. Each
''' side's Outbox message must reach the other side's Inbox.
''' </summary>
<Collection("Globals")>
Public Class SessionP2PTests
    Implements IDisposable

    Private ReadOnly strFolder As String = Path.Combine(Path.GetTempPath(), "SessionP2P" & Guid.NewGuid.ToString("N"))
    Private ReadOnly strSecond As String = Path.Combine(strFolder, "second")
    Private ReadOnly frmMain As Main
    Private ReadOnly lstProcesses As New List(Of System.Diagnostics.Process)
    Private ReadOnly sbdTncLog As New System.Text.StringBuilder
    Private ReadOnly strCallerId, strAnswererId As String
    ' Closes a dialog the form raises (the offer to update propagation estimates)
    Private objDialogs As ModalAnswerer

    Public Sub New()
        objSELSALORInterop = New TortatraInterop.TortatraInterop("http://127.0.0.1:9/", "127.0.0.1")
        ' The second copy's folder, with its settings and a P2P message for N0CALL in its Outbox
        Directory.CreateDirectory(strSecond)
        CopyProgram(strSecond)
        strAnswererId = UseCopy(strSecond, "W2XYZ", "N0CALL")
        objINIFile.WriteString("Properties", "Callsign", "W2XYZ")
        objINIFile.WriteString("Properties", "Web Services URL", "http://127.0.0.1:9/")
        objINIFile.Flush()

        strCallerId = UseCopy(strFolder, "N0CALL", "W2XYZ")
        objUsageStats = New UsageStats
        frmMain = New Main
        objMain = frmMain
        objDialogs = New ModalAnswerer(Nothing)
    End Sub

    ' Makes the program folder and callsign current, as the program's start does, and posts a
    ' P2P message to the other station if one is named. Returns its MID.
    Private Shared Function UseCopy(strCopy As String, strCallsign As String, strTo As String) As String
        If objExpressDatabase IsNot Nothing Then objExpressDatabase.Close()
        If objGlobalDatabase IsNot Nothing Then objGlobalDatabase.Close()
        If objINIFile IsNot Nothing Then objINIFile.Flush()
        strExecutionDirectory = strCopy & "\"
        strMyCallsign = strCallsign
        strMyCallsignQualifier = ""
        objINIFile = New INIFile(strExecutionDirectory & "SOLRITRA Express.ini")
        objGlobalDatabase = New GlobalDatabase
        objGlobalDatabase.Initialize()
        objExpressDatabase = New ExpressDatabase
        objExpressDatabase.Initialize(strCallsign)
        If strTo = "" Then Return ""
        Dim objMessage As New Message
        With objMessage
            .MessageDate = Date.UtcNow
            .Sender = strCallsign
            .Source = strCallsign
            .Subject = "From " & strCallsign
            .Body = "Peer to peer"
            .RoutingFlag = "C"
            .PeerToPeer = True
        End With
        objMessage.AddAddress(strTo)
        Assert.True(objMessage.EncodeMime())
        objExpressDatabase.SaveMessage(objMessage, "Outbox", False, False, False)
        objExpressDatabase.SetMessageSendPending(objMessage.MessageId, True, True)
        Return objMessage.MessageId
    End Function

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

    Private Function TncLog() As String
        SyncLock sbdTncLog
            Return sbdTncLog.ToString
        End SyncLock
    End Function

    ' Starts TncHosts with its output kept, then the second copy with its session type opened at
    ' start; the TNC program the forms launch is a copy of the stand-in, which leaves a port that
    ' TncHosts serves to it.
    Friend Sub StartStations(strTncs As String, strSessionType As String, fncSettings As Action(Of INIFile), Optional strStandIn As String = "TncHosts")
        StartStandIn(strStandIn, strTncs, 0, lstProcesses, sbdTncLog, "127.0.0.1:9")
        Assert.True(WaitFor(Function() TncLog.Contains("Remote station"), 10), "the TNC stand-in did not start")
        For Each strCopy As String In {strFolder, strSecond}
            File.Copy(Path.Combine(strStubs, "TncHosts", "bin", "Debug", "TncHosts.exe"), Path.Combine(strCopy, strArdopProgramName))
        Next
        Dim objSecondIni As New INIFile(strSecond & "\SOLRITRA Express.ini")
        objSecondIni.WriteString("W2XYZ", "Auto Open Session", strSessionType)
        fncSettings(objSecondIni)
        objSecondIni.Flush()
        lstProcesses.Add(System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo("mono", """" & Path.Combine(strSecond, "SOLRITRAExpress.exe") & """") With {.UseShellExecute = False, .WorkingDirectory = strSecond}))
    End Sub

    ' Opens the session type as the main window's Start Session does and calls W2XYZ once the
    ' TNC port given has been told to listen with the command given; then the messages must have
    ' crossed and the link ended.
    Friend Sub CallSecondCopy(strSessionType As String, strListening As String)
        frmMain.cmbSessionType.Text = strSessionType
        frmMain.StartSession()
        Dim frmSession As System.Windows.Forms.Form = CType(objSession, System.Windows.Forms.Form)
        Try
            Dim mnuStart As System.Windows.Forms.ToolStripItem = FindItem(frmSession, "mnuStart")
            Assert.True(WaitFor(Function() mnuStart.Enabled, 30), "the TNC was not ready")
            Assert.True(WaitFor(Function() TncLog.Contains(strListening), 60), "the second copy did not listen")
            mnuStart.PerformClick()
            Assert.True(WaitFor(Function() objExpressDatabase.IsMIDInFolder(strAnswererId, "Inbox"), 60), "no message from the second copy")
            Assert.Equal(0, objExpressDatabase.CheckPendingOutboundMessages())
            Assert.True(WaitFor(Function() mnuStart.Enabled, 30), "the link did not end")
        Finally
            frmMain.Dispose()
            frmSession.Close()
        End Try
        ' The second copy's own store, read once it has ended
        lstProcesses(1).Kill()
        lstProcesses(1).WaitForExit()
        UseCopy(strSecond, "W2XYZ", "")
        Assert.True(objExpressDatabase.IsMIDInFolder(strCallerId, "Inbox"), "no message at the second copy")
    End Sub

    <Fact>
    Public Sub ArdopP2PCallIsAnsweredByASecondCopy()
        Dim intCaller As Integer = FreePort()
        Dim intAnswerer As Integer = FreePort(intCaller)
        StartStations("ardop=" & intCaller.ToString & "," & intAnswerer.ToString, "Ardop P2P", Sub(objIni) objIni.WriteInteger("Ardop TNC", "TCP Port", intAnswerer))
        objINIFile.WriteInteger("Ardop TNC", "TCP Port", intCaller)
        objINIFile.WriteString(CallsignAndQualifier, "Ardop P2P Remote Callsign", "W2XYZ")
        objINIFile.WriteString(CallsignAndQualifier, "Ardop P2P Center Frequency", "7102.500")
        CallSecondCopy("Ardop P2P", "ARDOP " & intAnswerer.ToString & " > CODEC TRUE")
    End Sub

    <Fact>
    Public Sub VaraP2PCallIsAnsweredByASecondCopy()
        Dim intCaller As Integer = FreePort()
        Dim intAnswerer As Integer = FreePort(intCaller)
        Dim fncSettings As Action(Of INIFile) = Sub(objIni)
                                                    objIni.WriteBoolean("Vara TNC", "Auto Launch Vara", False)
                                                    objIni.WriteInteger("Vara TNC", "TCP Port", If(objIni Is objINIFile, intCaller, intAnswerer))
                                                End Sub
        StartStations("vara=" & intCaller.ToString & "," & intAnswerer.ToString, "Vara HF P2P", fncSettings)
        fncSettings(objINIFile)
        objINIFile.WriteString(CallsignAndQualifier, "Vara P2P Remote Callsign", "W2XYZ")
        objINIFile.WriteString(CallsignAndQualifier, "Vara P2P Center Frequency", "7102.500")
        CallSecondCopy("Vara HF P2P", "VARA " & intAnswerer.ToString & " < LISTEN ON")
    End Sub

    <Fact>
    Public Sub PacketP2PCallIsAnsweredByASecondCopy()
        Dim intCaller As Integer = FreePort()
        Dim intAnswerer As Integer = FreePort(intCaller)
        Dim fncSettings As Action(Of INIFile) = Sub(objIni)
                                                    objIni.WriteString("Packet TNC", "Packet TNC", "KISS")
                                                    objIni.WriteString("Packet TNC", "Packet Serial Port", "TCP")
                                                    objIni.WriteInteger("Packet TNC", "TCPPort", If(objIni Is objINIFile, intCaller, intAnswerer))
                                                End Sub
        StartStations("kiss=" & intCaller.ToString & "," & intAnswerer.ToString, "Packet P2P", fncSettings)
        fncSettings(objINIFile)
        objINIFile.WriteString(CallsignAndQualifier, "Packet P2P Remote Callsign", "W2XYZ")
        CallSecondCopy("Packet P2P", "KISS " & intAnswerer.ToString & " host connected")
    End Sub

    ' Both copies' PTCs are hosts of one SerialTncs stand-in (stubs/SerialTncs) over TCP.
    <Fact>
    Public Sub PactorP2PCallIsAnsweredByASecondCopy()
        Dim intPort As Integer = FreePort()
        Dim fncSettings As Action(Of INIFile) = Sub(objIni)
                                                    objIni.WriteString("Pactor TNC", "Type", "PTC-IIusb")
                                                    objIni.WriteString("Pactor TNC", "Port", "(TCP/IP)")
                                                    objIni.WriteString("Pactor TNC", "IP Address", "127.0.0.1")
                                                    objIni.WriteInteger("Pactor TNC", "IP Port", intPort)
                                                End Sub
        StartStations("scs=" & intPort.ToString, "Pactor P2P", fncSettings, "SerialTncs")
        fncSettings(objINIFile)
        objINIFile.WriteString(CallsignAndQualifier, "Pactor P2P Remote Callsign", "W2XYZ")
        objINIFile.WriteString(CallsignAndQualifier, "Pactor P2P Center Frequency", "7102.500")
        CallSecondCopy("Pactor P2P", "SCS < MYCALL W2XYZ")
    End Sub

End Class
