' Dialog that lets the user choose the Post Office and Radio-Only packet SSIDs stored under the
' current callsign's section of the INI file. Load reads both values and shows an empty one as
' "(none)". Update checks the required flags passed to the constructor, turns "(none)" back into
' an empty string, writes both keys and flushes. Option Compare Text makes every "(none)"
' comparison here case-insensitive.
Option Compare Text

Public Class GetPacketSSID
    Public Sub New(ByVal blnFirstEntry As Boolean, blnPostOfficeArg As Boolean, blnRadioOnlyArg As Boolean)
        InitializeComponent()
        ' The explanatory note appears only when the caller passes blnFirstEntry as True.
        lblChangeNote.Visible = blnFirstEntry

        blnPostOffice = blnPostOfficeArg
        blnRadioOnly = blnRadioOnlyArg
    End Sub

    Private blnPostOffice As Boolean
    Private blnRadioOnly As Boolean

    Private Sub GetPacketSSID_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Initialize
        strPacketSSIDPostOffice = objINIFile.GetString(CallsignAndQualifier(), "Packet SSID Post Office", "")
        strPacketSSIDRadioOnly = objINIFile.GetString(CallsignAndQualifier(), "Packet SSID Radio Only", "")


        ' Show existing values
        If strPacketSSIDPostOffice = "" Then
            cmbPostOffice.Text = "(none)"
        Else
            cmbPostOffice.Text = strPacketSSIDPostOffice
        End If

        If strPacketSSIDRadioOnly = "" Then
            cmbRadioOnly.Text = "(none)"
        Else
            cmbRadioOnly.Text = strPacketSSIDRadioOnly
        End If

        cmbPostOffice.Focus()
    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click

        ' This check only blocks the literal "(none)", so a combo whose text was cleared passes it
        ' and is saved as an empty string, the same as "(none)".
        If blnPostOffice And cmbPostOffice.Text = "(none)" Then
            MessageBox.Show("You must select a Post Office SSID or cancel", "Missing value", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            cmbPostOffice.Focus()
            Return
        End If

        If blnRadioOnly And cmbRadioOnly.Text = "(none)" Then
            MessageBox.Show("You must select a Radio-Only SSID or cancel", "Missing value", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            cmbRadioOnly.Focus()
            Return
        End If

        ' By this point both required checks have passed, so "(none)" can remain only in a combo
        ' whose SSID is optional.
        strPacketSSIDPostOffice = cmbPostOffice.Text
        If strPacketSSIDPostOffice = "(none)" Then strPacketSSIDPostOffice = ""

        strPacketSSIDRadioOnly = cmbRadioOnly.Text
        If strPacketSSIDRadioOnly = "(none)" Then strPacketSSIDRadioOnly = ""


        objINIFile.WriteString(CallsignAndQualifier(), "Packet SSID Post Office", strPacketSSIDPostOffice)
        objINIFile.WriteString(CallsignAndQualifier(), "Packet SSID Radio Only", strPacketSSIDRadioOnly)

        objINIFile.Flush()
        ' Setting DialogResult tells a ShowDialog caller whether the values were saved; the cancel
        ' path writes nothing to the INI file.
        DialogResult = DialogResult.OK
        Me.Close()

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
