Option Compare Text

''' <summary>
''' Packet TNC settings under [Packet TNC] in the INI file: TNC type and model, serial port ("TCP"
''' for a KISS TNC reached over TCP) and baud rate, and the TCP host and port. The sessions read
''' them again when they restart after OK. The session kind ("P2P" or "Tortatra") only titles the
''' dialog.
''' </summary>
Public Class PacketSetup
    Inherits Form

    Friend WithEvents cmbTNCType As New ComboBox With {.Left = 130, .Top = 12, .Width = 200}
    Friend WithEvents txtTNCModel As New TextBox With {.Left = 130, .Top = 42, .Width = 200}
    Friend WithEvents cmbSerialPort As New ComboBox With {.Left = 130, .Top = 72, .Width = 200}
    Friend WithEvents cmbBaud As New ComboBox With {.Left = 130, .Top = 102, .Width = 100}
    Friend WithEvents txtTCPHost As New TextBox With {.Left = 130, .Top = 132, .Width = 200}
    Friend WithEvents txtTCPPort As New TextBox With {.Left = 130, .Top = 162, .Width = 100}
    Friend WithEvents btnOK As New Button With {.Text = "OK", .Left = 160, .Top = 200, .Width = 80}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .Left = 250, .Top = 200, .Width = 80, .DialogResult = DialogResult.Cancel}

    Public Sub New(Optional strSessionKind As String = "")
        Me.Text = ("Packet " & strSessionKind & " TNC setup").Replace("  ", " ")
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(345, 236)
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
        cmbTNCType.Items.AddRange(New Object() {"KISS", "Kantronics", "AEA/Timewave", "SCS Tracker", "PTC-II", "PTC-7", "Kenwood", "TAPR TNC2", "OpenTracker USB"})
        cmbSerialPort.Items.Add("TCP")
        cmbSerialPort.Items.AddRange(IO.Ports.SerialPort.GetPortNames())
        cmbBaud.Items.AddRange(New Object() {"1200", "2400", "4800", "9600", "19200", "38400", "57600", "115200"})
        Dim intTop As Integer = 15
        For Each strLabel As String In {"TNC type:", "TNC model:", "Serial port:", "Baud rate:", "TCP host:", "TCP port:"}
            Me.Controls.Add(New Label With {.Text = strLabel, .Left = 12, .Top = intTop, .Width = 115})
            intTop += 30
        Next strLabel
        Me.Controls.AddRange(New Control() {cmbTNCType, txtTNCModel, cmbSerialPort, cmbBaud, txtTCPHost, txtTCPPort, btnOK, btnCancel})
    End Sub

    Private Sub PacketSetup_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        cmbTNCType.Text = objINIFile.GetString("Packet TNC", "Packet TNC", "")
        txtTNCModel.Text = objINIFile.GetString("Packet TNC", "Packet TNC Model", "")
        cmbSerialPort.Text = objINIFile.GetString("Packet TNC", "Packet Serial Port", "")
        cmbBaud.Text = objINIFile.GetInteger("Packet TNC", "Serial Port Baud", 9600).ToString
        txtTCPHost.Text = objINIFile.GetString("Packet TNC", "TCPHost", "127.0.0.1")
        txtTCPPort.Text = objINIFile.GetInteger("Packet TNC", "TCPPort", 8100).ToString
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        If cmbTNCType.Text.Trim = "" Or cmbSerialPort.Text.Trim = "" Then
            MsgBox("Select the TNC type and the serial port (TCP for a TNC reached over TCP/IP).")
            Exit Sub
        End If
        If Not IsNumeric(cmbBaud.Text) Or Not IsNumeric(txtTCPPort.Text) Then
            MsgBox("The baud rate and the TCP port must be numbers.")
            Exit Sub
        End If
        objINIFile.WriteString("Packet TNC", "Packet TNC", cmbTNCType.Text.Trim)
        objINIFile.WriteString("Packet TNC", "Packet TNC Model", txtTNCModel.Text.Trim)
        objINIFile.WriteString("Packet TNC", "Packet Serial Port", cmbSerialPort.Text.Trim)
        objINIFile.WriteInteger("Packet TNC", "Serial Port Baud", CInt(cmbBaud.Text))
        objINIFile.WriteString("Packet TNC", "TCPHost", txtTCPHost.Text.Trim)
        objINIFile.WriteInteger("Packet TNC", "TCPPort", CInt(txtTCPPort.Text))
        objINIFile.Flush()
        strPacketTNCType = cmbTNCType.Text.Trim
        strPacketTNCSerialPort = cmbSerialPort.Text.Trim
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
