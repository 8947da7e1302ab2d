' Edits the Iridium GO connection settings held in the "Iridium GO" section of the shared
' objINIFile object. Load copies each stored value into a text box or check box, with fallbacks
' used when a key is absent. Save checks the fields in a fixed order, stops at the first bad one
' and puts focus on it, and writes all ten keys only once every check passes. Cancel closes
' without writing, and the defaults button changes only the controls, not the file. Option Compare
' Text makes string comparisons in this file case-insensitive.
Option Compare Text

Public Class TelnetIridiumGoSetup

    Private Sub TelnetIridiumGoSetup_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' The third argument of each read is the value shown when the key is missing from the INI
        ' file.
        txtConnectingTimeout.Text = objINIFile.GetString("Iridium GO", "Connect Timeout", "60")
        txtUserName.Text = objINIFile.GetString("Iridium GO", "User Name", "guest")
        txtPassword.Text = objINIFile.GetString("Iridium GO", "User Password", "guest")
        txtPhoneNumber.Text = objINIFile.GetString("Iridium GO", "Phone Number", "0088160000330")
        ' Port number and minimum signal strength are read as integers and turned into text, while
        ' the timeout and reconnection tries are read directly as strings.
        txtPortNumber.Text = objINIFile.GetInteger("Iridium GO", "Port number", 8772).ToString
        chkAutoReconnect.Checked = objINIFile.GetBoolean("Iridium GO", "Auto Reconnect", True)
        txtMaxReconnectionTries.Text = objINIFile.GetString("Iridium GO", "Max Reconnection Tries", "5")
        txtMinSignalStrength.Text = objINIFile.GetInteger("Iridium GO", "Min Signal Strength", 2).ToString
        chkDetailedLogging.Checked = objINIFile.GetBoolean("Iridium GO", "Detailed Logging", False)
        chkLogSatSignalStrength.Checked = objINIFile.GetBoolean("Iridium GO", "Log signal strength", False)

    End Sub

    '*************************************************************************************************
    '* btnSave_Click   ' save Iridium GO setup
    '*************************************************************************************************
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

        Dim intConnectTimeout As Integer
        Dim intPortNumber As Integer
        Dim intMinSignalStength As Integer

        ' Trimming first means a field of only spaces counts as empty and is rejected.
        Dim strConnectTimeout As String = txtConnectingTimeout.Text.Trim

        If strConnectTimeout = "" Then
            MsgBox("You must enter an connecting timeout value")
            txtConnectingTimeout.Focus()
            Exit Sub
        Else
            Try
                ' Convert.ToInt32 throws on non-numeric text such as "abc" and on values outside
                ' the Integer range such as "99999999999". The bare Catch reports both cases with
                ' the same message.
                intConnectTimeout = Convert.ToInt32(strConnectTimeout)
            Catch
                MsgBox("The connecting timeout value is not valid")
                txtConnectingTimeout.Focus()
                Exit Sub
            End Try
        End If

        Dim strUserName As String = txtUserName.Text.Trim

        If strUserName = "" Then
            MsgBox("You must specify a user name")
            txtUserName.Focus()
            Exit Sub
        End If

        Dim strPassword As String = txtPassword.Text.Trim

        If strPassword = "" Then
            MsgBox("You must specify a password")
            txtPassword.Focus()
            Exit Sub
        End If

        Dim strPhoneNumber As String = txtPhoneNumber.Text.Trim

        If strPhoneNumber = "" Then
            MsgBox("You must specify a phone number")
            txtPhoneNumber.Focus()
            Exit Sub
        End If

        Dim blnDetailedLogging As Boolean = chkDetailedLogging.Checked
        Dim blnLogSatSignalStrength As Boolean = chkLogSatSignalStrength.Checked
        Dim blnAutoReconnect As Boolean = chkAutoReconnect.Checked
        ' Unlike the other text fields, this value is neither trimmed nor parsed, and it is
        ' written back exactly as typed.
        Dim strMaxReconnectionTries As String = txtMaxReconnectionTries.Text

        Dim strMinSignalStrength As String = txtMinSignalStrength.Text.Trim
        Try
            ' Two checks share one focus target: "7" parses but fails the 1 to 5 range, and "x"
            ' fails to parse and lands in the Catch. In both cases Exit Sub leaves before anything
            ' is written.
            intMinSignalStength = Convert.ToInt32(strMinSignalStrength)
            If intMinSignalStength < 1 Or intMinSignalStength > 5 Then
                MsgBox("The minimum signal strength must be between 1 and 5.")
                txtMinSignalStrength.Focus()
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox("Invalid value for minimum signal strength.")
            txtMinSignalStrength.Focus()
            Exit Sub
        End Try

        ' The port is validated last, so a bad port is reported only after every earlier field has
        ' passed.
        Try
            intPortNumber = Convert.ToInt32(txtPortNumber.Text.Trim)
        Catch
            MsgBox("The port number is not valid")
            txtPortNumber.Focus()
            Exit Sub
        End Try

        ' All writes come after all checks, so any failed check leaves the stored settings
        ' untouched.
        objINIFile.WriteInteger("Iridium GO", "Connect Timeout", intConnectTimeout)
        objINIFile.WriteString("Iridium GO", "User Name", strUserName)
        objINIFile.WriteString("Iridium GO", "User Password", strPassword)
        objINIFile.WriteString("Iridium GO", "Phone Number", strPhoneNumber)
        objINIFile.WriteBoolean("Iridium GO", "Detailed Logging", blnDetailedLogging)
        objINIFile.WriteBoolean("Iridium GO", "Log signal strength", blnLogSatSignalStrength)
        objINIFile.WriteBoolean("Iridium GO", "Auto Reconnect", blnAutoReconnect)
        objINIFile.WriteString("Iridium GO", "Max Reconnection Tries", strMaxReconnectionTries)
        objINIFile.WriteInteger("Iridium GO", "Min Signal Strength", intMinSignalStength)
        objINIFile.WriteInteger("Iridium GO", "Port number", intPortNumber)

        ' Setting DialogResult to OK lets a caller that used ShowDialog tell a save from a cancel.
        Me.DialogResult = Windows.Forms.DialogResult.OK

        Me.Close()

    End Sub

    '*************************************************************************************************
    '* btnCancel_Click   ' cancel Iridium GO setup
    '*************************************************************************************************
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click

        ' Nothing is written here, so the INI file keeps its previous values.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel

        Me.Close()

    End Sub

    '*************************************************************************************************
    '* btnSetDefaultValues_Click   ' set defaults
    '*************************************************************************************************
    Private Sub btnSetDefaultValues_Click(sender As Object, e As EventArgs) Handles btnSetDefaultValues.Click

        ' Only six controls are reset. Auto reconnect, maximum reconnection tries, minimum signal
        ' strength and signal-strength logging keep their current values. Nothing is stored until
        ' Save is pressed.
        txtConnectingTimeout.Text = "60"
        txtUserName.Text = "guest"
        txtPassword.Text = "guest"
        txtPhoneNumber.Text = "0088160000330"
        txtPortNumber.Text = "8772"
        chkDetailedLogging.Checked = False

    End Sub


End Class
