' Edits one aux callsign or tactical address entry in a modal dialog. Load fills the controls from
' the entry given to SetAuxCallsign, so that call must come before the dialog is shown. Save
' validates the input locally and, when online, against the server. It then writes the fields into
' that entry, adds the address or changes its password on the server, and closes with OK. The
' Change Password button only fills in a new password and sets blnPasswordChanged; the server
' change itself happens in Save.
Option Compare Text
Public Class DialogAddAuxCallsign
    ''' <summary>
    ''' Entry being edited. An empty strCallsign at load time means the dialog is adding a new
    ''' entry.
    ''' </summary>
    Dim objAuxCallsign As Globals.AuxCallsign
    Dim dicAuxCallsigns As SortedDictionary(Of String, Globals.AuxCallsign)
    ''' <summary>
    ''' Set in Load from whether the callsign was empty; Save uses it only for the duplicate check.
    ''' </summary>
    Dim blnAddNewEntry As Boolean
    ''' <summary>
    ''' Password as loaded. Save compares against it to detect a change, and passes it to
    ''' SetPassword as the current password.
    ''' </summary>
    Dim strOldPassword As String
    ''' <summary>
    ''' Set only by btnChangePassword_Click when a different password comes back, and it lets Save
    ''' skip checking the password against the existing account.
    ''' </summary>
    Dim blnPasswordChanged As Boolean = False

    Public Sub New(ByVal dicAuxCallsignsArg As SortedDictionary(Of String, Globals.AuxCallsign))

        InitializeComponent()

        ' Only the reference is kept; this class only reads the dictionary, for the duplicate
        ' lookup in Save.
        dicAuxCallsigns = dicAuxCallsignsArg
    End Sub

    Public Sub SetAuxCallsign(ByVal objAuxCallsignArg As Globals.AuxCallsign)
        objAuxCallsign = objAuxCallsignArg
    End Sub

    ''' <summary>
    ''' An entry with a callsign locks the callsign box. An entry with no password leaves the
    ''' password box editable with the show-password box. Otherwise the password is read-only and
    ''' can change only through btnChangePassword.
    ''' </summary>
    Private Sub DialogAddAuxCallsign_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        chkShowPassword.Checked = False
        chkShowPassword.Enabled = False
        chkShowPassword.Visible = False
        txtPassword.UseSystemPasswordChar = True

        txtCallsign.Text = objAuxCallsign.strCallsign
        txtPassword.Text = objAuxCallsign.strPassword
        chkEnabled.Checked = objAuxCallsign.blnEnabled
        strOldPassword = objAuxCallsign.strPassword

        ' Under Option Compare Text this <> is a text comparison against the empty string.
        If objAuxCallsign.strCallsign <> "" Then
            txtCallsign.ReadOnly = True
            blnAddNewEntry = False
        Else ' Add
            txtCallsign.ReadOnly = False
            blnAddNewEntry = True
        End If

        If txtPassword.Text.Trim = "" Then
            txtPassword.ReadOnly = False
            chkShowPassword.Enabled = True
            chkShowPassword.Visible = True
            btnChangePassword.Enabled = False
        Else
            txtPassword.ReadOnly = True
            chkShowPassword.Enabled = False
            chkShowPassword.Visible = False
            btnChangePassword.Enabled = True
        End If

        txtPassword.UseSystemPasswordChar = True
        chkShowPassword.Checked = False
    End Sub

    ''' <summary>
    ''' Checks run in order, and any failure shows a message and exits with the dialog still open
    ''' and the entry untouched.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Dim strErrorMsg As String
        Dim strCallsign As String = txtCallsign.Text.Trim

        ' Cleared only when the server says the account does not exist. It is passed to
        ' AddOneTacticalAddress and gates the password test before a change.
        Dim blnNeedAccountDownload As Boolean = True ' True if we need a new account download
        Dim blnHaveInternet As Boolean                       ' True if we were able to talk to the Tortatra server
        Dim blnAccountExists As Boolean = False       ' True if account exists on CMS
        ' Defaults to True so a changed password goes to SetPassword unless the server already
        ' accepts the new one.
        Dim blnNeedNewPasswordLogin As Boolean = True
        Dim blnIsTactical As Boolean = False

        If strCallsign = "" Then
            MsgBox("You must enter a callsign or tactical address.")
            txtCallsign.Focus()
            Exit Sub
        End If

        ' See if the entry is a tactical address
        If objSELSALORInterop.IsTacticalAddress(strCallsign) Then
            ' Validate a tactical address
            strErrorMsg = objSELSALORInterop.ValidateTacticalAddress(strCallsign, False, 24)
            If strErrorMsg <> "" Then
                MsgBox(strCallsign + " is not a valid tactical address." + vbCrLf + strErrorMsg)
                txtCallsign.Focus()
                Exit Sub
            End If
            blnIsTactical = True
        Else
            ' Validate a callsign
            strErrorMsg = objSELSALORInterop.ValidateCallsign(strCallsign)
            If strErrorMsg <> "" Then
                MsgBox(strCallsign + " is not a valid callsign." + vbCrLf + strErrorMsg)
                txtCallsign.Focus()
                Exit Sub
            End If
            blnIsTactical = False
        End If

        ' Option Compare Text makes this case-insensitive, so a lower-case copy of the primary
        ' callsign is also refused.
        If strCallsign = strMyCallsign Then
            MsgBox("Aux callsign is the same as the primary callsign: " + strCallsign, vbOKOnly Or MsgBoxStyle.Information, "Improper call sign")
            txtCallsign.Focus()
            Exit Sub
        End If

        ' Return if this is an add and we already have the callsign
        If blnAddNewEntry Then
            ' Only adds check for duplicates; edits cannot rename because the callsign box is
            ' read-only.
            If Not Globals.FindAuxCallsign(dicAuxCallsigns, strCallsign) Is Nothing Then
                MsgBox("There is already an entry in the Aux callsign list for " + strCallsign)
                Exit Sub
            End If
        End If

        ' If we can't validate the callsign on the server, let's see if we can connect.
        blnHaveInternet = objSELSALORInterop.HaveInternetConnection("Add aux callsign", False)

        ' Offline, all server checks are skipped and blnAccountExists stays False. An offline save
        ' then adds nothing on the server, and it reaches the INI flag near the end.
        If blnHaveInternet Then
            Me.Cursor = Cursors.WaitCursor
            ' Check if account exists or not.
            If blnIsTactical Then
                If objSELSALORInterop.TacticalAddressExists(strCallsign, "") Then
                    blnAccountExists = True
                End If
            Else
                If objSELSALORInterop.AccountExists(strCallsign, strCallsign) = TortatraInterop.Enumerations.AccountValidationCodes.ACCOUNT_VALID Then
                    blnAccountExists = True
                End If
            End If

            ' A missing tactical address falls through to AddOneTacticalAddress, which creates it,
            ' so no download of an existing account is needed.
            If blnAccountExists = False Then
                blnNeedAccountDownload = False
            End If

            ' A missing account is fatal only for a real callsign, since only tactical addresses
            ' are created here.
            If blnAccountExists = False And blnIsTactical = False Then
                ' If the auxiliary callsign isn't a tactical address and is not registered, return an error
                Me.Cursor = Cursors.Default
                MsgBox("The auxiliary callsign, " + strCallsign + ", is not registered with the Tortatra system.")
                Exit Sub
            End If
        End If

        ' Check password
        Dim strPassword = txtPassword.Text.Trim
        If strPassword <> "" Then
            strErrorMsg = CheckPasswordSyntax(strPassword)
            If strErrorMsg <> "" Then
                Me.Cursor = Cursors.Default
                MsgBox(strErrorMsg)
                txtPassword.Focus()
                Exit Sub
            End If
        End If

        ' Check if we need to validate a password
        If strPassword = "" And blnAccountExists And blnHaveInternet Then
            ' Runs only when the server knows the account and nothing was typed; an account with a
            ' server password then needs one here.
            If objSELSALORInterop.AccountHasPassword(strCallsign) Then
                Me.Cursor = Cursors.Default
                If blnIsTactical Then
                    MsgBox("A password is required for this tactical address")
                Else
                    MsgBox("A password is required for this callsign")
                End If
                txtPassword.Focus()
                Exit Sub
            End If
        End If

        ' A real callsign always needs a password, even offline; a tactical address may be blank.
        If strPassword = "" And blnIsTactical = False Then
            Me.Cursor = Cursors.Default
            MsgBox("Auxiliary callsigns must have a password.")
            txtPassword.Focus()
            Exit Sub
        End If

        If strPassword <> "" Then
            strErrorMsg = CheckPasswordSyntax(strPassword)
            If strErrorMsg <> "" Then
                Me.Cursor = Cursors.Default
                MsgBox(strErrorMsg)
                txtPassword.Focus()
                Exit Sub
            End If
        End If

        ' For an existing account whose password was not replaced via the button, the password
        ' must match the server. A loaded entry with password P left untouched is checked here
        ' with P.
        If blnAccountExists And blnPasswordChanged = False And strPassword <> "" Then
            If blnHaveInternet Then
                If Not objSELSALORInterop.ValidatePassword(strCallsign, strPassword, "") Then
                    Me.Cursor = Cursors.Default
                    MsgBox("The account " & strCallsign & " already exists, but the password you specified is not correct.")
                    txtPassword.Focus()
                    Exit Sub
                End If
            End If
        End If

        ' The object passed to SetAuxCallsign is updated here, before any server call. Every path
        ' from here on ends with OK, even if the add or password change below reports an error.
        ' That error is shown to the user, and a refused password change keeps the old password.
        objAuxCallsign.strCallsign = strCallsign
        objAuxCallsign.strPassword = strPassword
        objAuxCallsign.blnEnabled = chkEnabled.Checked

        ' At this point, we are ready to either add or update a record
        If String.Compare(strPassword, strOldPassword) <> 0 And blnAccountExists And blnHaveInternet And blnNeedAccountDownload Then
            If objSELSALORInterop.ValidatePassword(strCallsign, strPassword, "") Then
                blnNeedNewPasswordLogin = False
            Else
                blnNeedNewPasswordLogin = True
            End If
        End If

        ' Reached for an online tactical address not on the server, or for any entry when offline.
        If blnAccountExists = False Then

            If blnHaveInternet Then
                strErrorMsg = AddOneTacticalAddress(objAuxCallsign, blnNeedAccountDownload)
                Me.Cursor = Cursors.Default
                If strErrorMsg = "" Then
                    If blnIsTactical Then
                        MsgBox("The tactical address " & strCallsign & " has been added.")
                    Else
                        MsgBox("The auxiliary callsign " & strCallsign & " has been added.")
                    End If
                Else
                    MsgBox(strErrorMsg)
                End If
            End If
        Else

            ' For an existing account, a changed password is sent with the old one. A server error
            ' restores the old password in the entry.
            If String.Compare(strPassword, strOldPassword) <> 0 And blnNeedNewPasswordLogin Then
                If blnHaveInternet Then
                    Me.Cursor = Cursors.WaitCursor
                    strErrorMsg = objSELSALORInterop.SetPassword(strCallsign, strOldPassword, strPassword)
                    Me.Cursor = Cursors.Default
                    If strErrorMsg = "" Then
                        If blnIsTactical Then
                            MsgBox("The password for " & strCallsign & " was successfully set to " & strPassword & ".  " +
                                       "If you use this tactical address in other Tortatra programs, remember to set this password in them." & vbCrLf & vbCrLf +
                                       "Note: It may take up to 5 minutes for your password change to be synchronized on all CMS.")
                        Else
                            MsgBox("The password for " & strCallsign & " was successfully set to " & strPassword & ".  " +
                           "If you use this callsign in other Tortatra programs, remember to set this password in them." & vbCrLf & vbCrLf +
                           "Note: It may take up to 5 minutes for your password change to be synchronized on all CMS.")
                        End If
                    Else
                        MsgBox(strErrorMsg)
                        objAuxCallsign.strPassword = strOldPassword
                    End If
                Else
                    Me.Cursor = Cursors.Default
                    MsgBox("Unable to change the password at this time, because you are not connected to the Internet.")
                End If
            End If
        End If

        If blnHaveInternet = False Then
            ' Records in the INI file under the section from CallsignAndQualifier that an account
            ' update is pending.
            objINIFile.WriteBoolean(CallsignAndQualifier(), "Need Account Update", True)
        End If

        Me.Cursor = Cursors.Default

        ' Every path that gets this far closes with OK, including those where a server step showed
        ' an error.
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Cancel writes nothing, because the entry is changed only in btnSave_Click.
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub txtPassword_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPassword.Enter
    End Sub

    Private Sub txtPassword_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPassword.Leave
    End Sub

    Private Sub txtPassword_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPassword.TextChanged
    End Sub

    Private Sub chkShowPassword_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowPassword.CheckedChanged
        ' The checkbox is shown only when the password was empty at load, so masking can be
        ' toggled only for a new password.
        If chkShowPassword.Checked = True Then
            txtPassword.UseSystemPasswordChar = False
        Else
            txtPassword.UseSystemPasswordChar = True
        End If

        txtPassword.Focus()
    End Sub

    ''' <summary>
    ''' Offline, ChangePasswordNoInternet lets the user cancel before the password dialog opens.
    ''' </summary>
    Private Sub btnChangePassword_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChangePassword.Click
        Dim blnHaveInternet As Boolean     ' True if we could talk to the server
        Me.Cursor = Cursors.WaitCursor
        blnHaveInternet = objSELSALORInterop.TestInternet("Aux password change")
        Me.Cursor = Cursors.Default

        If blnHaveInternet = False Then
            Dim frmChangePasswordNoInternet As New ChangePasswordNoInternet
            If frmChangePasswordNoInternet.ShowDialog = DialogResult.Cancel Then
                Return
            End If
        End If

        ' Passes the password as loaded, because the entry is not updated until Save.
        Dim frmChangePassword As New DialogChangePassword(objAuxCallsign.strCallsign, objAuxCallsign.strPassword)
        If frmChangePassword.ShowDialog = DialogResult.OK Then
            Dim strNewPassword As String = frmChangePassword.strNewPassword
            ' Case-sensitive comparison. An equal password leaves the flag and text box unchanged,
            ' and strOldPassword keeps the loaded value so Save detects the change and calls
            ' SetPassword.
            If String.Compare(strNewPassword, strOldPassword) <> 0 Then
                blnPasswordChanged = True
                txtPassword.Text = strNewPassword

                MessageBox.Show("Click Save to close this screen and save the password change", "Password changed")
            End If
        End If
    End Sub
End Class
