Option Compare Text

#Region "Imports Declarations"

Imports System.IO
Imports System.Threading
Imports Ionic.Zip
Imports nsoftware.IPWorks

#End Region

Partial Public Class TwArdopSession
    Inherits System.Windows.Forms.Form
    Implements Session

#Region "Controls"

#End Region

#Region "Private Declarations"

#End Region
#Region " Session Control Object Properties "

#End Region

#Region "Simple Hangs"
    ''' <summary>
    ''' Sleeps 200 ms per pass and pumps the message queue so the window keeps painting; the loop
    ''' has no exit condition, so a call never returns.
    ''' </summary>
    Private Sub Hang()
        Do
            Thread.Sleep(200)
            Application.DoEvents()
        Loop
    End Sub
#End Region

#Region "Session Startup"
    Private Sub Ardop_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' SelectionChangeCommitted lives on the inner ComboBox, not the ToolStripComboBox wrapper,
        ' and WinForms raises it only for user picks, so setting the bandwidth in code does not
        ' trigger the handler.
        AddHandler cmbBandwidth.ComboBox.SelectionChangeCommitted, AddressOf cmbBandwidth_SelectionChangeCommitted
        Me.Cursor = Cursors.WaitCursor

        blnActive = True
        blnFormClosing = False

        ' The main menu stays disabled while the TNC is being initialized.
        mnuArdop.Enabled = False

        ArdopLog("----  Starting Timewave PK-Link session  ----", True)

        mnuChannelSelection.Enabled = False
        lblFavoriteChannels.Enabled = False
        cmbFavoriteChannels.Enabled = False

        EnableStart(False)

        mnuSessionType.Visible = True
        ' Option Compare Text makes these comparisons case-insensitive; the radio-only session is
        ' treated the same as a gateway session, with channel selection and forecast enabled.
        If strCurrentSession = "Timewave PK-Link" Or strCurrentSession = "Timewave PK-Link Radio-only" Then
            mnuSessionType.Text = "Switch to Peer-to-Peer"
            blnPeerToPeer = False
            mnuBestChan.Enabled = True
            mnuNextChan.Enabled = True
            mnuForecast.Enabled = True
        ElseIf strCurrentSession = "PK-Link P2P" Then
            mnuSessionType.Text = "Switch to Tortatra Session"
            blnPeerToPeer = True
            mnuBestChan.Enabled = False
            mnuNextChan.Enabled = False
            mnuForecast.Enabled = False
        Else
            ' An unknown session type closes the window. Close is posted with BeginInvoke so it
            ' runs after Load returns, and Exit Sub skips reading any settings.
            ArdopLog("Unexpected session type.  Closing.  " & strCurrentSession, True)
            Me.BeginInvoke(New MethodInvoker(Sub() Me.Close()))
            Exit Sub
        End If

        lblStatus.Text = "Initializing the Ardop TNC..."

        ' Restores the shared session window position and size.
        SetSessionWindow(Me, "Ardop", 730, 400)

        SetupFavoriteChannelList()
        If Not blnPeerToPeer Then
            ' Gateway and peer-to-peer use separate keys, so each mode remembers its own station,
            ' frequency and bearing. The frequency defaults to "0.000" when nothing is stored.
            txtRemoteCallsign.Text = objINIFile.GetString(CallsignAndQualifier, "Ardop SELSALOR Remote Callsign", "")
            txtCenterFrequency.Text = objINIFile.GetString(CallsignAndQualifier, "Ardop SELSALOR Center Frequency", "0.000")
            txtBearing.Text = objINIFile.GetString(CallsignAndQualifier, "Ardop SELSALOR Bearing", "")
            mnuBestChan.Enabled = True
            mnuNextChan.Enabled = True
        Else
            txtRemoteCallsign.Text = objINIFile.GetString(CallsignAndQualifier, "Ardop P2P Remote Callsign", "")
            txtCenterFrequency.Text = objINIFile.GetString(CallsignAndQualifier, "Ardop P2P Center Frequency", "0.000")
            txtBearing.Text = objINIFile.GetString(CallsignAndQualifier, "Ardop P2P Bearing", "")
            mnuBestChan.Enabled = False
            mnuNextChan.Enabled = False
        End If


        ' A stored bearing wins; only a blank one is filled from the channel lookup for the remote
        ' callsign.
        If txtBearing.Text = "" Then txtBearing.Text = LookupChannelBearing(txtRemoteCallsign.Text)
        ' Get Path Quality data for the current channel and show in the tool bar.
        txtQuality.Text = FormatPathQuality(LookupChannelPathQuality(txtRemoteCallsign.Text, txtCenterFrequency.Text))

        ' Read here but forced on for ham users further down, so for them the stored value has no
        ' effect.
        blnArdopMorseIdEnabled = objINIFile.GetBoolean(CallsignAndQualifier, "Morse ID", True)
        ' The default bandwidth mode depends on the Ardop version: 2500 for Ardop2 and 2000
        ' otherwise. The stored value, if any, overrides it.
        If blnArdop2 Then
            strTwArdopBandwidth = objINIFile.GetString("TwArdop TNC", "Bandwidth Mode", "2500")
        Else
            strTwArdopBandwidth = objINIFile.GetString("TwArdop TNC", "Bandwidth Mode", "2000")
        End If
        ' Default transmit level 250, receive level 0 and baud 115200; the port is empty until one
        ' is saved.
        intTwArdopTxLevel = objINIFile.GetInteger("TwArdop TNC", "TX Level", 250) 'R2.5
        intTwArdopRxLevel = objINIFile.GetInteger("TwArdop TNC", "RX Level", 0) 'R3.0.37
        strTwArdopSerialPort = objINIFile.GetString("TwArdop TNC", "Port", "")
        intTwArdopSerialBaud = objINIFile.GetInteger("TwArdop TNC", "Baud", 115200)
        ' R2.1.2 convert TwArdop bandwidth values when the Ardop version changes (Ardop1 uses 2000, Ardop2 uses 2500)
        If strTwArdopBandwidth = "2000" And blnArdop2 Then
            strTwArdopBandwidth = "2500"
            objINIFile.WriteString("TwArdop TNC", "Bandwidth Mode", strTwArdopBandwidth)
            objINIFile.Flush()
        ElseIf strTwArdopBandwidth = "2500" And Not blnArdop2 Then
            strTwArdopBandwidth = "2000"
            objINIFile.WriteString("TwArdop TNC", "Bandwidth Mode", strTwArdopBandwidth)
            objINIFile.Flush()
        End If

        ' Receives the converted TNC bandwidth mode, so the conversion above must run before this
        ' call.
        If blnPeerToPeer Then
            intChannelBandwidth = LoadRememberedArdopBandwidth("Ardop P2P Channel Bandwidth", strTwArdopBandwidth)
        Else
            intChannelBandwidth = LoadRememberedArdopBandwidth("Ardop SELSALOR Channel Bandwidth", strTwArdopBandwidth)
        End If

        ' Runs after intChannelBandwidth is set so the bandwidth controls show the remembered
        ' value.
        UpdateBandwidthControls()

        ' Placed after the INI read so the forced setting always wins for ham users.
        If blnHamUser Then blnArdopMorseIdEnabled = True ' R3.0.38 force Morse ID for ham users

        ' The session starts marked inbound.
        blnInbound = True


    End Sub

#End Region
End Class
