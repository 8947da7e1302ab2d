' Displays the license agreement from an RTF file in a modal form and returns OK or Cancel through
' DialogResult. The constructor takes the file path and a show mode that adjusts the captions and
' controls, Load reads and formats the text, and Timer1 enables the agree checkbox only after
' enough ticks have passed. Checking that box enables the Use Program button, whose click returns
' OK.
Imports System.IO

Public Class LicenseAgreement
    ' Offers the option to print out the license agreement
    ' Upon "I agree", checkbox and "Use Program" button become available.  Text can't be edited

    Dim intNumTicks As Integer = 0
    ''' <summary>
    ''' Default path only; the constructor always overwrites it with its argument.
    ''' </summary>
    Dim strFileName As String = Globals.strExecutionDirectory & "Tortatra Software License.rtf"
    Dim strLicense As String = ""
    Private blnUpdatedLicense As Boolean

    Public Sub New(ByVal strLicenseAgreementFileArg As String, _
        ByVal enmLicenseShow As LicenseShowType)

        ' This call is required by the Windows Form Designer.

        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        strFileName = strLicenseAgreementFileArg

        Select Case enmLicenseShow
            Case LicenseShowType.FirstTime
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Case LicenseShowType.Update
                Me.Text = "Updated Tortatra Software License Agreement"
                Me.txtNewVersion.Text = "The license agreement has been updated.  Please review it."
                Me.txtNewVersion.ForeColor = Color.Red
                Me.txtNewVersion.Enabled = True
                Me.txtNewVersion.Visible = True
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
            ' Display-only mode needs no agreement, so the button is enabled here instead of
            ' waiting on the checkbox, which is hidden but still gets enabled later by the timer.
            Case LicenseShowType.DisplayOnly
                Me.chkAgreeToLicense.Visible = False
                Me.btnCancel.Visible = False
                Me.btnUseProgram.Text = "Close"
                Me.btnUseProgram.Enabled = True
                Me.DialogResult = Windows.Forms.DialogResult.OK

        End Select

    End Sub

    Private Sub LicenseAgreement_Load(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles MyBase.Load

        Cursor = Cursors.WaitCursor
        Try
            ' Any read failure, such as a missing file, goes to the Catch block, which closes the
            ' form with Cancel and returns before the timer starts.
            strLicense = IO.File.ReadAllText(strFileName)
            txtLicense.Rtf = strLicense
            ' The whole text is selected so the 15-unit indents apply to every paragraph, then the
            ' selection is collapsed.
            txtLicense.SelectAll()
            txtLicense.SelectionIndent += 15
            txtLicense.SelectionRightIndent += 15
            txtLicense.SelectionLength = 0
            txtLicense.SelectionBackColor = txtLicense.BackColor

        Catch ex As Exception
            Cursor = Cursors.Default
            MessageBox.Show("Unable to open " & strFileName & vbCr & "Please reinstall Tortatra Express", _
                            "Can't find license file")
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()
            Return
        End Try

        Timer1.Enabled = True '' started to ease precassion by delaying license entry for 10 seconds
        Cursor = Cursors.Default

    End Sub


    Private Sub chkAgreeToLicense_CheckedChanged(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles chkAgreeToLicense.CheckedChanged

        ' The button follows the checkbox both ways, so unchecking it disables Use Program again.
        btnUseProgram.Enabled = chkAgreeToLicense.Checked
    End Sub


    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUseProgram.Click

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()

    End Sub


    Private Sub btnPrintLicense_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrintLicense.Click

        ' Sends the plain Text, so the RTF formatting is not printed.
        PrintText(txtLicense.Text, "Tortatra Software License Agreement")

    End Sub


    Private Sub LicenseAgreement_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) _
                Handles Me.FormClosed

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        Timer1.Enabled = False
        intNumTicks += 1
        ' The counter must exceed 10, so the checkbox is enabled on the 11th tick. The timer is
        ' restarted afterward and keeps ticking, setting Enabled again on every later tick.
        If intNumTicks > 10 Then chkAgreeToLicense.Enabled = True ' 10 seconds
        Timer1.Enabled = True
    End Sub
End Class
