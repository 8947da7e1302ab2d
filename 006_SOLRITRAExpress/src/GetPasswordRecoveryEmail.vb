' Collects a password recovery e-mail, checks it, saves it to the INI file under the base callsign
' and registers it with the account service through objSELSALORInterop. The dialog closes with OK
' only when that registration returns an empty error string. A timer started on load enables
' Cancel after 30 seconds, and a failed registration enables it at once.
Option Compare Text
Option Strict On
Option Explicit On

Public Class GetPasswordRecoveryEmail
    ''' <summary>
    ''' Set on load; Timer1_Tick measures elapsed time from it to decide when Cancel becomes
    ''' available.
    ''' </summary>
    Dim dttStartTime As DateTime

    Private Sub GetPasswordRecoveryEmail_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        dttStartTime = DateTime.UtcNow
        Timer1.Enabled = True
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim strRecoveryEmail As String

        strRecoveryEmail = txtRecoveryEmail.Text.Trim

        If strRecoveryEmail = "" Then
            MessageBox.Show("You must provide a non-Tortatra e-mail address where your password can be sent if you lose it and request the system to send it to you for recovery.", "Missing password recovery e-mail", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtRecoveryEmail.Focus()
            Exit Sub
        End If

        ' A loose check that needs only an '@' and a '.' anywhere, so "a.b@c" passes; Or evaluates
        ' both Contains calls.
        If Not strRecoveryEmail.Contains("@") Or Not strRecoveryEmail.Contains(".") Then
            MessageBox.Show("The password recovery e-mail address is not a valid e-mail address: " & strRecoveryEmail, "Invalid password recovery e-mail", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtRecoveryEmail.Focus()
            Exit Sub
        End If

        ' Uppercasing makes this case-insensitive; any domain starting with Tortatra is rejected.
        If strRecoveryEmail.ToUpper.Contains("@TORTATRA") Then
            MessageBox.Show("You may not specify a Tortatra e-mail address as your password recovery e-mail.  It must be a non-tortatra e-mail address.", "Invalid password recovery e-mail", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtRecoveryEmail.Focus()
            Exit Sub
        End If

        ' Saved locally before the server call, so the address stays in the INI file even if
        ' registration below fails.
        objINIFile.WriteString(GetBaseCallsign(strMyCallsign), "Password Recovery Email", strRecoveryEmail)
        objINIFile.Flush()

        Dim strError As String = objSELSALORInterop.AccountPasswordRecoveryEmailSet(strMyCallsign, strMyPassword, strRecoveryEmail, True)

        ' An empty string means success; on failure Cancel is enabled immediately rather than
        ' after the 30-second wait.
        If strError <> "" Then
            Exceptions("Error registering password recovery e-mail: " & strError, True)
            MsgBox("Error registering password recovery e-mail: " & strError)
            txtRecoveryEmail.Focus()
            btnCancel.Enabled = True
            Exit Sub
        End If

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Load at 10:00:00 and tick at 10:00:31 gives 31 ≥ 30, so Cancel is enabled and the timer
        ' stops; earlier ticks keep it running.
        If (DateTime.UtcNow - dttStartTime).TotalSeconds >= 30 Then
            btnCancel.Enabled = True
            Timer1.Enabled = False
        Else
            Timer1.Enabled = True
        End If
    End Sub
End Class
