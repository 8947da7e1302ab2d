''' <summary>
''' Post Report on the position report dialog opened as the main window opens it (ShowDialog), in
''' a fresh program folder with callsign N0CALL. Under Mono a Hide ended ShowDialog with the main
''' window left disabled and raised FormClosing, whose SaveParameters then ran.
''' </summary>
<Collection("Globals")>
Public Class PositionReportTests
    Implements IDisposable

    Private ReadOnly strFolder As String
    Private ReadOnly frmMain As Main

    Public Sub New()
        strFolder = OpenProgramFolder("PositionReport")
        objUsageStats = New UsageStats
        frmMain = New Main
        objMain = frmMain
        ' As the start reads it with no GPS set
        strGPSSerialPort = "None"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        strGPSSerialPort = ""
        CloseProgramFolder(strFolder, Nothing, frmMain)
    End Sub

    <Fact>
    Public Sub PostEndsTheDialogWithoutSavingTheSettings()
        Dim tmrPost As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler tmrPost.Tick, Sub()
                                     Dim dlgPosition As PositionReport = System.Windows.Forms.Application.OpenForms.OfType(Of PositionReport).FirstOrDefault
                                     If dlgPosition Is Nothing OrElse Not dlgPosition.Visible Then Exit Sub
                                     tmrPost.Stop()
                                     dlgPosition.txtLatitude.Text = "41-42.00N"
                                     dlgPosition.txtLongitude.Text = "072-43.00W"
                                     dlgPosition.btnPost.PerformClick()
                                 End Sub
        tmrPost.Start()
        frmMain.mnuGPS.PerformClick()

        Assert.Equal(1, objExpressDatabase.CountFolderEntries("Outbox"))
        ' No SaveParameters after a post: it alone writes the GPS settings
        Assert.Equal("", objINIFile.GetString("GPS", "Serial Port", ""))
    End Sub
End Class
