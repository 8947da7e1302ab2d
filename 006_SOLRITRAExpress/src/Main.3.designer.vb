Partial Class Main
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Main))
        Me.mnuMain = New System.Windows.Forms.MenuStrip()
        Me.cmbCallSign = New System.Windows.Forms.ToolStripComboBox()
        Me.mnuAddCallsign = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFiles = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuProperties = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFont = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFontLists = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSetColors = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuGPS = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTortatraCatalog = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuGribFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuPreferences = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMessageNotification = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserOptions = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHtmlForm = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAutoSessionOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator19 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuContacts = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGroupAddresses = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator17 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuPersonalFolders = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGlobalFolders = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator20 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuRadioNetworkParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator21 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSetPropParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator30 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuViewUsageStatistics = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator22 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuViewBackgroundTasks = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator13 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuBackup = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMakeDefChannelsFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMessage = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNewMessage = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator15 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuReply = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuReplyAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuForward = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuForwardWithoutChange = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAcknowledgeReceipt = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator24 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSaveMessageAs = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator16 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuEdit = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator14 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuTemplates = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSetDefaultTemplate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSetFavoriteTemplates = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator18 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuHtmlForms = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator26 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuImportFormXmlFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator23 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuGenerate309 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator25 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFormData = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator27 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuExportMessages = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImportMessages = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArchiveMessages = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuViewAttachments = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMove = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmbFolders = New System.Windows.Forms.ToolStripComboBox()
        Me.mnuRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStartSession = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmbSessionType = New System.Windows.Forms.ToolStripComboBox()
        Me.mnuLogs = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelpContents = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelpIndex = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuShowLicenseAgreement = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuShowRevisionHistory = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator32 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.barStatus = New System.Windows.Forms.StatusStrip()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblAdvice = New System.Windows.Forms.ToolStripStatusLabel()
        Me.splFolders = New System.Windows.Forms.SplitContainer()
        Me.lstContacts = New System.Windows.Forms.ListBox()
        Me.lblContacts = New System.Windows.Forms.Label()
        Me.lstGlobalFoldersMain = New System.Windows.Forms.ListBox()
        Me.lblGlobalFolders = New System.Windows.Forms.Label()
        Me.lstPersonalFolders = New System.Windows.Forms.ListBox()
        Me.lblPersonal = New System.Windows.Forms.Label()
        Me.lstFixedFolders = New System.Windows.Forms.ListBox()
        Me.lblFixed = New System.Windows.Forms.Label()
        Me.splMessages = New System.Windows.Forms.SplitContainer()
        Me.grdMessageList = New System.Windows.Forms.DataGridView()
        Me.AttachmentsIcon = New System.Windows.Forms.DataGridViewImageColumn()
        Me.StateIcon = New System.Windows.Forms.DataGridViewImageColumn()
        Me.DateTime = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.MessageID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.MessageSize = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Source = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Sender = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Recipient = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Subject = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.mnuSelectionAction = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuMoveToRead = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMoveToSaved = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMoveToDeleted = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMoveToSelected = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator28 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuRightSaveMessageAs = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator29 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuMapMessageOrigin = New System.Windows.Forms.ToolStripMenuItem()
        Me.PrintMessageToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtMessage = New System.Windows.Forms.TextBox()
        Me.mnuMessageAction = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuMessageNew = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMessageReply = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMessageReplyAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMessageForward = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMessageEdit = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPrint = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuExportMessage = New System.Windows.Forms.ToolStripMenuItem()
        Me.tmrStart = New System.Windows.Forms.Timer(Me.components)
        Me.tmrGetMessage = New System.Windows.Forms.Timer(Me.components)
        Me.tmrPoll = New System.Windows.Forms.Timer(Me.components)
        Me.tmrNewMessage = New System.Windows.Forms.Timer(Me.components)
        Me.tmrMessageRead = New System.Windows.Forms.Timer(Me.components)
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.tsbNewMessage = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsbReply = New System.Windows.Forms.ToolStripButton()
        Me.tsbReplyToAll = New System.Windows.Forms.ToolStripButton()
        Me.tsbAcknowledge = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsbForward = New System.Windows.Forms.ToolStripButton()
        Me.tsbForwardWithoutChange = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator31 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsbFindMessages = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsbPositionReport = New System.Windows.Forms.ToolStripButton()
        Me.tsbFormMap = New System.Windows.Forms.ToolStripButton()
        Me.tsbShowMessageMap = New System.Windows.Forms.ToolStripButton()
        Me.tsbCatalogRequest = New System.Windows.Forms.ToolStripButton()
        Me.tsbGRIB = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator12 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsbSave = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator10 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsbPrint = New System.Windows.Forms.ToolStripButton()
        Me.toolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsbOpenSession = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator11 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsbHelp = New System.Windows.Forms.ToolStripButton()
        Me.tooltip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.tmrGPS = New System.Windows.Forms.Timer(Me.components)
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.BackgroundWorker2 = New System.ComponentModel.BackgroundWorker()
        Me.mnuMain.SuspendLayout()
        Me.barStatus.SuspendLayout()
        CType(Me.splFolders, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splFolders.Panel1.SuspendLayout()
        Me.splFolders.Panel2.SuspendLayout()
        Me.splFolders.SuspendLayout()
        CType(Me.splMessages, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splMessages.Panel1.SuspendLayout()
        Me.splMessages.Panel2.SuspendLayout()
        Me.splMessages.SuspendLayout()
        CType(Me.grdMessageList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuSelectionAction.SuspendLayout()
        Me.mnuMessageAction.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuMain
        '
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmbCallSign, Me.mnuAddCallsign, Me.mnuFiles, Me.mnuMessage, Me.mnuViewAttachments, Me.mnuMove, Me.cmbFolders, Me.mnuRemove, Me.mnuStartSession, Me.cmbSessionType, Me.mnuLogs, Me.mnuHelp})
        Me.mnuMain.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.mnuMain.Location = New System.Drawing.Point(0, 0)
        Me.mnuMain.Name = "mnuMain"
        Me.mnuMain.Size = New System.Drawing.Size(1012, 46)
        Me.mnuMain.TabIndex = 0
        Me.mnuMain.Text = "MenuStrip1"
        '
        'cmbCallSign
        '
        Me.cmbCallSign.MaxDropDownItems = 12
        Me.cmbCallSign.Name = "cmbCallSign"
        Me.cmbCallSign.Size = New System.Drawing.Size(125, 23)
        '
        'mnuAddCallsign
        '
        Me.mnuAddCallsign.Name = "mnuAddCallsign"
        Me.mnuAddCallsign.Size = New System.Drawing.Size(86, 19)
        Me.mnuAddCallsign.Text = "Add Callsign"
        '
        'mnuFiles
        '
        Me.mnuFiles.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuProperties, Me.ToolStripSeparator2, Me.mnuFont, Me.mnuFontLists, Me.mnuSetColors, Me.ToolStripSeparator3, Me.mnuGPS, Me.mnuTortatraCatalog, Me.MnuGribFile, Me.ToolStripSeparator5, Me.mnuPreferences, Me.mnuMessageNotification, Me.mnuUserOptions, Me.mnuHtmlForm, Me.mnuAutoSessionOpen, Me.ToolStripSeparator19, Me.mnuContacts, Me.mnuGroupAddresses, Me.ToolStripSeparator17, Me.mnuPersonalFolders, Me.mnuGlobalFolders, Me.ToolStripSeparator20, Me.mnuRadioNetworkParameters, Me.ToolStripSeparator21, Me.mnuSetPropParameters, Me.ToolStripSeparator30, Me.mnuViewUsageStatistics, Me.ToolStripSeparator22, Me.mnuViewBackgroundTasks, Me.ToolStripSeparator13, Me.mnuBackup, Me.ToolStripSeparator1, Me.mnuExit, Me.mnuMakeDefChannelsFile})
        Me.mnuFiles.Name = "mnuFiles"
        Me.mnuFiles.Size = New System.Drawing.Size(61, 19)
        Me.mnuFiles.Text = "Settings"
        '
        'mnuProperties
        '
        Me.mnuProperties.Name = "mnuProperties"
        Me.mnuProperties.Size = New System.Drawing.Size(272, 22)
        Me.mnuProperties.Text = "Tortatra Express Setup..."
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(269, 6)
        '
        'mnuFont
        '
        Me.mnuFont.Name = "mnuFont"
        Me.mnuFont.Size = New System.Drawing.Size(272, 22)
        Me.mnuFont.Text = "Font for text..."
        '
        'mnuFontLists
        '
        Me.mnuFontLists.Name = "mnuFontLists"
        Me.mnuFontLists.Size = New System.Drawing.Size(272, 22)
        Me.mnuFontLists.Text = "Font for lists..."
        '
        'mnuSetColors
        '
        Me.mnuSetColors.Name = "mnuSetColors"
        Me.mnuSetColors.Size = New System.Drawing.Size(272, 22)
        Me.mnuSetColors.Text = "Set color themes"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(269, 6)
        '
        'mnuGPS
        '
        Me.mnuGPS.Name = "mnuGPS"
        Me.mnuGPS.Size = New System.Drawing.Size(272, 22)
        Me.mnuGPS.Text = "GPS / Position Reports..."
        '
        'mnuTortatraCatalog
        '
        Me.mnuTortatraCatalog.Name = "mnuTortatraCatalog"
        Me.mnuTortatraCatalog.Size = New System.Drawing.Size(272, 22)
        Me.mnuTortatraCatalog.Text = "Tortatra Catalog Requests..."
        '
        'MnuGribFile
        '
        Me.MnuGribFile.Name = "MnuGribFile"
        Me.MnuGribFile.Size = New System.Drawing.Size(272, 22)
        Me.MnuGribFile.Text = "GRIB file request..."
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(269, 6)
        '
        'mnuPreferences
        '
        Me.mnuPreferences.Name = "mnuPreferences"
        Me.mnuPreferences.Size = New System.Drawing.Size(272, 22)
        Me.mnuPreferences.Text = "Preferences..."
        '
        'mnuMessageNotification
        '
        Me.mnuMessageNotification.Name = "mnuMessageNotification"
        Me.mnuMessageNotification.Size = New System.Drawing.Size(272, 22)
        Me.mnuMessageNotification.Text = "Message Notification and Forwarding"
        '
        'mnuUserOptions
        '
        Me.mnuUserOptions.Name = "mnuUserOptions"
        Me.mnuUserOptions.Size = New System.Drawing.Size(272, 22)
        Me.mnuUserOptions.Text = "CMS Forwarding and User Options..."
        '
        'mnuHtmlForm
        '
        Me.mnuHtmlForm.Name = "mnuHtmlForm"
        Me.mnuHtmlForm.Size = New System.Drawing.Size(272, 22)
        Me.mnuHtmlForm.Text = "Form settings..."
        '
        'mnuAutoSessionOpen
        '
        Me.mnuAutoSessionOpen.Name = "mnuAutoSessionOpen"
        Me.mnuAutoSessionOpen.Size = New System.Drawing.Size(272, 22)
        Me.mnuAutoSessionOpen.Text = "Auto session open on startup..."
        '
        'ToolStripSeparator19
        '
        Me.ToolStripSeparator19.Name = "ToolStripSeparator19"
        Me.ToolStripSeparator19.Size = New System.Drawing.Size(269, 6)
        '
        'mnuContacts
        '
        Me.mnuContacts.Name = "mnuContacts"
        Me.mnuContacts.Size = New System.Drawing.Size(272, 22)
        Me.mnuContacts.Text = "Contacts..."
        '
        'mnuGroupAddresses
        '
        Me.mnuGroupAddresses.Name = "mnuGroupAddresses"
        Me.mnuGroupAddresses.Size = New System.Drawing.Size(272, 22)
        Me.mnuGroupAddresses.Text = "Group Addresses..."
        '
        'ToolStripSeparator17
        '
        Me.ToolStripSeparator17.Name = "ToolStripSeparator17"
        Me.ToolStripSeparator17.Size = New System.Drawing.Size(269, 6)
        '
        'mnuPersonalFolders
        '
        Me.mnuPersonalFolders.Name = "mnuPersonalFolders"
        Me.mnuPersonalFolders.Size = New System.Drawing.Size(272, 22)
        Me.mnuPersonalFolders.Text = "Add Personal Folder..."
        '
        'mnuGlobalFolders
        '
        Me.mnuGlobalFolders.Name = "mnuGlobalFolders"
        Me.mnuGlobalFolders.Size = New System.Drawing.Size(272, 22)
        Me.mnuGlobalFolders.Text = "Add Global Folder..."
        '
        'ToolStripSeparator20
        '
        Me.ToolStripSeparator20.Name = "ToolStripSeparator20"
        Me.ToolStripSeparator20.Size = New System.Drawing.Size(269, 6)
        '
        'mnuRadioNetworkParameters
        '
        Me.mnuRadioNetworkParameters.Name = "mnuRadioNetworkParameters"
        Me.mnuRadioNetworkParameters.Size = New System.Drawing.Size(272, 22)
        Me.mnuRadioNetworkParameters.Text = "Hybrid Network Parameters"
        '
        'ToolStripSeparator21
        '
        Me.ToolStripSeparator21.Name = "ToolStripSeparator21"
        Me.ToolStripSeparator21.Size = New System.Drawing.Size(269, 6)
        '
        'mnuSetPropParameters
        '
        Me.mnuSetPropParameters.Name = "mnuSetPropParameters"
        Me.mnuSetPropParameters.Size = New System.Drawing.Size(272, 22)
        Me.mnuSetPropParameters.Text = "Propagation calculation parameters"
        '
        'ToolStripSeparator30
        '
        Me.ToolStripSeparator30.Name = "ToolStripSeparator30"
        Me.ToolStripSeparator30.Size = New System.Drawing.Size(269, 6)
        '
        'mnuViewUsageStatistics
        '
        Me.mnuViewUsageStatistics.Name = "mnuViewUsageStatistics"
        Me.mnuViewUsageStatistics.Size = New System.Drawing.Size(272, 22)
        Me.mnuViewUsageStatistics.Text = "View Usage Statistics"
        '
        'ToolStripSeparator22
        '
        Me.ToolStripSeparator22.Name = "ToolStripSeparator22"
        Me.ToolStripSeparator22.Size = New System.Drawing.Size(269, 6)
        '
        'mnuViewBackgroundTasks
        '
        Me.mnuViewBackgroundTasks.Name = "mnuViewBackgroundTasks"
        Me.mnuViewBackgroundTasks.Size = New System.Drawing.Size(272, 22)
        Me.mnuViewBackgroundTasks.Text = "View background tasks..."
        '
        'ToolStripSeparator13
        '
        Me.ToolStripSeparator13.Name = "ToolStripSeparator13"
        Me.ToolStripSeparator13.Size = New System.Drawing.Size(269, 6)
        '
        'mnuBackup
        '
        Me.mnuBackup.Name = "mnuBackup"
        Me.mnuBackup.Size = New System.Drawing.Size(272, 22)
        Me.mnuBackup.Text = "Backup and restore databases..."
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(269, 6)
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(272, 22)
        Me.mnuExit.Text = "E&xit"
        '
        'mnuMakeDefChannelsFile
        '
        Me.mnuMakeDefChannelsFile.Name = "mnuMakeDefChannelsFile"
        Me.mnuMakeDefChannelsFile.Size = New System.Drawing.Size(272, 22)
        Me.mnuMakeDefChannelsFile.Text = "Make default SOLRITRA channel files"
        Me.mnuMakeDefChannelsFile.Visible = False
        '
        'mnuMessage
        '
        Me.mnuMessage.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuNewMessage, Me.ToolStripSeparator15, Me.mnuReply, Me.mnuReplyAll, Me.mnuForward, Me.mnuForwardWithoutChange, Me.mnuAcknowledgeReceipt, Me.ToolStripSeparator24, Me.mnuSaveMessageAs, Me.ToolStripSeparator16, Me.mnuEdit, Me.ToolStripSeparator14, Me.mnuTemplates, Me.mnuSetDefaultTemplate, Me.mnuSetFavoriteTemplates, Me.ToolStripSeparator18, Me.mnuHtmlForms, Me.ToolStripSeparator26, Me.mnuImportFormXmlFile, Me.ToolStripSeparator23, Me.mnuGenerate309, Me.ToolStripSeparator25, Me.mnuFormData, Me.ToolStripSeparator27, Me.mnuExportMessages, Me.mnuImportMessages, Me.mnuArchiveMessages})
        Me.mnuMessage.Name = "mnuMessage"
        Me.mnuMessage.Size = New System.Drawing.Size(65, 19)
        Me.mnuMessage.Text = "Message"
        '
        'mnuNewMessage
        '
        Me.mnuNewMessage.Name = "mnuNewMessage"
        Me.mnuNewMessage.Size = New System.Drawing.Size(291, 22)
        Me.mnuNewMessage.Text = "New Message..."
        '
        'ToolStripSeparator15
        '
        Me.ToolStripSeparator15.Name = "ToolStripSeparator15"
        Me.ToolStripSeparator15.Size = New System.Drawing.Size(288, 6)
        '
        'mnuReply
        '
        Me.mnuReply.Name = "mnuReply"
        Me.mnuReply.Size = New System.Drawing.Size(291, 22)
        Me.mnuReply.Text = "Reply..."
        '
        'mnuReplyAll
        '
        Me.mnuReplyAll.Name = "mnuReplyAll"
        Me.mnuReplyAll.Size = New System.Drawing.Size(291, 22)
        Me.mnuReplyAll.Text = "Reply to All..."
        '
        'mnuForward
        '
        Me.mnuForward.Name = "mnuForward"
        Me.mnuForward.Size = New System.Drawing.Size(291, 22)
        Me.mnuForward.Text = "Forward..."
        '
        'mnuForwardWithoutChange
        '
        Me.mnuForwardWithoutChange.Name = "mnuForwardWithoutChange"
        Me.mnuForwardWithoutChange.Size = New System.Drawing.Size(291, 22)
        Me.mnuForwardWithoutChange.Text = "Forward without change..."
        '
        'mnuAcknowledgeReceipt
        '
        Me.mnuAcknowledgeReceipt.Name = "mnuAcknowledgeReceipt"
        Me.mnuAcknowledgeReceipt.Size = New System.Drawing.Size(291, 22)
        Me.mnuAcknowledgeReceipt.Text = "Acknowledge receipt..."
        '
        'ToolStripSeparator24
        '
        Me.ToolStripSeparator24.Name = "ToolStripSeparator24"
        Me.ToolStripSeparator24.Size = New System.Drawing.Size(288, 6)
        '
        'mnuSaveMessageAs
        '
        Me.mnuSaveMessageAs.Name = "mnuSaveMessageAs"
        Me.mnuSaveMessageAs.Size = New System.Drawing.Size(291, 22)
        Me.mnuSaveMessageAs.Text = "Save message as..."
        '
        'ToolStripSeparator16
        '
        Me.ToolStripSeparator16.Name = "ToolStripSeparator16"
        Me.ToolStripSeparator16.Size = New System.Drawing.Size(288, 6)
        '
        'mnuEdit
        '
        Me.mnuEdit.Name = "mnuEdit"
        Me.mnuEdit.Size = New System.Drawing.Size(291, 22)
        Me.mnuEdit.Text = "Edit..."
        '
        'ToolStripSeparator14
        '
        Me.ToolStripSeparator14.Name = "ToolStripSeparator14"
        Me.ToolStripSeparator14.Size = New System.Drawing.Size(288, 6)
        '
        'mnuTemplates
        '
        Me.mnuTemplates.Name = "mnuTemplates"
        Me.mnuTemplates.Size = New System.Drawing.Size(291, 22)
        Me.mnuTemplates.Text = "Template manager..."
        '
        'mnuSetDefaultTemplate
        '
        Me.mnuSetDefaultTemplate.Name = "mnuSetDefaultTemplate"
        Me.mnuSetDefaultTemplate.Size = New System.Drawing.Size(291, 22)
        Me.mnuSetDefaultTemplate.Text = "Template settings..."
        '
        'mnuSetFavoriteTemplates
        '
        Me.mnuSetFavoriteTemplates.Name = "mnuSetFavoriteTemplates"
        Me.mnuSetFavoriteTemplates.Size = New System.Drawing.Size(291, 22)
        Me.mnuSetFavoriteTemplates.Text = "Set favorite templates..."
        '
        'ToolStripSeparator18
        '
        Me.ToolStripSeparator18.Name = "ToolStripSeparator18"
        Me.ToolStripSeparator18.Size = New System.Drawing.Size(288, 6)
        '
        'mnuHtmlForms
        '
        Me.mnuHtmlForms.Name = "mnuHtmlForms"
        Me.mnuHtmlForms.Size = New System.Drawing.Size(291, 22)
        Me.mnuHtmlForms.Text = "HTML Forms"
        '
        'ToolStripSeparator26
        '
        Me.ToolStripSeparator26.Name = "ToolStripSeparator26"
        Me.ToolStripSeparator26.Size = New System.Drawing.Size(288, 6)
        '
        'mnuImportFormXmlFile
        '
        Me.mnuImportFormXmlFile.Name = "mnuImportFormXmlFile"
        Me.mnuImportFormXmlFile.Size = New System.Drawing.Size(291, 22)
        Me.mnuImportFormXmlFile.Text = "Import form xml file"
        '
        'ToolStripSeparator23
        '
        Me.ToolStripSeparator23.Name = "ToolStripSeparator23"
        Me.ToolStripSeparator23.Size = New System.Drawing.Size(288, 6)
        '
        'mnuGenerate309
        '
        Me.mnuGenerate309.Name = "mnuGenerate309"
        Me.mnuGenerate309.Size = New System.Drawing.Size(291, 22)
        Me.mnuGenerate309.Text = "Generate Form 309 Communications Log"
        '
        'ToolStripSeparator25
        '
        Me.ToolStripSeparator25.Name = "ToolStripSeparator25"
        Me.ToolStripSeparator25.Size = New System.Drawing.Size(288, 6)
        '
        'mnuFormData
        '
        Me.mnuFormData.Name = "mnuFormData"
        Me.mnuFormData.Size = New System.Drawing.Size(291, 22)
        Me.mnuFormData.Text = "Generate maps and CSV files for forms"
        '
        'ToolStripSeparator27
        '
        Me.ToolStripSeparator27.Name = "ToolStripSeparator27"
        Me.ToolStripSeparator27.Size = New System.Drawing.Size(288, 6)
        '
        'mnuExportMessages
        '
        Me.mnuExportMessages.Name = "mnuExportMessages"
        Me.mnuExportMessages.Size = New System.Drawing.Size(291, 22)
        Me.mnuExportMessages.Text = "Export selected messages"
        '
        'mnuImportMessages
        '
        Me.mnuImportMessages.Name = "mnuImportMessages"
        Me.mnuImportMessages.Size = New System.Drawing.Size(291, 22)
        Me.mnuImportMessages.Text = "Import messages"
        '
        'mnuArchiveMessages
        '
        Me.mnuArchiveMessages.Name = "mnuArchiveMessages"
        Me.mnuArchiveMessages.Size = New System.Drawing.Size(291, 22)
        Me.mnuArchiveMessages.Text = "Archive messages"
        '
        'mnuViewAttachments
        '
        Me.mnuViewAttachments.Name = "mnuViewAttachments"
        Me.mnuViewAttachments.Size = New System.Drawing.Size(87, 19)
        Me.mnuViewAttachments.Text = "Attachments"
        '
        'mnuMove
        '
        Me.mnuMove.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuMove.Name = "mnuMove"
        Me.mnuMove.Size = New System.Drawing.Size(64, 17)
        Me.mnuMove.Text = "Move To:"
        '
        'cmbFolders
        '
        Me.cmbFolders.AutoSize = False
        Me.cmbFolders.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.cmbFolders.MaxDropDownItems = 100
        Me.cmbFolders.Name = "cmbFolders"
        Me.cmbFolders.Size = New System.Drawing.Size(121, 23)
        '
        'mnuRemove
        '
        Me.mnuRemove.Name = "mnuRemove"
        Me.mnuRemove.Size = New System.Drawing.Size(52, 19)
        Me.mnuRemove.Text = "Delete"
        '
        'mnuStartSession
        '
        Me.mnuStartSession.Checked = True
        Me.mnuStartSession.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuStartSession.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mnuStartSession.Name = "mnuStartSession"
        Me.mnuStartSession.Size = New System.Drawing.Size(97, 17)
        Me.mnuStartSession.Text = "Open Session:"
        '
        'cmbSessionType
        '
        Me.cmbSessionType.DropDownHeight = 1500
        Me.cmbSessionType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSessionType.FlatStyle = System.Windows.Forms.FlatStyle.Standard
        Me.cmbSessionType.IntegralHeight = False
        Me.cmbSessionType.Items.AddRange(New Object() {"Telnet Tortatra", "Packet Tortatra", "Pactor Tortatra", "Robust Packet Tortatra", "Ardop Tortatra", "Vara HF Tortatra", "Vara FM Tortatra", "Iridium GO Tortatra", "-------------------", "Packet P2P", "Pactor P2P", "Robust Packet P2P", "Ardop P2P", "Vara HF P2P", "Vara FM P2P", "Telnet P2P", "-------------------", "Pactor Radio-only", "Vara HF Radio-only", "Vara FM Radio-only", "Telnet Radio-only", "-------------------", "Telnet Post Office"})
        Me.cmbSessionType.MaxDropDownItems = 50
        Me.cmbSessionType.Name = "cmbSessionType"
        Me.cmbSessionType.Size = New System.Drawing.Size(141, 23)
        '
        'mnuLogs
        '
        Me.mnuLogs.Name = "mnuLogs"
        Me.mnuLogs.Size = New System.Drawing.Size(44, 19)
        Me.mnuLogs.Text = "Logs"
        '
        'mnuHelp
        '
        Me.mnuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHelpContents, Me.mnuHelpIndex, Me.ToolStripMenuItem2, Me.mnuShowLicenseAgreement, Me.mnuShowRevisionHistory, Me.ToolStripSeparator32, Me.mnuAbout})
        Me.mnuHelp.Name = "mnuHelp"
        Me.mnuHelp.Size = New System.Drawing.Size(44, 19)
        Me.mnuHelp.Text = "Help"
        '
        'mnuHelpContents
        '
        Me.mnuHelpContents.Name = "mnuHelpContents"
        Me.mnuHelpContents.Size = New System.Drawing.Size(207, 22)
        Me.mnuHelpContents.Text = "Help Contents..."
        '
        'mnuHelpIndex
        '
        Me.mnuHelpIndex.Name = "mnuHelpIndex"
        Me.mnuHelpIndex.Size = New System.Drawing.Size(207, 22)
        Me.mnuHelpIndex.Text = "Help Index ..."
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(204, 6)
        '
        'mnuShowLicenseAgreement
        '
        Me.mnuShowLicenseAgreement.Name = "mnuShowLicenseAgreement"
        Me.mnuShowLicenseAgreement.Size = New System.Drawing.Size(207, 22)
        Me.mnuShowLicenseAgreement.Text = "Show License Agreement"
        '
        'mnuShowRevisionHistory
        '
        Me.mnuShowRevisionHistory.Name = "mnuShowRevisionHistory"
        Me.mnuShowRevisionHistory.Size = New System.Drawing.Size(207, 22)
        Me.mnuShowRevisionHistory.Text = "Show Revision History"
        '
        'ToolStripSeparator32
        '
        Me.ToolStripSeparator32.Name = "ToolStripSeparator32"
        Me.ToolStripSeparator32.Size = New System.Drawing.Size(204, 6)
        '
        'mnuAbout
        '
        Me.mnuAbout.Name = "mnuAbout"
        Me.mnuAbout.Size = New System.Drawing.Size(207, 22)
        Me.mnuAbout.Text = "&About..."
        '
        'barStatus
        '
        Me.barStatus.Dock = System.Windows.Forms.DockStyle.Top
        Me.barStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus, Me.lblAdvice})
        Me.barStatus.Location = New System.Drawing.Point(0, 71)
        Me.barStatus.Name = "barStatus"
        Me.barStatus.Size = New System.Drawing.Size(1012, 22)
        Me.barStatus.SizingGrip = False
        Me.barStatus.TabIndex = 1
        Me.barStatus.Text = "StatusStrip1"
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = False
        Me.lblStatus.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(170, 17)
        Me.lblStatus.Text = "No active session..."
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblAdvice
        '
        Me.lblAdvice.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAdvice.Name = "lblAdvice"
        Me.lblAdvice.Size = New System.Drawing.Size(827, 17)
        Me.lblAdvice.Spring = True
        '
        'splFolders
        '
        Me.splFolders.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.splFolders.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splFolders.Location = New System.Drawing.Point(0, 93)
        Me.splFolders.Name = "splFolders"
        '
        'splFolders.Panel1
        '
        Me.splFolders.Panel1.Controls.Add(Me.lstContacts)
        Me.splFolders.Panel1.Controls.Add(Me.lblContacts)
        Me.splFolders.Panel1.Controls.Add(Me.lstGlobalFoldersMain)
        Me.splFolders.Panel1.Controls.Add(Me.lblGlobalFolders)
        Me.splFolders.Panel1.Controls.Add(Me.lstPersonalFolders)
        Me.splFolders.Panel1.Controls.Add(Me.lblPersonal)
        Me.splFolders.Panel1.Controls.Add(Me.lstFixedFolders)
        Me.splFolders.Panel1.Controls.Add(Me.lblFixed)
        '
        'splFolders.Panel2
        '
        Me.splFolders.Panel2.Controls.Add(Me.splMessages)
        Me.splFolders.Size = New System.Drawing.Size(1012, 427)
        Me.splFolders.SplitterDistance = 206
        Me.splFolders.TabIndex = 2
        '
        'lstContacts
        '
        Me.lstContacts.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstContacts.FormattingEnabled = True
        Me.lstContacts.Location = New System.Drawing.Point(0, 348)
        Me.lstContacts.Name = "lstContacts"
        Me.lstContacts.Size = New System.Drawing.Size(202, 75)
        Me.lstContacts.TabIndex = 44
        '
        'lblContacts
        '
        Me.lblContacts.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblContacts.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblContacts.Location = New System.Drawing.Point(0, 328)
        Me.lblContacts.Name = "lblContacts"
        Me.lblContacts.Size = New System.Drawing.Size(202, 20)
        Me.lblContacts.TabIndex = 43
        Me.lblContacts.Text = "Contacts"
        Me.lblContacts.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tooltip1.SetToolTip(Me.lblContacts, "Click ""Contacts"" to add or manage contacts.")
        '
        'lstGlobalFoldersMain
        '
        Me.lstGlobalFoldersMain.Dock = System.Windows.Forms.DockStyle.Top
        Me.lstGlobalFoldersMain.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstGlobalFoldersMain.FormattingEnabled = True
        Me.lstGlobalFoldersMain.ItemHeight = 16
        Me.lstGlobalFoldersMain.Location = New System.Drawing.Point(0, 260)
        Me.lstGlobalFoldersMain.Name = "lstGlobalFoldersMain"
        Me.lstGlobalFoldersMain.Size = New System.Drawing.Size(202, 68)
        Me.lstGlobalFoldersMain.Sorted = True
        Me.lstGlobalFoldersMain.TabIndex = 42
        '
        'lblGlobalFolders
        '
        Me.lblGlobalFolders.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblGlobalFolders.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblGlobalFolders.Location = New System.Drawing.Point(0, 240)
        Me.lblGlobalFolders.Name = "lblGlobalFolders"
        Me.lblGlobalFolders.Size = New System.Drawing.Size(202, 20)
        Me.lblGlobalFolders.TabIndex = 41
        Me.lblGlobalFolders.Text = "Global Folders"
        Me.lblGlobalFolders.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tooltip1.SetToolTip(Me.lblGlobalFolders, "Click ""Global Folders"" to add or manage global folders.")
        '
        'lstPersonalFolders
        '
        Me.lstPersonalFolders.Dock = System.Windows.Forms.DockStyle.Top
        Me.lstPersonalFolders.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstPersonalFolders.FormattingEnabled = True
        Me.lstPersonalFolders.ItemHeight = 16
        Me.lstPersonalFolders.Location = New System.Drawing.Point(0, 156)
        Me.lstPersonalFolders.Name = "lstPersonalFolders"
        Me.lstPersonalFolders.Size = New System.Drawing.Size(202, 84)
        Me.lstPersonalFolders.Sorted = True
        Me.lstPersonalFolders.TabIndex = 1
        '
        'lblPersonal
        '
        Me.lblPersonal.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblPersonal.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblPersonal.Location = New System.Drawing.Point(0, 136)
        Me.lblPersonal.Name = "lblPersonal"
        Me.lblPersonal.Size = New System.Drawing.Size(202, 20)
        Me.lblPersonal.TabIndex = 40
        Me.lblPersonal.Text = "Personal Folders"
        Me.lblPersonal.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tooltip1.SetToolTip(Me.lblPersonal, "Click ""Personal Folders"" to add or manage personal folders." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "")
        '
        'lstFixedFolders
        '
        Me.lstFixedFolders.AllowDrop = True
        Me.lstFixedFolders.Dock = System.Windows.Forms.DockStyle.Top
        Me.lstFixedFolders.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstFixedFolders.FormattingEnabled = True
        Me.lstFixedFolders.ItemHeight = 16
        Me.lstFixedFolders.Items.AddRange(New Object() {"Inbox", "Read Items", "Outbox", "Sent Items", "Saved Items", "Deleted Items", "Drafts"})
        Me.lstFixedFolders.Location = New System.Drawing.Point(0, 20)
        Me.lstFixedFolders.Name = "lstFixedFolders"
        Me.lstFixedFolders.Size = New System.Drawing.Size(202, 116)
        Me.lstFixedFolders.TabIndex = 0
        '
        'lblFixed
        '
        Me.lblFixed.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.lblFixed.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblFixed.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblFixed.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFixed.Location = New System.Drawing.Point(0, 0)
        Me.lblFixed.Name = "lblFixed"
        Me.lblFixed.Size = New System.Drawing.Size(202, 20)
        Me.lblFixed.TabIndex = 35
        Me.lblFixed.Text = "System Folders"
        Me.lblFixed.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'splMessages
        '
        Me.splMessages.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.splMessages.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splMessages.Location = New System.Drawing.Point(0, 0)
        Me.splMessages.Name = "splMessages"
        Me.splMessages.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splMessages.Panel1
        '
        Me.splMessages.Panel1.Controls.Add(Me.grdMessageList)
        '
        'splMessages.Panel2
        '
        Me.splMessages.Panel2.Controls.Add(Me.txtMessage)
        Me.splMessages.Size = New System.Drawing.Size(802, 427)
        Me.splMessages.SplitterDistance = 108
        Me.splMessages.TabIndex = 0
        '
        'grdMessageList
        '
        Me.grdMessageList.AllowUserToAddRows = False
        Me.grdMessageList.AllowUserToDeleteRows = False
        Me.grdMessageList.AllowUserToOrderColumns = True
        Me.grdMessageList.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdMessageList.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.grdMessageList.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdMessageList.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.grdMessageList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdMessageList.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.AttachmentsIcon, Me.StateIcon, Me.DateTime, Me.MessageID, Me.MessageSize, Me.Source, Me.Sender, Me.Recipient, Me.Subject})
        Me.grdMessageList.ContextMenuStrip = Me.mnuSelectionAction
        Me.grdMessageList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdMessageList.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.grdMessageList.GridColor = System.Drawing.SystemColors.ControlText
        Me.grdMessageList.Location = New System.Drawing.Point(0, 0)
        Me.grdMessageList.Name = "grdMessageList"
        Me.grdMessageList.ReadOnly = True
        Me.grdMessageList.RowHeadersVisible = False
        Me.grdMessageList.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.grdMessageList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdMessageList.Size = New System.Drawing.Size(798, 104)
        Me.grdMessageList.TabIndex = 3
        '
        'AttachmentsIcon
        '
        Me.AttachmentsIcon.Description = "Message has file attachment"
        Me.AttachmentsIcon.HeaderText = ""
        Me.AttachmentsIcon.Name = "AttachmentsIcon"
        Me.AttachmentsIcon.ReadOnly = True
        Me.AttachmentsIcon.Width = 20
        '
        'StateIcon
        '
        Me.StateIcon.Description = "Message state"
        Me.StateIcon.HeaderText = ""
        Me.StateIcon.Name = "StateIcon"
        Me.StateIcon.ReadOnly = True
        Me.StateIcon.Width = 21
        '
        'DateTime
        '
        Me.DateTime.HeaderText = "Date/Time"
        Me.DateTime.Name = "DateTime"
        Me.DateTime.ReadOnly = True
        '
        'MessageID
        '
        Me.MessageID.HeaderText = "Message ID"
        Me.MessageID.Name = "MessageID"
        Me.MessageID.ReadOnly = True
        '
        'MessageSize
        '
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.MessageSize.DefaultCellStyle = DataGridViewCellStyle2
        Me.MessageSize.HeaderText = "Size"
        Me.MessageSize.Name = "MessageSize"
        Me.MessageSize.ReadOnly = True
        Me.MessageSize.Width = 45
        '
        'Source
        '
        Me.Source.HeaderText = "Source"
        Me.Source.Name = "Source"
        Me.Source.ReadOnly = True
        Me.Source.Width = 60
        '
        'Sender
        '
        Me.Sender.HeaderText = "Sender"
        Me.Sender.Name = "Sender"
        Me.Sender.ReadOnly = True
        '
        'Recipient
        '
        Me.Recipient.HeaderText = "Recipient"
        Me.Recipient.Name = "Recipient"
        Me.Recipient.ReadOnly = True
        '
        'Subject
        '
        Me.Subject.HeaderText = "Subject"
        Me.Subject.Name = "Subject"
        Me.Subject.ReadOnly = True
        Me.Subject.Width = 900
        '
        'mnuSelectionAction
        '
        Me.mnuSelectionAction.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuMoveToRead, Me.mnuMoveToSaved, Me.mnuMoveToDeleted, Me.mnuMoveToSelected, Me.ToolStripSeparator28, Me.mnuRightSaveMessageAs, Me.ToolStripSeparator29, Me.mnuMapMessageOrigin, Me.PrintMessageToolStripMenuItem})
        Me.mnuSelectionAction.Name = "mnuDeletedButton"
        Me.mnuSelectionAction.Size = New System.Drawing.Size(239, 170)
        '
        'mnuMoveToRead
        '
        Me.mnuMoveToRead.Name = "mnuMoveToRead"
        Me.mnuMoveToRead.Size = New System.Drawing.Size(238, 22)
        Me.mnuMoveToRead.Text = "Move to Read Items Folder"
        '
        'mnuMoveToSaved
        '
        Me.mnuMoveToSaved.Name = "mnuMoveToSaved"
        Me.mnuMoveToSaved.Size = New System.Drawing.Size(238, 22)
        Me.mnuMoveToSaved.Text = "Move to Saved Items Folder"
        '
        'mnuMoveToDeleted
        '
        Me.mnuMoveToDeleted.Name = "mnuMoveToDeleted"
        Me.mnuMoveToDeleted.Size = New System.Drawing.Size(238, 22)
        Me.mnuMoveToDeleted.Text = "Move to Deleted Items Folder"
        '
        'mnuMoveToSelected
        '
        Me.mnuMoveToSelected.Name = "mnuMoveToSelected"
        Me.mnuMoveToSelected.Size = New System.Drawing.Size(238, 22)
        Me.mnuMoveToSelected.Text = "Move to Folder Selected Above"
        '
        'ToolStripSeparator28
        '
        Me.ToolStripSeparator28.Name = "ToolStripSeparator28"
        Me.ToolStripSeparator28.Size = New System.Drawing.Size(235, 6)
        '
        'mnuRightSaveMessageAs
        '
        Me.mnuRightSaveMessageAs.Name = "mnuRightSaveMessageAs"
        Me.mnuRightSaveMessageAs.Size = New System.Drawing.Size(238, 22)
        Me.mnuRightSaveMessageAs.Text = "Save message as..."
        '
        'ToolStripSeparator29
        '
        Me.ToolStripSeparator29.Name = "ToolStripSeparator29"
        Me.ToolStripSeparator29.Size = New System.Drawing.Size(235, 6)
        '
        'mnuMapMessageOrigin
        '
        Me.mnuMapMessageOrigin.Name = "mnuMapMessageOrigin"
        Me.mnuMapMessageOrigin.Size = New System.Drawing.Size(238, 22)
        Me.mnuMapMessageOrigin.Text = "Show map of message origin"
        '
        'PrintMessageToolStripMenuItem
        '
        Me.PrintMessageToolStripMenuItem.Name = "PrintMessageToolStripMenuItem"
        Me.PrintMessageToolStripMenuItem.Size = New System.Drawing.Size(238, 22)
        Me.PrintMessageToolStripMenuItem.Text = "Print message"
        '
        'txtMessage
        '
        Me.txtMessage.BackColor = System.Drawing.SystemColors.Window
        Me.txtMessage.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtMessage.ContextMenuStrip = Me.mnuMessageAction
        Me.txtMessage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtMessage.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMessage.HideSelection = False
        Me.txtMessage.Location = New System.Drawing.Point(0, 0)
        Me.txtMessage.Multiline = True
        Me.txtMessage.Name = "txtMessage"
        Me.txtMessage.ReadOnly = True
        Me.txtMessage.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtMessage.Size = New System.Drawing.Size(798, 311)
        Me.txtMessage.TabIndex = 4
        '
        'mnuMessageAction
        '
        Me.mnuMessageAction.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuMessageNew, Me.mnuMessageReply, Me.mnuMessageReplyAll, Me.mnuMessageForward, Me.mnuMessageEdit, Me.ToolStripSeparator4, Me.mnuCopy, Me.mnuSelectAll, Me.mnuPrint, Me.mnuExportMessage})
        Me.mnuMessageAction.Name = "mnuDeletedButton"
        Me.mnuMessageAction.Size = New System.Drawing.Size(225, 208)
        '
        'mnuMessageNew
        '
        Me.mnuMessageNew.Name = "mnuMessageNew"
        Me.mnuMessageNew.Size = New System.Drawing.Size(224, 22)
        Me.mnuMessageNew.Text = "New Message..."
        '
        'mnuMessageReply
        '
        Me.mnuMessageReply.Name = "mnuMessageReply"
        Me.mnuMessageReply.Size = New System.Drawing.Size(224, 22)
        Me.mnuMessageReply.Text = "Reply..."
        '
        'mnuMessageReplyAll
        '
        Me.mnuMessageReplyAll.Name = "mnuMessageReplyAll"
        Me.mnuMessageReplyAll.Size = New System.Drawing.Size(224, 22)
        Me.mnuMessageReplyAll.Text = "Reply to All..."
        '
        'mnuMessageForward
        '
        Me.mnuMessageForward.Name = "mnuMessageForward"
        Me.mnuMessageForward.Size = New System.Drawing.Size(224, 22)
        Me.mnuMessageForward.Text = "Forward..."
        '
        'mnuMessageEdit
        '
        Me.mnuMessageEdit.Name = "mnuMessageEdit"
        Me.mnuMessageEdit.Size = New System.Drawing.Size(224, 22)
        Me.mnuMessageEdit.Text = "Edit..."
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(221, 6)
        '
        'mnuCopy
        '
        Me.mnuCopy.Name = "mnuCopy"
        Me.mnuCopy.Size = New System.Drawing.Size(224, 22)
        Me.mnuCopy.Text = "Copy selected text"
        '
        'mnuSelectAll
        '
        Me.mnuSelectAll.Name = "mnuSelectAll"
        Me.mnuSelectAll.Size = New System.Drawing.Size(224, 22)
        Me.mnuSelectAll.Text = "Select all text"
        '
        'mnuPrint
        '
        Me.mnuPrint.Name = "mnuPrint"
        Me.mnuPrint.Size = New System.Drawing.Size(224, 22)
        Me.mnuPrint.Text = "Print Message..."
        '
        'mnuExportMessage
        '
        Me.mnuExportMessage.Name = "mnuExportMessage"
        Me.mnuExportMessage.Size = New System.Drawing.Size(224, 22)
        Me.mnuExportMessage.Text = "Export Message to Text File..."
        '
        'tmrStart
        '
        '
        'tmrGetMessage
        '
        '
        'tmrPoll
        '
        Me.tmrPoll.Interval = 1000
        '
        'tmrNewMessage
        '
        Me.tmrNewMessage.Interval = 1000
        '
        'tmrMessageRead
        '
        Me.tmrMessageRead.Interval = 5000
        '
        'ToolStrip1
        '
        Me.ToolStrip1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbNewMessage, Me.ToolStripSeparator8, Me.tsbReply, Me.tsbReplyToAll, Me.tsbAcknowledge, Me.ToolStripSeparator9, Me.tsbForward, Me.tsbForwardWithoutChange, Me.ToolStripSeparator31, Me.tsbFindMessages, Me.ToolStripSeparator7, Me.tsbPositionReport, Me.tsbFormMap, Me.tsbShowMessageMap, Me.tsbCatalogRequest, Me.tsbGRIB, Me.ToolStripSeparator12, Me.tsbSave, Me.ToolStripSeparator10, Me.tsbPrint, Me.toolStripSeparator6, Me.tsbOpenSession, Me.ToolStripSeparator11, Me.tsbHelp})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 46)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(1012, 25)
        Me.ToolStrip1.TabIndex = 3
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'tsbNewMessage
        '
        Me.tsbNewMessage.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbNewMessage.Image = CType(resources.GetObject("tsbNewMessage.Image"), System.Drawing.Image)
        Me.tsbNewMessage.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbNewMessage.Name = "tsbNewMessage"
        Me.tsbNewMessage.Size = New System.Drawing.Size(23, 22)
        Me.tsbNewMessage.Text = "&New message"
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(6, 25)
        '
        'tsbReply
        '
        Me.tsbReply.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbReply.Image = CType(resources.GetObject("tsbReply.Image"), System.Drawing.Image)
        Me.tsbReply.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbReply.Name = "tsbReply"
        Me.tsbReply.Size = New System.Drawing.Size(23, 22)
        Me.tsbReply.Text = "&Reply to message"
        '
        'tsbReplyToAll
        '
        Me.tsbReplyToAll.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbReplyToAll.Image = CType(resources.GetObject("tsbReplyToAll.Image"), System.Drawing.Image)
        Me.tsbReplyToAll.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbReplyToAll.Name = "tsbReplyToAll"
        Me.tsbReplyToAll.Size = New System.Drawing.Size(23, 22)
        Me.tsbReplyToAll.Text = "Reply to all"
        '
        'tsbAcknowledge
        '
        Me.tsbAcknowledge.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbAcknowledge.Image = CType(resources.GetObject("tsbAcknowledge.Image"), System.Drawing.Image)
        Me.tsbAcknowledge.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbAcknowledge.Name = "tsbAcknowledge"
        Me.tsbAcknowledge.Size = New System.Drawing.Size(23, 22)
        Me.tsbAcknowledge.Text = "Acknowledge receipt"
        '
        'ToolStripSeparator9
        '
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        Me.ToolStripSeparator9.Size = New System.Drawing.Size(6, 25)
        '
        'tsbForward
        '
        Me.tsbForward.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbForward.Image = CType(resources.GetObject("tsbForward.Image"), System.Drawing.Image)
        Me.tsbForward.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbForward.Name = "tsbForward"
        Me.tsbForward.Size = New System.Drawing.Size(23, 22)
        Me.tsbForward.Text = "Forward message"
        '
        'tsbForwardWithoutChange
        '
        Me.tsbForwardWithoutChange.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbForwardWithoutChange.Image = CType(resources.GetObject("tsbForwardWithoutChange.Image"), System.Drawing.Image)
        Me.tsbForwardWithoutChange.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbForwardWithoutChange.Name = "tsbForwardWithoutChange"
        Me.tsbForwardWithoutChange.Size = New System.Drawing.Size(23, 22)
        Me.tsbForwardWithoutChange.Text = "Forward without change"
        '
        'ToolStripSeparator31
        '
        Me.ToolStripSeparator31.Name = "ToolStripSeparator31"
        Me.ToolStripSeparator31.Size = New System.Drawing.Size(6, 25)
        '
        'tsbFindMessages
        '
        Me.tsbFindMessages.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbFindMessages.Image = CType(resources.GetObject("tsbFindMessages.Image"), System.Drawing.Image)
        Me.tsbFindMessages.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbFindMessages.Name = "tsbFindMessages"
        Me.tsbFindMessages.Size = New System.Drawing.Size(23, 22)
        Me.tsbFindMessages.Text = "Find messages"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(6, 25)
        '
        'tsbPositionReport
        '
        Me.tsbPositionReport.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbPositionReport.Image = CType(resources.GetObject("tsbPositionReport.Image"), System.Drawing.Image)
        Me.tsbPositionReport.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbPositionReport.Name = "tsbPositionReport"
        Me.tsbPositionReport.Size = New System.Drawing.Size(23, 22)
        Me.tsbPositionReport.Text = "Position report"
        '
        'tsbFormMap
        '
        Me.tsbFormMap.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbFormMap.Image = My.Resources.Resources.IconFormMap1
        Me.tsbFormMap.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbFormMap.Name = "tsbFormMap"
        Me.tsbFormMap.Size = New System.Drawing.Size(23, 22)
        Me.tsbFormMap.Text = "Form Map and CSV File"
        '
        'tsbShowMessageMap
        '
        Me.tsbShowMessageMap.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbShowMessageMap.Image = CType(resources.GetObject("tsbShowMessageMap.Image"), System.Drawing.Image)
        Me.tsbShowMessageMap.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbShowMessageMap.Name = "tsbShowMessageMap"
        Me.tsbShowMessageMap.Size = New System.Drawing.Size(23, 22)
        Me.tsbShowMessageMap.Text = "Show map of message location"
        Me.tsbShowMessageMap.ToolTipText = "Show map of message origin location"
        '
        'tsbCatalogRequest
        '
        Me.tsbCatalogRequest.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbCatalogRequest.Image = CType(resources.GetObject("tsbCatalogRequest.Image"), System.Drawing.Image)
        Me.tsbCatalogRequest.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbCatalogRequest.Name = "tsbCatalogRequest"
        Me.tsbCatalogRequest.Size = New System.Drawing.Size(23, 22)
        Me.tsbCatalogRequest.Text = "Catalog request"
        '
        'tsbGRIB
        '
        Me.tsbGRIB.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbGRIB.Image = CType(resources.GetObject("tsbGRIB.Image"), System.Drawing.Image)
        Me.tsbGRIB.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbGRIB.Name = "tsbGRIB"
        Me.tsbGRIB.Size = New System.Drawing.Size(23, 22)
        Me.tsbGRIB.Text = "GRIB file request"
        '
        'ToolStripSeparator12
        '
        Me.ToolStripSeparator12.Name = "ToolStripSeparator12"
        Me.ToolStripSeparator12.Size = New System.Drawing.Size(6, 25)
        '
        'tsbSave
        '
        Me.tsbSave.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbSave.Image = CType(resources.GetObject("tsbSave.Image"), System.Drawing.Image)
        Me.tsbSave.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbSave.Name = "tsbSave"
        Me.tsbSave.Size = New System.Drawing.Size(23, 22)
        Me.tsbSave.Text = "&Save message to file"
        '
        'ToolStripSeparator10
        '
        Me.ToolStripSeparator10.Name = "ToolStripSeparator10"
        Me.ToolStripSeparator10.Size = New System.Drawing.Size(6, 25)
        '
        'tsbPrint
        '
        Me.tsbPrint.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbPrint.Image = CType(resources.GetObject("tsbPrint.Image"), System.Drawing.Image)
        Me.tsbPrint.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbPrint.Name = "tsbPrint"
        Me.tsbPrint.Size = New System.Drawing.Size(23, 22)
        Me.tsbPrint.Text = "&Print"
        '
        'toolStripSeparator6
        '
        Me.toolStripSeparator6.Name = "toolStripSeparator6"
        Me.toolStripSeparator6.Size = New System.Drawing.Size(6, 25)
        '
        'tsbOpenSession
        '
        Me.tsbOpenSession.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbOpenSession.Image = CType(resources.GetObject("tsbOpenSession.Image"), System.Drawing.Image)
        Me.tsbOpenSession.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbOpenSession.Name = "tsbOpenSession"
        Me.tsbOpenSession.Size = New System.Drawing.Size(23, 22)
        Me.tsbOpenSession.Text = "Open session"
        '
        'ToolStripSeparator11
        '
        Me.ToolStripSeparator11.Name = "ToolStripSeparator11"
        Me.ToolStripSeparator11.Size = New System.Drawing.Size(6, 25)
        '
        'tsbHelp
        '
        Me.tsbHelp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbHelp.Image = CType(resources.GetObject("tsbHelp.Image"), System.Drawing.Image)
        Me.tsbHelp.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbHelp.Name = "tsbHelp"
        Me.tsbHelp.Size = New System.Drawing.Size(23, 22)
        Me.tsbHelp.Text = "He&lp"
        '
        'tooltip1
        '
        Me.tooltip1.IsBalloon = True
        '
        'tmrGPS
        '
        Me.tmrGPS.Interval = 333
        '
        'BackgroundWorker1
        '
        '
        'BackgroundWorker2
        '
        '
        'Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(1012, 520)
        Me.Controls.Add(Me.splFolders)
        Me.Controls.Add(Me.barStatus)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.mnuMain)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuMain
        Me.MinimumSize = New System.Drawing.Size(550, 39)
        Me.Name = "Main"
        Me.Text = " Tortatra Express"
        Me.mnuMain.ResumeLayout(False)
        Me.mnuMain.PerformLayout()
        Me.barStatus.ResumeLayout(False)
        Me.barStatus.PerformLayout()
        Me.splFolders.Panel1.ResumeLayout(False)
        Me.splFolders.Panel2.ResumeLayout(False)
        CType(Me.splFolders, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splFolders.ResumeLayout(False)
        Me.splMessages.Panel1.ResumeLayout(False)
        Me.splMessages.Panel2.ResumeLayout(False)
        Me.splMessages.Panel2.PerformLayout()
        CType(Me.splMessages, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splMessages.ResumeLayout(False)
        CType(Me.grdMessageList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuSelectionAction.ResumeLayout(False)
        Me.mnuMessageAction.ResumeLayout(False)
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
