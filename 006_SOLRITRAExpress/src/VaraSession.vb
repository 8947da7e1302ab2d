Imports System.Security.Authentication
Imports System.Threading
Imports nsoftware.IPWorks
Imports System.ComponentModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class VaraSession
    Inherits System.Windows.Forms.Form
    Implements Session

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' UpdateProgressEventHandler sets the signature that handlers must match; RaiseEvent does
    ''' nothing when no handler is attached, so raising the event needs no Nothing check.
    ''' </summary>
    Public Event UpdateProgress As UpdateProgressEventHandler

    ''' <summary>
    ''' The controls and timers exist only after InitializeComponent returns, so any code here that
    ''' touches them must come after that call.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' DebuggerNonUserCode makes the debugger step over this method by default.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes the base Form disposal run even if disposing the components container
        ' throws.
        Try
            ' When disposing is False the call comes from finalization, and managed objects such
            ' as components must not be touched then, which is why both conditions are tested.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Form's own Dispose releases the window handle and disposes the child controls. It
            ' runs on both paths.
            MyBase.Dispose(disposing)
        End Try
    End Sub

#Region "Properties and Local Data"

    ''' <summary>
    ''' This starts as Nothing, like the auto-connect and auto-poll fields below, so every use must
    ''' check for Nothing first.
    ''' </summary>
    Private objBestChannel As BestChannel = Nothing

    ' Auto connection request info

    Private objAutoConnect As AutoConnectEntry = Nothing

    ' current entry for auto-polling

    Private objCurrentAutoPollSession As AutoPollEntry = Nothing		 ' current entry for this session
    Private objAutoPollSetup As DialogAutoPoll = Nothing				' auto-polling options modal form

    ''' <summary>
    ''' The array is declared without bounds, so it is Nothing until it is assigned. Reading its
    ''' Length or looping over it before then throws NullReferenceException.
    ''' </summary>
    Private aryPolling() As AutoPollEntry								' array of polling entries

    Private blnActive As Boolean                                       ' true if session is active window
    Private blnFormClosing As Boolean = False                           ' true after call to FormClosing
    Private blnShutdownStarted As Boolean                              ' true once the FormClosed shutdown has started
    Private intShownTuneOffset As Integer                              ' tune offset last shown in lblTune

    Private blnBusy As Boolean ' true if frequency shows busy (based on indications from the TNC)
    Private blnCmd As Boolean  ' true if in cmd state
    Private blnConnecting As Boolean  ' true if in connecting state
    Private blnConnected As Boolean  ' true if connected to remote station
    ''' <summary>
    ''' The default is True, so the session counts as inbound until something sets this to False.
    ''' </summary>
    Private blnInbound As Boolean = True  ' true if other station initiated connection
    Private blnIsOpen As Boolean

    ''' <summary>
    ''' Queue.Synchronized wraps each Enqueue and Dequeue in a lock, so separate threads may call
    ''' them concurrently. Enumerating the queue, or checking Count and then dequeuing, still needs
    ''' a lock on SyncRoot.
    ''' </summary>
    Private queTNCData As Queue = Queue.Synchronized(New Queue)	    ' data received from TNC
    Private queTNCStatus As Queue = Queue.Synchronized(New Queue)				' status received from TNC
    Private queBufferStatus As Queue = Queue.Synchronized(New Queue)			  ' status received from B2F protocol

    ' State flags
    Private blnRequestBusy As Boolean	' true if operator request BUSY state via menu
    Private blnPeerToPeer As Boolean  ' true if connected peer-to-peer
    Private blnSuppressEcho As Boolean	' true to disable display of sent data
    Private blnFavoritesInitialized As Boolean = False
    ''' <summary>
    ''' The default is True, so the CMD-state timeout applies unless it is explicitly turned off.
    ''' </summary>
    Private blnEnableCmdTimeout As Boolean = True	' true to auto-disconnect while in CMD state

    Private blnLaunchedVaraTNC As Boolean = False	' true if we launched the Vara TNC
    Private blnVaraTNCRegistered As Boolean = False ' true if registration key was found
    Private blnGotVaraRegistration As Boolean = False	' true if we have the TNC's registration status
    Private blnReportedVaraRegistration As Boolean = False	' true if we've reported lack of registration

    Private enmEnablePolling As HFAutoPolling		' type of HF polling to do, if any
    Private blnAllowHFAutoConnect As Boolean		' allow an HF auto-connection
    Private blnInitialRadioOnlySession As Boolean = False	' true if this is the first session since starting in radio-only mode

    Private blnEncryptionReady As Boolean = False	   ' true to indicate encryption on CMS link
    Private blnReportedEncryptionReady As Boolean = False ' true if we've reported the encryption status
    Private blnEncryptedConnection As Boolean = False	' true if connection is making secure link
    Private blnReportedEncryptedConnection As Boolean = False	' true if reported encryption of connection

    ''' <summary>
    ''' The first value is a year ahead, so a comparison with Now reads as not yet due until a real
    ''' disconnect time is stored.
    ''' </summary>
    Private dttDisconnect As DateTime = Now.AddYears(1) ' time to close connection when no other activity

    ''' <summary>
    ''' These three have no initializer, so they hold Date's default of midnight on 1 January of
    ''' year 1 until they are set.
    ''' </summary>
    Private dttStartSession As DateTime
    Private dttEndSession As DateTime
    Private dttChannelSkip As DateTime

    Private dttTransferStart As DateTime = DateTime.UtcNow  ' date and time we started reporing transfer status
    ''' <summary>
    ''' MaxValue makes elapsed-time checks read as not started until a frequency is selected. Adding
    ''' any positive span to it throws ArgumentOutOfRangeException.
    ''' </summary>
    Private dttSessionStart As DateTime = DateTime.MaxValue ' date and time a frequency was selected

    Private dttActivity As DateTime     ' when last auto connection activity was seen
    Private dttLastAutoConnect As DateTime	' last auto connection

    Private intOffset As Integer ' offset into TNC data stream for processing

    Private intPeakBPM As Integer ' peak bytes per minute (per transfer)

    ''' <summary>
    ''' Integer stops at 2,147,483,647, and VB's default checked arithmetic throws OverflowException
    ''' if a sum goes past it.
    ''' </summary>
    Private intTotalSessionBytes As Integer ' total bytes transferred through TNC

    ''' <summary>
    ''' The value -1 marks that this session started no process, because real process IDs are never
    ''' negative.
    ''' </summary>
    Private intTNCProcessId As Integer = -1	' if we started the TNC, then the processor ID

    ''' <summary>
    ''' These sizes start at zero, so any percentage built from them must guard against dividing by
    ''' zero.
    ''' </summary>
    Private intFullSendSize As Integer = 0	' number of bytes to be sent
    Private intFullReceiveSize As Integer = 0		' number of bytes to be received
    Private intBytesQueued As Integer = 0	   ' bytes still queued to send to the telnet or TNC
    Private intCurrentBW As Integer = 0

    Private intTotalBytesForSession As Integer = 0			' total bytes to be sent and received (for both send and receive updates)
    Private intVaraChannelBandwidth As Integer = 0		' current bandwdith for this channel
    Private intCheckedPropagation As Integer = 0	' recursion counter for propagation prediction checks

    ''' <summary>
    ''' The pair holds what an average needs: samples of 4, 6 and 8 give a total of 18 over a count
    ''' of 3, which is 6. With no samples, 0.0 divided by 0 gives NaN rather than an exception.
    ''' </summary>
    Private intNumSNR As Integer = 0				' number of SNR samples
    Private dblSNRtotal As Double = 0           ' total of SNR samples

    ''' <summary>
    ''' The value -1 means no request index has been seen yet, since the first valid index is 0.
    ''' </summary>
    Private intAutoConnectCount As Integer = -1	' last index of connection request
    ''' <summary>
    ''' 600 is half of 1200, so a busy channel is waited on for at most half the no-connect limit,
    ''' whatever the unit.
    ''' </summary>
    Private intBusyAutoPollRetryTime As Integer = 600	' wait no more than this time for a busy channel
    Private intNoConnectRetryTime As Integer = 1200		' wait no more than this time for a connect

    ''' <summary>
    ''' An empty callsign and a frequency of zero mean no incoming caller has been recorded.
    ''' </summary>
    Private strCallingCallsign As String = ""	' callsign of incoming caller
    Private intCallingFrequency As Integer = 0	  ' frequency of last incoming caller

    ''' <summary>
    ''' The default is Idle, so auto-connect and polling are not held back until a skip begins.
    ''' </summary>
    Private enmChannelSkipState As ChannelSkipState = ChannelSkipState.Idle		' used to disable auto-connect and polling when skipping channels
    Private blnDoingSNRskip As Boolean = False	' true if doing channel skip because of low SNR vs. busy
    Private blnDialFreqChanging As Boolean = False	' true while trying to change the dial frequency
    Private blnSelectingFavoriteChannel As Boolean = False

    ''' <summary>
    ''' This has no initializer, so it starts as Nothing, unlike the strings below that start as "".
    ''' VB's = comparison treats Nothing and "" as equal, but calling a method on it throws.
    ''' </summary>
    Private strRemoteCallsign As String
    Private strConnectionBandwidth As String = "" ' connection bandwidth for a FTM 2000 based connection
    Private strSelectedSOLRITRASites() As String
    Private strLastCommand As String = ""	' last command processed by the TNC

    ''' <summary>
    ''' Nothing, not an empty array, so code must check for Nothing before it reads Length.
    ''' </summary>
    Private strFavorites() As String = Nothing	 ' list of user's favorite channels

    Private strLastSNR As String = ""  ' SNR and channel string last received
    Private strDisplayedSNR As String = ""  ' SNR portion of channel string last displayed

    Private strTNCname As String = "Vara"      ' name to report for this TNC
    ''' <summary>
    ''' Hz the dial is set below the centre frequency: 1500 on HF, none for Vara FM.
    ''' </summary>
    Private ReadOnly Property intDialOffset As Integer
        Get
            Return If(strTNCname = "Vara FM", 0, 1500)
        End Get
    End Property
    ''' <summary>
    ''' Each connection state pairs a foreground color with a background color. All the foregrounds
    ''' are white, so only the background tells the states apart: green for free, red for busy, dark
    ''' red for calling, navy for connected and teal for closing.
    ''' </summary>
    Private clrFree As Drawing.Color = Color.White       ' color for the lblStatus when not busy		
    Private clrBusy As Drawing.Color = Color.White       ' color for the lblStatus when busy
    Private clrCalling As Drawing.Color = Color.White       ' color for the lblStatus when calling
    Private clrConnected As Drawing.Color = Color.White       ' color for the lblStatus when connection is active
    Private clrClosing As Drawing.Color = Color.White       ' color for the lblStatus when connection is closing					
    Private clrBackFree As Drawing.Color = Color.Green       ' backcolor for the lblStatus when not busy		
    Private clrBackBusy As Drawing.Color = Color.Red       ' backcolor for the lblStatus when busy
    Private clrBackCalling As Drawing.Color = Color.DarkRed       ' backcolor for the lblStatus when calling
    Private clrBackConnected As Drawing.Color = Color.Navy       ' backcolor for the lblStatus when connection is active
    Private clrBackClosing As Drawing.Color = Color.Teal       ' backcolor for the lblStatus when connection is closing	

    ''' <summary>
    ''' With no initializer, this holds the enum's zero value until a transfer sets it.
    ''' </summary>
    Private enmMsgTransferState As MsgTransferState		' current transfer state
    ''' <summary>
    ''' The bytes for the current transfer are the running count minus its start value. A start of
    ''' 1,000 and a current count of 4,500 give 3,500 bytes moved so far.
    ''' </summary>
    Private intMsgTransmitBytesStart As Integer		' bytes transmitted at start of transfer
    Private intMsgTransmitBytes As Integer			' bytes transmitted so far
    Private intMsgReceiveBytesStart As Integer		' bytes received at start of transfer
    Private intMsgReceiveBytes As Integer			' bytes received so far
    Private blnBinaryTransfer As Boolean

#End Region
End Class
