Option Compare Text

Imports System.IO.Ports
Imports System.Threading

Partial Public Class Radio
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs on every change to the model text, including the ones InitializeDisplay makes. It first
    ''' disables all model-specific controls and then re-enables only those the selected family
    ''' supports, so controls never stay enabled from an earlier selection.
    ''' </summary>
    Private Sub cmbModel_TextChanged(sender As Object, e As EventArgs) Handles cmbModel.TextChanged
        chkInternalTuner.Enabled = False
        lblIcomAddress.Enabled = False
        txtIcomAddress.Enabled = False
        cmbAntenna.Enabled = False
        chkTTL.Checked = False
        rdoFM.Enabled = True

        ' TTL is offered only when control goes through the TNC; for any other port it stays
        ' cleared whatever the saved value is.
        If cmbControlPort.Text = "Via TNC" Then chkTTL.Checked = blnTTL

        chkCodanLogin.Enabled = False
        txtCodanPassword.Enabled = False
        chkEnableALE.Enabled = False
        cmbCodanFilterWidth.Enabled = False
        lblCodanFilterWidth.Enabled = False

        ' Option Compare Text makes these case-insensitive, so the list item "Flex radios" still
        ' matches "Flex Radios".
        Select Case cmbModel.Text
            Case "Manual"
                chkInternalTuner.Checked = False
            Case "Icom Amateur Radios", "Icom 7600", "Icom 7610", "Icom 9100", "Icom 7410"
                cmbAntenna.Enabled = True
                lblIcomAddress.Enabled = True
                txtIcomAddress.Enabled = True
                rdoFM.Enabled = False
            Case "Icom 7200", "Icom 7100", "Icom 7300", "Icom 7300MK2", "Icom 705"
                cmbAntenna.Enabled = False
                lblIcomAddress.Enabled = True
                txtIcomAddress.Enabled = True
                rdoFM.Enabled = False
            Case "Icom 706"
                cmbAntenna.Enabled = True
                lblIcomAddress.Enabled = True
                txtIcomAddress.Enabled = True
                rdoFM.Enabled = True
            Case "Icom Amateur Radios (Early)"
                cmbAntenna.Enabled = True
                lblIcomAddress.Enabled = True
                txtIcomAddress.Enabled = True
                rdoFM.Enabled = False
            Case "Icom HF Marine Radios", "Icom M801", "Icom M802", "Icom M803"
                cmbAntenna.Enabled = True
                lblIcomAddress.Enabled = True
                txtIcomAddress.Enabled = True
            Case "Icom IC-F8101"
                cmbAntenna.Enabled = False
                chkInternalTuner.Enabled = False
                lblIcomAddress.Enabled = True
                txtIcomAddress.Enabled = True
                rdoFM.Enabled = False
            Case "Kenwood Amateur", "Kenwood Commercial", "Flex Radios", "Kenwood TS-590S", "Kenwood TS-590SG", "Kenwood TS-850S", "Kenwood TS-890S"
                cmbAntenna.Enabled = True
                chkInternalTuner.Enabled = True
            Case "Ten-Tec Orion & Eagle"
                cmbAntenna.Enabled = True
            Case "Codan"
                chkCodanLogin.Enabled = True
                ' The password box follows the login box only when the model is first applied; any
                ' model other than Codan disables it.
                If chkCodanLogin.Checked Then
                    txtCodanPassword.Enabled = True
                End If
                chkEnableALE.Enabled = True
                cmbCodanFilterWidth.Enabled = True
                lblCodanFilterWidth.Enabled = True
        End Select
        ' Default CI-V addresses are applied only to a user's choice, never while saved settings
        ' load, so a stored address survives opening the dialog.
        If Not blnInitializingDisplay Then
            If cmbModel.Text.StartsWith("Icom") Then SetDefaultCIVaddress(cmbModel.Text)
        End If
        ' Later settings here take priority over the Select above. For these models FM is
        ' unchecked and re-enabled, so the earlier rdoFM.Enabled = False for the Icom 7600, 7300
        ' and similar is overridden. Only the IC-F8101 keeps FM disabled.
        If cmbModel.Text = "Icom 7100" Or cmbModel.Text = "Icom 7200" Or cmbModel.Text = "Icom 7300" Or
            cmbModel.Text = "Icom 7300MK2" Or cmbModel.Text = "Icom 7410" Or cmbModel.Text = "Icom 7600" Or
            cmbModel.Text = "Icom 7610" Or cmbModel.Text = "Icom 705" Or cmbModel.Text = "Icom 9100" Or cmbModel.Text = "Icom IC-F8101" Or
            cmbModel.Text = "Kenwood TS-590S" Or cmbModel.Text = "Kenwood TS-590SG" Or cmbModel.Text = "Kenwood TS-850S" Or cmbModel.Text = "Kenwood TS-890S" Then
            rdoUSBDigital.Checked = blnUSBDigital
            rdoUSBDigital.Enabled = True
            rdoUSB.Enabled = True
            rdoFM.Checked = False
            If cmbModel.Text = "Icom IC-F8101" Then
                ' The IC-F8101 must end up in USB or USB digital: if the saved digital flag was
                ' False, plain USB is forced on.
                If Not rdoUSBDigital.Checked Then rdoUSB.Checked = True
                rdoFM.Enabled = False
            Else
                rdoFM.Enabled = True
            End If
        Else
            rdoUSBDigital.Enabled = True
            rdoUSB.Enabled = True
        End If

        UpdateAutomaticFilterControls()
    End Sub
    ''' <summary>
    ''' Looks up a hex CI-V address by exact model name. Names without an entry, such as "Icom
    ''' Amateur Radios (Early)", leave it empty, which clears txtIcomAddress. All four DTR/RTS boxes
    ''' are cleared for any Icom model.
    ''' </summary>
    Private Sub SetDefaultCIVaddress(strModel As String)
        Dim strCIVaddress As String = ""

        Select Case strModel

            Case "Icom 703"
                strCIVaddress = "68"
            Case "Icom 705"
                strCIVaddress = "A4"
            Case "Icom 706"
                strCIVaddress = "58"
            Case "Icom 718"
                strCIVaddress = "5E"
            Case "Icom 7000"
                strCIVaddress = "70"
            Case "Icom 7100"
                strCIVaddress = "88"
            Case "Icom 7200"
                strCIVaddress = "76"
            Case "Icom 7300"
                strCIVaddress = "94"
            Case "Icom 7300MK2"
                strCIVaddress = "B6"
            Case "Icom 7410"
                strCIVaddress = "80"
            Case "Icom 7600"
                strCIVaddress = "7A"
            Case "Icom 7610"
                strCIVaddress = "98"
            Case "Icom 7700"
                strCIVaddress = "74"
            Case "Icom 7800"
                strCIVaddress = "6A"
            Case "Icom 9100"
                strCIVaddress = "7C"
            Case "Icom IC-F8101"
                strCIVaddress = "8A"
            Case "Icom M801"
                strCIVaddress = "08"
            Case "Icom M802"
                strCIVaddress = "08"
            Case "Icom M803"
                strCIVaddress = "20"
            Case "Icom HF Marine Radios"
                strCIVaddress = "00"
        End Select

        txtIcomAddress.Text = strCIVaddress
        ' The PTT combo and strPTTPort are set to the model name only when an address was found;
        ' with no match the PTT selection is unchanged.
        If strCIVaddress <> "" Then
            strPTTPort = strModel
            cmbPTTPort.Text = strModel
        End If

        chkControlDTR.Checked = False
        chkControlRTS.Checked = False
        chkPTTDTR.Checked = False
        chkPTTRTS.Checked = False
    End Sub
    Private Sub SetDefaultPTT(strModel As String)
        ' FindStringExact returns -1 when no item matches, so an unknown model leaves the PTT
        ' selection as it is.
        If (cmbPTTPort.FindStringExact(strModel) >= 0) Then cmbPTTPort.Text = strModel
    End Sub
    ''' <summary>
    ''' Baud and the DTR/RTS lines apply only to COM ports. When PTT shares the control port, only
    ''' the baud box is disabled and DTR/RTS stay available.
    ''' </summary>
    Private Sub cmbPTTPort_TextChanged(sender As Object, e As EventArgs) Handles cmbPTTPort.TextChanged
        If Not cmbPTTPort.Text.StartsWith("COM") Then
            cmbPTTBaud.Enabled = False
            chkPTTDTR.Enabled = False
            chkPTTRTS.Enabled = False
        Else
            If cmbPTTPort.Text = cmbControlPort.Text And cmbPTTPort.Text.StartsWith("COM") Then
                cmbPTTBaud.Enabled = False
                chkPTTDTR.Enabled = True
                chkPTTRTS.Enabled = True
            Else
                cmbPTTBaud.Enabled = True
                chkPTTDTR.Enabled = True
                chkPTTRTS.Enabled = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds an Icom NMEA-style sentence
    ''' "$PICOA,90,&lt;address&gt;,&lt;command&gt;*&lt;checksum&gt;" ending in CR LF. The checksum
    ''' XORs every character after the leading "$", so the loop starts at index 1. For example, A
    ''' (0x41) XOR B (0x42) gives 0x03.
    ''' </summary>
    Private Function ComputeNMEACommand(strCommand As String) As String
        Dim strResult As String

        Dim intSum As Integer = 0
        Dim strSum As String
        Dim strTemp As String
        Dim strNMEACommand As String
        Dim i As Integer
        strNMEACommand = "$PICOA,90," & strIcomAddress & "," & strCommand

        For i = 1 To strNMEACommand.Length - 1
            intSum = intSum Xor Asc(strNMEACommand.Substring(i, 1))
        Next

        ' Hex drops leading zeros, so "0" is prefixed and the last two characters kept: a sum of
        ' 10 gives "A", then "0A". ASCII input keeps the sum below 256, so two digits always fit.
        strSum = Strings.Right("0" & Hex(intSum), 2)
        strTemp = strNMEACommand & "*" & strSum & vbCrLf
        strResult = strTemp

        Return strResult
    End Function
    ''' <summary>
    ''' Copies both arrays in order through an ArrayList. The result length is the sum of both
    ''' lengths, so two empty arrays give a zero-length array.
    ''' </summary>
    Private Function ConcatByteArrays(bytFirst As Byte(), bytSecond As Byte()) As Byte()
        Dim bytResult As Byte()

        Dim ary As New ArrayList
        Dim Element As Byte
        For Each Element In bytFirst
            ary.Add(Element)
        Next
        For Each Element In bytSecond
            ary.Add(Element)
        Next
        ReDim bytResult(bytFirst.Length + bytSecond.Length - 1)
        ary.CopyTo(bytResult)

        Return bytResult
    End Function
    ''' <summary>
    ''' DialogResult is preset to OK before the dialog is shown. The display is rebuilt from the INI
    ''' file only when the TNC type differs from the previous call; otherwise the form shows what it
    ''' held last time. Returns True only if the dialog closes with OK.
    ''' </summary>
    Public Function Edit(Optional strTNCType As String = "") As Boolean
        Dim blnResult As Boolean

        Me.DialogResult = Windows.Forms.DialogResult.OK

        If Me.strTNCType <> strTNCType Then
            Me.strTNCType = strTNCType
            InitializeDisplay()
        End If

        ' The caption names the current session, whose type also chooses which INI section
        ' GetRadioSettings reads.
        Me.Text = " " & strCurrentSession & " Settings"

        If Me.ShowDialog() = Windows.Forms.DialogResult.OK Then : blnResult = True : Else : blnResult = False : End If

        Return blnResult
    End Function
    ''' <summary>
    ''' One byte per character through Asc. The array is sized from the string length, so an empty
    ''' string gives an empty array. Any exception in the loop is dropped, and bytes not yet filled
    ''' stay zero.
    ''' </summary>
    Private Function GetBytes(strText As String) As Byte()
        Dim bytResult(strText.Length - 1) As Byte

        Try
            For i As Integer = 0 To bytResult.Length - 1
                bytResult(i) = Asc(strText.Substring(i, 1))
            Next
        Catch ex As Exception
        End Try

        Return bytResult
    End Function
    Public Function GetOffset() As Integer
        Return intOffset
    End Function
    ''' <summary>
    ''' Loads every radio setting from the INI section of the current session type and writes some
    ''' of them straight into controls. Several keys are read with GetString into Boolean fields,
    ''' relying on VB converting "True"/"False" text to Boolean.
    ''' </summary>
    Private Sub GetRadioSettings()
        Dim strTempSession As String = GetSessionType()

        blnControlDTR = objINIFile.GetString(strTempSession, "Control DTR", "True")
        blnControlRTS = objINIFile.GetString(strTempSession, "Control RTS", "True")
        blnTTL = objINIFile.GetString(strTempSession, "Use TTL", "False")
        blnFM = objINIFile.GetString(strTempSession, "FM", "False")
        blnUSB = objINIFile.GetString(strTempSession, "USB", "True")
        blnUSBDigital = objINIFile.GetString(strTempSession, "USBDigital", "False")
        blnTuner = objINIFile.GetString(strTempSession, "Tuner", "False")
        blnInternalSoundcard = objINIFile.GetBoolean(strTempSession, "Internal soundcard", True)
        blnAutomaticFilterWidth = objINIFile.GetBoolean(strTempSession, "Automatic filter width", True)
        intAutomaticFilterExtraWidth = objINIFile.GetInteger(strTempSession, "Automatic filter extra width", 300)
        If intAutomaticFilterExtraWidth < 0 OrElse intAutomaticFilterExtraWidth > 3000 Then intAutomaticFilterExtraWidth = 300
        strModel = objINIFile.GetString(strTempSession, "Model", "Manual")
        ' Normalises a saved IC-F8101 configuration: FM is always off, and USB is the inverse of
        ' USB digital, so exactly one of the two ends up set.
        If strModel = "Icom IC-F8101" Then
            ' This radio has no FM mode
            blnFM = False
            If blnUSBDigital Then
                blnUSB = False
            Else
                blnUSB = True
            End If
        End If
        intControlBaud = objINIFile.GetInteger(strTempSession, "Control Baud", 9600)
        intPTTBaud = objINIFile.GetInteger(strTempSession, "PTT Baud", 9600)
        strAntennaSelection = objINIFile.GetString(strTempSession, "Antenna Selection", "Default")
        ' Used only when the INI has no "Icom Address" key; a saved address always wins over these
        ' per-model defaults.
        Dim strDefaultAddress As String
        If strModel = "Icom IC-F8101" Then
            strDefaultAddress = "8A"
        ElseIf strModel = "Icom 7300" Then
            strDefaultAddress = "94"
        ElseIf strModel = "Icom 7300MK2" Then
            strDefaultAddress = "B6"
        Else
            strDefaultAddress = "00"
        End If
        strIcomAddress = objINIFile.GetString(strTempSession, "Icom Address", strDefaultAddress)
        strControlPort = objINIFile.GetString(strTempSession, "Control Port", "None")
        cmbControlPort.Text = strControlPort
        chkCodanLogin.Checked = objINIFile.GetBoolean(strTempSession, "Codan login", False)
        txtCodanPassword.Text = ReadEncryptedINIString(strTempSession, "Codan password", "")
        ' This one key is read from the "Radio" section rather than the session section, so it is
        ' shared across session types.
        blnEnableALE = objINIFile.GetBoolean("Radio", "Enable ALE", False)
        chkEnableALE.Checked = blnEnableALE
        strCodanFilterWidth = objINIFile.GetString(strTempSession, "Codan filter width", "USB")
        Select Case strCodanFilterWidth
            Case "USB"
                cmbCodanFilterWidth.Text = "2.4 kHz"
            Case "USBW"
                cmbCodanFilterWidth.Text = "2.8 kHz"
            Case Else
                cmbCodanFilterWidth.Text = "3.0 kHz"
        End Select

        ' Only sessions whose type is exactly "Vara" or "Ardop" read PTT settings from the INI.
        ' SoundcardSession tests name prefixes and also includes Mercury and Ultra, so for those
        ' the PTT list is filled but the PTT port stays "Via TNC" here.
        If strTempSession = "Vara" Or strTempSession = "Ardop" Then
            ' Sound card PTT
            strPTTPort = objINIFile.GetString(strTempSession, "PTT Port", "External")
            ' "None" is not kept for sound-card sessions; it becomes "External".
            If strPTTPort = "None" Then strPTTPort = "External"
            ' An older stored value "K480" is rewritten as "K480-Aux" and saved back, so the
            ' conversion happens only once.
            If strPTTPort = "K480" Then strPTTPort = "K480-Aux" : objINIFile.WriteString(strTempSession, "PTT Port", strPTTPort)
            blnPTTDTR = objINIFile.GetString(strTempSession, "PTT DTR", "True")
            blnPTTRTS = objINIFile.GetString(strTempSession, "PTT RTS", "True")
            chkInternalSoundcard.Enabled = True
        Else
            ' For TNC sessions PTT always goes through the TNC, both serial lines are off, and the
            ' internal sound card option is unavailable.
            strPTTPort = "Via TNC"
            blnPTTDTR = False
            blnPTTRTS = False
            chkInternalSoundcard.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Reloads settings, rebuilds the port and model lists, pushes values into the controls, and
    ''' then makes sure the PTT serial port matches the chosen name and baud. blnInitializingDisplay
    ''' is held True throughout so change handlers fired by these updates skip the CI-V defaulting.
    ''' </summary>
    Private Sub InitializeDisplay()
        blnInitializingDisplay = True

        GetRadioSettings()

        cmbControlPort.Items.Clear()
        cmbControlPort.Items.Add("None")
        cmbPTTPort.Items.Clear()

        ' PTC II family modems other than IIe/IIex offer "Via TNC" for both control and PTT, but
        ' only in non sound-card sessions.
        If strTNCType.StartsWith("PTC II") Or strTNCType.StartsWith("PTC-") Then
            If Not strTNCType.EndsWith("IIe") And Not strTNCType.EndsWith("IIex") Then
                If Not SoundcardSession() Then
                    cmbPTTPort.Items.Add("Via TNC")
                    cmbPTTPort.Text = "Via TNC"
                    strPTTPort = "Via TNC"
                    cmbControlPort.Items.Add("Via TNC")
                End If
            Else
                ' IIe/IIex modems cannot take control through the TNC, so a stored "Via TNC" is
                ' replaced by "None" and saved to the "Pactor" section at once.
                If strControlPort = "Via TNC" Then
                    strControlPort = "None"
                    objINIFile.WriteString("Pactor", "Control Port", strControlPort)
                    objINIFile.Flush()
                End If
            End If
        End If

        Dim ports As String() = SerialPort.GetPortNames()

        If strCurrentSession.StartsWith("Timewave PK-Link") Then
            cmbControlPort.Items.Add("Via TNC")
        End If

        ' With no serial ports present the control and PTT text is not set here, so the lists keep
        ' only the fixed entries added above.
        If ports.Length > 0 Then
            For Each Port As String In ports
                cmbControlPort.Items.Add(CleanSerialPort(Port))
                If SoundcardSession() Then cmbPTTPort.Items.Add(CleanSerialPort(Port))
            Next
            If strControlPort = "" Then
                ' Items(0) is always "None", added first, so an empty stored control port selects
                ' "None".
                cmbControlPort.Text = cmbControlPort.Items(0).ToString
            Else
                cmbControlPort.Text = strControlPort
            End If
            If SoundcardSession() Then
                If strPTTPort = "" Then
                    ' In a sound-card session with no stored PTT port this picks the first listed
                    ' COM port, because the PTT list was cleared and filled only with ports.
                    cmbPTTPort.Text = cmbPTTPort.Items(0).ToString
                Else
                    cmbPTTPort.Text = strPTTPort
                End If
            End If
        End If

        cmbModel.Items.Clear()
        cmbModel.Items.Add("Manual")
        cmbModel.Items.Add("Barrett 4050")
        cmbModel.Items.Add("Codan")
        cmbModel.Items.Add("Elecraft Radios")
        cmbModel.Items.Add("Elecraft K2")
        cmbModel.Items.Add("Elecraft K3")
        cmbModel.Items.Add("Elecraft K4")
        cmbModel.Items.Add("Flex radios")
        cmbModel.Items.Add("Icom Amateur Radios")
        cmbModel.Items.Add("Icom Amateur Radios (Early)")
        cmbModel.Items.Add("Icom HF Marine Radios")
        cmbModel.Items.Add("Icom M801")
        cmbModel.Items.Add("Icom M802")
        cmbModel.Items.Add("Icom M803")
        cmbModel.Items.Add("Icom 705")
        cmbModel.Items.Add("Icom 706")
        cmbModel.Items.Add("Icom 7100")
        cmbModel.Items.Add("Icom 7200")
        cmbModel.Items.Add("Icom 7300")
        cmbModel.Items.Add("Icom 7300MK2")
        cmbModel.Items.Add("Icom 7410")
        cmbModel.Items.Add("Icom 7600")
        cmbModel.Items.Add("Icom 7610")
        cmbModel.Items.Add("Icom 9100")
        cmbModel.Items.Add("Icom IC-F8101")
        cmbModel.Items.Add("Kenwood Amateur")
        cmbModel.Items.Add("Kenwood TS-590S")
        cmbModel.Items.Add("Kenwood TS-590SG")
        cmbModel.Items.Add("Kenwood TS-850S")
        cmbModel.Items.Add("Kenwood TS-890S")
        cmbModel.Items.Add("Kenwood Commercial")
        cmbModel.Items.Add("Micom 3F")
        cmbModel.Items.Add("Ten-Tec Omni 7 & Jupiter")
        cmbModel.Items.Add("Ten-Tec Orion & Eagle")

        cmbModel.Items.Add("Yaesu FT-100")
        cmbModel.Items.Add("Yaesu FT-450")
        cmbModel.Items.Add("Yaesu FT-600")
        cmbModel.Items.Add("Yaesu FT-710")
        cmbModel.Items.Add("Yaesu FT-817")
        cmbModel.Items.Add("Yaesu FT-840")
        cmbModel.Items.Add("Yaesu FT-847")
        cmbModel.Items.Add("Yaesu FT-857")
        cmbModel.Items.Add("Yaesu FT-891")
        cmbModel.Items.Add("Yaesu FT-897")
        cmbModel.Items.Add("Yaesu FT-920")
        cmbModel.Items.Add("Yaesu FT-950")
        cmbModel.Items.Add("Yaesu FT-991")
        cmbModel.Items.Add("Yaesu FT-991/A")
        cmbModel.Items.Add("Yaesu FT-1000")
        cmbModel.Items.Add("Yaesu FT-2000")
        cmbModel.Items.Add("Yaesu FTDX10")
        cmbModel.Items.Add("Yaesu FTDX101D/MP")
        ' Clearing the text fires cmbModel_TextChanged with an empty model, so every
        ' model-specific control starts out disabled before the saved values are shown.
        cmbModel.Text = ""

        ShowPropertyValues()
        RefreshPropertyValues()

        If objPTTPort IsNot Nothing Then
            ' An existing PTT port is kept only if it is already open with the wanted name and
            ' baud. In every other case it is closed, followed by an intComCloseTime pause, then
            ' disposed, released and reopened, and errors during close or dispose are ignored.
            If Not (objPTTPort.IsOpen And objPTTPort.PortName = strPTTPort And objPTTPort.BaudRate = intPTTBaud) Then
                Try
                    If objPTTPort.IsOpen Then
                        objPTTPort.Close()
                        Threading.Thread.Sleep(intComCloseTime)
                    End If
                    Try
                        objPTTPort.Dispose()
                    Catch ex As Exception
                    End Try
                Catch ex As Exception
                End Try
                objPTTPort = Nothing
                OpenPTTPort()
            End If
        Else
            OpenPTTPort()
        End If

        PTT(False)

        blnInitializingDisplay = False
    End Sub

    ''' <summary>
    ''' True for sessions whose name begins with Vara, Ardop, Mercury or Ultra. StartsWith is
    ''' case-sensitive and ignores Option Compare Text.
    ''' </summary>
    Private Function SoundcardSession() As Boolean
        Dim Result As Boolean

        If strCurrentSession.StartsWith("Vara") Or strCurrentSession.StartsWith("Ardop") Or strCurrentSession.StartsWith("Mercury") Or strCurrentSession.StartsWith("Ultra") Then
            Result = True
        Else
            Result = False
        End If

        Return Result
    End Function
End Class
