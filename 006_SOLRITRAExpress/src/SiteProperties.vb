Option Compare Text

''' <summary>
''' Callsign, password and grid square of the station. With blnNewCallsign the fields start empty
''' (first start or a callsign being added); otherwise they show the current callsign. OK checks
''' the entries as the aux callsign dialog does, stores the password and grid square under the
''' callsign's INI section and sets strMyCallsign, strMyPassword and strMyGridSquare.
''' </summary>
Public Class SiteProperties
    Inherits Form

    Friend WithEvents txtCallsign As New TextBox With {.Left = 130, .Top = 12, .Width = 150, .CharacterCasing = CharacterCasing.Upper}
    Friend WithEvents txtPassword As New TextBox With {.Left = 130, .Top = 42, .Width = 150, .UseSystemPasswordChar = True}
    Friend WithEvents txtGridSquare As New TextBox With {.Left = 130, .Top = 72, .Width = 80}
    Friend WithEvents btnOK As New Button With {.Text = "OK", .Left = 110, .Top = 110, .Width = 80}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .Left = 200, .Top = 110, .Width = 80, .DialogResult = DialogResult.Cancel}

    Private ReadOnly blnNewCallsign As Boolean

    Public Sub New(blnNewCallsign As Boolean)
        Me.blnNewCallsign = blnNewCallsign
        Me.Text = If(blnNewCallsign, "Add callsign", "Site properties")
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(300, 150)
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
        Me.Controls.Add(New Label With {.Text = "Callsign:", .Left = 12, .Top = 15, .Width = 110})
        Me.Controls.Add(New Label With {.Text = "Password:", .Left = 12, .Top = 45, .Width = 110})
        Me.Controls.Add(New Label With {.Text = "Grid square:", .Left = 12, .Top = 75, .Width = 110})
        Me.Controls.AddRange(New Control() {txtCallsign, txtPassword, txtGridSquare, btnOK, btnCancel})
    End Sub

    Private Sub SiteProperties_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If blnNewCallsign Then Return
        txtCallsign.Text = strMyCallsign
        txtPassword.Text = strMyPassword
        txtGridSquare.Text = strMyGridSquare
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim strCallsign As String = txtCallsign.Text.Trim.ToUpper
        Dim strErrorMsg As String

        If strCallsign = "" Then
            MsgBox("You must enter a callsign or tactical address.")
            txtCallsign.Focus()
            Exit Sub
        End If

        If objSELSALORInterop.IsTacticalAddress(strCallsign) Then
            strErrorMsg = objSELSALORInterop.ValidateTacticalAddress(strCallsign, False, 24)
        Else
            strErrorMsg = objSELSALORInterop.ValidateCallsign(strCallsign)
        End If
        If strErrorMsg <> "" Then
            MsgBox(strCallsign + " is not a valid callsign or tactical address." + vbCrLf + strErrorMsg)
            txtCallsign.Focus()
            Exit Sub
        End If

        If Not ValidateEnteredPassword(txtPassword) Then Exit Sub
        If txtPassword.Text.Trim <> "" Then
            strErrorMsg = CheckPasswordSyntax(txtPassword.Text)
            If strErrorMsg <> "" Then
                MsgBox(strErrorMsg)
                txtPassword.Focus()
                Exit Sub
            End If
        End If

        Dim strGridSquare As String = txtGridSquare.Text.Trim.ToUpper
        If strGridSquare <> "" AndAlso ValidateGridSquare(strGridSquare) <> "" Then
            MsgBox(ValidateGridSquare(strGridSquare))
            txtGridSquare.Focus()
            Exit Sub
        End If

        strMyCallsign = strCallsign
        strMyPassword = txtPassword.Text.Trim
        strMyGridSquare = strGridSquare
        StorePassword(CallsignAndQualifier(), strMyPassword)
        objINIFile.WriteString(CallsignAndQualifier(), "Grid Square", strMyGridSquare)
        objINIFile.Flush()

        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
