Imports System.IO.Ports
Imports System.Threading
Imports System.Timers
Imports nsoftware.IPWorks
Imports Timer = System.Timers.Timer

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Radio
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base form's own cleanup still runs even if disposing
        ' the component container throws.
        Try
            ' The container is released only on an explicit dispose (disposing True), because a
            ' finalizer call must not touch other managed objects; if the form created no designer
            ' components, the container is Nothing and is skipped.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' The base call comes after the container is disposed, so the form's window handle
            ' outlives the components that belong to it.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Declaring the controls WithEvents lets handler methods attach to them through Handles
    ''' clauses, and re-assigning a field moves those handlers to the new control.
    ''' </summary>
    Friend WithEvents btnUpdate As Button
    Friend WithEvents grpRadioControlPort As GroupBox
    Friend WithEvents chkControlDTR As CheckBox
    Friend WithEvents chkControlRTS As CheckBox
    Friend WithEvents cmbControlBaud As ComboBox
    Friend WithEvents Label7 As Label
    Friend WithEvents cmbControlPort As ComboBox
    Friend WithEvents Label6 As Label
    Friend WithEvents grpRadioSettings As GroupBox
    Friend WithEvents txtIcomAddress As TextBox
    Friend WithEvents lblIcomAddress As Label
    Friend WithEvents chkInternalTuner As CheckBox
    Friend WithEvents cmbAntenna As ComboBox
    Friend WithEvents Label5 As Label
    Friend WithEvents rdoFM As RadioButton
    Friend WithEvents rdoUSB As RadioButton
    Friend WithEvents Label2 As Label
    Friend WithEvents cmbModel As ComboBox
    Friend WithEvents grpPTTPort As GroupBox
    Friend WithEvents chkPTTDTR As CheckBox
    Friend WithEvents chkPTTRTS As CheckBox
    Friend WithEvents cmbPTTBaud As ComboBox
    Friend WithEvents Label10 As Label
    Friend WithEvents cmbPTTPort As ComboBox
    Friend WithEvents Label11 As Label
    Friend WithEvents rdoUSBDigital As RadioButton
    ''' <summary>
    ''' One ToolTip component serves every control on the form, each control carrying its own tip
    ''' text.
    ''' </summary>
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents chkTTL As CheckBox
    Friend WithEvents btnClose As Button
    Friend WithEvents txtCodanPassword As TextBox
    Friend WithEvents chkCodanLogin As CheckBox
    Friend WithEvents chkEnableALE As CheckBox
    Friend WithEvents chkLogRadioCommands As CheckBox
    Friend WithEvents cmbCodanFilterWidth As ComboBox
    Friend WithEvents lblCodanFilterWidth As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents chkInternalSoundcard As CheckBox
    Friend WithEvents txtAutoRadioFilterExtraWidth As TextBox
    Friend WithEvents lblAutoRadioFilterWidth As Label
    Friend WithEvents chkAutoRadioFilterWidth As CheckBox
    Friend WithEvents grpAutomaticFilterWidth As GroupBox

#Region "Events"

#End Region

#Region "Class variables"

    Private blnControlDTR As Boolean
    Private blnControlRTS As Boolean
    Private blnTTL As Boolean
    Private blnFM As Boolean
    Private blnUSB As Boolean
    Private blnUSBDigital As Boolean
    Private blnPTTDTR As Boolean
    Private blnPTTRTS As Boolean
    Private blnTuner As Boolean
    Private blnInternalSoundcard As Boolean
    Private blnInitialized As Boolean
    Private blnControlPortOpen As Boolean
    Private blnUseTNCPort As Boolean

    ''' <summary>
    ''' String fields start as Nothing, not as an empty string, until they are assigned.
    ''' </summary>
    Private strAntennaSelection As String
    Private strIcomAddress As String
    Private strControlPort As String
    Private strModel As String
    Private strPTTPort As String
    ''' <summary>
    ''' Fields declared with () are array references that stay Nothing until an array is assigned,
    ''' so their length is not defined before that.
    ''' </summary>
    Private strSavedAutomaticFilterAsciiShapes() As String
    Private strSavedAutomaticFilterAsciiRoofingFilters() As String

    Private bytSavedIcomFrequency() As Byte
    Private bytSavedIcomF8101Mode() As Byte
    Private bytSavedIcomF8101Connector() As Byte
    Private bytSavedIcom7300Frequency() As Byte
    Private bytSavedIcom7610Frequency() As Byte


    ''' <summary>
    ''' Fixed lengths are declared as Int16 constants, so changing one here changes it wherever it
    ''' is referenced.
    ''' </summary>
    Private Const SizeofACK As Int16 = 6
    Private Const SizeofSSBRpt As Int16 = 7
    Private Const SizeofFrpt As Int16 = 10
    Private Const FrmTo As Byte = &H18  ' Address of this transceiver
    Private Timer2Popped As Boolean
    ''' <summary>
    ''' Kept as an Integer rather than a Boolean, a type that Interlocked methods can read and
    ''' change atomically across threads.
    ''' </summary>
    Private intMiTimerClosing As Integer

#End Region

End Class
