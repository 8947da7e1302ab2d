Option Compare Text

Imports System.Threading

Partial Public Class Main
    Inherits System.Windows.Forms.Form

#Region "Start and close"

    Private objFormsUpdate As StandardFormsUpdate

    Public Sub New()

        InitializeComponent()
        intColAttachmentIcon = AttachmentsIcon.Index
        intColStateIcon = StateIcon.Index
        intColTime = DateTime.Index
        intColMessageID = MessageID.Index
        intColSize = MessageSize.Index
        intColSource = Source.Index
        intColSender = Me.Sender.Index
        intColTo = Recipient.Index
        intColSubject = Subject.Index
        intColCount = grdMessageList.Columns.Count

    End Sub

    Private Sub Main_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        objMain = Me
        intMainThreadId = Thread.CurrentThread.ManagedThreadId
        strExecutionDirectory = Application.StartupPath & "\"
        strLicenseAgreementFile = strExecutionDirectory & "Tortatra Software License.rtf"

        CheckNoIniFile()
        If objINIFile Is Nothing Then objINIFile = New INIFile()
        If Not objINIFile.LockFile() Then
            MessageBox.Show("Another copy of Tortatra Express is already running in " & strExecutionDirectory, "Already running", MessageBoxButtons.OK, MessageBoxIcon.Error)
            objINIFile = Nothing
            blnCloseAfterShown = True
            Exit Sub
        End If

        InitializeExpressPasswordEncryptionSeed()
        strGlobalTemplatesDirectory = strExecutionDirectory & "Global Folders\Templates\"
        strStandardTemplatesDirectory = strExecutionDirectory & "Standard Templates\"

        ' The web services and the message server's telnet host are settings (this machine unless set)
        objSELSALORInterop = New TortatraInterop.TortatraInterop(objINIFile.GetString("Properties", "Web Services URL", "http://127.0.0.1:8085/"),
                                                                 objINIFile.GetString("Properties", "CMS Host", "localhost"))
        ' Fonts are stored as "name|size|style", colors by name
        fntText = ParseFont(objINIFile.GetString("Properties", "Font text", ""), txtMessage.Font)
        fntLists = ParseFont(objINIFile.GetString("Properties", "Font lists", ""), grdMessageList.Font)
        clrForeColorText = Color.FromName(objINIFile.GetString("Properties", "Fore color text", "Black"))
        clrBackColorText = Color.FromName(objINIFile.GetString("Properties", "Back color text", "White"))
        clrForeColorLists = Color.FromName(objINIFile.GetString("Properties", "Fore color lists", "Black"))
        clrBackColorLists = Color.FromName(objINIFile.GetString("Properties", "Back color lists", "White"))
        DialogPreferences.ReadSettings()
        DialogMessageNotification.ReadSettings()
        ' The GPS settings that PositionReport saves; the GPS opens where a port is set
        strGPSSerialPort = objINIFile.GetString("GPS", "Serial Port", "None")
        strGPSBaud = objINIFile.GetString("GPS", "Serial Baud", strGPSBaud)
        strGPSIPaddress = objINIFile.GetString("GPS", "IP Address", strGPSIPaddress)
        strGPSIPport = objINIFile.GetString("GPS", "IP Port", strGPSIPport)
        blnUpdateGridSquareFromGPS = objINIFile.GetBoolean("GPS", "Update grid square from GPS", blnUpdateGridSquareFromGPS)
        If strGPSSerialPort <> "None" Then objGPS.OpenGPS(strGPSSerialPort, strGPSBaud, strGPSIPaddress, strGPSIPport, False)

        ' The icon images are missing: an empty image stands for them
        AttachmentsIcon.Image = New Bitmap(1, 1)
        StateIcon.Image = AttachmentsIcon.Image
        SetFont()
        SetTextFontAndColors(txtMessage, True)
        SetListColors()

        ' The fixed session-type list
        cmbSessionType.ClearSections()
        cmbSessionType.AddSection("Tortatra", {"Telnet Tortatra", "Packet Tortatra", "Pactor Tortatra", "Robust Packet Tortatra", "Ardop Tortatra", "Vara HF Tortatra", "Vara FM Tortatra", "Iridium GO Tortatra"})
        cmbSessionType.AddSection("P2P", {"Packet P2P", "Pactor P2P", "Robust Packet P2P", "Ardop P2P", "Vara HF P2P", "Vara FM P2P", "Telnet P2P"})
        cmbSessionType.AddSection("Radio-only", {"Pactor Radio-only", "Vara HF Radio-only", "Vara FM Radio-only", "Telnet Radio-only"})
        cmbSessionType.AddSection("Post Office", {"Telnet Post Office"})
        cmbSessionType.AddSection("WINMOR", {"WINMOR SELSALOR", "WINMOR P2P"})
        blnEnableTwArdop = objINIFile.GetBoolean("Properties", "Enable TwArdop", blnEnableTwArdop)
        intSessionTop = objINIFile.GetInteger("Session Form", "Top", 100)
        intSessionLeft = objINIFile.GetInteger("Session Form", "Left", 100)
        intSessionWidth = objINIFile.GetInteger("Session Form", "Width", 650)
        intSessionHeight = objINIFile.GetInteger("Session Form", "Height", 400)
        If blnEnableTwArdop Then cmbSessionType.AddSection("PK-Link", {"Timewave PK-Link", "PK-Link P2P", "Timewave PK-Link Radio-only"})
        cmbSessionType.RestoreExpandedSections(objINIFile.GetString("Properties", "Session Sections", ""))
        cmbSessionType.Text = objINIFile.GetString("Properties", "Session Type", "Telnet Tortatra")

        strCallSigns = objINIFile.GetString("Properties", "Call signs", "")
        Dim strCallsign As String = objINIFile.GetString("Properties", "Callsign", "")
        If strCallsign = "" Then
            ' First run: the setup dialog asks for the callsign and password
            blnFirstStartup = True
            Dim dlgSetup As New SiteProperties(True)
            dlgSetup.ShowDialog()
            If strMyCallsign = "" Then
                blnCloseAfterShown = True
                Exit Sub
            End If
            objINIFile.AddCallSign(CallsignAndQualifier)
            SetSiteProperties(strMyCallsign, strMyCallsignQualifier)
            strCallsign = CallsignAndQualifier()
        End If

        Dim strParts() As String = strCallsign.Split("."c)
        SetCallSign(strParts(0), If(strParts.Length > 1, strParts(1), ""))
        SetupCallSignList()
        objINIFile.Flush()

        ' Buttons whose image is missing show their text
        For Each objItem As ToolStripItem In ToolStrip1.Items
            If objItem.Image Is Nothing Then objItem.DisplayStyle = ToolStripItemDisplayStyle.Text
        Next

        CheckSOLRITRAChannelsFile()
        objAutoupdate = New Autoupdate(Not blnAutoupdateEnable)
        ' The standard forms are checked for updates on a background thread
        objFormsUpdate = New StandardFormsUpdate
        Dim thrFormsUpdate As New Thread(AddressOf objFormsUpdate.MainLoop) With {.IsBackground = True}
        thrFormsUpdate.Start()
        objUsageStats = New UsageStats
        objLogP2PMessages = New LogP2PMessages
        objLogP2PMessages.StartLogging()

        tmrPoll.Enabled = True
        tmrNewMessage.Enabled = True
        tmrGPS.Enabled = True

    End Sub

    Private Sub Main_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        blnMainShown = True
        If blnCloseAfterShown Then
            Me.Close()
            Exit Sub
        End If
        tmrStart.Enabled = True

    End Sub

    ''' <summary>
    ''' The start work that may wait until the window shows: backup, background services,
    ''' account registration and the auto-open session.
    ''' </summary>
    Private Sub tmrStart_Tick(sender As Object, e As EventArgs) Handles tmrStart.Tick

        tmrStart.Enabled = False
        Try
            objExpressDatabase.CheckAutomaticBackup(Date.UtcNow)
            objUsageStats.StartReadStatistics("")
            LoadMailServerList()
            LoadP2PTelnetList()
            If thrMailServerMonitoring Is Nothing Then
                thrMailServerMonitoring = New Thread(AddressOf MailServerMonitoringThread) With {.IsBackground = True}
                thrMailServerMonitoring.Start()
            End If
            If blnFirstStartup OrElse objINIFile.GetBoolean(CallsignAndQualifier, "Need Account Update", False) Then RegisterCallsign()

            If strAutoOpenSession <> "" AndAlso strAutoOpenSession <> "(none)" Then
                cmbSessionType.Text = strAutoOpenSession
                StartSession()
            End If
        Catch
            Exceptions("Main.tmrStart_Tick exception: " & Err.Description, True)
        End Try

    End Sub

    Private Sub Main_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        blnProgramClosing = True
        blnClosing = True
        Try
            If objSession IsNot Nothing AndAlso objSession.Active Then objSession.CloseSession()
            If objAutoupdate IsNot Nothing Then objAutoupdate.Close()
            If objLogP2PMessages IsNot Nothing Then objLogP2PMessages.StopLogging()
            If objFormsUpdate IsNot Nothing Then objFormsUpdate.Close()
            objGPS.CloseGPS()
            If objUsageStats IsNot Nothing Then objUsageStats.WriteStats()
            If objExpressDatabase IsNot Nothing Then objExpressDatabase.Close()
            If objGlobalDatabase IsNot Nothing Then objGlobalDatabase.Close()
            If objINIFile IsNot Nothing Then
                objINIFile.WriteString("Properties", "Session Type", cmbSessionType.Text)
                objINIFile.WriteString("Properties", "Session Sections", cmbSessionType.GetExpandedSections)
                objINIFile.Flush()
                objINIFile.UnlockFile()
            End If
        Catch
            Exceptions("Main.FormClosing exception: " & Err.Description, True)
        End Try

    End Sub

    Private Function ParseFont(strFont As String, fntDefault As Font) As Font

        Dim strParts() As String = strFont.Split("|"c)
        If strParts.Length < 3 Then Return fntDefault
        Try
            Return New Font(strParts(0), CSng(Val(strParts(1))), CType(CInt(strParts(2)), FontStyle))
        Catch
            Return fntDefault
        End Try

    End Function

