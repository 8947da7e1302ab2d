''' <summary>
''' Lets the user view and change the form settings kept in shared variables. Load copies those
''' variables into the controls. Save copies the controls back, writes them to the INI file and
''' closes with OK. Cancel closes with Cancel and leaves the variables as they were.
''' </summary>
Public Class DialogFormSettings

    Private Sub DialogFormSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtFormServer.Text = strFormServer
        txtFormPort.Text = strFormPort
        chkFormAutoOpen.Checked = blnFormAutoOpen
        chkFormAutoOpenReply.Checked = blnFormAutoOpenReply
        chkSendFormsAsPdf.Checked = blnSendFormsAsPdf
        chkAttachFormXML.Checked = blnAttachFormXML
        chkAttachFormXMLSMTP.Checked = blnAttachFormXMLSMTP
        chkCheckReportsProximity.Checked = blnCheckReportsProximity
        chkShowExpressAfterForm.Checked = blnShowExpressAfterForm
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' Server and port are trimmed, so leading or trailing spaces typed in the boxes are not
        ' stored or written.
        strFormServer = txtFormServer.Text.Trim
        strFormPort = txtFormPort.Text.Trim
        blnFormAutoOpen = chkFormAutoOpen.Checked
        blnFormAutoOpenReply = chkFormAutoOpenReply.Checked
        blnSendFormsAsPdf = chkSendFormsAsPdf.Checked
        blnAttachFormXML = chkAttachFormXML.Checked
        blnAttachFormXMLSMTP = chkAttachFormXMLSMTP.Checked
        blnShowExpressAfterForm = chkShowExpressAfterForm.Checked
        blnCheckReportsProximity = chkCheckReportsProximity.Checked

        'access INI file and set value
        objINIFile.WriteBoolean("Forms", "Form auto open", blnFormAutoOpen)
        objINIFile.WriteBoolean("Forms", "Form auto open reply", blnFormAutoOpenReply)
        objINIFile.WriteString("Forms", "Form input IP address", strFormServer)
        objINIFile.WriteString("Forms", "Form input port", strFormPort)
        objINIFile.WriteBoolean("Forms", "Show Express after form submission", blnShowExpressAfterForm)
        ' These four go under the section returned by CallsignAndQualifier() rather than "Forms",
        ' so they are stored per that section.
        objINIFile.WriteBoolean(CallsignAndQualifier(), "Send Forms As pdf", blnSendFormsAsPdf)
        objINIFile.WriteBoolean(CallsignAndQualifier(), "Attach form XML files", blnAttachFormXML)
        objINIFile.WriteBoolean(CallsignAndQualifier(), "Attach form XML files SMTP", blnAttachFormXMLSMTP)
        objINIFile.WriteBoolean(CallsignAndQualifier(), "Check form reports proximity", blnCheckReportsProximity)
        ' Flush is called once, after every value has been written and before the dialog closes.
        objINIFile.Flush()
        ' The OK result lets the caller of ShowDialog tell a save from a cancel.
        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Nothing is copied or written here, so any edits made in the controls are discarded.
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
