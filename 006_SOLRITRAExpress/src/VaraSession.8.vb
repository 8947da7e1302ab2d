' Windows Forms session window that implements the Session interface: its constructor runs the
' designer's InitializeComponent, and it keeps start-up timestamps, a channel-skip state and
' per-state colour pairs, with a Dispose override that frees designer components before the base
' form.
Imports System.ComponentModel
Imports System.IO.Compression
Imports System.Threading

Imports nsoftware.IPWorks

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class VaraSession
    Inherits System.Windows.Forms.Form
    Implements Session

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' Set to local time one year ahead, while dttTransferStart below uses UTC.
    ''' </summary>
    Private dttDisconnect As DateTime = (Now.AddYears(1))
    Private dttTransferStart As DateTime = (DateTime.UtcNow)
    ''' <summary>
    ''' MaxValue is later than any real time until a start time is assigned.
    ''' </summary>
    Private dttSessionStart As DateTime = (DateTime.MaxValue)

    Private enmChannelSkipState As Globals.ChannelSkipState = Globals.ChannelSkipState.Idle

    ''' <summary>
    ''' Text colours are white for every state, so among these fields only the background colours
    ''' differ between states.
    ''' </summary>
    Private clrFree As Color = Color.White
    Private clrBusy As Color = Color.White
    Private clrCalling As Color = Color.White
    Private clrConnected As Color = Color.White
    Private clrClosing As Color = Color.White
    Private clrBackFree As Color = Color.Green
    Private clrBackBusy As Color = Color.Red
    Private clrBackCalling As Color = Color.DarkRed
    Private clrBackConnected As Color = Color.Navy
    Private clrBackClosing As Color = Color.Teal

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes sure the base form is disposed even if disposing the components throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer

End Class
