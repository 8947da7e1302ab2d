' Edits the per-callsign mail options kept in the INI file and sends them to the server as an
' OPTIONS message. Load copies the stored alternate address, prefix, suffix and maximum incoming
' size into the fields. Post validates the fields, writes them back, then queues a message listing
' those values in the Outbox and triggers a send. Query queues the same OPTIONS message with a
' blank body instead. Option Compare Text makes the string comparisons here case-insensitive.
Option Compare Text

Public Class UserOptions
    Private strAlternateAddress As String
    Private strAddressPrefix As String
    Private strAddressSuffix As String
    Private intMaxSize As Integer

    Private Sub UserOptions_Load(sender As Object, e As EventArgs) Handles Me.Load
        strAlternateAddress = objINIFile.GetString(strMyCallsign, "Alternate Address", "")
        strAddressPrefix = objINIFile.GetString(strMyCallsign, "Address Prefix", "")
        strAddressSuffix = objINIFile.GetString(strMyCallsign, "Address Suffix", "")
        ' Falls back to 120000 when the key is absent for this callsign.
        intMaxSize = objINIFile.GetInteger(strMyCallsign, "Max Incoming Message Size", 120000)

        txtAlternateAddress.Text = strAlternateAddress
        txtPrefix.Text = strAddressPrefix
        txtSuffix.Text = strAddressSuffix
        numMaxSize.Value = intMaxSize

    End Sub


    Private Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        ' validate the fields
        txtAlternateAddress.Text = txtAlternateAddress.Text.Trim
        If txtAlternateAddress.Text <> "" AndAlso txtAlternateAddress.Text.IndexOf("@") = -1 Then
            txtAlternateAddress.Text = txtAlternateAddress.Text.ToUpper()
            If IsValidCallsign(txtAlternateAddress.Text) Then
                txtAlternateAddress.Text += "@alternate.selsalor"
            Else
                MsgBox("A valid radio callsign or Internet address is required.", MsgBoxStyle.Information)
                txtAlternateAddress.Focus()
                Return
            End If
        End If
        strAlternateAddress = txtAlternateAddress.Text
        objINIFile.WriteString(strMyCallsign, "Alternate Address", strAlternateAddress)

        strAddressPrefix = txtPrefix.Text.Trim()
        strAddressSuffix = txtSuffix.Text.Trim()
        ' Only one of prefix or suffix may be set. Returning here keeps the dialog open, but the
        ' alternate address has already been written to the INI file.
        If strAddressPrefix <> "" And strAddressSuffix <> "" Then
            MsgBox("You may not enter both a prefix and a suffix.", MsgBoxStyle.Information)
            txtPrefix.Focus()
            Return
        End If
        objINIFile.WriteString(strMyCallsign, "Address Prefix", strAddressPrefix)
        objINIFile.WriteString(strMyCallsign, "Address Suffix", strAddressSuffix)

        Try
            ' The control's Value is Decimal and is converted to Integer here; if that throws, the
            ' default of 120000 is stored instead.
            intMaxSize = numMaxSize.Value
        Catch ex As Exception
            intMaxSize = 120000
        End Try
        objINIFile.WriteInteger(strMyCallsign, "Max Incoming Message Size", intMaxSize)

        Dim objMessage As New Message
        With objMessage
            .AddAddress("OPTIONS", False)
            .MessageDate = Date.UtcNow
            .ExpirationDate = Date.UtcNow.AddDays(21)
            .Subject = "OPTIONS"
            .Sender = strMyCallsign
            .ReplyTo = strMyCallsign
            .Source = strMyCallsign
            ' An empty alternate produces a bare "ALTERNATE: " line, while a set address is tagged
            ' "SMTP:". Each body has four CRLF-terminated lines.
            If txtAlternateAddress.Text = "" Then
                .Body = "ALTERNATE: " & txtAlternateAddress.Text & vbCrLf & "MAX SIZE: " & numMaxSize.Value.ToString & vbCrLf & "PREFIX: " & strAddressPrefix & vbCrLf & "SUFFIX: " & strAddressSuffix & vbCrLf
            Else
                .Body = "ALTERNATE: SMTP:" & txtAlternateAddress.Text & vbCrLf & "MAX SIZE: " & numMaxSize.Value.ToString & vbCrLf & "PREFIX: " & strAddressPrefix & vbCrLf & "SUFFIX: " & strAddressSuffix & vbCrLf
            End If

        End With
        ' The message is saved to the Outbox, marked send-pending, then the main form is notified
        ' and an immediate send is attempted, in that order.
        objExpressDatabase.SaveMessage(objMessage, "Outbox", True, False)
        objExpressDatabase.SetMessageSendPending(objMessage.MessageId, True, True) 'otherwise the query won't work
        objMain.MessageSent()
        CheckImmediateServerSend(False)

        DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub bntCancel_Click(sender As Object, e As EventArgs) Handles bntCancel.Click
        Me.Close()
    End Sub

    Private Sub btnQuery_Click(sender As Object, e As EventArgs) Handles btnQuery.Click
        Dim objMessage As New Message
        With objMessage
            .AddAddress("OPTIONS", False)
            .MessageDate = Date.UtcNow
            .ExpirationDate = Date.UtcNow.AddDays(21)
            .Subject = "OPTIONS"
            .Sender = strMyCallsign
            .ReplyTo = strMyCallsign
            .Source = strMyCallsign
            ' The single-space body carries no settings, unlike the four-line body built by Post.
            ' Otherwise this message is addressed, dated and queued exactly as in Post.
            .Body = " "
        End With
        objExpressDatabase.SaveMessage(objMessage, "Outbox", True, False)
        objExpressDatabase.SetMessageSendPending(objMessage.MessageId, True, True) 'otherwise the query won't work
        objMain.MessageSent()
        CheckImmediateServerSend(False)
        DialogResult = DialogResult.OK
        Me.Close()

    End Sub
End Class
