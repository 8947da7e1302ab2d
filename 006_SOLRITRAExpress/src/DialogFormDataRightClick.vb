''' <summary>
''' Modal dialog that records which of three actions the user picked. Each button stores the
''' matching choice, sets DialogResult (OK for copy or print, Cancel for cancel) and closes, so the
''' caller reads Choice after ShowDialog returns.
''' </summary>
Public Class DialogFormDataRightClick

    ''' <summary>
    ''' Starts as Cancel, so closing a fresh instance without pressing any button leaves Cancel as
    ''' the choice.
    ''' </summary>
    Public enmChoice As MarkerClickChoice = MarkerClickChoice.Cancel
    Public Enum MarkerClickChoice
        CopyToClipboard
        Print
        Cancel
    End Enum
    Public Property Choice() As MarkerClickChoice
        Get
            Return enmChoice
        End Get
        Set(value As MarkerClickChoice)
            enmChoice = value
        End Set
    End Property

    Private Sub DialogFormDataRightClick_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub

    Private Sub btnCopyToClipboard_Click(sender As Object, e As EventArgs) Handles btnCopyToClipboard.Click
        Me.enmChoice = MarkerClickChoice.CopyToClipboard
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnPrintInfo_Click(sender As Object, e As EventArgs) Handles btnPrintInfo.Click
        Me.enmChoice = MarkerClickChoice.Print
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.enmChoice = MarkerClickChoice.Cancel
        ' Cancel here lets a caller skip the action from DialogResult alone.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
