' Lets the user ask a mesh master node for its advertised services and keep those that match the
' configured filters or use the relay port. The kept entries are stored as MeshNodes.txt in the
' data directory. The load handler fills the master node and filter boxes from the INI section for
' the current callsign, and SaveSettings writes them back; the update and exit buttons both save
' first. The update click turns each service link into a name, host and port entry and writes the
' kept entries as pipe-separated lines. Text compare mode makes the = string tests here ignore
' case.
Option Compare Text

Imports System.IO

Public Class DialogUpdateMeshNodes

    Private blnCancelUpdate As Boolean = False
    Private lstMeshNodes As List(Of TortatraServiceClasses.MeshNodeEntry)

    Private Sub DialogUpdateMeshNodes_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Get the master node
        txtMasterNode.Text = objINIFile.GetString(CallsignAndQualifier(), "Mesh Master Node", "localnode.local.mesh")

        ' Get the Tortatra service filters
        Dim strFilters As String = objINIFile.GetString(CallsignAndQualifier(), "Mesh Tortatra Filters", "TORTATRA;POST OFFICE")
        ' (none) is the marker SaveSettings stores for an empty filter box, so a deliberately
        ' empty setting is told apart from a missing key, which yields the default filters.
        If strFilters = "(none)" Then strFilters = ""
        txtTortatraFilters.Text = strFilters

    End Sub

    Private Sub btnUpdateNodes_Click(sender As Object, e As EventArgs) Handles btnUpdateNodes.Click

        Me.Cursor = Cursors.WaitCursor

        txtStatus.Text = "Getting list of nodes"
        txtStatus.Refresh()
        ' Refresh plus DoEvents let the status text paint before the blocking request to the
        ' master node.
        Application.DoEvents()

        ' Settings are saved before the query, so the entered node and filters persist even when
        ' the query fails.
        SaveSettings()

        ' Get the information from the master node
        Dim objInfo As TortatraServiceClasses.MeshNodeServicesRecord = objSELSALORInterop.GetMeshNodeServicesRecord(txtMasterNode.Text.Trim())
        ' On failure the method returns before touching the node list or MeshNodes.txt, so any
        ' earlier file stays as it was.
        If objInfo Is Nothing Then
            Me.Cursor = Cursors.Default
            txtStatus.Text = "Unable to get info from master node"
            txtStatus.Refresh()
            MessageBox.Show("Unable to get info from master node " & txtMasterNode.Text.Trim() & vbCrLf &
                               "Your computer must be connected to an AREDN MESH node running firmware version 3.17.1.0RC1 or later.",
                    "Error getting master node info", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            txtStatus.Text = ""
            Exit Sub
        End If

        ' We have information from a Mesh node
        lstMeshNodes = New List(Of TortatraServiceClasses.MeshNodeEntry)

        ' Get a list of filters
        Dim strFilter As String = txtTortatraFilters.Text.Trim
        ' An empty entry, as after a trailing semicolon, is contained in every name and so lets
        ' any service through.
        Dim strFilters() As String = strFilter.Split(";"c)

        ' Parse the services record and get the IP address, port number, and service name for the Tortatra services
        For Each svc As TortatraServiceClasses.MeshNodeService In objInfo.services
            ' Service name, link, IP address

            Dim blnOK As Boolean = False
            Dim objNode As New TortatraServiceClasses.MeshNodeEntry
            ' Pipes in the name become underscores because the output file uses | as its field
            ' separator.
            objNode.ServiceName = svc.name.Trim().Replace("|", "_")
            objNode.ServiceLink = svc.link.Trim()
            Dim strLink As String = svc.link
            Dim intPos As Integer = strLink.IndexOf("://")
            If intPos >= 0 Then
                strLink = strLink.Substring(intPos + 3)
            End If

            ' Get the port number if it is present

            objNode.port = ""
            ' For example, node1.local.mesh:8080/path has its colon at index 16; the digit scan
            ' from index 17 stops at the slash, giving port 8080, and the host is cut to
            ' node1.local.mesh.
            intPos = strLink.IndexOf(":")
            If intPos > 0 Then
                intPos += 1
                Dim intPos2 As Integer = intPos
                While intPos2 < strLink.Length AndAlso Char.IsDigit(strLink.Chars(intPos2))
                    intPos2 += 1
                End While
                objNode.port = strLink.Substring(intPos, intPos2 - intPos)

                ' Strip off any suffix beginning with a colon
                strLink = strLink.Substring(0, intPos - 1)

                ' A service on the relay port is kept whatever its name, because the filter checks
                ' below can only set blnOK to True, never back to False.
                If objNode.port = strSOLRITRARelayPort Then
                    blnOK = True
                End If
            End If

            ' Don't change the IP address if it has the correct suffix
            intPos = strLink.IndexOf(".local.mesh")
            ' A bare host such as node1 becomes node1.local.mesh; a host already holding the
            ' suffix is left as is.
            If intPos < 0 Then strLink += ".local.mesh"
            objNode.ip = strLink

            ' If there is no port number specified, use the default
            If objNode.port = "" Or objNode.port = "0" Then objNode.port = strSOLRITRARelayPort

            ' Only take nodes with user-specified service names
            If strFilter = "" OrElse strFilters.Count = 0 Then
                ' With no filter text every service is kept.
                blnOK = True
            Else
                For Each strFilterTemp In strFilters
                    ' The name is uppercased but the filter entry is only trimmed, and a name
                    ' containing not in svc in any case is never accepted by this check.
                    If svc.name.ToUpper.Contains(strFilterTemp.Trim) AndAlso Not svc.name.ToLower.Contains("not in svc") Then blnOK = True
                Next
            End If

            If blnOK Then lstMeshNodes.Add(objNode)
        Next

        ' Save the information to a file
        Dim sbOut As New System.Text.StringBuilder
        For Each objNode As TortatraServiceClasses.MeshNodeEntry In lstMeshNodes
            sbOut.AppendLine(objNode.ServiceName & "|" & objNode.ip & "|" & objNode.port & "|" & objNode.ServiceLink)
        Next
        ' The file is overwritten on every successful query with one name|ip|port|link line per
        ' kept entry, and ends up empty when nothing matched.
        File.WriteAllText(strDataDirectory & "MeshNodes.txt", sbOut.ToString)

        Me.Cursor = Cursors.Default

        If lstMeshNodes.Count = 0 Then
            txtStatus.Text = "No MESH advertised services for Tortatra"
            MessageBox.Show("No MESH advertised services for Tortatra post office servers were found.  Check your filters and the advertised services on the MESH nodes.")
        Else
            txtStatus.Text = lstMeshNodes.Count.ToString() & " advertised MESH services for Tortatra"
            MessageBox.Show(lstMeshNodes.Count.ToString() & " advertised MESH services for Tortatra post offices were found." _
                         & vbCrLf & "Exit to the screen where you can select the service to add to your favorite post office server list.", "Success")
        End If

        ' MessageBox.Show is modal, so the status clears only after the user dismisses the
        ' message.
        txtStatus.Text = ""

    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click

        SaveSettings()

        Me.Close()

    End Sub

    Private Sub btnCancelUpdate_Click(sender As Object, e As EventArgs)
        blnCancelUpdate = True

    End Sub

    Private Sub SaveSettings()

        ' Save the master node
        objINIFile.WriteString(CallsignAndQualifier(), "Mesh Master Node", txtMasterNode.Text.Trim())

        ' Save the Tortatra filters
        Dim strFilters As String = txtTortatraFilters.Text.Trim
        ' Stores the (none) marker that the load handler turns back into an empty box.
        If strFilters = "" Then strFilters = "(none)"
        objINIFile.WriteString(CallsignAndQualifier(), "Mesh Tortatra Filters", strFilters)

        ' Flush persists the written values.
        objINIFile.Flush()

    End Sub

    Private Sub btnViewJson_Click(sender As Object, e As EventArgs) Handles btnViewJson.Click

        Me.Cursor = Cursors.WaitCursor

        Dim strJson As String = objSELSALORInterop.GetMeshNodeServicesJson(txtMasterNode.Text.Trim())

        Me.Cursor = Cursors.Default

        ' Using disposes the viewer once its modal dialog closes.
        Using frmNew As New ViewMeshServicesJson(strJson)
            frmNew.ShowDialog()
        End Using


    End Sub

End Class
