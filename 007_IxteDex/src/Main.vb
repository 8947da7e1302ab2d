' A terminal form that talks through a Port object over serial or TCP and keeps a log. Main_Load
' reads window bounds and connection settings from objINIFile into shared variables, then starts
' tmrMain. The first tick initializes the port; later ticks drain every pending buffer into the
' display and log, and keep the menu captions in step with the port's state. Keystrokes are sent
' in line, word or character mode, with control keys sent at once. Accepting Setup restarts the
' application, so new settings take effect when Main_Load runs again.
Option Compare Text
Option Explicit On
Imports System.Text.UTF8Encoding
Imports System.Text
Imports System.IO.File
Imports System.Threading
Imports System.Diagnostics
Imports System.Environment
Public Class Main
    ''' <summary>
    ''' Set only while the Setup dialog is open; tmrMain_Tick skips port reading whenever it is not
    ''' Nothing.
    ''' </summary>
    Dim dlgSetup As Setup
    Dim objPort As New Port
    ''' <summary>
    ''' False until the first timer tick, which initializes the port instead of reading, so
    ''' initialization runs after the form has loaded.
    ''' </summary>
    Dim blnReadFirstTime As Boolean
    ''' <summary>
    ''' Keeps typing directed into txtKeyboard, where txtKeyboard_KeyPress turns keys into port
    ''' writes.
    ''' </summary>
    Private Sub Main_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        txtKeyboard.Focus()
    End Sub
    ''' <summary>
    ''' The port is closed before anything else. Bounds are saved only in the Normal state, so a
    ''' minimized or maximized size is never stored and restored by Main_Load.
    ''' </summary>
    Private Sub Main_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        objPort.Close()
        If Me.WindowState = FormWindowState.Normal Then
            'Save The Values To The INI File
            objINIFile.WriteInteger("Main", "Top", Me.Top)
            objINIFile.WriteInteger("Main", "Left", Me.Left)
            objINIFile.WriteInteger("Main", "Width", Me.Width)
            objINIFile.WriteInteger("Main", "Height", Me.Height)
            objINIFile.Flush()
        End If
    End Sub
    Private Sub Main_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        txtKeyboard.Focus()
    End Sub
    Private Sub Main_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Sends Debug output to the console as well.
        Debug.Listeners.Add(New TextWriterTraceListener(Console.Out))
        'Get Information From The INI File
        Me.Top = objINIFile.GetInteger("Main", "Top", 100)
        Me.Left = objINIFile.GetInteger("Main", "Left", 100)
        Me.Width = objINIFile.GetInteger("Main", "Width", 640)
        Me.Height = objINIFile.GetInteger("Main", "Height", 400)

        strIPAddress = objINIFile.GetString("Properties", "IP Address", "")
        intIPPort = objINIFile.GetInteger("Properties", "IP Port", 8000)
        strSerialPort = objINIFile.GetString("Properties", "Serial Port", "COM1")
        intBaudRate = objINIFile.GetInteger("Properties", "Baud Rate", 9600)
        intDataBits = objINIFile.GetInteger("Properties", "Data Bits", 8)
        intStopBits = objINIFile.GetInteger("Properties", "Stop Bits", 1)
        intParity = objINIFile.GetInteger("Properties", "Parity", 0)
        intHandshake = objINIFile.GetInteger("Properties", "Handshake", 2)
        intWriteTimeout = objINIFile.GetInteger("Properties", "Write Timeout", 1000)
        blnRTSEnabled = objINIFile.GetBoolean("Properties", "RTS Enabled", True)
        blnDTREnabled = objINIFile.GetBoolean("Properties", "DTR Enabled", True)
        blnLocalEcho = objINIFile.GetBoolean("Properties", "Local Echo", False)
        blnWordWrap = objINIFile.GetBoolean("Properties", "Word Wrap", True)
        blnUseTCP = objINIFile.GetBoolean("Properties", "Use TCP", False)
        ' The buffer mode is stored as an integer and defaults to the Line member when absent.
        enmBufferType = objINIFile.GetInteger("Properties", "Buffer Type", BufferType.Line)

        ' Log files are written under the startup path, so the Logs folder is created when it does
        ' not exist.
        If My.Computer.FileSystem.DirectoryExists(Application.StartupPath & "\Logs") = False Then
            My.Computer.FileSystem.CreateDirectory(Application.StartupPath & "\Logs")
        End If
        ' The clear commands stay disabled until mnuConnect_Click gets True from Connect.
        mnuClearHost.Enabled = False
        mnuClearKISS.Enabled = False
        ' Polling starts here; the first tick only initializes the port.
        tmrMain.Start()
    End Sub
    Private Sub mnuAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAbout.Click
        Dim About As New About
        About.ShowDialog()
    End Sub
    Private Sub mnuClearDisplay_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuClearDisplay.Click
        txtDisplay.Clear()
        txtKeyboard.Clear()
        txtKeyboard.Focus()
    End Sub
    Private Sub mnuClearHostKantronics_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuClearHostKantronics.Click
        Dim strClearHost() As Byte

        ' ReDim with an upper bound of 2 gives three bytes: a framing byte, the letter q and the
        ' same framing byte again, sent in one write.
        ReDim strClearHost(2)
        strClearHost(0) = &HC0
        strClearHost(1) = Asc("q")
        strClearHost(2) = &HC0

        objPort.Write(strClearHost)
    End Sub
    Private Sub mnuClearHostSCS_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuClearHostSCS.Click
        Dim strClearHost() As Byte
        ' Upper bound 10 gives eleven bytes: two sync bytes, three header bytes, then the six
        ' characters JHOST0.
        ReDim strClearHost(10)
        strClearHost(0) = &HAA              'SYNC principle for packet
        strClearHost(1) = &HAA              'SYNC principle for packet
        strClearHost(2) = &H1F
        strClearHost(3) = &HC1
        strClearHost(4) = &H5
        strClearHost(5) = Asc("J")
        strClearHost(6) = Asc("H")
        strClearHost(7) = Asc("O")
        strClearHost(8) = Asc("S")
        strClearHost(9) = Asc("T")
        strClearHost(10) = Asc("0")

        objPort.Write(strClearHost)
    End Sub
    Private Sub mnuClearHostTimewave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuClearHostTimewave.Click
        Dim strClearHost() As Byte
        ' Six bytes: the start byte 1, the characters OHON, then 23.
        ReDim strClearHost(5)
        strClearHost(0) = 1                 'SOH, start packet (equivalent to SYNC principle above)
        strClearHost(1) = Asc("O")
        strClearHost(2) = Asc("H")
        strClearHost(3) = Asc("O")
        strClearHost(4) = Asc("N")
        strClearHost(5) = 23                'CTRL-W

        objPort.Write(strClearHost)
    End Sub
    Private Sub mnuClearKISS_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuClearKISS.Click
        Dim strClearKISS() As Byte

        ' Three bytes, the &HFF command between two &HC0 bytes, sent in one write.
        ReDim strClearKISS(2)
        strClearKISS(0) = &HC0
        strClearKISS(1) = &HFF
        strClearKISS(2) = &HC0

        objPort.Write(strClearKISS)
    End Sub

    Private Sub mnuClearLog_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuClearLog.Click
        ' Deleting is skipped when no log exists; later appends to strLog create the file again.
        If My.Computer.FileSystem.FileExists(strLog) = True Then
            My.Computer.FileSystem.DeleteFile(strLog)
        End If
    End Sub
    Private Sub mnuConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuConnect.Click
        ' Toggles the connection. The clear menus are enabled only when Connect returns True and
        ' are disabled again on disconnect.
        If objPort.IsOpen() = True Then
            objPort.Disconnect()
            mnuClearHost.Enabled = False
            mnuClearKISS.Enabled = False
        Else
            If objPort.Connect = True Then
                mnuClearHost.Enabled = True
                mnuClearKISS.Enabled = True
            End If
        End If
    End Sub
    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Same flow as mnuSetup_Click: OK restarts the application so Main_Load reads the saved
    ''' settings again. Setting dlgSetup back to Nothing lets the timer resume reading.
    ''' </summary>
    Private Sub mnuPortName_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPortName.Click
        dlgSetup = New Setup()
        dlgSetup.StartPosition = FormStartPosition.CenterParent
        If dlgSetup.ShowDialog() = DialogResult.OK Then
            Application.Restart()
        End If
        dlgSetup = Nothing
    End Sub
    Private Sub mnuSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSetup.Click
        dlgSetup = New Setup()
        dlgSetup.StartPosition = FormStartPosition.CenterParent
        If dlgSetup.ShowDialog() = DialogResult.OK Then
            Application.Restart()
        End If
        dlgSetup = Nothing
    End Sub

    Private Sub mnuViewLog_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuViewLog.Click
        ' Nothing happens when no log file exists yet.
        If IO.File.Exists(strLog) Then
            ' Mono's shell starts no viewer for a document: xdg-open does, given a "/" path in quotes
            If Environment.OSVersion.Platform = PlatformID.Unix Then Process.Start("xdg-open", """" & strLog.Replace("\"c, "/"c) & """") Else Process.Start(strLog)
        End If
    End Sub

    ''' <summary>
    ''' Sets the serial and display settings back to the values Main_Load falls back to. Data bits,
    ''' IP address, IP port and the TCP choice are left as they are.
    ''' </summary>
    Private Sub ResetProperties()
        strSerialPort = "COM1"
        intBaudRate = 9600
        intStopBits = 1
        intParity = 0
        intHandshake = 2
        intWriteTimeout = 1000
        blnRTSEnabled = True
        blnDTREnabled = True
        blnLocalEcho = False
        blnWordWrap = True
        enmBufferType = BufferType.Line
    End Sub
    ' Show what is recived
    Private Sub tmrMain_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrMain.Tick
        Dim strTemp As String
        If blnReadFirstTime = False Then
            blnReadFirstTime = True
            objPort.InitializePort()
        Else
            ' Reading pauses while the Setup dialog is open.
            If dlgSetup Is Nothing = True Then
                If objPort.IsOpen() = True Then
                    Dim builder As New StringBuilder
                    ' Reads repeat until Read returns Nothing, so every chunk waiting in this tick
                    ' is shown together.
                    While True
                        Dim bytBuffer() As Byte
                        bytBuffer = objPort.Read
                        If bytBuffer Is Nothing Then Exit While
                        For Each Value As Byte In bytBuffer
                            ' Zero bytes are dropped, and the rest are masked to seven bits, e.g.
                            ' &HC1 And &H7F gives &H41, shown as A.
                            If Value <> 0 Then
                                builder.Append(Chr(Value And &H7F))
                            End If
                        Next
                    End While

                    ' Removing LF first and then expanding CR makes CR LF, LF CR and a lone CR all
                    ' become one CRLF; a lone LF disappears.
                    strTemp = builder.ToString.Replace(Chr(10), "")
                    strTemp = strTemp.Replace(Chr(13), vbCrLf)
                    txtDisplay.AppendText(strTemp)
                    ' The log gets the same converted text as the display, appended.
                    My.Computer.FileSystem.WriteAllText(strLog, strTemp, True)

                    'Check That The Port Is Open
                    If (objPort.IsOpen = True) And (mnuConnect.Text <> "Disconnect") Then
                        ' The caption check makes the menus change once per state change, not on
                        ' every tick.
                        mnuConnect.Text = "Disconnect"
                        If blnUseTCP = False Then
                            mnuPortName.Text = strSerialPort & " Open"
                        Else
                            mnuPortName.Text = strIPAddress & ":" & intIPPort.ToString() & " Open"
                        End If
                    End If
                Else
                    ' Mirrors the open branch, showing the closed state once.
                    If (objPort.IsOpen = False) And (mnuConnect.Text <> "Connect") Then
                        mnuConnect.Text = "Connect"
                        If blnUseTCP = False Then
                            mnuPortName.Text = strSerialPort & " Closed"
                        Else
                            mnuPortName.Text = strIPAddress & ":" & intIPPort.ToString() & " Closed"
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    Private Sub txtDisplay_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtDisplay.KeyUp
        txtKeyboard.Focus()
    End Sub
    Private Sub txtDisplay_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtDisplay.MouseUp
        txtKeyboard.Focus()
    End Sub
    ' When txtKeyboard Detects A KeyPress, Send "Key Presses" And "Raw Keypresses"
    Private Sub txtKeyboard_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtKeyboard.KeyPress
        ' With the port closed the keystroke is discarded and the box is emptied.
        If objPort.IsOpen = True Then
            ' Control keys other than CR and backspace first flush the pending text, then go out
            ' as themselves and are echoed as a code, e.g. Ctrl-C shows [3]. Setting KeyChar to 0
            ' keeps them out of the box.
            If Asc(e.KeyChar) < Asc(" ") And Asc(e.KeyChar) <> 13 And Asc(e.KeyChar) <> 8 Then
                'Write Raw Data
                objPort.Write(txtKeyboard.Text)
                If blnLocalEcho = True Then
                    txtDisplay.AppendText(txtKeyboard.Text)
                End If
                txtKeyboard.Clear()
                If blnLocalEcho = True Then
                    txtDisplay.AppendText("[" & Asc(e.KeyChar).ToString & "]")
                End If
                objPort.Write(e.KeyChar)
                e.KeyChar = ChrW(0)
                Exit Sub
            End If
            Select Case enmBufferType
                ' In line mode characters collect in the box; CR sends the text plus CR and echoes
                ' it with CRLF.
                Case BufferType.Line
                    Select Case e.KeyChar
                        Case vbCr
                            If blnLocalEcho = True Then
                                txtDisplay.AppendText(txtKeyboard.Text & vbCrLf)
                            End If
                            Try
                                objPort.Write(txtKeyboard.Text & vbCr)
                                txtKeyboard.Clear()
                            Catch ex As Exception
                                MessageBox.Show(ex.Message)
                            End Try
                    End Select
                Case BufferType.Word
                    ' Backspace returns early so the box handles the deletion normally.
                    If e.KeyChar = Chr(8) Then
                        Exit Sub
                    End If
                    ' A space sends and logs the word with its space. KeyChar is cleared so the
                    ' space is not typed into the emptied box.
                    If e.KeyChar = " " Then
                        If blnLocalEcho = True Then
                            txtDisplay.AppendText(txtKeyboard.Text & " ")
                        End If
                        Try
                            objPort.Write(txtKeyboard.Text & " ")
                            My.Computer.FileSystem.WriteAllText(strLog, txtKeyboard.Text & " ", True)
                            txtKeyboard.Clear()
                        Catch ex As Exception
                            MessageBox.Show(ex.Message)
                        End Try
                        e.KeyChar = ChrW(0)
                    End If
                    ' CR sends the word plus CR; unlike the space path, this logs only when local
                    ' echo is on.
                    Select Case e.KeyChar
                        Case vbCr
                            If blnLocalEcho = True Then
                                txtDisplay.AppendText(txtKeyboard.Text & vbCrLf)
                                My.Computer.FileSystem.WriteAllText(strLog, txtKeyboard.Text & vbCrLf, True)
                            End If
                            Try
                                objPort.Write(txtKeyboard.Text & vbCr)
                                txtKeyboard.Clear()
                            Catch ex As Exception
                                MessageBox.Show(ex.Message)
                            End Try
                            e.KeyChar = ChrW(0)
                    End Select
                ' Each key is sent at once and never stays in the box; an echoed CR gets an LF
                ' appended so the display breaks the line.
                Case BufferType.Character
                    If blnLocalEcho = True Then
                        txtDisplay.AppendText(e.KeyChar)
                        If (e.KeyChar = vbCr) Then
                            txtDisplay.AppendText(vbLf)
                            My.Computer.FileSystem.WriteAllText(strLog, vbCrLf, True)
                        Else
                            My.Computer.FileSystem.WriteAllText(strLog, e.KeyChar, True)
                        End If
                    End If
                    Try
                        objPort.Write(e.KeyChar)
                    Catch ex As Exception
                        MessageBox.Show(ex.Message)
                    End Try
                    e.KeyChar = ChrW(0)
                    txtKeyboard.Clear()
            End Select
        Else
            txtKeyboard.Clear()
            e.KeyChar = ChrW(0)
        End If
    End Sub
    ''' <summary>
    ''' The display fills the client area above txtKeyboard and below the menu, and btnSend sits to
    ''' the right of txtKeyboard. With a 640 client width and a 75 button, txtKeyboard is 565 wide
    ''' and the button's left edge is 565.
    ''' </summary>
    Private Sub Main_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
        txtDisplay.Width = Me.ClientRectangle.Width
        txtDisplay.Height = Me.ClientRectangle.Height - txtKeyboard.Height - mnuMain.Height
        txtKeyboard.Top = txtDisplay.Top + txtDisplay.Height
        txtKeyboard.Width = Me.ClientRectangle.Width - btnSend.Width
        btnSend.Top = txtKeyboard.Top
        btnSend.Left = txtKeyboard.Width
    End Sub
    ''' <summary>
    ''' Sends the box's text exactly as typed, with no CR added, unlike Enter in line mode.
    ''' </summary>
    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click
        objPort.Write(txtKeyboard.Text)
        If blnLocalEcho = True Then
            txtDisplay.AppendText(txtKeyboard.Text)
        End If
        txtKeyboard.Clear()
        txtKeyboard.Focus()
    End Sub
End Class
