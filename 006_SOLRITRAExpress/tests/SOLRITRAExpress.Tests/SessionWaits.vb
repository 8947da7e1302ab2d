''' <summary>
''' What the test classes share: waits for a session form's state while the window messages are
''' pumped, free ports of this machine, the stand-ins of stubs/, a fresh program folder and its
''' clean-up, and copies of the program.
''' </summary>
Public Module SessionWaits
    Public ReadOnly strProgram As String = Path.GetDirectoryName(GetType(Main).Assembly.Location)
    Public ReadOnly strStubs As String = Path.GetFullPath(Path.Combine(strProgram, "..", "..", "..", "..", "..", "stubs"))

    Public Function WaitFor(fncCondition As Func(Of Boolean), intSeconds As Integer) As Boolean
        Dim dttLimit As Date = Now.AddSeconds(intSeconds)
        Do Until fncCondition()
            If Now > dttLimit Then Return False
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    ' A fresh program folder under the temp folder, made current with callsign N0CALL as the
    ' program's start makes it, its stores open, the web services on a closed port.
    Public Function OpenProgramFolder(strName As String) As String
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), strName & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(strFolder)
        strExecutionDirectory = strFolder & "\"
        strMyCallsign = "N0CALL"
        strMyCallsignQualifier = ""
        objINIFile = New INIFile(strExecutionDirectory & "SOLRITRA Express.ini")
        objSELSALORInterop = New TortatraInterop.TortatraInterop("http://127.0.0.1:9/", "127.0.0.1")
        objGlobalDatabase = New GlobalDatabase
        objGlobalDatabase.Initialize()
        objExpressDatabase = New ExpressDatabase
        objExpressDatabase.Initialize("N0CALL")
        Return strFolder
    End Function

    ' Copies the program's files to the folder, for a copy of the program run as a process of its own.
    Public Sub CopyProgram(strCopy As String)
        For Each strFile As String In Directory.GetFiles(strProgram)
            File.Copy(strFile, Path.Combine(strCopy, Path.GetFileName(strFile)))
        Next
    End Sub

    ' Ends the processes given, closes the stores and the main window given, and deletes the folder.
    Public Sub CloseProgramFolder(strFolder As String, lstProcesses As List(Of Diagnostics.Process), frmMain As Main)
        If lstProcesses IsNot Nothing Then
            For Each objProcess In lstProcesses
                If Not objProcess.HasExited Then objProcess.Kill()
            Next
        End If
        objExpressDatabase.Close()
        objGlobalDatabase.Close()
        If frmMain IsNot Nothing Then frmMain.Dispose()
        Try
            Directory.Delete(strFolder, True)
        Catch
        End Try
    End Sub

    Private ReadOnly objRandom As New Random()

    ' A free port with the one above it free too, in the range the TNC settings allow (2000 to
    ' 32000), apart from the pair given.
    Public Function FreePort(Optional intTaken As Integer = 0) As Integer
        Do
            Dim intPort As Integer = objRandom.Next(20000, 31999)
            If Math.Abs(intPort - intTaken) < 2 Then Continue Do
            Dim objFirst As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, intPort)
            Dim objSecond As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, intPort + 1)
            Try
                objFirst.Start()
                objSecond.Start()
                Return intPort
            Catch ex As System.Net.Sockets.SocketException
            Finally
                objFirst.Stop()
                objSecond.Stop()
            End Try
        Loop
    End Function

    Public Function PortAnswers(intPort As Integer) As Boolean
        Try
            Using objClient As New System.Net.Sockets.TcpClient("127.0.0.1", intPort)
            End Using
            Return True
        Catch ex As System.Net.Sockets.SocketException
            Return False
        End Try
    End Function

    ' Starts stubs/<strName> under Mono with the arguments, kept in lstProcesses if one is given, its
    ' output in sbdOutput if one is given and strServer as its message server if one is given, and
    ' waits until intPort answers, unless it is 0.
    Public Function StartStandIn(strName As String, strArguments As String, intPort As Integer, lstProcesses As List(Of Diagnostics.Process), Optional sbdOutput As Text.StringBuilder = Nothing, Optional strServer As String = Nothing) As Diagnostics.Process
        Dim objInfo As New Diagnostics.ProcessStartInfo("mono", """" & Path.Combine(strStubs, strName, "bin", "Debug", strName & ".exe") & """ " & strArguments) With {.UseShellExecute = False, .RedirectStandardOutput = sbdOutput IsNot Nothing}
        If strServer IsNot Nothing Then objInfo.EnvironmentVariables("TNCHOSTS_SERVER") = strServer
        Dim objProcess As Diagnostics.Process = Diagnostics.Process.Start(objInfo)
        If sbdOutput IsNot Nothing Then
            AddHandler objProcess.OutputDataReceived, Sub(s, e)
                                                          SyncLock sbdOutput
                                                              sbdOutput.AppendLine(e.Data)
                                                          End SyncLock
                                                      End Sub
            objProcess.BeginOutputReadLine()
        End If
        If lstProcesses IsNot Nothing Then lstProcesses.Add(objProcess)
        If intPort <> 0 Then Assert.True(WaitFor(Function() PortAnswers(intPort), 30), strName & " did not start")
        Return objProcess
    End Function

    ' The main window of a session test, never shown; propagation data is current, so the poll
    ' timers ask no question.
    Public Function NewSessionMain() As Main
        objUsageStats = New UsageStats
        objMain = New Main
        File.WriteAllText(strDataDirectory & "SOLRITRA Path Indices.dat", "")
        File.WriteAllText(strDataDirectory & "Path Quality.csv", "")
        dttLastPropUpdateDeclined = Date.UtcNow
        Return objMain
    End Function
End Module

''' <summary>
''' Answers every modal dialog shown on this thread: enters strFileName and presses its Import,
''' Export, Next, OK, Update or Generate button, or presses a message box's button strButton (closes
''' it if strButton is Nothing or it has no such button), keeping its text in lstShown and its title
''' in lstTitles. A dialog still open after its button was pressed is closed.
''' </summary>
Public Class ModalAnswerer
    Implements IDisposable

    Public ReadOnly lstShown As New List(Of String)
    Public ReadOnly lstTitles As New List(Of String)
    Public strFileName As String = ""
    Private ReadOnly strButton As String
    Private ReadOnly lstAnswered As New HashSet(Of System.Windows.Forms.Form)
    Private WithEvents tmrAnswer As New System.Windows.Forms.Timer With {.Interval = 100}

    Public Sub New(Optional strButton As String = "OK")
        Me.strButton = strButton
        tmrAnswer.Start()
    End Sub

    Private Sub tmrAnswer_Tick(sender As Object, e As EventArgs) Handles tmrAnswer.Tick
        For Each objForm As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList
            If Not objForm.Modal Then Continue For
            ' A dialog that stays open after its button was pressed is closed
            If lstAnswered.Contains(objForm) Then
                objForm.Close()
                Continue For
            End If
            Dim objButtons() As System.Windows.Forms.Control = AllControls(objForm).Where(Function(c) TypeOf c Is System.Windows.Forms.Button AndAlso
                ({"btnImport", "btnExport", "btnNext", "lblOK", "BtnUpdate", "btnGenerateFile"}.Contains(c.Name) OrElse c.Text = "Import" OrElse c.Text = "Update")).ToArray
            If objButtons.Length > 0 Then
                For Each objText As System.Windows.Forms.Control In {"txtFileName", "txtCSVFile", "txtKMLFile"}.SelectMany(Function(n) objForm.Controls.Find(n, True))
                    objText.Text = strFileName
                Next
                lstAnswered.Add(objForm)
                ' Pressed after this tick, so a message box the button shows is answered too
                Dim objButton As System.Windows.Forms.Button = DirectCast(objButtons(0), System.Windows.Forms.Button)
                objForm.BeginInvoke(New Action(AddressOf objButton.PerformClick))
            Else
                Dim objText As Reflection.FieldInfo = objForm.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                lstShown.Add(If(objText Is Nothing, objForm.Text, CStr(objText.GetValue(objForm))))
                lstTitles.Add(objForm.Text)
                Dim objOK As System.Windows.Forms.Button = AllControls(objForm).OfType(Of System.Windows.Forms.Button).FirstOrDefault(Function(b) b.Text = strButton)
                If objOK Is Nothing Then
                    objForm.Close()
                Else
                    lstAnswered.Add(objForm)
                    objForm.BeginInvoke(New Action(AddressOf objOK.PerformClick))
                End If
            End If
        Next
    End Sub

    Private Function AllControls(objParent As System.Windows.Forms.Control) As IEnumerable(Of System.Windows.Forms.Control)
        Return objParent.Controls.Cast(Of System.Windows.Forms.Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        tmrAnswer.Dispose()
    End Sub
End Class
