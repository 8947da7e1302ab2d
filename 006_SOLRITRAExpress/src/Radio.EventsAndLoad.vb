Imports System.IO.Ports
Imports System.Threading
Imports System.Timers

Partial Public Class Radio
    Inherits System.Windows.Forms.Form

#Region "Declarations"
    Private blnInitializingDisplay As Boolean = False
    Dim blnEnableALE As Boolean = False
    Dim blnCodanConnected As Boolean = False
    Dim blnCodanALEscanning As Boolean = True
    Dim blnLastPTTState As Boolean = False
    Dim blnReadingIcomState As Boolean = False
    Dim blnUSBMod As Boolean = False
    Dim blnSavedRadioState As Boolean = False
    Dim blnSavedFrequency As Boolean = False
    Dim blnSavedOperatingMode As Boolean = False
    Dim blnSavedDigitalState As Boolean = False
    Dim blnSavedMuxState As Boolean = False
    Dim blnReportedRadioControlPortProblem As Boolean = False
    Dim blnCodanReplyComplete As Boolean = False
    Dim blnYaesuReplyComplete As Boolean = False
    Dim blnCodanInitialized As Boolean = False
    Dim blnIcomMarineReplyReceived As Boolean = False
    Dim blnIcomMarineSavedState As Boolean = False
    Dim blnIcomF8101CommandRejected As Boolean = False
    Dim blnIcomF8101SavedState As Boolean = False
    Dim blnIcom7300CommandRejected As Boolean = False
    Dim blnIcom7300SavedState As Boolean = False
    Dim blnIcom7300FrequencySaved As Boolean = False
    Dim blnIcom7300OperatingModeSaved As Boolean = False
    Dim blnIcom7300DigitalStateSaved As Boolean = False
    Dim blnIcom7300MuxSaved As Boolean = False
    Dim blnIcom7610CommandRejected As Boolean = False
    Dim blnIcom7610SavedState As Boolean = False
    Dim blnIcom7610FrequencySaved As Boolean = False
    Dim blnIcom7610OperatingModeSaved As Boolean = False
    Dim blnIcom7610DigitalStateSaved As Boolean = False
    Dim blnIcom7610DataOffMuxSaved As Boolean = False
    Dim blnIcom7610Data1MuxSaved As Boolean = False
    Dim blnAutomaticFilterWidth As Boolean = True
    Dim blnAutomaticFilterStateSaved As Boolean = False
    Dim blnAutomaticFilterShapeSaved As Boolean = False
    Dim blnAutomaticFilterStateUnavailable As Boolean = False
    Dim blnAutomaticFilterOneSelectedBySetRadio As Boolean = False
    Public Event RadioCommand As RadioCommandEventHandler
    Public Event RadioResponse As RadioResponseEventHandler
    Public Event RadioResponseRequest As RadioResponseRequestEventHandler
    Public Event ChannelBandwidthRequest As ChannelBandwidthRequestEventHandler

    Dim intControlBaud As Integer = 9600
    Dim intOffset As Integer = 1500
    Dim intPTTBaud As Integer = 9600
    Dim intHertz As Integer = 14100000
    Dim intLastSelectedChannel As Integer = -1
    Dim intMicomRcvIndex As Integer = 0
    Dim intCodanRcvindex As Integer = 0
    Dim intAutomaticFilterExtraWidth As Integer = 300
    ''' <summary>
    ''' Because the port is declared WithEvents, assigning a new SerialPort moves the class's
    ''' Handles handlers from the old port to the new one, and assigning Nothing detaches them.
    ''' </summary>
    Dim WithEvents objControlPort As SerialPort
    Dim WithEvents objPTTPort As SerialPort
    Dim strAntennaSelectionOverride As String = ""
    Dim strTNCType As String = ""
    Dim strMuxStateResponse As String = ""
    Dim strControlResponse As String = ""
    Dim strCodanRcvBuf As String = ""
    Dim strYaesuRcvBuf As String = ""
    Dim strSavedYaesuState As String = ""
    Dim strSavedIcomMarineRXF As String = ""
    Dim strSavedIcomMarineTXF As String = ""
    Dim strSavedIcomMarineMode As String = ""
    Dim strIcomMarineInput As String = ""
    Dim strCodanFilterWidth As String = "USB"
    Dim strIcomMuxState As String = ""
    Dim strIcomMuxCmd As String = ""
    Dim strIcomF8101ExpectedResponse As String = ""
    Dim strIcom7300ExpectedResponse As String = ""
    Dim strIcom7610ExpectedResponse As String = ""
    Dim strIcomAutomaticFilterExpectedResponse As String = ""
    Dim strAutomaticFilterAsciiExpectedPrefix As String = ""
    Dim strAutomaticFilterAsciiResponse As String = ""
    Dim strSavedAutomaticFilterAsciiWidth As String = ""
    Dim strSavedAutomaticFilterAsciiPbt As String = ""
    Dim strSavedAutomaticFilterAsciiNarrow As String = ""
    Dim strSavedAutomaticFilterAsciiRoofing As String = ""
    Dim strSavedAutomaticFilterAsciiControlMode As String = ""
    ''' <summary>
    ''' Each of these initial or saved bytes starts at 255, the largest Byte value, rather than at
    ''' zero.
    ''' </summary>
    Dim bytInitialIcomData As Byte = 255
    Dim bytInitialIcomMode As Byte = 255
    Dim bytInitialIcomFilter As Byte = 255
    Dim bytSavedIcomF8101ConnectorCategory As Byte = 255
    Dim bytSavedIcom7300Mode As Byte = 255
    Dim bytSavedIcom7300ModeFilter As Byte = 255
    Dim bytSavedIcom7300DataMode As Byte = 255
    Dim bytSavedIcom7300DataFilter As Byte = 255
    Dim bytSavedIcom7300MuxCategory As Byte = 255
    Dim bytSavedIcom7300Mux As Byte = 255
    Dim bytSavedIcom7610Mode As Byte = 255
    Dim bytSavedIcom7610ModeFilter As Byte = 255
    Dim bytSavedIcom7610DataMode As Byte = 255
    Dim bytSavedIcom7610DataFilter As Byte = 255
    Dim bytSavedIcom7610DataOffMux As Byte = 255
    Dim bytSavedIcom7610Data1Mux As Byte = 255
    Dim bytSavedAutomaticFilterWidth As Byte = 255
    Dim bytSavedAutomaticFilterShape As Byte = 255
    ''' <summary>
    ''' In VB the number in a declaration is the upper bound, so each of these arrays holds two
    ''' bytes, at indexes 0 and 1.
    ''' </summary>
    Dim bytSavedAutomaticFilterPbtInner(1) As Byte
    Dim bytSavedAutomaticFilterPbtOuter(1) As Byte
    ''' <summary>
    ''' An upper bound of 100 gives 101 bytes, at indexes 0 through 100.
    ''' </summary>
    Dim bytMicomRcv(100) As Byte
    ''' <summary>
    ''' ReadOnly keeps this lock object fixed for the form's life, so every SyncLock on it excludes
    ''' the others. It guards the swap of the MiTimer reference.
    ''' </summary>
    Private ReadOnly objMiTimerLock As New Object()
    ''' <summary>
    ''' Setting this field to Nothing, as DisposeMiTimer does, detaches any Handles handlers bound
    ''' to the timer's events.
    ''' </summary>
    Private WithEvents MiTimer As System.Timers.Timer
#End Region


    ''' <summary>
    ''' The intOffset default matches the field's initial value of 1500, so leaving the argument out
    ''' keeps the same offset.
    ''' </summary>
    Public Sub New(Optional strTNCType As String = "", Optional intOffset As Integer = 1500)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.strTNCType = strTNCType
        ' The parameters share the fields' names, so Me is needed to reach the fields. Without it,
        ' each assignment would write to the parameter itself.
        Me.intOffset = intOffset
        ' This runs last, after the controls exist and both fields already hold the caller's
        ' values.
        InitializeDisplay()

    End Sub

    ''' <summary>
    ''' Form.Load fires once, after the constructor and before the window is first shown.
    ''' </summary>
    Private Sub Radio_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        SoundcardSession()

    End Sub


    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        ' Close raises the form's closing events, and for a window not shown with ShowDialog it
        ' also disposes the form.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Repeat calls are harmless. The closing flag is raised first, and then the timer reference is
    ''' taken out under the lock, so only one caller ever receives the live timer. Any later call
    ''' finds Nothing and skips the rest.
    ''' </summary>
    Private Sub DisposeMiTimer()
        ' Interlocked makes this write atomic and visible to the thread-pool threads where
        ' System.Timers.Timer raises Elapsed. Elapsed can still fire after Stop, so a handler can
        ' check this flag.
        Interlocked.Exchange(intMiTimerClosing, 1)
        Timer2Popped = True

        Dim tmrToDispose As System.Timers.Timer = Nothing
        SyncLock objMiTimerLock
            tmrToDispose = MiTimer
            MiTimer = Nothing
        End SyncLock

        ' Stop and Dispose run outside the lock, so no other thread waits on it while the timer
        ' shuts down.
        If tmrToDispose IsNot Nothing Then
            ' Stop and Dispose each have their own Try, so an exception from Stop does not prevent
            ' Dispose. Both exceptions are swallowed.
            Try
                tmrToDispose.Stop()
            Catch
            End Try

            Try
                tmrToDispose.Dispose()
            Catch
            End Try
        End If
    End Sub

End Class
