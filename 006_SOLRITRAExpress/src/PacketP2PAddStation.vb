Option Compare Text

''' <summary>
''' Adds or edits a packet peer station: callsign, two optional relays, baud and frequency (MHz).
''' A new station (no callsign given) is appended to "Packet Peer Stations.dat" as
''' callsign|relay1|relay2|baud|frequency; an edited one is returned in objStation.
''' </summary>
Public Class PacketP2PAddStation
    Inherits Form

    Public objStation As P2PStation
    Private ReadOnly blnNewStation As Boolean

    Friend WithEvents txtCallsign As New TextBox With {.Left = 110, .Top = 12, .Width = 120, .CharacterCasing = CharacterCasing.Upper}
    Friend WithEvents txtRelayOne As New TextBox With {.Left = 110, .Top = 42, .Width = 120, .CharacterCasing = CharacterCasing.Upper}
    Friend WithEvents txtRelayTwo As New TextBox With {.Left = 110, .Top = 72, .Width = 120, .CharacterCasing = CharacterCasing.Upper}
    Friend WithEvents cmbBaud As New ComboBox With {.Left = 110, .Top = 102, .Width = 120}
    Friend WithEvents txtFrequency As New TextBox With {.Left = 110, .Top = 132, .Width = 120}
    Friend WithEvents btnOK As New Button With {.Text = "OK", .Left = 60, .Top = 170, .Width = 80}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .Left = 150, .Top = 170, .Width = 80, .DialogResult = DialogResult.Cancel}

    Public Sub New(objStationArg As P2PStation)
        objStation = objStationArg
        blnNewStation = objStation.Callsign Is Nothing OrElse objStation.Callsign = ""
        Me.Text = If(blnNewStation, "Add peer station", "Edit peer station")
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(245, 206)
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
        cmbBaud.Items.AddRange(New Object() {"1200", "9600"})
        Dim intTop As Integer = 15
        For Each strLabel As String In {"Callsign:", "Relay 1:", "Relay 2:", "Baud:", "Frequency:"}
            Me.Controls.Add(New Label With {.Text = strLabel, .Left = 12, .Top = intTop, .Width = 95})
            intTop += 30
        Next strLabel
        Me.Controls.AddRange(New Control() {txtCallsign, txtRelayOne, txtRelayTwo, cmbBaud, txtFrequency, btnOK, btnCancel})
        txtCallsign.Text = objStation.Callsign
        txtRelayOne.Text = objStation.RelayOne
        txtRelayTwo.Text = objStation.RelayTwo
        cmbBaud.Text = If(blnNewStation, "1200", objStation.Baud)
        txtFrequency.Text = objStation.Frequency
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        If txtCallsign.Text.Trim = "" Then
            MsgBox("You must enter the callsign of the station.")
            Exit Sub
        End If
        If txtFrequency.Text.Trim <> "" AndAlso Not IsNumeric(txtFrequency.Text) Then
            MsgBox("The frequency must be a number (MHz).")
            Exit Sub
        End If
        objStation.Callsign = txtCallsign.Text.Trim
        objStation.RelayOne = txtRelayOne.Text.Trim
        objStation.RelayTwo = txtRelayTwo.Text.Trim
        objStation.Baud = cmbBaud.Text.Trim
        objStation.Frequency = txtFrequency.Text.Trim

        If blnNewStation Then
            Try
                IO.File.AppendAllText(strDataDirectory & "Packet Peer Stations.dat", objStation.Callsign & "|" & objStation.RelayOne & "|" & objStation.RelayTwo & "|" & objStation.Baud & "|" & objStation.Frequency & vbCrLf)
            Catch ex As Exception
                MsgBox("Unable to write Packet Peer Stations.dat: " & ex.Message)
                Exit Sub
            End Try
        End If
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
