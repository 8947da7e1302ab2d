Option Compare Text

Namespace My
    Partial Friend Class MyApplication

        ''' <summary>
        ''' Allows several copies to run at once, does not save My.Settings on exit, and ends the
        ''' application when the main form closes rather than when the last form closes.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerStepThrough()>
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.SaveMySettingsOnExit = False
            Me.ShutdownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        <Global.System.Diagnostics.DebuggerStepThrough()>
        Protected Overrides Sub OnCreateMainForm()
            ' The main form is the default instance from My.Forms.
            Me.MainForm = My.Forms.Main
        End Sub

        ''' <summary>
        ''' These handlers are registered only at Startup. They cover what the UnhandledException
        ''' event below cannot reach: exceptions raised at the AppDomain level, and task exceptions
        ''' that nobody observed.
        ''' </summary>
        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnDomainUnhandled
            AddHandler System.Threading.Tasks.TaskScheduler.UnobservedTaskException, AddressOf OnUnobservedTask
        End Sub

        ''' <summary>
        ''' Thread aborts and the spell-checker fault set ExitApplication to False so the
        ''' application keeps running. Every other exception is reported and then left at its
        ''' default, which closes the application.
        ''' </summary>
        Private Sub MyUnhandledException(ByVal s As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException

            If IsThreadAbortException(e.Exception) Then
                e.ExitApplication = False
                Exit Sub
            End If

            If IsNetSpellOptionVersionInfoException(e.Exception) Then
                e.ExitApplication = False
                Exit Sub
            End If

            ReportUnhandledException(s, e.Exception, "MyUnhandledException")

        End Sub

        ' NetSpell's OptionForm fails reading file version info on current .NET/filesystem behavior.
        ' Treat that specific startup exception as non-fatal so the app can still open.
        Private Function IsNetSpellOptionVersionInfoException(ByVal ex As Exception) As Boolean

            ' An exception that was never thrown has no stack trace, so it can never match.
            If ex Is Nothing Then Return False
            If ex.StackTrace Is Nothing Then Return False

            ' Both conditions must hold: the OptionForm_Load frame and one of the two version-info
            ' frames. A fault in OptionForm_Load that does not come from reading version info is
            ' still treated as fatal.
            Return ex.StackTrace.IndexOf("NetSpell.SpellChecker.Forms.OptionForm.OptionForm_Load", StringComparison.Ordinal) >= 0 AndAlso
                (ex.StackTrace.IndexOf("System.Diagnostics.FileVersionInfo.GetVersionInfo", StringComparison.Ordinal) >= 0 OrElse
                    ex.StackTrace.IndexOf("System.Diagnostics.ProcessModule.get_FileVersionInfo", StringComparison.Ordinal) >= 0)

        End Function

        Private Sub OnDomainUnhandled(ByVal s As Object, ByVal e As System.UnhandledExceptionEventArgs)

            ' The exception object here need not be an Exception, in which case TryCast yields
            ' Nothing.
            Dim ex As Exception = TryCast(e.ExceptionObject, Exception)

            If IsThreadAbortException(ex) Then
                Exit Sub
            End If

            ' The End statement after the report stops the process at once, without running the
            ' normal shutdown.
            ReportUnhandledException(s, ex, "OnDomainUnhandled")

            End

        End Sub

        Private Sub OnUnobservedTask(ByVal s As Object, ByVal e As System.Threading.Tasks.UnobservedTaskExceptionEventArgs)

            If e IsNot Nothing Then
                ' Marking the exception observed discards it silently, with no log entry and no
                ' report.
                e.SetObserved()
            End If

        End Sub

        ''' <summary>
        ''' The log write and the one-line report sit in separate Try blocks. If writing the log
        ''' fails, the report is still attempted, and no failure in either stage ever leaves this
        ''' handler.
        ''' </summary>
        Private Sub ReportUnhandledException(ByVal s As Object, ByVal e As Exception, ByVal strType As String)

            If IsThreadAbortException(e) Then
                Exit Sub
            End If

            Dim strMySection = "SOLRITRA_Express."

            Try
                Dim strExDesc As String = TimestampEx() & " [" & MySID & "] " & s.ToString() & ": " & vbCrLf & e.ToString() & vbCrLf & e.TargetSite.ToString() & vbCrLf
                ' The third argument, True, appends to the log file, so it builds up across
                ' crashes.
                My.Computer.FileSystem.WriteAllText(strLogsDirectory & "Unhandled Exceptions.log", strExDesc, True)
            Catch

            End Try

            ' Send a report of this exception to the developers
            ' It shows the code that failed so we can correct the error
            Try
                Dim strShortLine As String = ""
                Dim strStackTrace As String = GetExceptionStackTrace(e)
                If strStackTrace <> "" Then
                    ' Frames become "$"-separated. For example, "   at A.B(Int32 x)" followed by "
                    ' at C.D()" becomes " A.B(Int32 x)$ C.D()".
                    strShortLine = strStackTrace.Replace(vbCrLf, "$").Replace("   at ", " ")
                End If

                ' Remove any parameter lists or line numbers for readability
                For i = 1 To 100
                    ' Each pass removes the first "(...)" group, so the example becomes " A.B$
                    ' C.D" after two passes. The loop stops after 100 passes, so any groups beyond
                    ' that stay in the line.
                    Dim ptr2 As Integer = strShortLine.IndexOf("("c)
                    If ptr2 < 0 Then Exit For
                    Dim ptr1 As Integer = strShortLine.IndexOf(")"c, ptr2)
                    If ptr1 < 0 Then Exit For
                    strShortLine = strShortLine.Substring(0, ptr2) & strShortLine.Substring(ptr1 + 1)
                Next

                ' A single Replace pass turns three spaces into two, so not every run of spaces
                ' ends up as one.
                strShortLine = strShortLine.Replace("  ", " ").Trim()

                ' Shorten everything before the section name of this program
                Dim found As Integer = strShortLine.IndexOf(strMySection)
                ' The test is found > 0 and not >= 0, because at position 0 there is nothing to
                ' cut. When the section name does appear, every framework frame before it is
                ' dropped.
                If found > 0 Then
                    strShortLine = strShortLine.Substring(found)
                End If

                strShortLine = strShortLine.Replace(strMySection, "RE.").Replace("System.Windows.Forms.", "SWF.")

                ' Generate a one line message
                Dim exMsg As Exception = e
                ' Messages are joined from the outermost exception to the innermost, and blank
                ' inner messages are skipped. For example, "Failed" wrapping "Timeout" gives
                ' "Failed$Timeout".
                Dim strShortMessage As String = exMsg.Message.Trim()
                While Not IsNothing(exMsg.InnerException)
                    exMsg = exMsg.InnerException
                    If Not String.IsNullOrWhiteSpace(exMsg.Message) Then
                        strShortMessage &= "$" & exMsg.Message.Trim()
                    End If
                End While
                strShortMessage = strShortMessage.Trim().Replace(vbCrLf, "$")

                ' Only the stack line is capped at 700 characters; the message text is sent at
                ' full length.
                If strShortLine.Length > 700 Then
                    strShortLine = strShortLine.Substring(0, 700)
                End If

                ' The serial-port diagnostic is given the full stack trace, not the shortened
                ' line. The handler name passed in strType shows which hook caught the exception.
                ReportGeneralException(True, "UnhandledException", strShortMessage & SerialPortExceptionDiagnostic(strStackTrace) & " Closing=" & blnProgramClosing.ToString() & " Session=" & ExceptionSessionDescription() & " (" & strType & ") [env] " & GetRuntimeEnvironmentInfo(), strShortLine, "")
            Catch

            End Try

        End Sub

        Private Sub MyNetworkAvailabilityChanged(sender As Object, e As Microsoft.VisualBasic.Devices.NetworkAvailableEventArgs) Handles Me.NetworkAvailabilityChanged

            Try
                ' Failures are swallowed because this runs as an application event handler.
                EventsLog("*** Application event network available = " & e.IsNetworkAvailable.ToString(), True)
                If objSELSALORInterop IsNot Nothing Then objSELSALORInterop.ClearInternetCheckTime()
            Catch

            End Try

        End Sub

        Private Function GetRuntimeEnvironmentInfo() As String

            ' Each probe has its own Try block, so one failing probe does not lose the others.
            ' Failures are recorded as "Unknown:" followed by the exception type name.
            Dim sb As New System.Text.StringBuilder()

            Try
                sb.Append("OS=" & System.Environment.OSVersion.ToString())
                sb.Append("; Is64BitOS=" & System.Environment.Is64BitOperatingSystem.ToString())
                sb.Append("; Is64BitProcess=" & System.Environment.Is64BitProcess.ToString())
            Catch

            End Try

            ' Mono runtime (if present)
            Try
                ' The type Mono.Runtime exists only when the code runs under the Mono runtime.
                Dim blnMono As Boolean = System.Type.GetType("Mono.Runtime") IsNot Nothing
                sb.Append("; MonoRuntime=" & blnMono.ToString())
            Catch ex As Exception
                sb.Append("; MonoRuntime=Unknown:" & ex.GetType().Name)
            End Try

            ' Wine registry tell-tales on Windows hosts
            Try
                ' A Software\Wine key under either the current-user hive or the local-machine hive
                ' counts as a sign of Wine.
                Dim blnWineRegistry As Boolean = False
                Using keyCU As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Wine")
                    blnWineRegistry = keyCU IsNot Nothing
                End Using
                If Not blnWineRegistry Then
                    Using keyLM As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Wine")
                        blnWineRegistry = keyLM IsNot Nothing
                    End Using
                End If
                sb.Append("; WineRegistry=" & blnWineRegistry.ToString())
            Catch ex As Exception
                sb.Append("; WineRegistry=Unknown:" & ex.GetType().Name)
            End Try

            ' WMI-based VM hints (best effort)
            Try
                Using search As New Management.ManagementObjectSearcher("SELECT Manufacturer, Model, HypervisorPresent FROM Win32_ComputerSystem")
                    For Each obj As Management.ManagementObject In search.Get()
                        Dim strManufacturer As String = SafeWmiString(obj, "Manufacturer")
                        Dim strModel As String = SafeWmiString(obj, "Model")
                        Dim strHypervisorPresent As String = SafeWmiString(obj, "HypervisorPresent")
                        ' The text is lowercased because Contains is case-sensitive. For example,
                        ' Manufacturer "VMware, Inc." gives "vmware, inc. ...", which matches
                        ' "vmware", so VMHint is True.
                        Dim strHardwareContext As String = (strManufacturer & " " & strModel).ToLowerInvariant()
                        Dim blnVMHint As Boolean = strHardwareContext.Contains("vmware") OrElse
                            strHardwareContext.Contains("virtualbox") OrElse
                            strHardwareContext.Contains("qemu") OrElse
                            strHardwareContext.Contains("kvm") OrElse
                            strHardwareContext.Contains("xen") OrElse
                            strHardwareContext.Contains("parallels") OrElse
                            strHardwareContext.Contains("hyper-v") OrElse
                            strHardwareContext.Contains("virtual machine") OrElse
                            strHardwareContext.Contains("bochs") OrElse
                            strHardwareContext.Contains("wine") OrElse
                            strHardwareContext.Contains("codeweavers") OrElse
                            strHardwareContext.Contains("crossover")
                        sb.Append("; Manufacturer=" & strManufacturer)
                        sb.Append("; Model=" & strModel)
                        sb.Append("; HypervisorPresent=" & strHypervisorPresent)
                        sb.Append("; VMHint=" & blnVMHint.ToString())
                        ' Only the first Win32_ComputerSystem object is used. If the query throws,
                        ' no Manufacturer or Model fields appear in the result at all.
                        Exit For
                    Next
                End Using
            Catch ex As Exception
                sb.Append("; WMI=Unknown:" & ex.GetType().Name)
            End Try

            Return sb.ToString()

        End Function

        Private Function SafeWmiString(ByVal obj As Management.ManagementObject, ByVal strName As String) As String

            Try
                ' A missing or null property yields "". Any exception from the indexer is also
                ' turned into "", so one unreadable field never aborts the WMI block.
                If obj Is Nothing OrElse obj(strName) Is Nothing Then Return ""
                Return obj(strName).ToString().Trim()
            Catch
                Return ""
            End Try

        End Function

    End Class
End Namespace
