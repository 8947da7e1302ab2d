''' <summary>
''' Edits the date-range and deletion options of an ArchiveControl owned by the caller. The
''' constructor copies its flags and dates into the controls. Archive writes them back, then checks
''' that at least one bound is set and that the range is ordered before closing with OK.
''' </summary>
Public Class DialogArchiveMessages

    Dim objArchive As ArchiveControl

    Public Sub New(objArchiveArg As ArchiveControl)
        InitializeComponent()

        objArchive = objArchiveArg
        chkLimitNew.Checked = objArchive.blnLimitNew
        ' MaxDate is set before Value on purpose, so a stored date later than now raises an
        ' exception here rather than being accepted.
        dtpNewDate.MaxDate = Date.Now
        dtpNewDate.Value = objArchive.dttNewDate
        dtpNewDate.Enabled = objArchive.blnLimitNew
        chkLimitOld.Checked = objArchive.blnLimitOld
        dtpOldDate.MaxDate = Date.Now
        dtpOldDate.Value = objArchive.dttOldDate
        dtpOldDate.Enabled = objArchive.blnLimitOld
    End Sub
    Private Sub btnArchive_Click(sender As Object, e As EventArgs) Handles btnArchive.Click

        objArchive.blnLimitOld = chkLimitOld.Checked
        ' Taking .Date drops the time of day, so the range check below compares whole calendar
        ' days.
        objArchive.dttOldDate = dtpOldDate.Value.Date
        objArchive.blnLimitNew = chkLimitNew.Checked
        objArchive.dttNewDate = dtpNewDate.Value.Date
        objArchive.blnIncludeDeleted = chkIncludeDeleted.Checked
        objArchive.blnDeleteAfterArchive = chkDeleteAfterArchive.Checked

        If Not objArchive.blnLimitOld And Not objArchive.blnLimitNew Then
            MessageBox.Show("You must specity a new and/or old date range", "No date specified", MessageBoxButtons.OK, MessageBoxIcon.Error)
            chkLimitOld.Focus()
            Exit Sub
        End If

        If objArchive.blnLimitOld And objArchive.blnLimitNew Then
            ' New must be strictly earlier than Old. New on the 5th and Old on the 10th passes,
            ' while the same day for both is rejected.
            If objArchive.dttNewDate >= objArchive.dttOldDate Then
                MessageBox.Show("New date must be less than old date", "Invalid date range", MessageBoxButtons.OK, MessageBoxIcon.Error)
                dtpOldDate.Focus()
                Exit Sub
            End If
        End If

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub chkLimitOld_CheckedChanged(sender As Object, e As EventArgs) Handles chkLimitOld.CheckedChanged

        dtpOldDate.Enabled = chkLimitOld.Checked

    End Sub

    Private Sub chkLimitNew_CheckedChanged(sender As Object, e As EventArgs) Handles chkLimitNew.CheckedChanged

        dtpNewDate.Enabled = chkLimitNew.Checked

    End Sub
End Class
