' Sets up the application framework, then funnels unhandled exceptions from three sources (the
' framework's own event, the AppDomain and unobserved tasks) into one reporter. The reporter
' appends a full entry to a log file, then sends a shortened stack summary through
' Globals.ReportException. The two steps sit in separate Try blocks, so a failure in one does not
' stop the other. Network availability changes are logged as well.
Namespace My
Partial Friend Class MyApplication

    Public Sub New()
        MyBase.New(ApplicationServices.AuthenticationMode.Windows)
        Me.IsSingleInstance = False
        Me.EnableVisualStyles = True
        Me.SaveMySettingsOnExit = False
        ' The process ends when the main form closes, even if other forms are still open.
        Me.ShutdownStyle = ApplicationServices.ShutdownMode.AfterMainFormCloses
    End Sub

    Protected Overrides Sub OnCreateMainForm()
        Me.MainForm = My.Forms.Main
    End Sub

    '============================================================================================================================================

    Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
        ' These handlers cover exceptions outside the framework's UnhandledException event, such
        ' as those on other threads and in tasks nobody awaited.
        AddHandler System.AppDomain.CurrentDomain.UnhandledException, AddressOf OnDomainUnhandled
        AddHandler System.Threading.Tasks.TaskScheduler.UnobservedTaskException, AddressOf OnUnobservedTask
    End Sub

    '============================================================================================================================================

    Private Sub MyUnhandledException(ByVal s As Object, ByVal e As ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
        ReportUnhandledException(s, e.Exception, "MyUnhandledException")
    End Sub

    Private Sub OnDomainUnhandled(ByVal s As Object, ByVal e As System.UnhandledExceptionEventArgs)
        ' If ExceptionObject is not an Exception, ex is Nothing. Both reporting steps then throw
        ' inside their own Try blocks, and nothing is recorded.
        Dim ex As Exception = TryCast(e.ExceptionObject, Exception)
        ' After reporting, End stops the process at once.
        ReportUnhandledException(s, ex, "OnDomainUnhandled")
        End
    End Sub

    Private Sub OnUnobservedTask(ByVal s As Object, ByVal e As System.Threading.Tasks.UnobservedTaskExceptionEventArgs)
        ReportUnhandledException(s, e.Exception, "OnUnobservedTask")
        ' Marking the exception observed keeps it from being escalated by the task scheduler.
        e.SetObserved()
    End Sub

    Private Sub ReportUnhandledException(ByVal s As Object, ByVal e As Exception, ByVal strType As String)
        Dim strApp As String = "SOLRITRA_Express."

        Try
            Dim str1 As String
            ' If any part is Nothing, such as TargetSite, the concatenation throws and the file
            ' write is skipped.
            str1 = TimestampEx() & " [" & Globals.MySID & "] " & s.ToString & ": " & vbCrLf &
            e.Message.Trim & vbCrLf &
            e.StackTrace & vbCrLf &
            e.TargetSite.ToString & vbCrLf
            My.Computer.FileSystem.WriteAllText(Globals.strLogsDirectory & "Unhandled Exceptions.log", str1, True)
        Catch : End Try

        Try
            Dim StackLine, StartParen, EndParen As Integer

            Dim strStack As String = e.StackTrace.Replace(vbCrLf, "$").Replace("   at ", " ")
            ' Get rid of overload info in parentheses
            For I As Integer = 1 To 100
                ' Removes up to 100 parenthesised parameter lists. For example, "A(Int32 x)$ B()"
                ' becomes "A$ B".
                StartParen = strStack.IndexOf("("c)
                If StartParen < 0 Then Exit For
                EndParen = strStack.IndexOf(")"c, StartParen)
                If EndParen < 0 Then Exit For
                strStack = strStack.Substring(0, StartParen) & strStack.Substring(EndParen + 1)
            Next
            strStack = strStack.Replace("  ", " ").Trim
            ' Remove the top lines caused by handling error, if we can
            StackLine = strStack.IndexOf(strApp)
            ' A match at position 0 already starts at the first application frame. A match later
            ' on drops the frames above it.
            If StackLine > 0 Then strStack = strStack.Substring(StackLine)
            ' Shortens the namespace prefixes so more frames fit within the 400-character limit.
            strStack = strStack.Replace(strApp, "RE.").Replace("System.Windows.Forms.", "SWF.")
            ' Limit to 400 characters
            If strStack.Length > 400 Then strStack = strStack.Substring(0, 400)

            ' The strType tag shows which handler caught the exception.
            Globals.ReportException("UnhandledException", e.Message & " (" & strType & ")", strStack)
        Catch
        End Try
    End Sub

    '============================================================================================================================================

    Private Sub MyNetworkAvailabilityChanged(ByVal s As Object, ByVal e As Devices.NetworkAvailableEventArgs) Handles Me.NetworkAvailabilityChanged
        Try
            EventsLog("*** Application event network available = " & e.IsNetworkAvailable.ToString, True)
            ' The call is skipped when the interop object is Nothing, and any failure is
            ' swallowed.
            If objSELSALORInterop IsNot Nothing Then objSELSALORInterop.ClearInternetCheckTime()
        Catch
        End Try
    End Sub

End Class
End Namespace
