Imports System.IO
Imports IxteDex
Imports Xunit

Public Class MainTests

    <Fact>
    Public Sub ViewLogOpensTheLogWithXdgOpen()
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "IxteDex Log" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(strFolder)
        ' The desktop's opener stands in: it writes down the document it is given
        File.WriteAllText(strFolder & "/xdg-open", "#!/bin/sh" & vbLf & "echo ""$1"" > '" & strFolder & "/opened.txt'" & vbLf)
        Process.Start("chmod", "+x """ & strFolder & "/xdg-open""").WaitForExit()
        Environment.SetEnvironmentVariable("PATH", strFolder & ":" & Environment.GetEnvironmentVariable("PATH"))
        strLog = strFolder & "\IxteDex.log"
        File.WriteAllText(strFolder & "/IxteDex.log", "received")

        Using frmMain As New Main
            CType(frmMain.Controls.Find("mnuMain", True)(0), MenuStrip).Items("mnuViewLog").PerformClick()
        End Using
        For intI As Integer = 1 To 50
            If File.Exists(strFolder & "/opened.txt") Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal(strFolder & "/IxteDex.log", File.ReadAllText(strFolder & "/opened.txt").Trim)
        Directory.Delete(strFolder, True)
    End Sub

End Class
