''' <summary>
''' Returns the trimmed name in strFilterName. The caller should read it only when DialogResult is
''' OK.
''' </summary>
Public Class DialogGetFilterSetName
    Public strFilterName As String = ""
    ' strDefaultName is the name to offer the user (as the best guess).
    ' The list of current filter set names are in lstFilterSet.
    Public Sub New(ByVal strDefaultName As String, ByVal lstFilterSet As List(Of FilterSet))
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        cmbFilterName.Items.Clear()
        ' Every existing set name is offered. Duplicate names are not removed here.
        For Each fs As FilterSet In lstFilterSet
            cmbFilterName.Items.Add(fs.strFilterName)
        Next
        cmbFilterName.Text = strDefaultName
    End Sub

    Private Sub DialogGetFilterSetName_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' No check is made here, so a blank entry still returns OK with strFilterName set to "".
        strFilterName = cmbFilterName.Text.Trim
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
