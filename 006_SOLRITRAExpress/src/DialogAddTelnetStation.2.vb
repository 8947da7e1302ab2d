' Runs a dialog that adds or edits either a Post Office server reached over the mesh or a
' peer-to-peer Telnet station, depending on the constructor flag. The caller may call SetStation
' to copy an existing station in before the form is shown. On load, the form fills its fields from
' that station and from the mesh node list file. Saving checks the fields, writes them back into
' the held station object and closes with OK, after which GetStation returns that object. Option
' Compare Text makes the string comparisons here ignore case.
Option Compare Text

Imports System.IO
Imports TortatraServiceClasses

Public Class DialogAddTelnetStation
    Dim objCurrentStation As TelnetStationClass 'contains name, call, password, ip address, port
    Dim blnMESHServer As Boolean = False

    ''' <summary>
    ''' Mesh node entries keyed by display name; being sorted, the callsign list comes out in
    ''' alphabetical order, and the names map a selection back to its IP address.
    ''' </summary>
    Dim dicNodes As New SortedDictionary(Of String, MeshNodeEntry)
    Public Sub New(ByVal blnMESH As Boolean)
        ' This call is required by the designer.
        InitializeComponent()

        ' The mode is fixed here and decides the station type, the session type, the default port
        ' and which controls appear.
        blnMESHServer = blnMESH
        If blnMESHServer Then
            objCurrentStation = New TelnetStationClass(
            TelnetStationType.PostOffice,
            B2Protocol.B2SessionType.MESH,
            strSOLRITRARelayPort) 'create new Telnet Station object
            Me.Text = "Add Post Office Server"
            txtPort.Text = strSOLRITRARelayPort
            lblPassword.Enabled = False
            txtPassword.Enabled = False
            btnUpdateMeshNodes.Visible = True
            btnUpdateMeshNodes.Enabled = True
        Else
            Me.objCurrentStation = New TelnetStationClass(
            TelnetStationType.TelnetP2P,
            B2Protocol.B2SessionType.P2P,
            strTelnetListeningPort) 'create new station object
            Me.Text = "Add P2P Station"
            txtPort.Text = strTelnetListeningPort
            lblPassword.Enabled = True
            txtPassword.Enabled = True
            btnUpdateMeshNodes.Enabled = False
            btnUpdateMeshNodes.Visible = False
            txtPasswordComment.Visible = True
            chkBackgroundP2PSendOutgoing.Visible = False

        End If

        'add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Copies field by field into the station created by the constructor, so the mode-specific
    ''' object stays in place and the caller's object is not changed.
    ''' </summary>
    Public Sub SetStation(ByVal objStation As TelnetStationClass)
        Me.objCurrentStation.strCallsign = objStation.strCallsign
        Me.objCurrentStation.strIPaddress = objStation.strIPaddress
        Me.objCurrentStation.strPassword = objStation.strPassword
        Me.objCurrentStation.strPort = objStation.strPort
        Me.objCurrentStation.intAutoMonitorTime = objStation.intAutoMonitorTime
        Me.objCurrentStation.blnAutoSendMessages = objStation.blnAutoSendMessages
        Me.objCurrentStation.enmStationType = objStation.enmStationType
        Me.objCurrentStation.dttLastPollingCheck = objStation.dttLastPollingCheck
        If blnMESHServer Then
            Me.Text = "Edit Post Office Server " & objCurrentStation.strCallsign
        Else
            Me.Text = "Edit P2P Station " & objCurrentStation.strCallsign
        End If


        Me.txtIPaddress.Focus()

    End Sub
    Public Function GetStation() As TelnetStationClass
        Return Me.objCurrentStation
    End Function
    Private Sub DialogAddTelnetStation_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The node list loads before the station values are applied. Picking the first node fires
        ' SelectedIndexChanged, which fills the IP and clears the password, so the lines below
        ' must follow to restore the stored callsign, password and IP.
        LoadMeshNodes()
        Me.cmbCallsign.Text = Me.objCurrentStation.strCallsign
        Me.txtPassword.Text = Me.objCurrentStation.strPassword
        Me.txtIPaddress.Text = Me.objCurrentStation.strIPaddress
        Me.txtPort.Text = Me.objCurrentStation.strPort
        Me.chkBackgroundP2PSendOutgoing.Checked = Me.objCurrentStation.blnAutoSendMessages
        ' The stored monitor time is multiplied by 60 before it is shown as interval text;
        ' btnSave_Click divides it back by 60.
        Me.cmbBackgroundP2PTime.Text = FormatIntervalText(Me.objCurrentStation.intAutoMonitorTime * 60)

    End Sub
    Private Sub LoadMeshNodes()

        ' Each line is pipe separated, with service name, IP, port and link first and any further
        ' fields ignored. For example "Svc|node1.local.mesh|8080|x" becomes the display name "Svc
        ' - node1". A missing or unreadable file leaves the list and dictionary as they were.
        If File.Exists(strDataDirectory + "MeshNodes.txt") Then
            Dim strLines() As String
            Try
                strLines = File.ReadAllLines(strDataDirectory & "MeshNodes.txt")

            Catch ex As Exception
                Exit Sub
            End Try
            Dim strCurrentText = cmbCallsign.Text
            cmbCallsign.Items.Clear()
            dicNodes.Clear()
            For Each strLine In strLines
                Dim parts() = strLine.Split("|"c)
                If parts.Length >= 4 Then
                    Dim objNode As New MeshNodeEntry
                    objNode.ServiceName = parts(0)
                    objNode.ip = parts(1)
                    objNode.port = parts(2)
                    objNode.ServiceLink = parts(3)
                    objNode.DisplayName = objNode.ServiceName & " - " & objNode.ip.Replace(".local.mesh", "")
                    ' Where two lines give the same display name, the first one is kept.
                    If Not dicNodes.ContainsKey(objNode.DisplayName) Then
                        dicNodes.Add(objNode.DisplayName, objNode)
                    End If
                End If
            Next
            For Each kvp In dicNodes
                cmbCallsign.Items.Add(kvp.Key)
            Next
            ' Selects the first node only when no callsign was typed; otherwise the typed text is
            ' kept after the items are replaced.
            If strCurrentText = "" And dicNodes.Count > 0 Then
                cmbCallsign.SelectedIndex = 0
            Else
                cmbCallsign.Text = strCurrentText
            End If
        End If


    End Sub
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' Callsign and IP are checked after trimming, so entries of only spaces are rejected.
        If Me.cmbCallsign.Text.Trim = "" Then
            MsgBox("You must enter a callsign.")
            cmbCallsign.Focus()
            Exit Sub
        End If
        If Me.txtIPaddress.Text.Trim = "" Then
            MsgBox("You must enter an IP address.")
            Me.txtIPaddress.Focus()
            Exit Sub
        End If

        If Me.txtPort.Text = "" Then
            MsgBox("You must specify a port number.")
            Me.txtPort.Focus()
            Exit Sub
        End If
        ' Callsigns are stored trimmed and in upper case.
        Me.objCurrentStation.strCallsign = Me.cmbCallsign.Text.Trim.ToUpper
        Me.objCurrentStation.strPassword = Me.txtPassword.Text.Trim
        Me.objCurrentStation.strIPaddress = Me.txtIPaddress.Text.Trim
        Me.objCurrentStation.strPort = Me.txtPort.Text.Trim
        Dim intPollingTime As Integer = 0
        ' Integer division drops any part of a minute, so an interval parsed as 150 is stored as
        ' 2.
        intPollingTime = ParseInterval(cmbBackgroundP2PTime.Text) \ 60
        Me.objCurrentStation.intAutoMonitorTime = intPollingTime
        Me.objCurrentStation.blnAutoSendMessages = chkBackgroundP2PSendOutgoing.Checked

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    Private Sub txtPassword_Enter(sender As Object, e As EventArgs) Handles txtPassword.Enter
        ' Shows the password in clear text while the box has focus and masks it again on leave.
        txtPassword.UseSystemPasswordChar = False
    End Sub
    Private Sub txtPassword_Leave(sender As Object, e As EventArgs) Handles txtPassword.Leave
        txtPassword.UseSystemPasswordChar = True
    End Sub
    Private Sub btnUpdateMeshNodes_Click(sender As Object, e As EventArgs) Handles btnUpdateMeshNodes.Click
        Using frmUpdate As New DialogUpdateMeshNodes
            frmUpdate.ShowDialog()
        End Using
        ' Reloads the list after the update dialog closes, in case the file was rewritten.
        LoadMeshNodes()
    End Sub
    Private Sub cmbCallsign_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbCallsign.SelectedIndexChanged
        Dim intIndex = cmbCallsign.SelectedIndex
        If intIndex < 0 Then Exit Sub
        Dim strKey = cmbCallsign.Items(intIndex).ToString
        If dicNodes.ContainsKey(strKey) Then
            Dim objNode As MeshNodeEntry = dicNodes(strKey)
            ' Picking a node sets only the IP address; the port box keeps its value, and the
            ' password is cleared whether or not the key is found.
            txtIPaddress.Text = objNode.ip
        End If
        txtPassword.Text = ""

    End Sub
End Class
