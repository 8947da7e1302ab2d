''' <summary>
''' The Vara FM channel list the web-service stand-in (stubs/WebServices) serves, the dial
''' and the propagation question of the VARA form in Vara FM, a WINMOR channel whose path quality is
''' "Missing", and the main window after the Packet P2P form closes. The session forms are opened as
''' the main window's Start Session does, against the TNC stand-ins (stubs/TncHosts) on free ports.
''' Callsign N0CALL in grid FN42 in a fresh program folder; the main window is never shown. A dialog
''' other than the channel selectors is closed as the operator would, and noted.
''' </summary>
<Collection("Globals")>
Public Class SessionDialTests
    Implements IDisposable

    Private ReadOnly strFolder As String
    Private ReadOnly frmMain As Main
    Private ReadOnly lstProcesses As New List(Of System.Diagnostics.Process)
    Private ReadOnly lstDialogs As New List(Of String)
    Private WithEvents tmrDialogs As New System.Windows.Forms.Timer With {.Interval = 200}

    Public Sub New()
        strFolder = OpenProgramFolder("SessionDial")
        strServiceCodes = "PUBLIC"
        strMyGridSquare = "FN42"
        objUsageStats = New UsageStats
        frmMain = New Main
        objMain = frmMain
        tmrDialogs.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        tmrDialogs.Stop()
        CloseProgramFolder(strFolder, lstProcesses, frmMain)
    End Sub

    Private Sub tmrDialogs_Tick(sender As Object, e As EventArgs) Handles tmrDialogs.Tick
        For Each frmOpen As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList
            If frmOpen.Modal AndAlso Not TypeOf frmOpen Is ChannelsSelector AndAlso Not TypeOf frmOpen Is PacketSELSALORChannelSelector Then
                lstDialogs.Add(frmOpen.Text)
                frmOpen.Close()
            End If
        Next
    End Sub

    ' A KISS TNC over TCP from the TncHosts stand-in, set up as the packet sessions' TNC.
    Private Sub UseKissTncStandIn()
        Dim intPort As Integer = FreePort()
        StartStandIn("TncHosts", "kiss=" & intPort.ToString, intPort, lstProcesses)
        objINIFile.WriteString("Packet TNC", "Packet TNC", "KISS")
        objINIFile.WriteString("Packet TNC", "Packet Serial Port", "TCP")
        objINIFile.WriteInteger("Packet TNC", "TCPPort", intPort)
    End Sub

    ' Opens the session type as the main window's Start Session does, once its TNC is ready.
    Private Function OpenSession(strType As String) As System.Windows.Forms.Form
        frmMain.cmbSessionType.Text = strType
        frmMain.StartSession()
        Dim frmSession As System.Windows.Forms.Form = CType(objSession, System.Windows.Forms.Form)
        Dim mnuStart As System.Windows.Forms.ToolStripItem = frmSession.Controls.OfType(Of System.Windows.Forms.ToolStrip).SelectMany(Function(t) t.Items.Find("mnuStart", True)).First
        Assert.True(WaitFor(Function() mnuStart.Enabled, 30), "the TNC was not ready")
        Return frmSession
    End Function

    <Fact>
    Public Sub VaraFMChannelSelectorListsTheVaraFMChannelsDownloaded()
        File.WriteAllText(strFolder & "/channels.txt", "W1AW-10|FN42LL|145050000|51||PUBLIC" & vbLf & "K1ABC-10|FN42LL|145010000|3||PUBLIC" & vbLf)
        lstProcesses.Add(FormsTemplatesTests.StartWebServices(strFolder))
        Dim lstRows As New List(Of String)
        Using frmSelector As New PacketSELSALORChannelSelector
            AddHandler frmSelector.Shown, Sub()
                                              frmSelector.mnuUpdateTable.PerformClick()
                                              lstRows.AddRange(frmSelector.grdChannels.Rows.Cast(Of System.Windows.Forms.DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) r.Cells(0).Value.ToString))
                                              frmSelector.Close()
                                          End Sub
            frmSelector.ShowSelector(True)
        End Using
        Assert.Equal({"W1AW-10"}, lstRows)
    End Sub

    <Fact>
    Public Sub VaraFMDialIsTheCentreAndNoPropagationQuestionIsAsked()
        Dim intPort As Integer = FreePort()
        StartStandIn("TncHosts", "vara=" & intPort.ToString, intPort, lstProcesses)
        objINIFile.WriteInteger("Vara FM TNC", "TCP Port", intPort)
        objINIFile.WriteBoolean("Vara FM TNC", "Auto Launch Vara FM", False)
        objINIFile.WriteString(CallsignAndQualifier, "Vara SELSALOR Center Frequency", "145090.000")
        Dim frmSession As VaraSession = CType(OpenSession("Vara FM Tortatra"), VaraSession)
        Try
            Assert.Equal("145090.000", frmSession.txtDialFrequency.Text)
            frmSession.txtCenterFrequency.Text = "145050.000"
            Assert.Equal("145050.000", frmSession.txtDialFrequency.Text)
            ' The HF form asks after ten poll ticks, as no propagation data is here.
            Assert.False(WaitFor(Function() lstDialogs.Count > 0, 5), String.Join("; ", lstDialogs))
        Finally
            frmMain.Dispose()
            frmSession.Close()
        End Try
    End Sub

    <Fact>
    Public Sub WinmorChannelWithMissingPathQualityIsSelected()
        File.WriteAllText(strDataDirectory & "SOLRITRA Channels.dat", "W1AW-10|FN31PR|14105000|22||PUBLIC" & vbCrLf)
        Dim strQuality As String = "", blnClosing, blnClosedBySelect As Boolean
        Dim objChannel As HFChannel
        Using frmSelector As New ChannelsSelector
            AddHandler frmSelector.FormClosing, Sub() blnClosing = True
            AddHandler frmSelector.Shown, Sub()
                                              strQuality = frmSelector.grdChannels.Rows(0).Cells(6).Value.ToString
                                              frmSelector.grdChannels.Rows(0).Selected = True
                                              frmSelector.mnuSelect.PerformClick()
                                              blnClosedBySelect = blnClosing
                                              If Not blnClosing Then frmSelector.mnuExit.PerformClick()
                                          End Sub
            objChannel = frmSelector.ShowSelector(21, 22, Nothing)
        End Using
        Assert.Equal("Missing", strQuality)
        Assert.True(blnClosedBySelect, "Select left the selector open")
        Assert.Equal(14105000, objChannel.Frequency)
        Assert.Equal(-1, objChannel.PathQuality)
    End Sub

    <Fact>
    Public Sub WinmorChannelWithNoPathIndexIsListedWithQualityZero()
        File.WriteAllText(strDataDirectory & "SOLRITRA Channels.dat", "W1AW-10|FN31PR|14105000|22||PUBLIC" & vbCrLf)
        File.WriteAllText(strDataDirectory & "SOLRITRA Path Indices.dat", "JO01AA.7100000" & vbTab & String.Join("|", Enumerable.Repeat("50", 24)) & vbCrLf)
        Dim strQuality As String = ""
        Using frmSelector As New ChannelsSelector
            AddHandler frmSelector.Shown, Sub()
                                              strQuality = frmSelector.grdChannels.Rows(0).Cells(6).Value.ToString
                                              frmSelector.mnuExit.PerformClick()
                                          End Sub
            frmSelector.ShowSelector(21, 22, Nothing)
        End Using
        Assert.Equal("0", strQuality)
    End Sub

    <Fact>
    Public Sub ClosingPacketP2PEndsTheSessionInTheMainWindow()
        UseKissTncStandIn()
        Dim frmSession As System.Windows.Forms.Form = OpenSession("Packet P2P")
        Assert.False(frmMain.mnuStartSession.Enabled)
        Dim strStatus As String = "", blnStartEnabled As Boolean
        ' Read after the form's own closing handler, before its FormClosed brings the main window up.
        AddHandler frmSession.FormClosing, Sub()
                                               strStatus = frmMain.lblStatus.Text
                                               blnStartEnabled = frmMain.mnuStartSession.Enabled
                                               frmMain.Dispose()
                                           End Sub
        frmSession.Close()
        Assert.Equal("No active session.", strStatus)
        Assert.True(blnStartEnabled)
    End Sub

    <Fact>
    Public Sub PacketP2PAutoconnectCountsDownAgainAfterAScriptError()
        UseKissTncStandIn()
        objINIFile.WriteString("Packet TNC", "AutoConnect", "2 seconds")
        Dim frmSession As PacketP2PSession = CType(OpenSession("Packet P2P"), PacketP2PSession)
        Try
            ' Script calls with no script selected: the autoconnect fails and must count down again.
            frmSession.cmbConnectionType.Text = "Script"
            Assert.True(WaitFor(Function() frmSession.txtPacketSession.Text.Contains("No packet script was selected"), 30), "no autoconnect")
            Assert.True(WaitFor(Function() frmSession.tsAutoconnect.Text.EndsWith("00:01"), 10), "the autoconnect stopped")
        Finally
            frmMain.Dispose()
            frmSession.Close()
        End Try
    End Sub

End Class
