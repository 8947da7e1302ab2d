Option Compare Text

Imports System.IO

''' <summary>
''' The form works on its own object, objCurrentStation. A caller may seed it with SetStation before
''' showing the form. Load copies it into the controls, Save writes the controls back into it, and
''' GetStation hands that same object back.
''' </summary>
Public Class DialogAddTelnetStation
    Private objCurrentStation As TelnetStationClass
    Private blnMESHServer As Boolean = False
    ''' <summary>
    ''' Keyed by display name, so the combo lists nodes in sorted key order and a chosen item's text
    ''' maps back to its node.
    ''' </summary>
    Private dicNodes As SortedDictionary(Of String, TortatraServiceClasses.MeshNodeEntry) = New SortedDictionary(Of String, TortatraServiceClasses.MeshNodeEntry)
    Private Const intMaximumMeshFileBytes As Integer = 8388608
    ''' <summary>
    ''' A node file with more lines than this loads nothing and leaves the current list as it was.
    ''' </summary>
    Private Const intMaximumSavedServices As Integer = 5000
    Private Const intMaximumServiceNameLength As Integer = 256
    Private Const intMaximumMeshHostLength As Integer = 255
    Private Const intMaximumServiceLinkLength As Integer = 2048
    ''' <summary>
    ''' blnMESH fixes the mode for the dialog's lifetime; SetStation also reads it to choose the
    ''' edit title.
    ''' </summary>
    Public Sub New(ByVal blnMESH As Boolean)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        blnMESHServer = blnMESH

        If blnMESHServer Then
            ' Post office mode defaults the port to strSOLRITRARelayPort, disables the password and
            ' shows the node update button.
            objCurrentStation = New TelnetStationClass(TelnetStationType.PostOffice, B2Protocol.B2SessionType.MESH, strSOLRITRARelayPort)
            Me.Text = "Add Post Office Server"
            txtPort.Text = strSOLRITRARelayPort
            lblPassword.Enabled = False
            txtPassword.Enabled = False
            btnUpdateMeshNodes.Visible = True
            btnUpdateMeshNodes.Enabled = True

        Else
            ' P2P mode defaults the port to strTelnetListeningPort, enables the password and hides
            ' both the node update button and the outbox check box.
            objCurrentStation = New TelnetStationClass(TelnetStationType.TelnetP2P, B2Protocol.B2SessionType.P2P, strTelnetListeningPort)
            Me.Text = "Add P2P Station"
            txtPort.Text = strTelnetListeningPort
            lblPassword.Enabled = True
            txtPassword.Enabled = True
            btnUpdateMeshNodes.Enabled = False
            btnUpdateMeshNodes.Visible = False
            txtPasswordComment.Visible = True
            chkBackgroundP2PSendOutgoing.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Values are copied field by field into the dialog's own object, so btnSave_Click never writes
    ''' to objStation. Session type and default port stay as the constructor set them, and the
    ''' station type is overwritten. Call this before the form loads, because Load is what pushes
    ''' these fields into the controls.
    ''' </summary>
    Public Sub SetStation(ByVal objStation As TelnetStationClass)

        objCurrentStation.strCallsign = objStation.strCallsign
        objCurrentStation.strIPaddress = objStation.strIPaddress
        objCurrentStation.strPassword = objStation.strPassword
        objCurrentStation.strPort = objStation.strPort
        objCurrentStation.intAutoMonitorTime = objStation.intAutoMonitorTime
        objCurrentStation.blnAutoSendMessages = objStation.blnAutoSendMessages
        objCurrentStation.enmStationType = objStation.enmStationType
        objCurrentStation.dttLastPollingCheck = objStation.dttLastPollingCheck
        If blnMESHServer Then
            Me.Text = "Edit Post Office Server " & objCurrentStation.strCallsign
        Else
            Me.Text = "Edit P2P Station " & objCurrentStation.strCallsign
        End If
        txtIPaddress.Focus()

    End Sub

    ''' <summary>
    ''' This is the object btnSave_Click filled; after a cancel it still holds what the constructor
    ''' and SetStation put there.
    ''' </summary>
    Public Function GetStation() As TelnetStationClass
        Return objCurrentStation
    End Function

    Private Sub DialogAddTelnetStation_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' Nodes load first because an empty combo with nodes selects the first node, which fills
        ' the IP and clears the password. The lines that follow then overwrite those with the
        ' stored station's values.
        LoadMeshNodes()
        cmbCallsign.Text = objCurrentStation.strCallsign
        txtPassword.Text = objCurrentStation.strPassword
        txtIPaddress.Text = objCurrentStation.strIPaddress
        txtPort.Text = objCurrentStation.strPort
        chkBackgroundP2PSendOutgoing.Checked = objCurrentStation.blnAutoSendMessages

        ' The value is stored in minutes, since btnSave_Click divides ParseInterval's result by
        ' 60, so it is multiplied by 60 here to reverse that.
        cmbBackgroundP2PTime.Text = FormatIntervalText(objCurrentStation.intAutoMonitorTime * 60)

    End Sub

    ''' <summary>
    ''' Reads MeshNodes.txt from the data directory, one ServiceName|IP|Port|ServiceLink entry per
    ''' line. If the file is missing, too large, has too many lines or fails to read, the method
    ''' returns before clearing anything, so the existing list survives.
    ''' </summary>
    Private Sub LoadMeshNodes()
        If File.Exists(strDataDirectory & "MeshNodes.txt") Then
            Dim lines As String()
            Try
                Dim fiMesh As FileInfo = New FileInfo(strDataDirectory & "MeshNodes.txt")
                If fiMesh.Length > intMaximumMeshFileBytes Then Return

                lines = File.ReadAllLines(strDataDirectory & "MeshNodes.txt")
                If lines.Length > intMaximumSavedServices Then Return
            Catch
                Return
            End Try
            ' The typed text is kept before Items.Clear and restored at the end, so reloading
            ' doesn't lose what the user entered.
            Dim strSelectedText As String = cmbCallsign.Text
            cmbCallsign.Items.Clear()

            dicNodes.Clear()

            For Each line As String In lines

                ' Split the line by '|' to get ServiceName, IP, Port and ServiceLink
                Dim parts() As String = line.Split("|"c)

                ' Lines without exactly four fields, or that fail validation, are skipped
                ' silently.
                If parts.Length = 4 AndAlso IsValidSavedMeshEntry(parts) Then

                    Dim node As TortatraServiceClasses.MeshNodeEntry = New TortatraServiceClasses.MeshNodeEntry With {
                        .ServiceName = parts(0),
                        .ip = parts(1),
                        .port = parts(2),
                        .ServiceLink = parts(3)
                    }

                    ' Combine ServiceName and IP for the display name
                    node.DisplayName = node.ServiceName & " - " & node.ip.Replace(".local.mesh", "")

                    ' Prevent duplicate entries in the ComboBox
                    If Not dicNodes.ContainsKey(node.DisplayName) Then
                        ' The first line with a given display name wins. A later line with the
                        ' same name and host is dropped even if its port or link differ. For
                        ' example, service "PO" on "node1.local.mesh" shows as "PO - node1".
                        dicNodes.Add(node.DisplayName, node)
                    End If
                End If

            Next
            For Each kvp As KeyValuePair(Of String, TortatraServiceClasses.MeshNodeEntry) In dicNodes
                ' Add items to the ComboBox        
                cmbCallsign.Items.Add(kvp.Key)

            Next
            ' With nothing typed and at least one node, the first sorted key is selected, which
            ' fires cmbCallsign_SelectedIndexChanged.
            If strSelectedText = "" And dicNodes.Count > 0 Then
                cmbCallsign.SelectedIndex = 0
            Else
                cmbCallsign.Text = strSelectedText
            End If
        End If
    End Sub

    ''' <summary>
    ''' The caller guarantees exactly four fields. Each must be non-empty and within its length
    ''' limit, the port is capped at five characters, and no field may contain a control character
    ''' such as a tab.
    ''' </summary>
    Private Function IsValidSavedMeshEntry(ByVal aryFields As String()) As Boolean
        If aryFields(0).Length = 0 OrElse aryFields(0).Length > intMaximumServiceNameLength Then Return False
        If aryFields(1).Length = 0 OrElse aryFields(1).Length > intMaximumMeshHostLength Then Return False
        If aryFields(2).Length = 0 OrElse aryFields(2).Length > 5 Then Return False
        If aryFields(3).Length = 0 OrElse aryFields(3).Length > intMaximumServiceLinkLength Then Return False

        For Each strField As String In aryFields
            For Each chrField As Char In strField
                If Char.IsControl(chrField) Then Return False
            Next
        Next

        Dim intPort As Integer
        ' The length check alone lets "70000" through, so the range check rejects it, as it does
        ' "0".
        If Integer.TryParse(aryFields(2), intPort) = False OrElse intPort < 1 OrElse intPort > 65535 Then Return False
        Return True
    End Function

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

        ' The password is checked first, so a bad password is reported even when the other fields
        ' are empty.
        If ValidateEnteredPassword(txtPassword) = False Then
            Exit Sub
        End If

        If cmbCallsign.Text.Trim = "" Then
            MsgBox("You must enter a callsign.")
            cmbCallsign.Focus()
            Exit Sub
        End If

        If txtIPaddress.Text.Trim = "" Then
            MsgBox("You must enter an IP address.")
            txtIPaddress.Focus()
            Exit Sub
        End If
        If txtPort.Text = "" Then
            MsgBox("You must specify a port number.")
            txtPort.Focus()
            Exit Sub
        End If

        ' The callsign is trimmed and upper-cased, so " abc " is saved as "ABC".
        objCurrentStation.strCallsign = cmbCallsign.Text.Trim.ToUpper
        objCurrentStation.strPassword = txtPassword.Text.Trim
        objCurrentStation.strIPaddress = txtIPaddress.Text.Trim
        objCurrentStation.strPort = txtPort.Text.Trim


        Dim intMinutes As Integer = 0
        ' Integer division truncates, so any parsed interval under 60 stores 0 minutes.
        intMinutes = ParseInterval(cmbBackgroundP2PTime.Text) \ 60


        objCurrentStation.intAutoMonitorTime = intMinutes
        objCurrentStation.blnAutoSendMessages = chkBackgroundP2PSendOutgoing.Checked
        ' Setting DialogResult to OK tells a ShowDialog caller to read GetStation; a cancel leaves
        ' it as Cancel.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' The password shows in clear text only while the box has focus and is masked again on Leave.
    ''' </summary>
    Private Sub txtPassword_Enter(sender As Object, e As EventArgs) Handles txtPassword.Enter
        txtPassword.UseSystemPasswordChar = False
    End Sub

    Private Sub txtPassword_Leave(sender As Object, e As EventArgs) Handles txtPassword.Leave
        txtPassword.UseSystemPasswordChar = True
    End Sub

    Private Sub btnUpdateMeshNodes_Click(sender As Object, e As EventArgs) Handles btnUpdateMeshNodes.Click
        Using objDialogUpdateMeshNodes = New DialogUpdateMeshNodes()
            objDialogUpdateMeshNodes.ShowDialog()
        End Using
        ' The update dialog is modal, so the reload runs only after it closes; LoadMeshNodes keeps
        ' the callsign text the user had.
        LoadMeshNodes()
    End Sub

    ''' <summary>
    ''' Only the node's ip field is copied, with ".local.mesh" still present, unlike the display
    ''' name. The password is cleared for any non-negative index, even when the key is not in
    ''' dicNodes.
    ''' </summary>
    Private Sub cmbCallsign_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbCallsign.SelectedIndexChanged
        ' Get the selected value from the ComboBox
        Dim selectedIndex As Integer = cmbCallsign.SelectedIndex
        If selectedIndex < 0 Then
            Return ' No item is selected
        End If

        ' Retrieve the selected item's key
        Dim selectedKey As String = cmbCallsign.Items(selectedIndex).ToString()

        ' Check if the selected key exists in the dictionary
        If dicNodes.ContainsKey(selectedKey) Then
            ' Get the selected node from the dictionary
            Dim selectedNode As TortatraServiceClasses.MeshNodeEntry = dicNodes(selectedKey)
            txtIPaddress.Text = selectedNode.ip
        End If
        txtPassword.Text = ""

    End Sub
End Class