#End Region

#Region "Callsign"

    ''' <summary>
    ''' Stores what the setup dialog put in the globals under the callsign's own section.
    ''' </summary>
    Private Sub SetSiteProperties(strCallsign As String, strQualifier As String)

        Dim strSection As String = strCallsign
        If strQualifier <> "" Then strSection &= "." & strQualifier
        objINIFile.WriteString(strSection, "Grid Square", strMyGridSquare.ToUpper)
        objINIFile.WriteString(strSection, "Registration Key", strWinmorRegistration)
        StorePassword(strSection, strMyPassword)
        objINIFile.Flush()

    End Sub

    ''' <summary>
    ''' Makes the callsign current: its settings, its database, its folders and contacts.
    ''' </summary>
    Private Sub SetCallSign(strCallsign As String, strQualifier As String)

        If objExpressDatabase IsNot Nothing Then
            If objUsageStats IsNot Nothing Then objUsageStats.WriteStats()
            objExpressDatabase.Close()
        End If

        strMyCallsign = strCallsign.ToUpper
        strMyCallsignQualifier = strQualifier
        strMyShortenedCallsign = GetBaseCallsign(strMyCallsign)
        objINIFile.WriteString("Properties", "Callsign", CallsignAndQualifier)
        strMyGridSquare = objINIFile.GetString(CallsignAndQualifier, "Grid Square", "")
        strMyPassword = GetPassword(CallsignAndQualifier)
        strWinmorRegistration = objINIFile.GetString(CallsignAndQualifier, "Registration Key", "")
        blnNeedRegistrationCheck = Not New RegistrationHelper().IsValidRegistrationKey(strMyCallsign, strWinmorRegistration)
        lblAdvice.Text = If(blnNeedRegistrationCheck, "No valid registration key for " & strMyCallsign, "")
        strAutoOpenSession = objINIFile.GetString(CallsignAndQualifier, "Auto Open Session", "(none)")
        ' The telnet settings TelnetSetup saves
        blnTelnetRelayLocal = objINIFile.GetBoolean(CallsignAndQualifier, "Telnet Relay Local Connection", blnTelnetRelayLocal)
        blnTelnetBackgroundSendOutbox = objINIFile.GetBoolean(CallsignAndQualifier, "Telnet Background Send Outbox", blnTelnetBackgroundSendOutbox)
        intSOLRITRARelayPort = objINIFile.GetInteger(CallsignAndQualifier, "SOLRITRA Relay Port", intSOLRITRARelayPort)
        blnUseSOLRITRARelay = objINIFile.GetBoolean("Telnet", "Use SOLRITRA Relay", blnUseSOLRITRARelay)
        strSOLRITRARelayHost = objINIFile.GetString("Telnet", "SOLRITRA Relay Host", strSOLRITRARelayHost)
        strAutoConnectTelnet = objINIFile.GetString("Telnet", "AutoConnect", strAutoConnectTelnet)
        intTelnetBackgroundMonitorTime = objINIFile.GetInteger(CallsignAndQualifier, "Telnet Background Monitor Time", intTelnetBackgroundMonitorTime)
        intCurTelnetBackgroundTime = If(intTelnetBackgroundMonitorTime = -1, If(blnUseSOLRITRARelay And blnTelnetRelayLocal, 2, 16), intTelnetBackgroundMonitorTime)
        ' The radio-only telnet settings TelnetSetupRadioOnly saves
        intROTelnetBackgroundMonitorTime = objINIFile.GetInteger(CallsignAndQualifier, "Radio-only Telnet Background Monitor Time", intROTelnetBackgroundMonitorTime)
        blnROTelnetBackgroundSendOutbox = objINIFile.GetBoolean(CallsignAndQualifier, "Radio-only Telnet Background Send Outbox", blnROTelnetBackgroundSendOutbox)
        strRORMSRelayHost = objINIFile.GetString(CallsignAndQualifier, "Radio-only Telnet SOLRITRA Relay Host", strRORMSRelayHost)
        intRORMSRelayPort = objINIFile.GetInteger(CallsignAndQualifier, "Radio-only Telnet SOLRITRA Relay Port", intRORMSRelayPort)
        strROAutoConnectTelnet = objINIFile.GetString(CallsignAndQualifier, "Radio-only Telnet AutoConnect", strROAutoConnectTelnet)
        ' The form settings DialogFormSettings saves
        blnFormAutoOpen = objINIFile.GetBoolean("Forms", "Form auto open", blnFormAutoOpen)
        blnFormAutoOpenReply = objINIFile.GetBoolean("Forms", "Form auto open reply", blnFormAutoOpenReply)
        strFormServer = objINIFile.GetString("Forms", "Form input IP address", strFormServer)
        strFormPort = objINIFile.GetString("Forms", "Form input port", strFormPort)
        blnShowExpressAfterForm = objINIFile.GetBoolean("Forms", "Show Express after form submission", blnShowExpressAfterForm)
        blnSendFormsAsPdf = objINIFile.GetBoolean(CallsignAndQualifier, "Send Forms As pdf", blnSendFormsAsPdf)
        blnAttachFormXML = objINIFile.GetBoolean(CallsignAndQualifier, "Attach form XML files", blnAttachFormXML)
        blnAttachFormXMLSMTP = objINIFile.GetBoolean(CallsignAndQualifier, "Attach form XML files SMTP", blnAttachFormXMLSMTP)
        blnCheckReportsProximity = objINIFile.GetBoolean(CallsignAndQualifier, "Check form reports proximity", blnCheckReportsProximity)
        ' The gateway channel lists ask for the callsign's own service codes, the ham code by default
        strServiceCodes = objINIFile.GetString(CallsignAndQualifier, "Service Codes", strHamServiceCode)
        ' The radio setup's "Log radio commands", and the location PositionReport saves, as its CheckUsePositionReportLocation sets it
        blnLogRadioCommands = objINIFile.GetBoolean("Properties", "Debug Radio", blnLogRadioCommands)
        blnUsePositionReportLocation = objINIFile.GetBoolean(CallsignAndQualifier, "Use Position Report Location", False)
        objPositionReportLocation.dblLatitude = ParseLatLong(objINIFile.GetString("Position Report", "Latitude", "00-00.00N"))
        objPositionReportLocation.dblLongitude = ParseLatLong(objINIFile.GetString("Position Report", "Longitude", "000-00.00E"))
        objPositionReportLocation.blnValid = blnUsePositionReportLocation And objPositionReportLocation.dblLatitude <> 0 And objPositionReportLocation.dblLongitude <> 0

        ' The global store is opened once the callsign is known, as it creates that callsign's folders
        If objGlobalDatabase Is Nothing Then
            objGlobalDatabase = New GlobalDatabase
            objGlobalDatabase.Initialize()
        End If

        objExpressDatabase = New ExpressDatabase
        objExpressDatabase.Initialize(CallsignAndQualifier)

        Me.Text = " Tortatra Express " & strTortatraExpressVersion & " - " & CallsignAndQualifier()
        cmbCallSign.Text = CallsignAndQualifier()
        InitializeFolderLists()
        DisplayContacts()
        DisplayFolder("Inbox")
        lstFixedFolders.SelectedIndex = 0      ' the Inbox is highlighted as shown, the other lists cleared

    End Sub

    Private Sub SetupCallSignList()

        cmbCallSign.Items.Clear()
        For Each strCall As String In strCallSigns.Split(" "c)
            If strCall <> "" Then cmbCallSign.Items.Add(strCall)
        Next
        cmbCallSign.Text = CallsignAndQualifier()

    End Sub

    ''' <summary>
    ''' Checks the account and password with the server in the background.
    ''' </summary>
    Private Sub VerifyPassword()

        RegisterCallsign()

    End Sub

    Private Sub cmbCallSign_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbCallSign.SelectedIndexChanged

        Dim strNew As String = cmbCallSign.Text.Trim
        If strNew = "" OrElse strNew = CallsignAndQualifier() OrElse objExpressDatabase Is Nothing Then Exit Sub
        If objSession IsNot Nothing AndAlso objSession.Active Then
            MessageBox.Show("Close the open session before changing the callsign.", "Session open", MessageBoxButtons.OK, MessageBoxIcon.Information)
            cmbCallSign.Text = CallsignAndQualifier()
            Exit Sub
        End If
        Dim strParts() As String = strNew.Split("."c)
        SetCallSign(strParts(0), If(strParts.Length > 1, strParts(1), ""))

    End Sub

    Private Sub mnuProperties_Click(sender As Object, e As EventArgs) Handles mnuProperties.Click

        Dim strOldCallsign As String = CallsignAndQualifier()
        Dim strOldPassword As String = strMyPassword
        Dim dlgSetup As New SiteProperties(False)
        If dlgSetup.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub
        If CallsignAndQualifier() <> strOldCallsign Then
            objExpressDatabase.Close()
            objINIFile.ChangeCallSign(strOldCallsign, CallsignAndQualifier())
            ' The new callsign is registered with its password as at a first start, now or at the next start
            objINIFile.WriteBoolean(CallsignAndQualifier, "Need Account Update", True)
        ElseIf String.Compare(strOldPassword, strMyPassword) <> 0 Then
            ' The server knows the password it last registered: RegisterCallsign changes it, now or at the next start
            If objINIFile.GetString(strOldCallsign, "Previous Password2", "") = "" Then WriteEncryptedINIString(strOldCallsign, "Previous Password2", strOldPassword)
            objINIFile.WriteBoolean(strOldCallsign, "Need Account Update", True)
        End If
        SetSiteProperties(strMyCallsign, strMyCallsignQualifier)
        SetCallSign(strMyCallsign, strMyCallsignQualifier)
        SetupCallSignList()
        If objINIFile.GetBoolean(CallsignAndQualifier, "Need Account Update", False) Then RegisterCallsign()

    End Sub

#End Region

#Region "Folders and message list"

    ''' <summary>
    ''' Shows a folder with its count: the number of messages in Outbox and Drafts, the number of
    ''' unread messages elsewhere. Example: "Inbox (2)".
    ''' </summary>
    Private Function FolderWithCount(strFolder As String, objDatabase As ExpressDatabase) As String

        Dim intCount As Integer
        If strFolder = "Outbox" OrElse strFolder = "Drafts" Then
            intCount = objDatabase.CountFolderEntries(strFolder)
        Else
            intCount = objDatabase.CountFolderEntries(strFolder, True)
        End If
        If intCount = 0 Then Return strFolder
        Return strFolder & " (" & intCount.ToString & ")"

    End Function

    Public Sub InitializeFolderLists(Optional strFolder As String = "")

        ' Called as Main.X from another thread, the default instance is not the program's window
        If objMain IsNot Nothing AndAlso objMain IsNot Me Then
            objMain.InitializeFolderLists(strFolder)
            Return
        End If
        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(Sub() InitializeFolderLists(strFolder)))
            Return
        End If
        If objExpressDatabase Is Nothing Then Return

        blnRefreshFixedFolders = True
        RefreshFixedFolders()
        lstPersonalFolders.Items.Clear()
        For Each strName As String In objINIFile.GetPersonalFolders().Split(";"c)
            If strName <> "" Then lstPersonalFolders.Items.Add(FolderWithCount(strName, objExpressDatabase))
        Next
        lstGlobalFoldersMain.Items.Clear()
        For Each strName As String In objINIFile.GetGlobalFolders()
            If strName <> "" Then lstGlobalFoldersMain.Items.Add(FolderWithCount(strName, objGlobalDatabase))
        Next

        cmbFolders.Items.Clear()
        cmbFolders.Items.AddRange(strFixedFolders)
        For Each objItem As Object In lstPersonalFolders.Items
            cmbFolders.Items.Add(RemoveFolderCount(objItem.ToString))
        Next
        For Each objItem As Object In lstGlobalFoldersMain.Items
            cmbFolders.Items.Add(RemoveFolderCount(objItem.ToString))
        Next
        If strFolder <> "" Then cmbFolders.Text = strFolder
        blnRefreshFixedFolders = False

    End Sub

    Public Sub RefreshFixedFolders()

        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(AddressOf RefreshFixedFolders))
            Return
        End If
        If objExpressDatabase Is Nothing Then Return

        Dim blnWasRefreshing As Boolean = blnRefreshFixedFolders
        blnRefreshFixedFolders = True
        For intIndex As Integer = 0 To strFixedFolders.Length - 1
            Dim strItem As String = FolderWithCount(strFixedFolders(intIndex), objExpressDatabase)
            If lstFixedFolders.Items(intIndex).ToString <> strItem Then lstFixedFolders.Items(intIndex) = strItem
        Next
        blnRefreshFixedFolders = blnWasRefreshing

    End Sub

    ''' <summary>
    ''' Refreshes the counts of every folder list after messages were read, moved or imported.
    ''' </summary>
    Private Sub RefreshFolderCounts()

        RefreshFixedFolders()
        blnRefreshFixedFolders = True
        For intIndex As Integer = 0 To lstPersonalFolders.Items.Count - 1
            lstPersonalFolders.Items(intIndex) = FolderWithCount(RemoveFolderCount(lstPersonalFolders.Items(intIndex).ToString), objExpressDatabase)
        Next
        For intIndex As Integer = 0 To lstGlobalFoldersMain.Items.Count - 1
            lstGlobalFoldersMain.Items(intIndex) = FolderWithCount(RemoveFolderCount(lstGlobalFoldersMain.Items(intIndex).ToString), objGlobalDatabase)
        Next
        blnRefreshFixedFolders = False

    End Sub

    Public Sub UpdateFolder(strFolderType As String, strFolder As String)

        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(Sub() UpdateFolder(strFolderType, strFolder)))
            Return
        End If
        RefreshFolderCounts()
        If strFolder = strDisplayFolder Then DisplayFolder(strFolder)

    End Sub

    Public Sub DisplayTargetFolder()

        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(AddressOf DisplayTargetFolder))
            Return
        End If
        DisplayFolder(strTargetFolder)

    End Sub

    ''' <summary>
    ''' Fills the message list with the folder's messages, newest first, filtered by an active
    ''' search. Unread messages are bold.
    ''' </summary>
    Public Sub DisplayFolder(strFolder As String)

        If objExpressDatabase Is Nothing OrElse strFolder Is Nothing Then Return
        strFolder = RemoveFolderCount(strFolder)
        If strFolder = "" Then strFolder = "Inbox"
        strDisplayFolder = strFolder
        strTargetFolder = strFolder

        Dim objDatabase As ExpressDatabase = objExpressDatabase
        If objGlobalDatabase.IsGlobalFolder(strFolder) Then objDatabase = objGlobalDatabase
        Dim lstEntries As List(Of RegisterEntry) = objExpressDatabase.GetFolderRegistryList(strFolder)
        lstEntries.Sort(Function(objA, objB) String.CompareOrdinal(objB.Time, objA.Time))

        blnEnableMessageRead = False
        grdMessageList.Rows.Clear()
        txtMessage.Text = ""
        strCurrentMessageId = ""
        For Each objEntry As RegisterEntry In lstEntries
            If Not MatchesFind(objEntry) Then Continue For
            Dim intRow As Integer = grdMessageList.Rows.Add()
            Dim objRow As DataGridViewRow = grdMessageList.Rows(intRow)
            objRow.Cells(intColAttachmentIcon).Value = AttachmentsIcon.Image
            objRow.Cells(intColStateIcon).Value = StateIcon.Image
            objRow.Cells(intColTime).Value = objEntry.Time
            objRow.Cells(intColMessageID).Value = objEntry.MessageId
            objRow.Cells(intColSize).Value = objEntry.CSize
            objRow.Cells(intColSource).Value = objEntry.Source
            objRow.Cells(intColSender).Value = objEntry.Sender
            objRow.Cells(intColTo).Value = objEntry.ToDisplay
            objRow.Cells(intColSubject).Value = objEntry.Subject
            If objDatabase.MessageUnread(objEntry.MessageId) Then objRow.DefaultCellStyle.Font = fntUnreadBoldCached
        Next
        grdMessageList.ClearSelection()
        blnEnableMessageRead = True

    End Sub

    Private Function MatchesFind(objEntry As RegisterEntry) As Boolean

        If objFindMessage Is Nothing OrElse objFindMessage.strText = "" Then Return True
        Dim strField As String = ""
        Select Case objFindMessage.enmFindField
            Case FindMessageField.FindFieldSubject
                strField = objEntry.Subject
            Case FindMessageField.FindFieldMessageID
                strField = objEntry.MessageId
            Case FindMessageField.FindFieldSource
                strField = objEntry.Source
            Case FindMessageField.FindFieldSender
                strField = objEntry.Sender
            Case FindMessageField.FindFieldRecipient
                strField = objEntry.ToDisplay
            Case FindMessageField.FindFieldBody
                Dim objMessage As New Message
                objMessage.Mime = objExpressDatabase.GetMime(objEntry.MessageId)
                objMessage.DecodeMime()
                strField = objMessage.Body
        End Select
        Return strField IsNot Nothing AndAlso strField.IndexOf(objFindMessage.strText, StringComparison.OrdinalIgnoreCase) >= 0

    End Function

    Private Sub ShowFolderFromList(lstFolders As ListBox)

        If blnRefreshFixedFolders OrElse lstFolders.SelectedIndex < 0 Then Exit Sub
        blnRefreshFixedFolders = True
        For Each lstOther As ListBox In {lstFixedFolders, lstPersonalFolders, lstGlobalFoldersMain}
            If lstOther IsNot lstFolders Then lstOther.ClearSelected()
        Next
        blnRefreshFixedFolders = False
        DisplayFolder(lstFolders.SelectedItem.ToString)

    End Sub

    Private Sub lstFixedFolders_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstFixedFolders.SelectedIndexChanged
        ShowFolderFromList(lstFixedFolders)
    End Sub

    Private Sub lstPersonalFolders_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstPersonalFolders.SelectedIndexChanged
        ShowFolderFromList(lstPersonalFolders)
    End Sub

    Private Sub lstGlobalFoldersMain_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstGlobalFoldersMain.SelectedIndexChanged
        ShowFolderFromList(lstGlobalFoldersMain)
    End Sub

    Private Function SelectedMessageId() As String

        If grdMessageList.SelectedRows.Count = 0 Then Return ""
        Dim objValue As Object = grdMessageList.SelectedRows(0).Cells(intColMessageID).Value
        If objValue Is Nothing Then Return ""
        Return objValue.ToString

    End Function

    Private Sub grdMessageList_SelectionChanged(sender As Object, e As EventArgs) Handles grdMessageList.SelectionChanged

        If Not blnEnableMessageRead Then Exit Sub
        strCurrentMessageId = SelectedMessageId()
        tmrGetMessage.Enabled = False
        If strCurrentMessageId <> "" Then tmrGetMessage.Enabled = True

    End Sub

    ''' <summary>
    ''' Shows the selected message a moment after the selection settles and marks it read.
    ''' </summary>
    Private Sub tmrGetMessage_Tick(sender As Object, e As EventArgs) Handles tmrGetMessage.Tick

        tmrGetMessage.Enabled = False
        If strCurrentMessageId = "" OrElse strCurrentMessageId <> SelectedMessageId() Then Exit Sub
        Try
            Dim objMessage As New Message
            objMessage.Mime = objExpressDatabase.GetMime(strCurrentMessageId)
            objMessage.DecodeMime()
            txtMessage.Text = objMessage.DisplayFormat(False, False)

            Dim objDatabase As ExpressDatabase = objExpressDatabase
            If objGlobalDatabase.IsGlobalMessage(strCurrentMessageId) Then objDatabase = objGlobalDatabase
            If objDatabase.MessageUnread(strCurrentMessageId) Then
                objDatabase.SetMessageUnread(strCurrentMessageId, False)
                grdMessageList.SelectedRows(0).DefaultCellStyle.Font = fntDefaultCellFont
                RefreshFolderCounts()
            End If
        Catch
            Exceptions("Main.tmrGetMessage_Tick exception: " & Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' Messages of the Outbox and Drafts open in the editor, the others in the reader.
    ''' </summary>
    Private Sub grdMessageList_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles grdMessageList.CellDoubleClick

        If e.RowIndex < 0 Then Exit Sub
        OpenMessage()

    End Sub

    Private Sub OpenMessage()

        Dim strMessageId As String = SelectedMessageId()
        If strMessageId = "" Then Exit Sub
        If strDisplayFolder = "Outbox" OrElse strDisplayFolder = "Drafts" Then
            Dim dlgEdit As New MessageEditor
            dlgEdit.EditMessage(strMessageId, strDisplayFolder)
            Exit Sub
        End If
        Dim objMessage As New Message
        objMessage.Mime = objExpressDatabase.GetMime(strMessageId)
        objMessage.DecodeMime()
        Dim dlgReader As New MessageReader
        dlgReader.ShowMessage(strMessageId, objMessage.DisplayFormat(False, False), objMessage.Attachments.Count > 0, objMessage.Subject, strDisplayFolder)

    End Sub

    Private Sub grdMessageList_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles grdMessageList.CellContentClick

        If e.RowIndex >= 0 AndAlso e.ColumnIndex = intColAttachmentIcon Then ViewAttachments()

    End Sub

    Private Sub grdMessageList_KeyDown(sender As Object, e As KeyEventArgs) Handles grdMessageList.KeyDown

        If e.KeyCode = Keys.Delete Then
            RemoveSelectedMessages()
            e.Handled = True
        ElseIf e.KeyCode = Keys.Enter Then
            OpenMessage()
            e.Handled = True
        End If

    End Sub

    Private Sub MoveSelectedMessages(strNewFolder As String)

        strNewFolder = RemoveFolderCount(strNewFolder).Trim
        If strNewFolder = "" OrElse grdMessageList.SelectedRows.Count = 0 Then Exit Sub
        If strNewFolder = strDisplayFolder Then Exit Sub
        For Each objRow As DataGridViewRow In grdMessageList.SelectedRows
            Dim strMessageId As String = CStr(objRow.Cells(intColMessageID).Value)
            objExpressDatabase.ChangeFolder(strMessageId, strNewFolder, False)
            If strDisplayFolder = "Outbox" Then objExpressDatabase.SetMessageSendPending(strMessageId, False, False)
        Next
        objExpressDatabase.WriteRegistry("MoveSelectedMessages")
        objGlobalDatabase.WriteRegistry("MoveSelectedMessages")
        RefreshFolderCounts()
        DisplayFolder(strDisplayFolder)

    End Sub

    ''' <summary>
    ''' Deleting moves messages to Deleted Items; deleting there removes them for good.
    ''' </summary>
    Private Sub RemoveSelectedMessages()

        If grdMessageList.SelectedRows.Count = 0 Then Exit Sub
        If strDisplayFolder <> "Deleted Items" Then
            MoveSelectedMessages("Deleted Items")
            Exit Sub
        End If
        If MessageBox.Show("Permanently delete the selected messages?", "Delete messages", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) <> Windows.Forms.DialogResult.OK Then Exit Sub
        blnRemovingMessages = True
        For Each objRow As DataGridViewRow In grdMessageList.SelectedRows
            objExpressDatabase.RemoveMessage(CStr(objRow.Cells(intColMessageID).Value), False)
        Next
        objExpressDatabase.WriteRegistry("RemoveSelectedMessages")
        blnRemovingMessages = False
        RefreshFolderCounts()
        DisplayFolder(strDisplayFolder)

    End Sub

    Private Sub mnuMoveToRead_Click(sender As Object, e As EventArgs) Handles mnuMoveToRead.Click
        MoveSelectedMessages("Read Items")
    End Sub

    Private Sub mnuMoveToSaved_Click(sender As Object, e As EventArgs) Handles mnuMoveToSaved.Click
        MoveSelectedMessages("Saved Items")
    End Sub

    Private Sub mnuMoveToDeleted_Click(sender As Object, e As EventArgs) Handles mnuMoveToDeleted.Click
        MoveSelectedMessages("Deleted Items")
    End Sub

    Private Sub mnuMoveToSelected_Click(sender As Object, e As EventArgs) Handles mnuMoveToSelected.Click, mnuMove.Click
        MoveSelectedMessages(cmbFolders.Text)
    End Sub

    Private Sub mnuRemove_Click(sender As Object, e As EventArgs) Handles mnuRemove.Click
        RemoveSelectedMessages()
    End Sub

    Public Sub DisplayContacts()

        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(AddressOf DisplayContacts))
            Return
        End If
        lstContacts.Items.Clear()
        SyncLock objDatabaseLock
            For Each strName As String In objExpressDatabase.GetContacts.Keys
                lstContacts.Items.Add(strName)
            Next
        End SyncLock

    End Sub

    Private Sub SetListColors()

        For Each lstList As ListBox In {lstFixedFolders, lstPersonalFolders, lstGlobalFoldersMain, lstContacts}
            lstList.ForeColor = clrForeColorLists
            lstList.BackColor = clrBackColorLists
        Next
        grdMessageList.DefaultCellStyle.ForeColor = clrForeColorLists
        grdMessageList.DefaultCellStyle.BackColor = clrBackColorLists
        grdMessageList.BackgroundColor = clrBackColorLists

    End Sub

    ''' <summary>
    ''' Applies fntText to the message text and fntLists to the lists; returns "" or the error.
    ''' </summary>
    Private Function SetFont() As String

        Try
            If fntText IsNot Nothing Then txtMessage.Font = fntText
            If fntLists IsNot Nothing Then
                fntDefaultCellFont = fntLists
                fntUnreadBoldCached = New Font(fntLists, FontStyle.Bold)
                grdMessageList.DefaultCellStyle.Font = fntLists
                For Each lstList As ListBox In {lstFixedFolders, lstPersonalFolders, lstGlobalFoldersMain, lstContacts}
                    lstList.Font = fntLists
                Next
            End If
            DisplayFolder(strDisplayFolder)
        Catch
            Return Err.Description
        End Try
        Return ""

    End Function

