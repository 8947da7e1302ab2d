''' <summary>
''' Shows the installed and the offered standard-forms versions, centred over objMain, and counts
''' down from 60 seconds at one tick per second. When the count reaches zero, the update is accepted
''' automatically. The OK or Cancel result tells the caller whether the update or abort button was
''' chosen. Each button disables the timer before closing, and closing the form stops it.
''' </summary>
Public Class DialogFormsAutoupdate
    Dim tmrTimeout As System.Timers.Timer
    ''' <summary>
    ''' Seconds left before the automatic update; it is shown in lblTR and drops by one on each
    ''' tick.
    ''' </summary>
    Dim intTimeout As Integer = 60
    Dim strNewFormVersion As String

    Public Sub New(ByVal strNewVersion As String)
        ' This call is required by the designer.
        InitializeComponent()
        strNewFormVersion = strNewVersion
    End Sub

    Private Sub DialogFormsAutoupdate_Load(sender As Object, e As EventArgs) Handles Me.Load
        lblCV.Text = strStandardFormsVersion
        lblNV.Text = strNewFormVersion

        ' Elapsed is raised on the UI thread through SynchronizingObject, so UpdateTimeout can
        ' set lblTR and click BtnUpdate safely.
        CheckForIllegalCrossThreadCalls = False

        tmrTimeout = New System.Timers.Timer(1000)
        tmrTimeout.SynchronizingObject = Me
        ' Integer division centres the dialog: with objMain at Top 100 and Height 600, the centre
        ' is 400, so a dialog 200 high gets Top 300.
        Dim CenterTop = objMain.Top + (objMain.Height \ 2)
        Dim CenterLeft = objMain.Left + (objMain.Width \ 2)
        Me.Top = CenterTop - (Me.Height \ 2)
        Me.Left = CenterLeft - (Me.Width \ 2)
        AddHandler tmrTimeout.Elapsed, AddressOf UpdateTimeout
        tmrTimeout.AutoReset = True
        lblTR.Text = intTimeout.ToString
        BtnUpdate.Focus()
        tmrTimeout.Enabled = True
        Me.Activate()
        Me.TopLevel = True
        tmrTimeout.Start()
    End Sub

    Private Sub UpdateTimeout(ByVal s As Object, ByVal e As System.Timers.ElapsedEventArgs)
        ' Ignores ticks that arrive after a button or the countdown has disabled the timer.
        If Not tmrTimeout.Enabled Then Return
        intTimeout -= 1
        lblTR.Text = intTimeout.ToString
        If intTimeout <= 0 Then
            ' Disabled before the click so that any later tick returns at the check above; sixty
            ' ticks, about one minute, lead here.
            tmrTimeout.Enabled = False

            BtnUpdate.PerformClick()
        End If
    End Sub

    Private Sub btnAbort_Click(sender As Object, e As EventArgs) Handles btnAbort.Click
        tmrTimeout.Enabled = False
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub BtnUpdate_Click(sender As Object, e As EventArgs) Handles BtnUpdate.Click
        tmrTimeout.Enabled = False
        Me.DialogResult = DialogResult.OK
        Me.Close()

    End Sub

    Private Sub DialogFormsAutoupdate_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        tmrTimeout.Stop()
    End Sub
End Class
