Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.IO
Imports System.Threading
Imports System.Xml.Serialization
Imports System.Web
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports Newtonsoft.Json
Imports nsoftware.IPWorks
Imports NetSpell.SpellChecker
Imports SOLRITRA_Express.Globals
Imports TortatraInterop
Imports TortatraServiceClasses

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each of these Integers starts at 0 because none has an initializer, so until code assigns
    ''' them they all hold the same value and cannot be told apart.
    ''' </summary>
    Private intColAttachmentIcon As Integer
    Private intColStateIcon As Integer
    Private intColTime As Integer
    Private intColMessageID As Integer
    Private intColSize As Integer
    Private intColSource As Integer
    Private intColSender As Integer
    Private intColTo As Integer
    Private intColSubject As Integer
    Private intColCount As Integer
    ''' <summary>
    ''' None of these flags has an initializer, so each starts False and keeps its last assigned
    ''' value. A flag set on one path stays set until some other statement clears it.
    ''' </summary>
    Private blnRemovingMessages As Boolean
    Private blnMoveToReadItems As Boolean
    Private blnNewMessage As Boolean
    Private blnEnableMessageRead As Boolean
    Private blnNeedRefreshFixedFolders As Boolean
    Private blnNeedMessageSentUpdate As Boolean
    Private blnRefreshFixedFolders As Boolean
    Private blnRefreshPersonalFolders As Boolean
    Private blnRefreshGlobalFolders As Boolean
    Private blnMainShown As Boolean
    Private blnCloseAfterShown As Boolean
    Private blnFirstStartup As Boolean
    Private blnNeedRegistrationCheck As Boolean
    Private blnForceVersionReport As Boolean
    Private blnGPSPositionIcon As Boolean
    Private blnFindActiveIcon As Boolean
    Private intMessageDisplayTime As Integer
    Private intMainThreadId As Integer
    ''' <summary>
    ''' A DateTime field with no initializer holds DateTime.MinValue. Until the first assignment,
    ''' the time elapsed since it is huge, so any test of whether enough time has passed succeeds
    ''' the first time.
    ''' </summary>
    Private dttLastNotificationSound As DateTime
    Private dttLastVersionReportError As DateTime
    ''' <summary>
    ''' A StringReader moves forward only. Once ReadLine has returned Nothing at the end of its
    ''' text, reading the same text again needs a new reader. It is IDisposable, but disposing it
    ''' frees no unmanaged resource.
    ''' </summary>
    Private objPrinterStream As StringReader
    ''' <summary>
    ''' SyncLock on Nothing throws ArgumentNullException, so this field must refer to an object
    ''' before any block locks on it. Because it is not ReadOnly it can be replaced, and a block
    ''' that locks the new object does not exclude one still holding the old.
    ''' </summary>
    Private objVersionLock As Object
    ''' <summary>
    ''' ReadOnly means only an initializer or a constructor of this class can set it. After
    ''' construction every SyncLock on it therefore uses one fixed object, and such a SyncLock
    ''' throws if the field is still Nothing.
    ''' </summary>
    Private ReadOnly objCurrentMessageIdLock As Object
    ''' <summary>
    ''' These strings start as Nothing. In VB the = operator treats Nothing as equal to "", but
    ''' calling a member such as Length on Nothing throws NullReferenceException.
    ''' </summary>
    Private strTargetFolder As String
    Private strCurrentMessageId As String
    Private strDisplayFolder As String
    Private strLicenseAgreementFile As String

    ''' <summary>
    ''' A Font wraps an unmanaged GDI+ handle. A cell style holds a reference to the font it is
    ''' given, so disposing the font while any style still points to it makes later painting of
    ''' those cells fail.
    ''' </summary>
    Private fntDefaultCellFont As Font
    Private fntUnreadBoldCached As Font

    ''' <summary>
    ''' This field is Nothing until a list is assigned. List(Of String).Contains uses ordinal,
    ''' case-sensitive string equality, so "ab" and "AB" count as different entries, and Add keeps
    ''' duplicates unless code checks first.
    ''' </summary>
    Private lstReminderCallsigns As List(Of String)

    Private objFindMessage As FindMessageClass

    Private strTimerAction As String
    Private blnGetMessageTickActive As Boolean
    Private blnPollTickActive As Boolean

    ''' <summary>
    ''' Disposing an IContainer disposes every component added to it, in reverse order of addition.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    Friend WithEvents mnuSelectionAction As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuMoveToRead As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMoveToDeleted As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMoveToSaved As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMoveToSelected As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGroupAddresses As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuGPS As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTortatraCatalog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAcknowledgeReceipt As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' With the default DropDown style, a ToolStripComboBox can hold Text that matches none of its
    ''' Items. SelectedIndex can then be -1 while Text is not empty, so reading one does not tell
    ''' you the other.
    ''' </summary>
    Friend WithEvents cmbCallSign As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents MnuGribFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPreferences As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents tsbNewMessage As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbSave As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbPrint As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsbHelp As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbReply As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbReplyToAll As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbForward As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsbAcknowledge As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator10 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsbOpenSession As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator11 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsbPositionReport As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbCatalogRequest As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbGRIB As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator12 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator13 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuBackup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTemplates As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator14 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator15 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator16 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuRadioNetworkParameters As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator17 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuMakeDefChannelsFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tooltip1 As System.Windows.Forms.ToolTip
    Friend WithEvents tmrGPS As System.Windows.Forms.Timer
    Friend WithEvents mnuSetDefaultTemplate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lstContacts As System.Windows.Forms.ListBox
    Friend WithEvents lblContacts As System.Windows.Forms.Label
    Friend WithEvents lstGlobalFoldersMain As System.Windows.Forms.ListBox
    Friend WithEvents lblGlobalFolders As System.Windows.Forms.Label
    Friend WithEvents ToolStripSeparator18 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuHtmlForms As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHtmlForm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator19 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSetFavoriteTemplates As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMessageNotification As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuContacts As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPersonalFolders As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGlobalFolders As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator20 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuForwardWithoutChange As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsbForwardWithoutChange As System.Windows.Forms.ToolStripButton
    Friend WithEvents mnuViewBackgroundTasks As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator21 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuViewUsageStatistics As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator22 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator23 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuGenerate309 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSaveMessageAs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRightSaveMessageAs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator24 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator25 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuExportMessages As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuImportMessages As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' DoWork runs on a thread-pool thread and must not touch controls. ProgressChanged and
    ''' RunWorkerCompleted are raised on the UI thread when RunWorkerAsync is called from it. An
    ''' exception left unhandled in DoWork arrives as e.Error in RunWorkerCompleted instead of
    ''' ending the process, and calling RunWorkerAsync while IsBusy is True throws
    ''' InvalidOperationException.
    ''' </summary>
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents BackgroundWorker2 As System.ComponentModel.BackgroundWorker
    Friend WithEvents mnuArchiveMessages As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAutoSessionOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFont As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuFontLists As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' A DataGridViewImageCell shows an error image for a Nothing value unless the column's
    ''' DefaultCellStyle.NullValue is set. Rows without an icon therefore need that setting or an
    ''' empty image in the cell.
    ''' </summary>
    Friend WithEvents AttachmentsIcon As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents StateIcon As System.Windows.Forms.DataGridViewImageColumn
    ''' <summary>
    ''' Inside this class, the simple name DateTime in an expression binds to this column field
    ''' before System.DateTime. Code here reaches the structure as System.DateTime or Date, while an
    ''' As clause still resolves to the type.
    ''' </summary>
    Friend WithEvents DateTime As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents MessageID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents MessageSize As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Source As System.Windows.Forms.DataGridViewTextBoxColumn
    ''' <summary>
    ''' Event handlers with a parameter called sender hide this field, because VB names ignore case
    ''' and parameters are found first. Such handlers reach the column only as Me.Sender.
    ''' </summary>
    Friend WithEvents Sender As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Recipient As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Subject As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ToolStripSeparator27 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuFormData As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsbFormMap As System.Windows.Forms.ToolStripButton
    Friend WithEvents mnuSetColors As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuImportFormXmlFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator26 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsbShowMessageMap As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator28 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuMapMessageOrigin As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator29 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSetPropParameters As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator30 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsbFindMessages As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator31 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents PrintMessageToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAddCallsign As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuShowLicenseAgreement As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator32 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuShowRevisionHistory As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator33 As System.Windows.Forms.ToolStripSeparator
    ''' <summary>
    ''' A ToolStripMenuItem raises DropDownOpening each time its submenu is about to open, which is
    ''' the point at which items whose list can change are rebuilt before they are shown.
    ''' </summary>
    Friend WithEvents mnuLogs As System.Windows.Forms.ToolStripMenuItem

End Class
