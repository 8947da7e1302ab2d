' Lets the user edit the program's connection settings: either a TCP address and port, or serial
' port options. On load, the form copies shared settings variables into its controls. On Update it
' validates the TCP entry, copies the controls back into those variables, writes them to the INI
' file and closes with OK. Option Compare Text makes the string Select Case tests below
' case-insensitive, so "none" still matches "None".
Option Compare Text

Imports System.IO.Ports

Public Class Setup

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Validates before anything is written back to the settings. In serial mode the TCP check is
    ''' skipped and blnOK stays True.
    ''' </summary>
    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        Dim blnOK As Boolean
        Dim arr() As String
        Dim intPort As Integer

        blnUseTCP = rdoUseTCP.Checked

        blnOK = True
        If blnUseTCP Then
            blnOK = False
            'parse the IP address and port from the input text box
            If txtURL.Text.IndexOf(":") <> -1 Then
                arr = txtURL.Text.Trim.Split(":"c)
                If arr.Length = 2 Then
                    If IsNumeric(arr(1)) Then
                        intPort = CType(arr(1), Integer)
                        If intPort > 0 And intPort < 65536 Then
                            strIPAddress = arr(0)
                            intIPPort = intPort
                            blnOK = True
                        End If
                    End If
                End If
            End If
        End If
        ' On failure the dialog stays open with focus on the address box, and no port settings are
        ' changed or saved.
        If Not blnOK Then
            MsgBox("Not a valid TCP/IP address/port entry...", vbOKOnly + vbInformation)
            txtURL.Focus()
            Exit Sub
        End If
        'Update the port values
        strSerialPort = cmbPort.Text
        ' CType raises an exception if these boxes or the write-timeout box hold text that is not
        ' a number.
        intBaudRate = CType(cmbBaudRate.Text, Integer)
        intDataBits = CType(cmbDataBits.Text, Integer)

        ' The numbers follow the order of the System.IO.Ports StopBits enumeration, which is why
        ' "1.5" maps to 3 rather than sitting between 1 and 2. Text matching no case leaves the
        ' previous value in place.
        Select Case cmbStopBits.Text
            Case "0"
                intStopBits = 0
            Case "1"
                intStopBits = 1
            Case "2"
                intStopBits = 2
            Case "1.5"
                intStopBits = 3
        End Select

        ' Codes 0 to 4 follow the order of the System.IO.Ports Parity enumeration.
        Select Case cmbParity.Text
            Case "None" : intParity = 0
            Case "Odd" : intParity = 1
            Case "Even" : intParity = 2
            Case "Mark" : intParity = 3
            Case "Space" : intParity = 4
        End Select

        ' Codes 0 to 3 follow the Handshake enumeration, so RTS/CTS is 2 even though the combo box
        ' lists it before XOn/XOff.
        Select Case cmbHandshake.Text
            Case "None" : intHandshake = 0
            Case "XOn/XOff" : intHandshake = 1
            Case "RTS/CTS" : intHandshake = 2
            Case "Both" : intHandshake = 3
        End Select

        intWriteTimeout = CType(txtWriteTimeout.Text, Integer)

        blnRTSEnabled = chkRTSEnable.Checked
        blnDTREnabled = chkDTREnable.Checked
        blnLocalEcho = chkLocalEcho.Checked
        blnWordWrap = chkWordWrap.Checked

        ' When none of these buttons is checked, the previous buffer type is kept.
        If rdoSendLine.Checked Then enmBufferType = BufferType.Line
        If rdoSendWord.Checked Then enmBufferType = BufferType.Word
        If rdoSendCharacter.Checked Then enmBufferType = BufferType.Character

        ' Saving happens only after every shared variable has been updated, so the INI file gets
        ' the new values.
        Properties_Save()

        Me.DialogResult = DialogResult.OK
        Me.Close()

    End Sub


    ''' <summary>
    ''' Fills the combo boxes with their standard choices. The load handler calls this before
    ''' assigning each box's Text. Only the port list is sorted; the other lists keep the order they
    ''' are added in.
    ''' </summary>
    Private Sub InitializeComboBoxes()
        'load the serial port combo box with all of the ports detected on the system
        Dim arr As String() = SerialPort.GetPortNames()
        Dim port As String

        cmbPort.Sorted = True
        For Each port In arr
            cmbPort.Items.Add(port)
        Next port

        With cmbBaudRate.Items
            .Add(110)
            .Add(300)
            .Add(1200)
            .Add(2400)
            .Add(4800)
            .Add(9600)
            .Add(19200)
            .Add(38400)
            .Add(57600)
            .Add(115200)
        End With

        With cmbDataBits.Items
            .Add(5)
            .Add(6)
            .Add(7)
            .Add(8)
        End With

        With Me.cmbStopBits.Items
            .Add(0)
            .Add(1)
            .Add(1.5)
            .Add(2)
        End With

        With cmbParity.Items
            .Add("None")
            .Add("Odd")
            .Add("Even")
            .Add("Mark")
            .Add("Space")
        End With

        With cmbHandshake.Items
            .Add("None")
            .Add("RTS/CTS")
            .Add("XOn/XOff")
            .Add("Both")
        End With

    End Sub

    Private Sub Properties_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        rdoUseTCP.Checked = blnUseTCP
        rdoUseSerialPort.Checked = Not blnUseTCP
        ' Builds the same address:port form that the Update handler splits on the colon.
        txtURL.Text = strIPAddress & ":" & intIPPort.ToString

        InitializeComboBoxes()
        ' A saved port name takes priority. Otherwise the first detected port is used, and if no
        ' ports exist the box stays empty.
        If strSerialPort <> "" Then
            cmbPort.Text = strSerialPort
        ElseIf cmbPort.Items.Count > 0 Then
            cmbPort.Text = cmbPort.Items(0)
        End If

        cmbBaudRate.Text = intBaudRate.ToString
        cmbDataBits.Text = intDataBits.ToString

        ' Reverses the code mapping used in the Update handler, so code 3 is shown as "1.5".
        Select Case intStopBits
            Case 0
                cmbStopBits.Text = "0"
            Case 1
                cmbStopBits.Text = "1"
            Case 2
                cmbStopBits.Text = "2"
            Case 3
                cmbStopBits.Text = "1.5"
        End Select

        Select Case intParity
            Case 0 : cmbParity.Text = "None"
            Case 1 : cmbParity.Text = "Odd"
            Case 2 : cmbParity.Text = "Even"
            Case 3 : cmbParity.Text = "Mark"
            Case 4 : cmbParity.Text = "Space"
        End Select

        Select Case intHandshake
            Case 0 : cmbHandshake.Text = "None"
            Case 1 : cmbHandshake.Text = "XOn/XOff"
            Case 2 : cmbHandshake.Text = "RTS/CTS"
            Case 3 : cmbHandshake.Text = "Both"
        End Select

        txtWriteTimeout.Text = intWriteTimeout.ToString

        chkRTSEnable.Checked = blnRTSEnabled
        chkDTREnable.Checked = blnDTREnabled
        chkLocalEcho.Checked = blnLocalEcho
        chkWordWrap.Checked = blnWordWrap

        Select Case enmBufferType
            Case BufferType.Line : rdoSendLine.Checked = True
            Case BufferType.Word : rdoSendWord.Checked = True
            Case BufferType.Character : rdoSendCharacter.Checked = True
        End Select

    End Sub

    ''' <summary>
    ''' Writes every setting under the "Properties" section, with the buffer type stored as its
    ''' integer value. Flush is called last to push the values to the file.
    ''' </summary>
    Private Sub Properties_Save()
        'Save the properties
        objINIFile.WriteBoolean("Properties", "DTR Enabled", blnDTREnabled)
        objINIFile.WriteBoolean("Properties", "Local Echo", blnLocalEcho)
        objINIFile.WriteBoolean("Properties", "RTS Enabled", blnRTSEnabled)
        objINIFile.WriteBoolean("Properties", "Use TCP", blnUseTCP)
        objINIFile.WriteBoolean("Properties", "Word Wrap", blnWordWrap)
        objINIFile.WriteInteger("Properties", "Baud Rate", intBaudRate)
        objINIFile.WriteInteger("Properties", "Buffer Type", enmBufferType)
        objINIFile.WriteInteger("Properties", "Data Bits", intDataBits)
        objINIFile.WriteInteger("Properties", "Handshake", intHandshake)
        objINIFile.WriteInteger("Properties", "IP Port", intIPPort)
        objINIFile.WriteInteger("Properties", "Parity", intParity)
        objINIFile.WriteInteger("Properties", "Stop Bits", intStopBits)
        objINIFile.WriteInteger("Properties", "Write Timeout", intWriteTimeout)
        objINIFile.WriteString("Properties", "IP Address", strIPAddress)
        objINIFile.WriteString("Properties", "Serial Port", strSerialPort)
        objINIFile.Flush()
    End Sub

    ''' <summary>
    ''' Acts only for the button that became checked, so its partner's event does not undo the
    ''' change. Only the group for the chosen connection type is enabled.
    ''' </summary>
    Private Sub rdoUseSerialPort_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoUseSerialPort.CheckedChanged
        If rdoUseSerialPort.Checked Then
            grpSerialPort.Enabled = True
            grpTCP.Enabled = False
        End If
    End Sub

    Private Sub rdoUseTCP_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoUseTCP.CheckedChanged
        If rdoUseTCP.Checked Then
            grpTCP.Enabled = True
            grpSerialPort.Enabled = False
        End If
    End Sub

End Class
