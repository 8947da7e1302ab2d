Option Compare Text

Imports System.IO
Imports System.Text
Imports System.Net

''' <summary>
''' Fetches the node's sysinfo JSON once per action, checks every advertised service, and only then
''' replaces MeshNodes.txt. The file holds one record per line, with fields separated by "|":
''' name|host|port|link. Because of Option Compare Text, "=" string comparisons in this class ignore
''' case.
''' </summary>
Public Class DialogUpdateMeshNodes

    Private blnCancelUpdate As Boolean = False
    ''' <summary>
    ''' Rebuilt from empty on each update run; it holds the candidate entries in the order the node
    ''' advertised them.
    ''' </summary>
    Private lstMeshNodes As List(Of TortatraServiceClasses.MeshNodeEntry)
    ' The cap applies to the complete response body.
    Private Const intMaximumMeshResponseCharacters As Integer = 8388608
    ' The file limit is checked against the exact UTF-8 byte count of the output text.
    Private Const intMaximumMeshFileBytes As Integer = 8388608
    ''' <summary>
    ''' Applies to the raw advertised list before any per-service work. The saved limit applies only
    ''' to unique services that pass the filters.
    ''' </summary>
    Private Const intMaximumAdvertisedServices As Integer = 25000
    Private Const intMaximumSavedServices As Integer = 5000
    ''' <summary>
    ''' These limits bound each field that is written into a MeshNodes.txt record.
    ''' </summary>
    Private Const intMaximumServiceNameLength As Integer = 256
    Private Const intMaximumMeshHostLength As Integer = 255
    Private Const intMaximumServiceLinkLength As Integer = 2048
    ''' <summary>
    ''' The filter count, single-filter length and whole-string length are all enforced by
    ''' ValidateMeshFilters.
    ''' </summary>
    Private Const intMaximumFilterCount As Integer = 32
    Private Const intMaximumFilterLength As Integer = 64
    Private Const intMaximumFiltersLength As Integer = 512
    ''' <summary>
    ''' The download loop runs for intRedirect 0 To 3, so it makes at most four requests: the
    ''' original request plus three redirects.
    ''' </summary>
    Private Const intMaximumRedirects As Integer = 3
    ''' <summary>
    ''' Each request gets the smaller of this value and the time left in the 60-second overall
    ''' budget, which is measured from the first request.
    ''' </summary>
    Private Const intRequestTimeoutMilliseconds As Integer = 30000
    Private Const intOverallRequestTimeoutMilliseconds As Integer = 60000

    Private Sub DialogUpdateMeshNodes_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Both fields fall back to the defaults shown here when they have no saved value.
        Me.txtMasterNode.Text = objINIFile.GetString(CallsignAndQualifier, "Mesh Master Node", "localnode.local.mesh")
        Dim strFilters As String = objINIFile.GetString(CallsignAndQualifier, "Mesh Tortatra Filters", "TORTATRA;POST OFFICE")
        ' SaveSettings stores an empty filter string as "(none)". This line turns it back into an
        ' empty box, which means "no filtering".
        If strFilters = "(none)" Then strFilters = ""
        Me.txtTortatraFilters.Text = strFilters
    End Sub

    ''' <summary>
    ''' Runs the steps in a fixed order: validate filters, save settings, download, parse, cap the
    ''' service count, build and dedupe the candidates, serialize, check the size, and write. Any
    ''' rejection before the write returns early, so the old file stays as it was.
    ''' </summary>
    Private Sub btnUpdateNodes_Click(sender As Object, e As EventArgs) Handles btnUpdateNodes.Click

        Dim strError As String = ""
        Dim lstFilters As List(Of String) = Nothing
        If Not ValidateMeshFilters(txtTortatraFilters.Text.Trim, lstFilters, strError) Then
            MessageBox.Show(strError, "Invalid MESH filters", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        Cursor = Cursors.WaitCursor
        SetStatus("Getting list of nodes")
        ' Settings are saved before the download, so the typed node and filters persist even if
        ' the node cannot be reached.
        SaveSettings()
        Dim strDownloadError As String = ""
        ' Both this action and btnViewJson_Click request the same URL.
        Dim strJson As String = DownloadMeshServicesJson("http://" & txtMasterNode.Text.Trim & ":8080/cgi-bin/sysinfo.json?services=1", strDownloadError)
        If String.IsNullOrWhiteSpace(strJson) Then
            Cursor = Cursors.Default
            SetStatus("Unable to get info from master node")
            MessageBox.Show("Unable to get info from master node " + txtMasterNode.Text.Trim + vbCrLf + strDownloadError + vbCrLf + "Your computer must be connected to an AREDN MESH node.", "Error getting master node info", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        Dim objParseJson As New ParseMESHjson
        ' A Nothing result means parsing failed; the parser's LastError holds the reason.
        Dim objSysinfo As SysInfoDocument = objParseJson.ParseSysinfoJson(strJson)
        If objSysinfo Is Nothing Then
            Cursor = Cursors.Default
            MessageBox.Show("Error processing system info: " + objParseJson.LastError, "Parsing error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' This is checked on the raw count so that an oversized advertisement is rejected before
        ' any per-service validation runs.
        If objSysinfo.Services.Count > intMaximumAdvertisedServices Then
            RejectMeshUpdate("The MESH node advertised more than " & intMaximumAdvertisedServices.ToString & " services.  The existing MESH node list was not changed.")
            Return
        End If

        ' Build the candidate list first. Existing rows are replaced only after every advertised service validates.
        lstMeshNodes = New List(Of TortatraServiceClasses.MeshNodeEntry)
        Dim setSOLRITRARelayServices As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each objService As Service In objSysinfo.Services
            ' A null entry rejects the whole update, while an entry that only lacks a name or a
            ' link is skipped below.
            If objService Is Nothing Then
                RejectMeshUpdate("The MESH node advertised an invalid empty service.  The existing MESH node list was not changed.")
                Return
            End If

            If objService.Link IsNot Nothing AndAlso objService.Link <> "" AndAlso objService.Name IsNot Nothing AndAlso objService.Name <> "" Then
                Dim blnInclude As Boolean = False
                Dim objMeshEntry As TortatraServiceClasses.MeshNodeEntry = Nothing

                ' A single invalid service aborts the update instead of being dropped, so the file
                ' is never a partial list.
                If Not TryCreateMeshEntry(objService, objMeshEntry, strError) Then
                    RejectMeshUpdate(strError & "  The existing MESH node list was not changed.")
                    Return
                End If

                ' Because of Option Compare Text, this is a case-insensitive text comparison. A
                ' service on the relay port stays included even if no filter matches, because the
                ' filter loop below only ever sets blnInclude to True.
                If objMeshEntry.port = strSOLRITRARelayPort Then blnInclude = True

                ' An empty filter list includes every service that reaches this point.
                If lstFilters.Count = 0 Then
                    blnInclude = True
                Else
                    For Each strFilter As String In lstFilters
                        ' This is a substring match that ignores case. For example, the filter
                        ' "POST OFFICE" matches "KX0 Post Office". A name that also contains "not
                        ' in svc" does not match any filter.
                        If objService.Name.IndexOf(strFilter, StringComparison.OrdinalIgnoreCase) >= 0 AndAlso objService.Name.IndexOf("not in svc", StringComparison.OrdinalIgnoreCase) < 0 Then
                            blnInclude = True
                            Exit For
                        End If
                    Next
                End If

                If blnInclude Then
                    ' Ensure each service appears only once in the file.
                    Dim strServiceKey As String = objMeshEntry.ServiceName & "|" & objMeshEntry.ip & "|" & objMeshEntry.port
                    ' HashSet.Add returns False for a key already present. The key comparer
                    ' ignores case, so "A|h|8772" and "a|H|8772" count as one service, and the
                    ' first one seen is kept.
                    If setSOLRITRARelayServices.Add(strServiceKey) Then
                        lstMeshNodes.Add(objMeshEntry)
                        ' The check comes after the add, so 5000 entries are accepted and the
                        ' 5001st unique match rejects the update.
                        If lstMeshNodes.Count > intMaximumSavedServices Then
                            RejectMeshUpdate("More than " & intMaximumSavedServices.ToString & " matching MESH services were found.  Narrow the filters and try again.  The existing MESH node list was not changed.")
                            Return
                        End If
                    End If
                End If
            End If
        Next

        ' Serialize the validated candidate list before touching the existing MeshNodes file.
        Dim objFileText As New StringBuilder
        For Each objMeshNode As TortatraServiceClasses.MeshNodeEntry In lstMeshNodes
            objFileText.AppendLine(objMeshNode.ServiceName & "|" & objMeshNode.ip & "|" & objMeshNode.port & "|" & objMeshNode.ServiceLink)
        Next
        Dim strMeshFileText As String = objFileText.ToString
        ' The limit counts UTF-8 bytes, not characters; non-ASCII characters in names or links
        ' take more than one byte each.
        If Encoding.UTF8.GetByteCount(strMeshFileText) > intMaximumMeshFileBytes Then
            RejectMeshUpdate("The resulting MESH node list is larger than 8 MiB.  Narrow the filters and try again.  The existing MESH node list was not changed.")
            Return
        End If

        Try
            ' strDataDirectory is used as a prefix, so it is expected to end with a path
            ' separator. A write exception is logged with Exceptions and then shown to the user.
            File.WriteAllText(strDataDirectory + "MeshNodes.txt", strMeshFileText)
        Catch ex As Exception
            Cursor = Cursors.Default
            Exceptions("Exception writing to file " + strDataDirectory + "MeshNodes.txt " + Err.Description, True)
            MessageBox.Show("Exception writing to file " + strDataDirectory + "MeshNodes.txt " + Err.Description, "File write error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try

        Cursor = Cursors.Default
        ' Zero matches still writes an empty file, which replaces any earlier list.
        If lstMeshNodes.Count = 0 Then
            SetStatus("No MESH advertised services for Tortatra")
            MessageBox.Show("No MESH advertised services for Tortatra post office servers were found.  Check your filters and the advertised services on the MESH nodes.")
        Else
            SetStatus(lstMeshNodes.Count.ToString + " advertised MESH services for Tortatra")
            MessageBox.Show("Found " + lstMeshNodes.Count.ToString + " advertised MESH services for Tortatra post offices." + vbCrLf + "Exit to the screen where you can select the service to add to your favorite post office server list.", "Successfully updated node list", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Returns the full body on success. On any failure it returns Nothing and sets strError, which
    ''' callers show to the user.
    ''' </summary>
    Private Function DownloadMeshServicesJson(strUrl As String, ByRef strError As String) As String

        ' Download the complete response first so request limits are enforced before parsing.
        strError = ""
        Dim uriRequest As Uri = Nothing
        ' Only absolute http URLs are accepted; https and relative strings are refused.
        If Not Uri.TryCreate(strUrl, UriKind.Absolute, uriRequest) OrElse Not uriRequest.Scheme.Equals(Uri.UriSchemeHttp, StringComparison.OrdinalIgnoreCase) Then
            strError = "The MESH service URL is invalid."
            Return Nothing
        End If

        ' The starting host is fixed here, and every redirect must stay on it.
        Dim strMeshHost As String = uriRequest.Host
        Dim stpRequestTime As Stopwatch = Stopwatch.StartNew()

        ' Redirects are followed only inside the requested MESH host and are bounded explicitly.
        Try
            For intRedirect As Integer = 0 To intMaximumRedirects
                ' Example: if 45 s have already passed across earlier redirects, 15000 ms remain,
                ' so both timeouts below become min(30000, 15000) = 15000.
                Dim lngRequestTimeout As Long = intOverallRequestTimeoutMilliseconds - stpRequestTime.ElapsedMilliseconds
                If lngRequestTimeout <= 0 Then
                    strError = "The MESH response did not complete within 60 seconds."
                    Return Nothing
                End If

                Dim objWebRequest As HttpWebRequest = CType(WebRequest.Create(uriRequest), HttpWebRequest)
                objWebRequest.Method = "GET"
                ' Redirects are handled by hand below, so each hop can be checked against the host
                ' and the hop limit.
                objWebRequest.AllowAutoRedirect = False
                objWebRequest.Timeout = CInt(Math.Min(intRequestTimeoutMilliseconds, lngRequestTimeout))
                objWebRequest.ReadWriteTimeout = CInt(Math.Min(intRequestTimeoutMilliseconds, lngRequestTimeout))

                Using objHTTPresult As HttpWebResponse = CType(objWebRequest.GetResponse(), HttpWebResponse)
                    ' Getting headers can take most of the per-request timeout, so the overall
                    ' budget is checked again once the response arrives.
                    If stpRequestTime.ElapsedMilliseconds > intOverallRequestTimeoutMilliseconds Then
                        strError = "The MESH response did not complete within 60 seconds."
                        Return Nothing
                    End If

                    Dim intHTTPstatus As Integer = CInt(objHTTPresult.StatusCode)
                    If intHTTPstatus >= 300 AndAlso intHTTPstatus <= 399 Then
                        ' On the fourth response (intRedirect = 3), another redirect is treated as
                        ' an error instead of a fifth request.
                        If intRedirect >= intMaximumRedirects Then
                            strError = "The MESH node returned too many redirects."
                            Return Nothing
                        End If

                        Dim strLocation As String = objHTTPresult.Headers(HttpResponseHeader.Location)
                        Dim uriRedirect As Uri = Nothing
                        ' A relative Location such as "/cgi-bin/sysinfo.json" is resolved against
                        ' the current URI. The result must still be http and must be on the
                        ' original host, compared without regard to case.
                        If String.IsNullOrWhiteSpace(strLocation) OrElse Not Uri.TryCreate(uriRequest, strLocation, uriRedirect) OrElse Not uriRedirect.Scheme.Equals(Uri.UriSchemeHttp, StringComparison.OrdinalIgnoreCase) OrElse Not uriRedirect.Host.Equals(strMeshHost, StringComparison.OrdinalIgnoreCase) Then
                            strError = "The MESH node attempted an invalid redirect or a redirect to another host."
                            Return Nothing
                        End If

                        uriRequest = uriRedirect
                        Continue For
                    End If

                    ' Error statuses that GetResponse throws as WebException are reported by the
                    ' handler at the end instead.
                    If intHTTPstatus < 200 OrElse intHTTPstatus > 299 Then
                        strError = "The MESH node returned HTTP status " & intHTTPstatus.ToString & "."
                        Return Nothing
                    End If

                    ' ContentLength is -1 when the server sends no length, so this early check
                    ' passes and the read loop below enforces the cap.
                    If objHTTPresult.ContentLength > intMaximumMeshResponseCharacters Then
                        strError = "The MESH response is larger than the 8 MiB limit."
                        Return Nothing
                    End If

                    ' StreamReader decodes the body as text, so the cap is counted in characters
                    ' rather than bytes.
                    Using objReader As New StreamReader(objHTTPresult.GetResponseStream)
                        Dim sbJson As New StringBuilder
                        Dim buffer(4095) As Char
                        Do
                            Dim intCharactersRead As Integer = objReader.Read(buffer, 0, buffer.Length)
                            If intCharactersRead = 0 Then
                                Return sbJson.ToString
                            End If
                            ' The check is written as a subtraction so the addition cannot
                            ' overflow. Example: with 8388000 characters buffered and 4096 just
                            ' read, 8388000 > 8388608 - 4096 = 8384512, so the response is
                            ' rejected.
                            If sbJson.Length > intMaximumMeshResponseCharacters - intCharactersRead Then
                                strError = "The MESH response is larger than the 8 MiB limit."
                                Return Nothing
                            End If
                            sbJson.Append(buffer, 0, intCharactersRead)

                            ' The time budget is rechecked after every chunk, so a slow trickle of
                            ' data still stops at 60 seconds.
                            If stpRequestTime.ElapsedMilliseconds > intOverallRequestTimeoutMilliseconds Then
                                strError = "The MESH response did not complete within 60 seconds."
                                Return Nothing
                            End If
                        Loop
                    End Using
                End Using
            Next

            strError = "The MESH node returned too many redirects."
        Catch ex As System.Net.WebException
            strError = "Web exception: " & ex.Message
        Catch ex As IOException
            strError = "Error reading the MESH response: " & ex.Message
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' On success, lstFilters holds the trimmed, nonempty filters in the order they were typed. On
    ''' failure it returns False with strError set.
    ''' </summary>
    Private Function ValidateMeshFilters(strFilters As String, ByRef lstFilters As List(Of String), ByRef strError As String) As Boolean

        ' Empty filters mean include all locally validated Tortatra services.
        lstFilters = New List(Of String)
        strError = ""

        ' The total length is checked on the whole string before it is split, so even a string
        ' made mostly of separators is bounded.
        If strFilters.Length > intMaximumFiltersLength Then
            strError = "MESH filters may not exceed " & intMaximumFiltersLength.ToString & " characters."
            Return False
        End If

        ' Empty fields are skipped. For example, "TORTATRA;;POST OFFICE;" yields two filters.
        Dim strFields() As String = strFilters.Split(";"c)
        For intField As Integer = 0 To strFields.Length - 1
            Dim strFilter As String = strFields(intField).Trim
            If strFilter.Length = 0 Then Continue For

            ' Validate every nonempty filter independently.
            If strFilter.Length > intMaximumFilterLength Then
                strError = "Each MESH filter may not exceed " & intMaximumFilterLength.ToString & " characters."
                Return False
            End If

            lstFilters.Add(strFilter)
            ' The count is checked after each add, so the 33rd nonempty filter fails.
            If lstFilters.Count > intMaximumFilterCount Then
                strError = "No more than " & intMaximumFilterCount.ToString & " MESH filters may be specified."
                Return False
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Produces an entry only when the name, link, host and port all pass. Otherwise objMeshEntry
    ''' stays Nothing and strError explains which field failed.
    ''' </summary>
    Private Function TryCreateMeshEntry(objService As Service, ByRef objMeshEntry As TortatraServiceClasses.MeshNodeEntry, ByRef strError As String) As Boolean

        ' Validate advertised data here in order to build a complete replacement list.
        strError = ""
        objMeshEntry = Nothing
        If objService Is Nothing Then
            strError = "The MESH node advertised an invalid empty service."
            Return False
        End If

        ' The caller has already ensured that both fields are non-null and nonempty. Trimming can
        ' still leave an empty name, which is rejected below.
        Dim strServiceName As String = objService.Name.Trim
        Dim strServiceLink As String = objService.Link.Trim

        ' These fields are written in framing text and must be bounded separately from the whole document.
        If strServiceName.Length = 0 OrElse strServiceName.Length > intMaximumServiceNameLength OrElse ContainsUnsafeMeshText(strServiceName) Then
            strError = "A MESH service has an empty, oversized, or invalid name."
            Return False
        End If
        If strServiceLink.Length = 0 OrElse strServiceLink.Length > intMaximumServiceLinkLength OrElse ContainsUnsafeMeshText(strServiceLink) Then
            strError = "MESH service '" & strServiceName & "' has an empty, oversized, or invalid link."
            Return False
        End If

        Dim uriService As Uri = Nothing
        If Not Uri.TryCreate(strServiceLink, UriKind.Absolute, uriService) OrElse String.IsNullOrWhiteSpace(uriService.Host) Then
            ' A link that has a scheme but no usable host is not retried with a prefix.
            If strServiceLink.IndexOf("://", StringComparison.Ordinal) >= 0 Then
                strError = "MESH service '" & strServiceName & "' has an invalid link."
                Return False
            End If

            If Not Uri.TryCreate("http://" & strServiceLink, UriKind.Absolute, uriService) OrElse String.IsNullOrWhiteSpace(uriService.Host) Then
                strError = "MESH service '" & strServiceName & "' has an invalid link."
                Return False
            End If
        End If

        If Not String.IsNullOrEmpty(uriService.UserInfo) Then
            strError = "MESH service '" & strServiceName & "' contains unexpected user information in its link."
            Return False
        End If
        Dim strHost As String = uriService.Host
        If strHost.Length = 0 OrElse strHost.Length > intMaximumMeshHostLength OrElse ContainsUnsafeMeshText(strHost) Then
            strError = "MESH service '" & strServiceName & "' has an invalid or oversized host name."
            Return False
        End If

        ' Prefer an explicit port from the link and validate it before it is written to the table.
        Dim intPort As Integer
        If LinkHasExplicitPort(uriService) Then
            intPort = uriService.Port
            If intPort < 1 OrElse intPort > 65535 Then
                strError = "MESH service '" & strServiceName & "' has an invalid port number."
                Return False
            End If
        Else
            If Not Integer.TryParse(strSOLRITRARelayPort, intPort) OrElse intPort < 1 OrElse intPort > 65535 Then
                strError = "The configured SOLRITRA Relay port is invalid."
                Return False
            End If
        End If

        ' Append the MESH domain to DNS host names that lack it.
        If uriService.HostNameType = UriHostNameType.Dns AndAlso Not strHost.EndsWith(".local.mesh", StringComparison.OrdinalIgnoreCase) Then
            strHost &= ".local.mesh"
        End If
        ' Adding ".local.mesh" adds 11 characters, so a host that passed the earlier length check
        ' can now exceed 255.
        If strHost.Length > intMaximumMeshHostLength Then
            strError = "MESH service '" & strServiceName & "' has an oversized host name."
            Return False
        End If

        objMeshEntry = New TortatraServiceClasses.MeshNodeEntry With {
            .ServiceName = strServiceName,
            .ServiceLink = strServiceLink,
            .ip = strHost,
            .port = intPort.ToString(System.Globalization.CultureInfo.InvariantCulture)
        }

        Return True

    End Function

    ''' <summary>
    ''' Uri.Port reports the scheme default even when no port was written. Authority includes a port
    ''' only when one is shown, so the check looks for a colon there.
    ''' </summary>
    Private Function LinkHasExplicitPort(objServiceUri As Uri) As Boolean

        ' Distinguish an explicit authority port from the scheme's default port.
        Dim strAuthority As String = objServiceUri.Authority
        ' IPv6 literals contain colons inside the brackets. For them, only a colon directly after
        ' "]" counts, as in "[fd00::1]:8772".
        If strAuthority.StartsWith("[", StringComparison.Ordinal) Then
            Dim intClosingBracket As Integer = strAuthority.IndexOf("]"c)
            Return intClosingBracket >= 0 AndAlso intClosingBracket + 1 < strAuthority.Length AndAlso strAuthority(intClosingBracket + 1) = ":"c
        End If

        Return strAuthority.LastIndexOf(":"c) >= 0

    End Function

    ''' <summary>
    ''' "|" would add an extra field to a MeshNodes.txt record. Control characters such as CR or LF
    ''' would split one record into two lines.
    ''' </summary>
    Private Function ContainsUnsafeMeshText(strValue As String) As Boolean

        ' Reject the field separator and all control characters in imported service data.
        If strValue.IndexOf("|"c) >= 0 Then Return True

        For Each objCharacter As Char In strValue
            If Char.IsControl(objCharacter) Then Return True
        Next

        Return False

    End Function

    ''' <summary>
    ''' Only resets the cursor and reports the problem; it does not write the file.
    ''' </summary>
    Private Sub RejectMeshUpdate(strMessage As String)

        ' Leave the previous complete file in place when imported discovery data fails validation.
        Cursor = Cursors.Default
        SetStatus("MESH node update rejected")
        MessageBox.Show(strMessage, "Invalid MESH discovery data", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

    End Sub

    Private Sub SetStatus(strStatus As String)

        Me.txtStatus.Text = strStatus
        Me.txtStatus.Refresh()
        ' Refresh and DoEvents make the new status text paint while the download blocks the UI
        ' thread.
        Application.DoEvents()

    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click

        SaveSettings()
        Me.Close()

    End Sub

    Private Sub btnCancelUpdate_Click(sender As Object, e As EventArgs)

        blnCancelUpdate = True

    End Sub

    ''' <summary>
    ''' An empty filter box is stored as "(none)", which the Load handler turns back into an empty
    ''' string. Flush writes the settings out right away.
    ''' </summary>
    Private Sub SaveSettings()

        objINIFile.WriteString(CallsignAndQualifier, "Mesh Master Node", txtMasterNode.Text.Trim)
        Dim strFilters As String = txtTortatraFilters.Text.Trim
        If strFilters = "" Then strFilters = "(none)"
        objINIFile.WriteString(CallsignAndQualifier, "Mesh Tortatra Filters", strFilters)
        objINIFile.Flush()

    End Sub

    ''' <summary>
    ''' Saves the downloaded body exactly as received, without parsing it, to a file the user picks.
    ''' Nothing is written if the dialog is cancelled.
    ''' </summary>
    Private Sub btnViewJson_Click(sender As Object, e As EventArgs) Handles btnViewJson.Click

        ' Use the same bounded and redirect-checked download path as the list update action.
        Cursor = Cursors.WaitCursor
        Dim strerror As String = ""
        Dim strJson As String = DownloadMeshServicesJson("http://" & txtMasterNode.Text.Trim & ":8080/cgi-bin/sysinfo.json?services=1", strerror)
        Cursor = Cursors.Default
        If String.IsNullOrWhiteSpace(strJson) Then
            MessageBox.Show("Unable to get list of services." & vbCrLf & strerror & vbCrLf & "Are you connected to an AREDN node?", "Cannot get list of services", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        Dim objDialog As New System.Windows.Forms.SaveFileDialog
        objDialog.DefaultExt = ".txt"
        objDialog.FileName = "sysinfo_json.txt"
        objDialog.Title = "Specify file for AREDN system data"
        If objDialog.ShowDialog = DialogResult.OK Then
            Try
                File.WriteAllText(objDialog.FileName, strJson)
                MessageBox.Show("The json system information has been written to " & objDialog.FileName, "Success", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show("Error writing to output file: " & Err.Description, "Write error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If

    End Sub

End Class
