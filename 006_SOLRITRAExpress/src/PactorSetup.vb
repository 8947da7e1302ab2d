' Runs a dialog for editing the Pactor TNC settings that live in shared variables. On load it
' lists the serial ports plus a "(TCP/IP)" entry and copies the shared values into the controls.
' Update copies the controls back, clamps the call tries, writes everything to the INI file,
' flushes it and closes with OK. A change of TNC type rebuilds the max-level choices and
' re-enables controls based on P4modem. For ham users, FEC ID, busy detection and AES are forced
' off and locked, both when the form loads and again when the values are saved.
Option Compare Text
Imports System.IO.Ports
Public Class PactorSetup

    Private objRadio As Radio
    Private intHertz As Integer

    Public Sub New(ByVal strMode As String)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click

        Me.Close()

    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click

        UpdateProperties()
        ' Only this path sets OK. The Close button keeps the None set at load, so the caller can
        ' tell a saved dialog from a dismissed one.
        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub PactorSetup_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        DialogResult = Windows.Forms.DialogResult.None

        Dim arrPorts As String() = System.IO.Ports.SerialPort.GetPortNames()

        ' Add all port names to the combo box
        If arrPorts.Length > 0 Then
            For Each str As String In arrPorts
                ' Each detected port name passes through CleanSerialPort before it is listed.
                cmbTNCSerialPort.Items.Add(CleanSerialPort(str))
            Next
        End If

        ' This entry always goes last. EnableCOMorIP switches between serial and network fields by
        ' matching this exact text.
        cmbTNCSerialPort.Items.Add("(TCP/IP)")

        ' Ham users have FEC ID, AES and busy detection cleared in the shared state before the
        ' controls are filled, so the form shows them unchecked.
        If blnHamUser Then
            blnPactorFecIdEnabled = False
            blnPactorAES = False
            blnPactorBusy = False
        Else
            chkPactorAES.Checked = blnPactorAES
        End If

        cmbTNCType.Text = strPactorTNCType
        cmbTNCSerialPort.Text = strPactorSerialPort
        cmbTNCSerialBaud.Text = intPactorSerialBaud.ToString
        txtIPaddress.Text = strPactorIPaddress
        txtIPport.Text = strPactorIPport
        EnableCOMorIP()
        numFSKLevel.Value = intPactorFSKLevel
        numPSKLevel.Value = intPactorPSKLevel
        numPactorTxDelay.Value = intPactorTxDelay
        numPactorCsDelay.Value = intPactorCsDelay
        numPactorCallTries.Value = intPactorCallTries
        chkFECId.Checked = blnPactorFecIdEnabled
        chkPactorBusy.Checked = blnPactorBusy
        chkPactorLongpath.Checked = blnPactorLongpath

        ' New Pactor Modem
        cmbMaxPactor.Items.Clear()
        cmbMaxPactor.Items.Add("2")
        cmbMaxPactor.Items.Add("3")
        ' Level 4 is offered only when the stored TNC type passes P4modem. Busy detection follows
        ' the same test.
        If P4modem(cmbTNCType.Text) Then cmbMaxPactor.Items.Add("4")
        chkPactorBusy.Enabled = P4modem(cmbTNCType.Text)

        cmbMaxPactor.Text = strMaxPactorLevel

        If blnHamUser Then
            chkFECId.Enabled = False
            chkPactorBusy.Enabled = False
            lblPactorBusyNote.Enabled = False
        End If

        ' This runs last so it can uncheck the AES box set earlier when the user is a ham user or
        ' the TNC is not a P4 modem.
        EnableAES()

    End Sub

    Private Sub EnableCOMorIP()

        ' Option Compare Text makes this match ignore case, so "(tcp/ip)" typed into the combo
        ' also selects network mode.
        Dim blnIP As Boolean = cmbTNCSerialPort.Text = "(TCP/IP)"
        cmbTNCSerialBaud.Enabled = Not blnIP
        lblSerialBaud.Enabled = Not blnIP
        txtIPaddress.Enabled = blnIP
        lblIPaddress.Enabled = blnIP
        txtIPport.Enabled = blnIP
        lblIPport.Enabled = blnIP

    End Sub

    Private Sub UpdateProperties()

        strPactorTNCType = cmbTNCType.Text
        strPactorSerialPort = cmbTNCSerialPort.Text
        ' The baud combo accepts typed text, so a value that is not a number keeps the previous baud.
        Dim intBaud As Integer
        If Integer.TryParse(cmbTNCSerialBaud.Text, intBaud) Then intPactorSerialBaud = intBaud
        strPactorIPaddress = txtIPaddress.Text.Trim
        strPactorIPport = txtIPport.Text.Trim
        ' The numeric controls return Decimal values, which are converted implicitly to the
        ' Integer settings.
        intPactorFSKLevel = numFSKLevel.Value
        intPactorPSKLevel = numPSKLevel.Value
        intPactorTxDelay = numPactorTxDelay.Value
        intPactorCsDelay = numPactorCsDelay.Value
        intPactorCallTries = numPactorCallTries.Value
        ' Call tries are forced into 30 to 255. For example, 10 is saved as 30 and 300 as 255.
        If intPactorCallTries < 30 Then intPactorCallTries = 30
        If intPactorCallTries > 255 Then intPactorCallTries = 255
        blnPactorFecIdEnabled = chkFECId.Checked
        blnPactorBusy = chkPactorBusy.Checked
        blnPactorAES = chkPactorAES.Checked
        ' HamUser() is checked again here, so AES cannot be saved as enabled even if the checkbox
        ' state were stale.
        If HamUser() Then blnPactorAES = False ' failsafe
        blnPactorLongpath = chkPactorLongpath.Checked
        strMaxPactorLevel = cmbMaxPactor.Text

        ' Connection and modem settings go to the shared "Pactor TNC" section.
        objINIFile.WriteString("Pactor TNC", "Type", strPactorTNCType)
        objINIFile.WriteString("Pactor TNC", "Port", strPactorSerialPort)
        objINIFile.WriteInteger("Pactor TNC", "Baud", intPactorSerialBaud)
        objINIFile.WriteString("Pactor TNC", "IP Address", strPactorIPaddress)
        objINIFile.WriteString("Pactor TNC", "IP Port", strPactorIPport)

        objINIFile.WriteInteger("Pactor TNC", "FSKA", intPactorFSKLevel)
        objINIFile.WriteInteger("Pactor TNC", "PSKA", intPactorPSKLevel)
        objINIFile.WriteInteger("Pactor TNC", "TX Delay", intPactorTxDelay)
        objINIFile.WriteInteger("Pactor TNC", "CS Delay", intPactorCsDelay)
        objINIFile.WriteBoolean("Pactor TNC", "Pactory Busy Detection", blnPactorBusy)
        objINIFile.WriteBoolean("Pactor TNC", "Pactor Longpath", blnPactorLongpath)
        objINIFile.WriteInteger("Pactor TNC", "Pactor Call Tries", intPactorCallTries)

        ' The max level is written both under the callsign section and under "Pactor TNC". FEC ID
        ' and AES are stored only per callsign.
        objINIFile.WriteString(CallsignAndQualifier(), "Max Pactor Level", strMaxPactorLevel)

        objINIFile.WriteString("Pactor TNC", "Max Level", strMaxPactorLevel)
        objINIFile.WriteBoolean(CallsignAndQualifier(), "Pactor FEC ID", blnPactorFecIdEnabled)
        objINIFile.WriteBoolean(CallsignAndQualifier(), "Pactor AES", blnPactorAES)
        ' The writes are persisted only after this flush.
        objINIFile.Flush()

    End Sub

    Private Sub cmbTNCType_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbTNCType.Leave

    End Sub

    Private Sub cmbTNCType_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbTNCType.SelectedValueChanged

        NewTNCType()

    End Sub

    Private Sub NewTNCType()

        ' New Pactor Modem
        cmbMaxPactor.Items.Clear()
        cmbMaxPactor.Items.Add("2")
        cmbMaxPactor.Items.Add("3")
        If P4modem(cmbTNCType.Text) Then
            cmbMaxPactor.Items.Add("4")
        Else
            ' A level of 4 is invalid for a non-P4 type. For example, switching to such a type
            ' while 4 is selected drops the choice to 3.
            If cmbMaxPactor.Text = "4" Then cmbMaxPactor.Text = "3"
        End If
        chkPactorBusy.Enabled = P4modem(cmbTNCType.Text)
        If blnHamUser Then
            chkPactorBusy.Enabled = False
            lblPactorBusyNote.Enabled = False
        End If

        EnableAES()

    End Sub


    Private Sub btnSetAESkey_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetAESkey.Click
        Dim dlgAES As New DialogAESencryption
        dlgAES.ShowDialog()
        ' The AES controls are re-evaluated after the key dialog closes.
        EnableAES()
    End Sub

    Private Sub EnableAES()
        If blnHamUser Then
            chkPactorAES.Checked = False
            chkPactorAES.Enabled = False
            btnSetAESkey.Enabled = False
        Else
            If P4modem(cmbTNCType.Text) Then
                btnSetAESkey.Enabled = True
                chkPactorAES.Enabled = True
            Else
                ' AES is unchecked as well as disabled, so saving with a non-P4 TNC stores AES as
                ' off.
                chkPactorAES.Checked = False
                chkPactorAES.Enabled = False
                btnSetAESkey.Enabled = False
            End If
        End If
    End Sub

    Private Sub cmbTNCSerialPort_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbTNCSerialPort.SelectedIndexChanged
        EnableCOMorIP()
    End Sub

    Private Sub cmbMaxPactor_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbMaxPactor.SelectedIndexChanged

    End Sub
End Class