#End Region

#Region "Status and background"

    ''' <summary>
    ''' Nothing leaves a label as it is. While a session is active no other session can be opened.
    ''' </summary>
    Public Sub UpdateMainStatusBar(strStatus As String, strAdvice As String, blnSessionActive As Boolean)

        If objMain IsNot Nothing AndAlso objMain IsNot Me Then
            objMain.UpdateMainStatusBar(strStatus, strAdvice, blnSessionActive)
            Return
        End If
        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(Sub() UpdateMainStatusBar(strStatus, strAdvice, blnSessionActive)))
            Return
        End If
        If strStatus IsNot Nothing Then lblStatus.Text = strStatus
        If strAdvice IsNot Nothing Then lblAdvice.Text = strAdvice
        mnuStartSession.Enabled = Not blnSessionActive
        cmbSessionType.Enabled = Not blnSessionActive
        tsbOpenSession.Enabled = Not blnSessionActive
        ' A session that ended may have moved messages from the Outbox
        If Not blnSessionActive Then RefreshFolderCounts()

    End Sub

    ''' <summary>
    ''' A message was posted to the Outbox: counts are refreshed and a send is asked for.
    ''' </summary>
    Public Sub MessageSent()

        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(AddressOf MessageSent))
            Return
        End If
        RefreshFolderCounts()
        If strDisplayFolder = "Outbox" Then DisplayFolder("Outbox")
        CheckImmediateServerSend()

    End Sub

    Public Sub SetGPSPositionIcon()

        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(AddressOf SetGPSPositionIcon))
            Return
        End If
        blnGPSPositionIcon = blnGPSPositionValid
        If blnGPSPositionValid Then
            tsbPositionReport.ToolTipText = "Position report - GPS " & strGPSStatus
        Else
            tsbPositionReport.ToolTipText = "Position report"
        End If

    End Sub

    Private Sub tmrGPS_Tick(sender As Object, e As EventArgs) Handles tmrGPS.Tick

        ' A fix older than a minute is no longer current
        If blnGPSPositionValid AndAlso (Date.UtcNow - dttLastGPSFix).TotalMinutes > 1 Then blnGPSPositionValid = False
        If blnGPSPositionIcon <> blnGPSPositionValid Then SetGPSPositionIcon()

    End Sub

    ''' <summary>
    ''' Messages received by a session are announced after it stored them.
    ''' </summary>
    Private Sub tmrNewMessage_Tick(sender As Object, e As EventArgs) Handles tmrNewMessage.Tick

        Dim intNew As Integer = 0
        SyncLock objNewMessageSync
            intNew = queNewMessage.Count
            queNewMessage.Clear()
        End SyncLock
        If intNew = 0 Then Exit Sub

        blnNewMessage = True
        RefreshFolderCounts()
        If strDisplayFolder = "Inbox" Then DisplayFolder("Inbox")
        UpdateMainStatusBar(Nothing, intNew.ToString & " new message(s) received", objSession IsNot Nothing AndAlso objSession.Active)
        If NewMessageNotification() AndAlso (Date.UtcNow - dttLastNotificationSound).TotalSeconds > 10 Then
            dttLastNotificationSound = Date.UtcNow
            Try
                My.Computer.Audio.Play(strExecutionDirectory & strNewMessageNotificationSound)
            Catch
                Exceptions("Main.tmrNewMessage_Tick sound: " & Err.Description, True)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Starts the session or the send that the program scheduled.
    ''' </summary>
    Private Sub tmrPoll_Tick(sender As Object, e As EventArgs) Handles tmrPoll.Tick

        If blnPollTickActive Then Exit Sub
        blnPollTickActive = True
        Try
            ' An installed update marked <restart> (Autoupdate) restarts the program into it
            If blnAutoupdateRestart Then
                blnAutoupdateRestart = False
                Application.Restart()
                Exit Try
            End If
            If Date.UtcNow >= dttAutoSend Then StartAutomaticSend()
            If Date.UtcNow >= dttAutoSessionStart Then
                dttAutoSessionStart = Date.MaxValue
                cmbSessionType.Text = strAutoSessionType
                StartSession()
            End If
        Catch
            Exceptions("Main.tmrPoll_Tick exception: " & Err.Description, True)
        End Try
        blnPollTickActive = False

    End Sub

