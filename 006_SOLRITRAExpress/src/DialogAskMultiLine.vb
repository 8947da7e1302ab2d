''' <summary>
''' Modal prompt that shows the caller's label and hands back the trimmed text in strOutput, or ""
''' on cancel. The caller sets blnUpperCase or blnLowerCase before showing it, and upper wins when
''' both are set.
''' </summary>
Public Class DialogAskMultiLine
    Dim strPrompt As String
    Public strOutput As String = ""
    Public blnUpperCase As Boolean = False
    Public blnLowerCase As Boolean = False

    Public Sub New(strInputPrompt As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        strPrompt = strInputPrompt

    End Sub

    Private Sub DialogAskMultiLine_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.lblPrompt.Text = strPrompt
        If blnUpperCase Then
            Me.txtFieldValue.CharacterCasing = CharacterCasing.Upper
        Else
            If blnLowerCase Then Me.txtFieldValue.CharacterCasing = CharacterCasing.Lower
        End If
    End Sub

    Private Sub btnAccept_Click(sender As Object, e As EventArgs) Handles btnAccept.Click
        strOutput = txtFieldValue.Text.Trim
        ' Setting DialogResult on a modal form closes it, so no Close call is needed.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        strOutput = ""
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub
End Class
