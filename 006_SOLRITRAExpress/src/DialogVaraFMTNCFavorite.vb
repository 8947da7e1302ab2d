Option Compare Text
''' <summary>
''' Call SetFavorite before ShowDialog, because the Load handler fills the boxes from objFavorite.
''' After a result of OK, read the edited values with GetFavorite.
''' </summary>
Public Class DialogVaraFMTNCFavorite

    ''' <summary>
    ''' Starts as a new favorite, so Load and GetFavorite still work if SetFavorite is never called.
    ''' </summary>
    Private objFavorite As New VaraFMTNCFavorite

    ''' <summary>
    ''' A Nothing argument starts from a new VaraFMTNCFavorite; blnEditing only chooses the title
    ''' text.
    ''' </summary>
    Public Sub SetFavorite(objInitialFavorite As VaraFMTNCFavorite, blnEditing As Boolean)
        If objInitialFavorite Is Nothing Then
            objFavorite = New VaraFMTNCFavorite
        Else
            objFavorite = objInitialFavorite.Copy
        End If

        If blnEditing Then
            Text = "Edit VARA FM TNC Favorite"
        Else
            Text = "Add VARA FM TNC Favorite"
        End If
    End Sub

    Public Function GetFavorite() As VaraFMTNCFavorite
        Return objFavorite.Copy
    End Function

    Private Sub DialogVaraFMTNCFavorite_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtCallsign.Text = objFavorite.strName
        txtHostAddress.Text = objFavorite.strHostAddress

        txtCallsign.Focus()
    End Sub

    ''' <summary>
    ''' Shows its own message for the first problem found, so callers only move focus. The pipe
    ''' check runs before the control-character scan, and an empty string passes both.
    ''' </summary>
    Private Function IsValidFavoriteField(strValue As String, strFieldName As String) As Boolean
        If strValue.Contains("|") Then
            MessageBox.Show(strFieldName & " cannot contain the | character.", "Invalid favorite",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If

        For Each c As Char In strValue
            If Char.IsControl(c) Then
                MessageBox.Show(strFieldName & " cannot contain control characters.", "Invalid favorite",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Both fields are trimmed first, so "  W1AW  " is checked and saved as "W1AW". Only the host
    ''' address is required; an empty callsign is saved as empty. The first failed check returns
    ''' with the dialog open and objFavorite unchanged.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim strCallsign As String = txtCallsign.Text.Trim
        Dim strHostAddress As String = txtHostAddress.Text.Trim

        If strHostAddress = "" Then
            MessageBox.Show("Enter a host address.", "No host address",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtHostAddress.Focus()
            Exit Sub
        End If

        If Not IsValidFavoriteField(strCallsign, "Callsign") Then
            txtCallsign.Focus()
            Exit Sub
        End If

        If Not IsValidFavoriteField(strHostAddress, "Host address") Then
            txtHostAddress.Focus()
            Exit Sub
        End If

        objFavorite.strName = strCallsign
        objFavorite.strHostAddress = strHostAddress

        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' The designer also makes this the form's CancelButton, so Esc comes here too.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

End Class