#End Region

#Region "Sessions"

    ''' <summary>
    ''' Opens the session form for the type chosen in cmbSessionType. Telnet Tortatra, Radio-only
    ''' and P2P have no window: they exchange through the background telnet send, Tortatra and
    ''' Radio-only sending the whole Outbox.
    ''' </summary>
    Public Sub StartSession()

        Dim strType As String = cmbSessionType.Text.Trim
        If strType = "" Then
            MessageBox.Show("Select a session type first.", "No session type", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        If objSession IsNot Nothing AndAlso objSession.Active Then
            objSession.ShowSession()
            Exit Sub
        End If

        blnRadioOnlySession = strType.EndsWith("Radio-only")
        blnPostOfficeSession = strType.EndsWith("Post Office")

        Dim frmSession As Form = Nothing
        If strType = "Telnet Tortatra" Then
            If blnUseSOLRITRARelay And blnTelnetRelayLocal Then
                StartSendToMessageServer("", strSOLRITRARelayLocalMailServer, True)
            Else
                StartSendToMessageServer("", strCMSMailServer, True)
            End If
        ElseIf strType = "Telnet Radio-only" Then
            StartSendToMessageServer("", strSOLRITRARelayROMailServer, True)
        ElseIf strType = "Telnet P2P" Then
            LoadP2PTelnetList()
            If dicP2PTelnetStations.Count = 0 Then
                MessageBox.Show("No Telnet P2P stations are set up.", "Telnet P2P", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            For Each strStation As String In dicP2PTelnetStations.Keys
                StartSendToMessageServer("", strStation)
            Next
        ElseIf strType = "Telnet Post Office" Then
            frmSession = New TelnetMESHSession
        ElseIf strType = "Iridium GO Tortatra" Then
            frmSession = New TelnetIridiumGoSession
        ElseIf strType.StartsWith("Packet") Then
            If strType.EndsWith("P2P") Then frmSession = New PacketP2PSession Else frmSession = New PacketSELSALORSession
        ElseIf strType.StartsWith("Pactor") OrElse strType.StartsWith("Robust Packet") Then
            If strType.EndsWith("P2P") Then frmSession = New PactorP2PSession Else frmSession = New PactorSELSALORSession
        ElseIf strType.StartsWith("Ardop") Then
            frmSession = New ArdopSession
        ElseIf strType.StartsWith("Vara HF") OrElse strType.StartsWith("Vara FM") Then
            frmSession = New VaraSession
        ElseIf strType.StartsWith("Timewave PK-Link") OrElse strType = "PK-Link P2P" Then
            frmSession = New TwArdopSession
        ElseIf strType.StartsWith("WINMOR") Then
            frmSession = New WINMORSession
        End If

        objINIFile.WriteString("Properties", "Session Type", strType)
        If frmSession Is Nothing Then
            UpdateMainStatusBar(Nothing, strType & ": background exchange started", False)
            Exit Sub
        End If

        strCurrentSession = strType
        objSession = TryCast(frmSession, Session)
        UpdateMainStatusBar(strType & " session", "", True)
        frmSession.Show()

    End Sub

    Private Sub mnuStartSession_Click(sender As Object, e As EventArgs) Handles mnuStartSession.Click, tsbOpenSession.Click
        StartSession()
    End Sub

#End Region

#Region "Message jobs"

    Private Sub NewMessage(sender As Object, e As EventArgs) Handles mnuNewMessage.Click, mnuMessageNew.Click, tsbNewMessage.Click
        Dim dlgMessage As New MessageEditor
        dlgMessage.NewMessage("")
    End Sub

    Private Sub ReplyToMessage()
        Dim strMessageId As String = SelectedMessageId()
        If strMessageId = "" Then Exit Sub
        Dim dlgMessage As New MessageEditor
        dlgMessage.ReplyToSender(strMessageId)
    End Sub

    Private Sub mnuReply_Click(sender As Object, e As EventArgs) Handles mnuReply.Click, mnuMessageReply.Click, tsbReply.Click
        ReplyToMessage()
    End Sub

    Private Sub mnuReplyAll_Click(sender As Object, e As EventArgs) Handles mnuReplyAll.Click, mnuMessageReplyAll.Click, tsbReplyToAll.Click
        Dim strMessageId As String = SelectedMessageId()
        If strMessageId = "" Then Exit Sub
        Dim dlgMessage As New MessageEditor
        dlgMessage.ReplyToAll(strMessageId)
    End Sub

    Private Sub DoMessageForward(blnNoChange As Boolean)
        Dim strMessageId As String = SelectedMessageId()
        If strMessageId = "" Then Exit Sub
        Dim dlgMessage As New MessageEditor
        dlgMessage.ForwardMessage(strMessageId, blnNoChange)
    End Sub

    Private Sub mnuForward_Click(sender As Object, e As EventArgs) Handles mnuForward.Click, mnuMessageForward.Click, tsbForward.Click
        DoMessageForward(False)
    End Sub

    Private Sub mnuForwardWithoutChange_Click(sender As Object, e As EventArgs) Handles mnuForwardWithoutChange.Click, tsbForwardWithoutChange.Click
        DoMessageForward(True)
    End Sub

    Private Sub mnuAcknowledgeReceipt_Click(sender As Object, e As EventArgs) Handles mnuAcknowledgeReceipt.Click, tsbAcknowledge.Click
        Dim strMessageId As String = SelectedMessageId()
        If strMessageId = "" Then Exit Sub
        Dim dlgMessage As New MessageEditor
        dlgMessage.AcknowledgeReceipt(strMessageId)
    End Sub

    Private Sub mnuEdit_Click(sender As Object, e As EventArgs) Handles mnuEdit.Click, mnuMessageEdit.Click
        Dim strMessageId As String = SelectedMessageId()
        If strMessageId = "" Then Exit Sub
        Dim dlgMessage As New MessageEditor
        dlgMessage.EditMessage(strMessageId, strDisplayFolder)
    End Sub

    Private Sub tsbSave_Click(sender As Object, e As EventArgs) Handles tsbSave.Click, mnuExportMessage.Click
        SaveMessageAs()
    End Sub

    Private Sub PrintMessage(sender As Object, e As EventArgs) Handles mnuPrint.Click, tsbPrint.Click, PrintMessageToolStripMenuItem.Click
        If txtMessage.Text.Trim = "" Then Exit Sub
        PrintText(txtMessage.Text, strCurrentMessageId)
    End Sub

    Private Sub mnuCopy_Click(sender As Object, e As EventArgs) Handles mnuCopy.Click
        txtMessage.Copy()
    End Sub

    Private Sub mnuSelectAll_Click(sender As Object, e As EventArgs) Handles mnuSelectAll.Click
        txtMessage.SelectAll()
    End Sub

    Private Sub ViewAttachments()
        Dim strMessageId As String = SelectedMessageId()
        If strMessageId = "" Then Exit Sub
        Dim objMessage As New Message
        objMessage.Mime = objExpressDatabase.GetMime(strMessageId)
        objMessage.DecodeMime()
        Dim dlgAttachments As New AttachmentsList
        dlgAttachments.View(strMessageId, objMessage.Attachments, False, False)
    End Sub

    Private Sub mnuViewAttachments_Click(sender As Object, e As EventArgs) Handles mnuViewAttachments.Click
        ViewAttachments()
    End Sub

    Private Sub lstContacts_DoubleClick(sender As Object, e As EventArgs) Handles lstContacts.DoubleClick
        If lstContacts.SelectedItem Is Nothing Then Exit Sub
        Dim dlgMessage As New MessageEditor
        dlgMessage.NewMessage(lstContacts.SelectedItem.ToString)
    End Sub

#End Region

#Region "Settings and dialogs"

    Private Sub mnuContacts_Click(sender As Object, e As EventArgs) Handles mnuContacts.Click, lblContacts.Click
        Dim dlgContacts As New Contacts
        dlgContacts.ShowDialog()
        DisplayContacts()
    End Sub

    Private Sub mnuGroupAddresses_Click(sender As Object, e As EventArgs) Handles mnuGroupAddresses.Click
        Dim dlgGroups As New GroupAddresses
        dlgGroups.ShowDialog()
    End Sub

    Private Sub mnuPersonalFolders_Click(sender As Object, e As EventArgs) Handles mnuPersonalFolders.Click, lblPersonal.Click
        Dim dlgFolders As New PersonalFolders
        dlgFolders.ShowDialog()
    End Sub

    Private Sub mnuGlobalFolders_Click(sender As Object, e As EventArgs) Handles mnuGlobalFolders.Click, lblGlobalFolders.Click
        Dim dlgFolders As New GlobalFolders
        dlgFolders.ShowDialog()
    End Sub

    Private Sub mnuTemplates_Click(sender As Object, e As EventArgs) Handles mnuTemplates.Click
        Dim dlgTemplates As New TemplateManager(False)
        dlgTemplates.ShowDialog()
    End Sub

    Private Sub mnuSetDefaultTemplate_Click(sender As Object, e As EventArgs) Handles mnuSetDefaultTemplate.Click
        Dim dlgDefault As New DialogDefaultTemplate
        dlgDefault.ShowDialog()
    End Sub

    Private Sub mnuSetFavoriteTemplates_Click(sender As Object, e As EventArgs) Handles mnuSetFavoriteTemplates.Click
        Dim dlgFavorites As New SetFavoriteTemplates
        dlgFavorites.ShowDialog()
    End Sub

    Private Sub mnuHtmlForms_Click(sender As Object, e As EventArgs) Handles mnuHtmlForms.Click
        Dim dlgForms As New FormManager(False)
        dlgForms.ShowDialog()
    End Sub

    Private Sub mnuHtmlForm_Click(sender As Object, e As EventArgs) Handles mnuHtmlForm.Click
        Dim dlgSettings As New DialogFormSettings
        dlgSettings.ShowDialog()
    End Sub

    Private Sub mnuUserOptions_Click(sender As Object, e As EventArgs) Handles mnuUserOptions.Click
        Dim dlgOptions As New UserOptions
        dlgOptions.ShowDialog()
    End Sub

    Private Sub mnuRadioNetworkParameters_Click(sender As Object, e As EventArgs) Handles mnuRadioNetworkParameters.Click
        Dim dlgParameters As New RadioNetworkParameters
        dlgParameters.ShowDialog()
    End Sub

    Private Sub mnuGPS_Click(sender As Object, e As EventArgs) Handles mnuGPS.Click, tsbPositionReport.Click
        Dim dlgPosition As New PositionReport
        dlgPosition.ShowDialog()
    End Sub

    Private Sub tsbCatalogRequest_Click(sender As Object, e As EventArgs) Handles tsbCatalogRequest.Click, mnuTortatraCatalog.Click
        If dlgSELSALORCatalog Is Nothing OrElse dlgSELSALORCatalog.IsDisposed Then dlgSELSALORCatalog = New SELSALORCatalog
        dlgSELSALORCatalog.Show()
    End Sub

    Private Sub mnuMakeDefChannelsFile_Click(sender As Object, e As EventArgs) Handles mnuMakeDefChannelsFile.Click
        MessageBox.Show(MakeDefaultSOLRITRAChannelsFile(strServiceCodes), "Default SOLRITRA channel files")
    End Sub

    Private Sub ShowHelp(enmNavigator As HelpNavigator)
        Try
            Help.ShowHelp(Me, strExecutionDirectory & "SOLRITRA Express.chm", enmNavigator)
        Catch
            Exceptions("Main.ShowHelp exception: " & Err.Description, True)
        End Try
    End Sub

    Private Sub mnuHelpContents_Click(sender As Object, e As EventArgs) Handles mnuHelpContents.Click, tsbHelp.Click
        ShowHelp(HelpNavigator.TableOfContents)
    End Sub

    Private Sub mnuHelpIndex_Click(sender As Object, e As EventArgs) Handles mnuHelpIndex.Click
        ShowHelp(HelpNavigator.Index)
    End Sub

    Private Sub mnuAbout_Click(sender As Object, e As EventArgs) Handles mnuAbout.Click
        Dim dlgAbout As New About
        dlgAbout.ShowDialog()
    End Sub

    Private Sub mnuPreferences_Click(sender As Object, e As EventArgs) Handles mnuPreferences.Click
        Dim dlgPreferences As New DialogPreferences
        dlgPreferences.ShowDialog()
    End Sub

    Private Sub mnuMessageNotification_Click(sender As Object, e As EventArgs) Handles mnuMessageNotification.Click
        Dim dlgNotification As New DialogMessageNotification
        dlgNotification.ShowDialog()
    End Sub

    ''' <summary>
    ''' The GRIB request chosen on the map is posted to INQUIRY like a catalog request; the map
    ''' settings are kept for the next request.
    ''' </summary>
    Private Sub tsbGRIB_Click(sender As Object, e As EventArgs) Handles tsbGRIB.Click, MnuGribFile.Click
        Dim dlgGrib As New MapRegion
        dlgGrib.SetParameters(objINIFile.GetString("GRIB", "Map Parameters", ""))
        If dlgGrib.ShowDialog() <> DialogResult.OK Then Exit Sub
        objINIFile.WriteString("GRIB", "Map Parameters", dlgGrib.GetParameterString())
        Dim objMsg As New Message
        objMsg.AddAddress("INQUIRY", False)
        objMsg.MessageDate = Date.UtcNow
        objMsg.Subject = "REQUEST"
        objMsg.Sender = strMyCallsign
        objMsg.ReplyTo = strMyCallsign
        objMsg.Source = strMyCallsign
        objMsg.Body = dlgGrib.GetRequest()
        objExpressDatabase.SaveMessage(objMsg, "Outbox", True, False, False)
        objExpressDatabase.SetMessageSendPending(objMsg.MessageId, True, True)
        MessageSent()
    End Sub

    Private Sub mnuBackup_Click(sender As Object, e As EventArgs) Handles mnuBackup.Click
        Dim dlgBackup As New DialogBackup
        dlgBackup.ShowDialog()
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

#End Region

End Class
