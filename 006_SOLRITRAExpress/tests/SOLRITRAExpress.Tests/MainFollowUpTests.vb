''' <summary>
''' The main window's follow-up jobs in a fresh program folder with callsign N0CALL: the stored
''' password read back at start, and the GRIB request map without its picture.
''' </summary>
<Collection("Globals")>
Public Class MainFollowUpTests
    Implements IDisposable

    Private ReadOnly strFolder As String

    Public Sub New()
        strFolder = Path.Combine(Path.GetTempPath(), "MainFollowUp" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(strFolder)
        strExecutionDirectory = strFolder & "\"
        objINIFile = New INIFile(strExecutionDirectory & "SOLRITRA Express.ini")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(strFolder, True)
        Catch
        End Try
    End Sub

    <Fact>
    Public Sub StoredPasswordIsReadBack()
        InitializeExpressPasswordEncryptionSeed()
        ' The stored value is kept without its "=" padding, which the read puts back
        StorePassword("N0CALL", "secret")
        Assert.Equal("secret", GetPassword("N0CALL"))
    End Sub

    <Fact>
    Public Sub GribRequestIsMadeWithoutTheMapPicture()
        Dim dlgGrib As New MapRegion
        dlgGrib.SetParameters("Z:0.45|HS:0|VS:0|Wind:True|Waves:False|Rain:False|PRMSL:False|HGT500:False|SFCTMP:False|TMP500:False|LFTX:False|FD:2|FH:6|RES:1|Left:463|Right:508|Top:300|Bottom:393|Time:00.00")
        dlgGrib.Show()
        Try
            Assert.Matches("^GFS:0N,\d+N,0E,\d+E\|1,1\|0,6,12,18,24,30,36,42,48\|WIND Days=2 time=00:00$", dlgGrib.GetRequest())
        Finally
            dlgGrib.Close()
        End Try
    End Sub

End Class
