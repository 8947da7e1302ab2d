Partial Class VaraSession
    Inherits System.Windows.Forms.Form
    Implements Session

    Friend WithEvents lblTune As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents mnuAbort As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTNCSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRadioSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pbTransfer As System.Windows.Forms.ProgressBar
    Friend WithEvents mnuFavorites As MenuStrip
    Friend WithEvents lblFavoriteChannels As ToolStripMenuItem
    Friend WithEvents cmbFavoriteChannels As ToolStripComboBox
    Friend WithEvents btnSelectFavorite As ToolStripMenuItem
    Friend WithEvents btnAddToFavorites As ToolStripMenuItem
    Friend WithEvents btnRemoveFromFavorites As ToolStripMenuItem
    Friend WithEvents lblBearing As ToolStripMenuItem
    Friend WithEvents txtBearing As ToolStripTextBox
    Friend WithEvents mnuBestChannelSetup As ToolStripMenuItem
    Friend WithEvents mnuBestChan As ToolStripMenuItem
    Friend WithEvents mnuNextChan As ToolStripMenuItem
    Friend WithEvents lblChannelScan As ToolStripStatusLabel
    Friend WithEvents lblQuality As ToolStripMenuItem
    Friend WithEvents txtQuality As ToolStripTextBox
    Friend WithEvents mnuForecast As ToolStripMenuItem
    Friend WithEvents mnuMap As ToolStripMenuItem
    Friend WithEvents mnuAutomaticConnection As ToolStripMenuItem
    Friend WithEvents mnuAutoPollingSetup As ToolStripMenuItem
    Friend WithEvents tmrAutoPoll As System.Windows.Forms.Timer
    Friend WithEvents lblAutoConnect As ToolStripStatusLabel
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents mnuAutoPollingSeparator As ToolStripSeparator
    Friend WithEvents tmrStartAutoConnect As System.Windows.Forms.Timer
    Friend WithEvents tmrStartup As System.Windows.Forms.Timer
    Friend WithEvents ToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents txtBandwidth As ToolStripComboBox
    Friend WithEvents lblDistance As ToolStripMenuItem
    Friend WithEvents txtDistance As ToolStripTextBox

    Private WithEvents objB2Protocol As B2Protocol
    Private WithEvents objIPPortData As nsoftware.IPWorks.Ipport
    Private WithEvents objIPPortCommands As nsoftware.IPWorks.Ipport
    Private WithEvents objIPPortTelnet As nsoftware.IPWorks.Ipport    ' IP port for telnet TNC commands & responses
    Private WithEvents objRadio As Radio
End Class
