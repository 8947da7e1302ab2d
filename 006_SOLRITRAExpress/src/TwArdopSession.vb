Option Strict Off
Option Explicit On

Imports System.IO.Ports
Imports System.Threading
Imports System.Net.Sockets

Imports nsoftware.IPWorks
Imports System.ComponentModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class TwArdopSession
    Inherits System.Windows.Forms.Form
    Implements Session

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lblProgress As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblTune As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents mnuAbort As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTNCSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRadioSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTransmitLevelTest As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDSPSpeedTest As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pbTransfer As System.Windows.Forms.ProgressBar
    Friend WithEvents mnuFavorites As System.Windows.Forms.MenuStrip
    Friend WithEvents lblFavoriteChannels As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmbFavoriteChannels As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents btnSelectFavorite As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnAddToFavorites As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnRemoveFromFavorites As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtBearing As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents mnuBestChannelSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBestChan As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuNextChan As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblChannelScan As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblQuality As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtQuality As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents mnuForecast As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' Boolean fields with no initializer start as False. blnStartArdop and blnInbound start as
    ''' True, and blnInitializingTNC starts as True until other code clears it.
    ''' </summary>
    Private blnStartArdop As Boolean = True
    Private blnActive As Boolean
    Private blnFormClosing As Boolean = False
    Private blnRestarting As Boolean = False
    Private blnBusy As Boolean
    Private blnCmd As Boolean
    Private blnConnecting As Boolean
    Private blnConnected As Boolean
    Private blnInbound As Boolean = True
    Private blnIsOpen As Boolean
    Private blnRequestBusy As Boolean
    Private blnRequestDisconnect As Boolean
    Private blnPeerToPeer As Boolean
    Private blnSuppressEcho As Boolean
    Private blnFavoritesInitialized As Boolean = False
    Private blnSelectingFavoriteChannel As Boolean = False
    Private blnUpdatingBandwidthControls As Boolean = False
    Private blnEnableCmdTimeout As Boolean = True
    Private blnCallPending As Boolean = False
    Private blnInitializingTNC As Boolean = True
    Private blnRepeatRequest As Boolean
    Private blnAcknowledged As Boolean
    Private blnInputReceived As Boolean = False
    Private blnHostMode As Boolean = False
    Private blnDoWrapup As Boolean = False
    Private blnDoingWrapup As Boolean = False
    Private blnErrorFlag As Boolean = False
    Private blnFECSending As Boolean = False
    Private blnHold As Boolean = False
    Private blnStartFECID As Boolean = False
    Private blnPollData As Boolean = False
    Private blnPollDebug As Boolean = False
    ''' <summary>
    ''' This deadline starts at Date.MaxValue, so a check of the current time against it cannot find
    ''' it passed until a real time is stored.
    ''' </summary>
    Private dttDisconnect As Date = Date.MaxValue
    Private dttStartSession As Date
    Private dttEndSession As Date
    Private dttChannelSkip As Date
    ''' <summary>
    ''' The Now.AddYears(1) initializers run once, when the form is built. Each deadline is then a
    ''' year away and stays inactive until code assigns a real time to it.
    ''' </summary>
    Private dttEnableStart As Date = Now.AddYears(1)
    ''' <summary>
    ''' This value and dttP2PActivity are in UTC, unlike the local-time deadlines around them.
    ''' Compare them with Date.UtcNow and not with Now.
    ''' </summary>
    Private dttTransferStart As Date = Date.UtcNow
    Private dttDisconnectTNC As Date = Now.AddYears(1)
    Private dttFECTimer As Date = Now
    Private dttLinkEnd As Date = Now.AddYears(1)
    Private dttReplyTimer As Date = Now.AddYears(1)
    Private dttP2PActivity As DateTime = Date.UtcNow
    Private intOffset As Integer
    Private intPeakBPM As Integer
    Private intTotalSessionBytes As Integer
    ''' <summary>
    ''' A value of -1 means that no process id has been recorded yet.
    ''' </summary>
    Private intTNCProcessId As Integer = -1
    ''' <summary>
    ''' The count starts at 10.
    ''' </summary>
    Private intNumCallTries As Integer = 10
    Private intInputPacketSize As Integer = 0
    Private intInputDataLen As Integer = 0
    Private intBytesQueued As Integer = 0
    Private intFullSendSize As Integer = 0
    Private intFullReceiveSize As Integer = 0
    Private intPendingOutputBytes As Integer = 0
    Private intPosted As Integer
    Private intUnsentCount As Integer
    ''' <summary>
    ''' The threshold starts at 20.
    ''' </summary>
    Private intUnsentThreshold As Integer = 20
    Private intLastSequence As Integer = 0
    Private intChannelBandwidth As Integer = 0
    Private bytPollCommand() As Byte = {&HAA, &HAA, &HFF, &HC1, &H0, &H47, &HF1, &H5F}
    ''' <summary>
    ''' The skip state starts as Idle. The other enum fields below have no initializer, so they
    ''' start at their zero member.
    ''' </summary>
    Private enmChannelSkipState As ChannelSkipState = ChannelSkipState.Idle
    Private enmReadyState As ReadyState
    Private enmLinkDirection As LinkDirection
    Private enmLinkStatus As LinkStatus
    Private enmLinkState As LinkState
    ''' <summary>
    ''' The radio, protocol, socket and serial objects are WithEvents, so their event handlers
    ''' follow whatever instance is stored in the field. These fields are Nothing until code creates
    ''' the objects.
    ''' </summary>
    Private WithEvents objB2Protocol As B2Protocol
    Private WithEvents objIPPortTelnet As Ipport
    Private WithEvents objRadio As Radio
    Private objBestChannel As BestChannel
    Private WithEvents objSerialPort As SerialPort
    ''' <summary>
    ''' This field is ReadOnly, so its reference can never change. Every SyncLock on it uses the
    ''' same monitor, which keeps shared use of the input packet fields in order.
    ''' </summary>
    Private ReadOnly objInputPacketLock As New Object
    ''' <summary>
    ''' Queue.Synchronized makes each single Enqueue, Dequeue or Count call thread-safe. A Count
    ''' check followed by a Dequeue, or a walk through the queue, is not atomic and needs its own
    ''' lock.
    ''' </summary>
    Private queTNCData As Queue = Queue.Synchronized(New Queue)
    Private queTNCStatus As Queue = Queue.Synchronized(New Queue)
    Private queBufferStatus As Queue = Queue.Synchronized(New Queue)
    Private queDataEchoedAsSent As Queue = Queue.Synchronized(New Queue)
    Private queDataReceived As Queue = Queue.Synchronized(New Queue)
    ''' <summary>
    ''' queOutbound and queCommands are plain generic queues with no synchronized wrapper. If more
    ''' than one thread uses them, each caller must supply its own locking.
    ''' </summary>
    Private queOutbound As New Queue(Of Byte())
    Private queCommands As New Queue(Of Byte())
    Private strRemoteCallsign As String
    Private strSelectedSOLRITRASites() As String
    ''' <summary>
    ''' This field starts as an empty string instead of Nothing, so string comparisons against it
    ''' work before any command is stored.
    ''' </summary>
    Private strLastCommand As String = ""
    ''' <summary>
    ''' The array is Nothing until data is assigned to it.
    ''' </summary>
    Private bytInputData() As Byte
    Private enmMsgTransferState As Globals.MsgTransferState
    Private intMsgTransmitBytes As Integer
    Private intMsgReceiveBytes As Integer
    Private blnBinaryTransfer As Boolean
    ''' <summary>
    ''' Listeners attach with AddHandler or a Handles clause. If no listener is attached, raising
    ''' the event does nothing.
    ''' </summary>
    Public Event UpdateProgress As UpdateProgressEventHandler

    ''' <summary>
    ''' InitializeComponent must run first, so that the controls exist before any handler or field
    ''' code touches them.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' DebuggerNonUserCode makes the debugger step over this method instead of stopping inside it.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes sure the base Dispose still runs when disposing the components
        ' container throws an exception.
        Try
            ' Managed components are released only when disposing is True. On the finalizer path,
            ' disposing is False and these objects are left alone. The container can also be
            ' Nothing when nothing was added to it.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' The base Form then releases its window handle and child controls. This call must
            ' come last, after the components owned by this class are freed.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
