Imports nsoftware.IPWorks
Imports System.ServiceModel
Imports System.Threading
Imports System.Math
Imports Newtonsoft.Json

Partial Public Class PactorSELSALORSession : Inherits System.Windows.Forms.Form
    Implements Session

    ''' <summary>
    ''' Friend WithEvents lets Handles clauses in other parts of this partial class bind to these
    ''' controls' events, and assigning a new object to any of these fields moves those handlers
    ''' from the old object to the new one.
    ''' </summary>
    Friend WithEvents barStatus As System.Windows.Forms.StatusStrip
    Friend WithEvents lblBusy As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents txtPactorSession As System.Windows.Forms.TextBox
    Friend WithEvents lblState As System.Windows.Forms.ToolStripStatusLabel
    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread through the message loop, so its handler
    ''' can update the labels and text box here without Invoke, but a slow handler freezes the
    ''' window and delays later ticks.
    ''' </summary>
    Friend WithEvents tmrPoll As System.Windows.Forms.Timer
    Friend WithEvents lblDirection As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblTuningError As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblFree As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblProgress As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblTune As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents mnuAbort As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTNCSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRadioSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPSKTransmitLevelText As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFSKTransmitLevelTest As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' ProgressBar.Value must stay between Minimum and Maximum, and setting it outside that range
    ''' throws ArgumentOutOfRangeException, so any transfer count has to be clamped before it is
    ''' assigned.
    ''' </summary>
    Friend WithEvents pbTransfer As System.Windows.Forms.ProgressBar
    Friend WithEvents mnuPactorFavorites As System.Windows.Forms.MenuStrip
    Friend WithEvents lblFavoriteChannels As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' A ToolStripComboBox wraps a ComboBox whose SelectedIndex is -1 and SelectedItem is Nothing
    ''' while no entry is chosen, so code reading the chosen channel must handle that case.
    ''' </summary>
    Friend WithEvents cmbFavoriteChannels As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents btnAddToFavorites As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnRemoveFromFavorites As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnSelectFavorite As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBearing As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtBearing As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents mnuBestChan As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuNextChan As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBestChannelSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblChannelScan As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblQuality As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtQuality As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents lblSpace1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblAutoConnect As System.Windows.Forms.ToolStripStatusLabel
    ''' <summary>
    ''' Like tmrPoll, this timer ticks only while Enabled is True and the form's message loop is
    ''' running, and setting Enabled to False stops later ticks but does not interrupt a Tick
    ''' handler that is already running.
    ''' </summary>
    Friend WithEvents tmrAutoConnect As System.Windows.Forms.Timer
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAutoConnect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAutoPollingSeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuForecast As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAutoPolling As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSessionType As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents mnuMap As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAES As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents mnuAutomaticConnection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tmrStartAutoConnect As System.Windows.Forms.Timer
    Friend WithEvents tmrStartup As System.Windows.Forms.Timer
    Friend WithEvents mnuRange As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtRange As System.Windows.Forms.ToolStripTextBox

    ''' <summary>
    ''' Because this field is WithEvents, assigning a new B2Protocol detaches the handlers from the
    ''' previous instance and attaches them to the new one, and assigning Nothing detaches them, so
    ''' the old instance's events no longer reach this form.
    ''' </summary>
    Private WithEvents objB2Protocol As B2Protocol

End Class
