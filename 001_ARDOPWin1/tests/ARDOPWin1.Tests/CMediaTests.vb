' Runs on the device stand-in (stubs/CMediaDevice), which logs each report written to the adapter.
Public Class CMediaTests
    <Fact>
    Public Sub CountFindsAdapterAndPttWritesReports()
        Dim strLog As String = Path.GetTempFileName()
        Environment.SetEnvironmentVariable("CMEDIA_PTT_LOG", strLog)
        Assert.Equal(CByte(1), CountCMedia())
        Assert.Contains("hid#vid_0d8c&pid", FindCMediaByIndex(1))
        CMediaPTT(True)
        CMediaPTT(False)
        CloseCMedia()
        Assert.Equal({"00 00 04 04 00", "00 00 04 00 00"}, File.ReadAllLines(strLog))
    End Sub
End Class
