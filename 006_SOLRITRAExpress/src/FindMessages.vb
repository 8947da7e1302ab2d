' Search dialog that remembers the last search text and field choice in the INI file, under the
' CallsignAndQualifier section. Load restores both values, and the Find and Cancel handlers save
' them again. Find builds a FindMessageClass from the trimmed text and the checked radio button,
' then closes with OK. The caller reads that object through FindMessageObject after the dialog
' closes.
Option Compare Text

Imports System.Windows.Forms

Public Class FindMessages
    ''' <summary>
    ''' Stays Nothing unless Find is clicked with non-blank text, so a Nothing result means the
    ''' search was cancelled.
    ''' </summary>
    Dim objFind As FindMessageClass = Nothing

    Private Sub FindMessages_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtSearchText.Text = objINIFile.GetString(CallsignAndQualifier, "Find Message Text", "")
        ' The stored integer defaults to 1 and is cast to the enum. A value that matches none of
        ' the cases leaves the radio buttons as they are on the designer.
        Select Case CType(objINIFile.GetInteger(CallsignAndQualifier, "Find Msg Field", 1), FindMessageField)
            Case FindMessageField.FindFieldSubject
                rboFieldSubject.Checked = True
            Case FindMessageField.FindFieldMessageID
                rboFieldMessageID.Checked = True
            Case FindMessageField.FindFieldSource
                rboFieldSource.Checked = True
            Case FindMessageField.FindFieldSender
                rboFieldSender.Checked = True
            Case FindMessageField.FindFieldRecipient
                rboFieldRecipient.Checked = True
            Case FindMessageField.FindFieldBody
                rboFieldBody.Checked = True
        End Select

    End Sub

    Public Function FindMessageObject() As FindMessageClass
        ' Return object with find info - or nothing if cancelled
        Return objFind
    End Function

    Private Sub btnFindMessages_Click(sender As Object, e As EventArgs) Handles btnFindMessages.Click
        ' Return dialog box OK and don't cancel Find Msg this allows the find message to proceed
        Dim strFind As String = txtSearchText.Text.Trim
        ' Blank or whitespace-only text closes as Cancel without calling SaveOptions, so the
        ' previously stored search text is kept.
        If strFind = "" Then
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
            Exit Sub
        End If

        ' Create a find object so we can return this info to the user
        objFind = New FindMessageClass
        objFind.strText = strFind
        ' If no radio button is checked, enmFindField keeps whatever default FindMessageClass
        ' gives it.
        If rboFieldSubject.Checked Then
            objFind.enmFindField = FindMessageField.FindFieldSubject
        ElseIf rboFieldSource.Checked Then
            objFind.enmFindField = FindMessageField.FindFieldSource
        ElseIf rboFieldMessageID.Checked Then
            objFind.enmFindField = FindMessageField.FindFieldMessageID
        ElseIf rboFieldSender.Checked Then
            objFind.enmFindField = FindMessageField.FindFieldSender
        ElseIf rboFieldRecipient.Checked Then
            objFind.enmFindField = FindMessageField.FindFieldRecipient
        ElseIf rboFieldBody.Checked Then
            objFind.enmFindField = FindMessageField.FindFieldBody
        End If


        ' Saving here lets the next Load restore this text and field.
        SaveOptions()

        Me.DialogResult = DialogResult.OK
        Me.Close()

    End Sub

    ''' <summary>
    ''' Cancel still saves, so text typed before cancelling is offered again next time.
    ''' </summary>
    Private Sub btnCancelFind_Click(sender As Object, e As EventArgs) Handles btnCancelFind.Click
        ' Cancel the Find operation
        SaveOptions()
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub


    Private Sub SaveOptions()
        ' Save the find message options 
        objINIFile.WriteString(CallsignAndQualifier, "Find Message Text", txtSearchText.Text.Trim)

        ' Seeded with the stored value, so if no radio button is checked the previous choice is
        ' written back unchanged.
        Dim enmField As FindMessageField = CType(objINIFile.GetInteger(CallsignAndQualifier, "Find Msg Field", 1), FindMessageField)
        If rboFieldSubject.Checked Then
            enmField = FindMessageField.FindFieldSubject
        ElseIf rboFieldSource.Checked Then
            enmField = FindMessageField.FindFieldSource
        ElseIf rboFieldMessageID.Checked Then
            enmField = FindMessageField.FindFieldMessageID
        ElseIf rboFieldSender.Checked Then
            enmField = FindMessageField.FindFieldSender
        ElseIf rboFieldRecipient.Checked Then
            enmField = FindMessageField.FindFieldRecipient
        ElseIf rboFieldBody.Checked Then
            enmField = FindMessageField.FindFieldBody
        End If
        objINIFile.WriteInteger(CallsignAndQualifier, "Find Msg Field", CInt(enmField))

        objINIFile.Flush()
    End Sub

    Private Sub txtSearchText_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSearchText.KeyDown
        ' If user pressed enter in the search text field and we have chars in the textbox
        ' Do the same thing as clicking the find msg button
        Dim blnDoFind As Boolean = False
        ' KeyData includes modifier keys, so this matches plain Enter only; Shift+Enter or
        ' Ctrl+Enter falls through.
        If e.KeyData = Keys.Enter Then
            If txtSearchText.Text.Trim <> "" Then
                ' Marking the key handled and suppressed stops the Enter keystroke from reaching
                ' the text box.
                e.Handled = True            ' Suppress the default
                e.SuppressKeyPress = True
                blnDoFind = True
            End If
        End If

        If blnDoFind = True Then
            ' PerformClick runs btnFindMessages_Click, so Enter follows the same build, save and
            ' close path as the button.
            btnFindMessages.PerformClick()
        End If
    End Sub
End Class
