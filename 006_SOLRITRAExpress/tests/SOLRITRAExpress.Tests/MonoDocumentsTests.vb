''' <summary>
''' Help > Logs, Help > Revision History and Settings > Font under Mono, run in a fresh program
''' folder with callsign N0CALL. A stand-in `xdg-open` first on PATH writes down the document it is
''' given; each dialog the program shows is answered by the person at the screen.
''' </summary>
<Collection("Globals")>
Public Class MonoDocumentsTests
    Implements IDisposable

    Private ReadOnly strFolder As String
    Private ReadOnly strOpened As String
    Private ReadOnly frmMain As Main

    Public Sub New()
        strFolder = OpenProgramFolder("MonoDocuments")
        strGlobalTemplatesDirectory = strExecutionDirectory & "Global Folders\Templates\"
        strStandardTemplatesDirectory = strExecutionDirectory & "Standard Templates\"
        frmMain = New Main
        objMain = frmMain
        frmMain.InitializeFolderLists()
        strOpened = strFolder & "/opened.txt"
        File.WriteAllText(strFolder & "/xdg-open", "#!/bin/sh" & vbLf & "echo ""$1"" > '" & strOpened & "'" & vbLf)
        Process.Start("chmod", "+x " & strFolder & "/xdg-open").WaitForExit()
        Environment.SetEnvironmentVariable("PATH", strFolder & ":" & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseProgramFolder(strFolder, Nothing, frmMain)
    End Sub

    ''' <summary>
    ''' Clicks the menu item while a timer answers the dialog it shows: the file name, when one is
    ''' asked, goes into the dialog's name box, then its OK or Open button is pressed (a message box's OK too).
    ''' </summary>
    Private Sub ClickAndAnswer(mnuItem As System.Windows.Forms.ToolStripItem, strFileName As String)
        Using tmrAnswer As New System.Windows.Forms.Timer With {.Interval = 200}
            AddHandler tmrAnswer.Tick, Sub()
                                           For Each objForm As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms
                                               If Not objForm.Modal Then Continue For
                                               Dim objControls = objForm.Controls.Cast(Of System.Windows.Forms.Control)()
                                               If strFileName <> "" Then objControls.OfType(Of System.Windows.Forms.ComboBox).First(Function(c) c.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown).Text = strFileName
                                               objControls.OfType(Of System.Windows.Forms.Button).First(Function(b) b.Text = "OK" OrElse b.Text = "Open").PerformClick()
                                               Exit For
                                           Next
                                       End Sub
            tmrAnswer.Start()
            mnuItem.PerformClick()
        End Using
    End Sub

    <Fact>
    Public Sub ChosenLogOpensWithXdgOpen()
        Directory.CreateDirectory(strLogsDirectory)
        File.WriteAllText(strLogsDirectory & "SOLRITRA Express 20261218.log", "a session")
        ClickAndAnswer(frmMain.mnuLogs, "SOLRITRA Express 20261218.log")
        Assert.True(WaitFor(Function() File.Exists(strOpened), 10), "xdg-open was not started")
        Assert.Equal(strFolder & "/N0CALL/Logs/SOLRITRA Express 20261218.log", File.ReadAllText(strOpened).Trim)
    End Sub

    <Fact>
    Public Sub RevisionHistoryOpensWithXdgOpen()
        File.WriteAllText(strExecutionDirectory & "Tortatra_Express_Revision_History.txt", "history")
        ClickAndAnswer(frmMain.mnuShowRevisionHistory, "")
        Assert.True(WaitFor(Function() File.Exists(strOpened), 10), "xdg-open was not started")
        Assert.Equal(strFolder & "/Tortatra_Express_Revision_History.txt", File.ReadAllText(strOpened).Trim)
    End Sub

    <Fact>
    Public Sub InstalledFontIsTakenForTheMessageText()
        ClickAndAnswer(frmMain.mnuFont, "")
        Assert.StartsWith(fntText.Name & "|", objINIFile.GetString("Properties", "Font text", ""))
    End Sub

End Class
