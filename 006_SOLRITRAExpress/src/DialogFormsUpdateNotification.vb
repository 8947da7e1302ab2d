''' <summary>
''' Shows a notice naming the forms version given to the constructor, then closes when OK is clicked
''' or when a timer tick finds 20 seconds have passed since loading.
''' </summary>
Public Class DialogFormsUpdateNotification

    Private strVersion As String
    Private dttStart As Date

    Sub New(strVerArg As String)
        InitializeComponent()
        strVersion = strVerArg
    End Sub

    Private Sub DialogFormsUpdateNotification_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lblVersion.Text = "Tortatra Express standard forms were updated to version " & strVersion
        ' UTC load time that each tick measures elapsed seconds against.
        dttStart = Date.UtcNow
        tmrCheck.Enabled = True
    End Sub

    Private Sub tmrCheck_Tick(sender As Object, e As EventArgs) Handles tmrCheck.Tick
        ' The timer stays off during the check and restarts only while under 20 seconds, so it
        ' stops once the form closes.
        tmrCheck.Enabled = False
        If (Date.UtcNow - dttStart).TotalSeconds >= 20 Then
            Me.Close()
        Else
            tmrCheck.Enabled = True
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        tmrCheck.Enabled = False
        Me.Close()
    End Sub
End Class
