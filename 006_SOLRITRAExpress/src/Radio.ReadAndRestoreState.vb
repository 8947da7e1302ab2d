Option Compare Text

Imports System.Threading
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Net.Sockets
Imports System.Management
Imports System.ServiceModel.Configuration
Imports System.Web
Imports System.ServiceModel


Partial Public Class Radio
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True once a long-enough reply has been stored in bytSavedIcomFrequency;
    ''' RestoreFrequency later resends those bytes unchanged.
    ''' </summary>
    Private Function ReadFrequency() As Boolean

        ' Send a command to the radio to read its current frequency.
        ' The command is sent directly to the radio - the value response will go to the MUX ReceiveHandler procedure

        blnReadingIcomState = False
        ' Clearing the reply first lets the wait loop below tell a fresh reply from a stale one.
        strMuxStateResponse = ""
        strControlResponse = ""
        blnSavedFrequency = False

        ' Model names compare case-insensitively because of Option Compare Text. Any model not
        ' listed returns False without sending anything.
        If strModel <> "Icom 7100" And strModel <> "Icom 7300" And strModel <> "Icom 7200" And strModel <> "Icom 7600" And
            strModel <> "Icom 7610" And strModel <> "Icom 9100" And strModel <> "Icom 705" And strModel <> "Icom 7410" And
            strModel <> "Icom Amateur Radios" And strModel <> "Icom Amateur Radios (Early)" And strModel <> "Icom 706" Then Return False

        RadioLog("Save radio frequency")
        ' This is the six-byte read request. Fixed framing bytes sit at both ends, the radio
        ' address goes at index 2 and the read-frequency command at index 4.
        Dim bytMessage(5) As Byte
        bytMessage(0) = &HFE
        bytMessage(1) = &HFE
        bytMessage(2) = 0
        bytMessage(3) = &HE0
        bytMessage(4) = &H3
        bytMessage(5) = &HFD
        Try
            ' The address is hex text, so "94" becomes &H94 (148). An empty string, non-hex text
            ' or a value above FF throws and falls into the prompt.
            bytMessage(2) = CByte("&H" & strIcomAddress)
        Catch
            If MsgBox(strIcomAddress & " is not a valid Icom address. " &
                      "Icom address is set to default of 00. Continue?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                bytMessage(2) = 0
            Else
                Return False
            End If
        End Try

        blnReadingIcomState = True
        SendHybridCommand(bytMessage, 0, "Read radio frequency")

        ' Set a timeout test to a one second timer
        Dim dtmTimeoutTime As DateTime = Now

        ' Wait for a response to be returned by the MUX.
        ' The value will be placed in the 'strMuxStateResponse' variable
        ' using the ReceiveHandler procedure in the MUX class.
        While (Now.Subtract(dtmTimeoutTime).TotalMilliseconds < 1000) And strMuxStateResponse = ""
            ' Polls every 20 ms. The loop ends on the first non-empty reply or after one second,
            ' whichever comes first.
            Thread.Sleep(20)
        End While

        If strModel = "Icom Amateur Radios (Early)" Or strModel = "Icom 706" Then
            ' A reply shorter than ten characters cannot hold the four frequency tokens at indices
            ' 5 to 8, so it counts as no reply.
            If strMuxStateResponse.Length < 10 Then
                RadioLog("No reply received for save frequency")
                Return False
            Else
                Dim bytReply() = strMuxStateResponse.Split(",")
                ' Sizing the array before parsing keeps its length matched to the model variant,
                ' which RestoreFrequency checks before sending.
                ReDim bytSavedIcomFrequency(3)
                Try
                    For n = 0 To 3     ' Assign frequency to an array
                        ' Each token is parsed as hex, so "50" stores &H50. A missing or
                        ' unparseable token stops the loop and the save is not recorded.
                        bytSavedIcomFrequency(n) = CByte("&H" & bytReply(n + 5))
                    Next
                Catch
                    RadioLog("Invalid reply received for save frequency")
                    Return False
                End Try
            End If
        Else
            ' Other models return five frequency bytes at tokens 5 to 9, hence the longer minimum.
            If strMuxStateResponse.Length < 11 Then
                RadioLog("No reply received for save frequency")
                Return False
            Else
                Dim bytReply() = strMuxStateResponse.Split(",")
                ReDim bytSavedIcomFrequency(4)
                Try
                    For n = 0 To 4     ' Assign frequency to an array
                        bytSavedIcomFrequency(n) = CByte("&H" & bytReply(n + 5))
                    Next
                Catch
                    RadioLog("Invalid reply received for save frequency")
                    Return False
                End Try
            End If
        End If

        blnSavedFrequency = True
        RadioLog("Successfully saved frequency")
        Return True

    End Function

    ' Restore radio to initial frequency

    Private Sub RestoreFrequency()

        ' Nothing is restored unless ReadFrequency succeeded in this session.
        If blnSavedFrequency = False Then Exit Sub

        strControlResponse = ""

        If strModel <> "Icom 7100" And strModel <> "Icom 7200" And strModel <> "Icom 7300" And strModel <> "Icom 7410" And
            strModel <> "Icom 7600" And strModel <> "Icom 7610" And strModel <> "Icom 9100" And strModel <> "Icom 705" And
            strModel <> "Icom 706" And strModel <> "Icom Amateur Radios" And strModel <> "Icom Amateur Radios (Early)" Then Exit Sub

        RadioLog("Restore radio frequency")

        Thread.Sleep(50)

        If strModel = "Icom Amateur Radios (Early)" Or strModel = "Icom 706" Then
            ' The saved length must match the current model's variant. A mismatch sends nothing,
            ' because four saved bytes cannot fill the longer frame and five cannot fit the
            ' shorter one.
            If bytSavedIcomFrequency.Length <> 4 Then Exit Sub
            Dim bytMessage(9) As Byte
            bytMessage(0) = &HFE
            bytMessage(1) = &HFE
            Try
                bytMessage(2) = CByte("&H" & strIcomAddress)
            Catch
                If MsgBox(strIcomAddress & " is not a valid Icom address. " &
                          "Icom address is set to default of 00. Continue?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    bytMessage(2) = 0
                Else
                    ' As in ReadFrequency, answering No here abandons the restore.
                    Exit Sub
                End If
            End Try
            bytMessage(3) = &HE0
            ' This is the set-frequency command. The saved bytes follow at indices 5 to 8 in the
            ' order they were read.
            bytMessage(4) = &H5
            For n = 0 To 3
                bytMessage(n + 5) = bytSavedIcomFrequency(n)
            Next
            bytMessage(9) = &HFD
            ' Writes pass -1 as the second argument, while reads pass 0.
            SendHybridCommand(bytMessage, -1, "Set frequency")
        Else
            If bytSavedIcomFrequency.Length <> 5 Then Exit Sub
            ' Five frequency bytes at indices 5 to 9 make this frame one byte longer than the
            ' early-model frame.
            Dim bytMessage(10) As Byte
            bytMessage(0) = &HFE
            bytMessage(1) = &HFE
            Try
                bytMessage(2) = CByte("&H" & strIcomAddress)
            Catch
                If MsgBox(strIcomAddress & " is not a valid Icom address. " &
                          "Icom address is set to default of 00. Continue?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    bytMessage(2) = 0
                Else
                    Exit Sub
                End If
            End Try
            bytMessage(3) = &HE0
            bytMessage(4) = &H5
            For n = 0 To 4
                bytMessage(n + 5) = bytSavedIcomFrequency(n)
            Next
            bytMessage(10) = &HFD
            SendHybridCommand(bytMessage, -1, "Set frequency")
        End If

    End Sub

    ''' <summary>
    ''' This is a Sub, so callers learn whether it succeeded only through blnSavedOperatingMode.
    ''' </summary>
    Private Sub ReadOperatingMode()

        ' Send a command to the radio to read its current operating mode and filter.
        ' The command is sent directly to the radio - the value response will go to the MUX ReceiveHandler procedure

        blnSavedOperatingMode = False
        blnReadingIcomState = False
        strMuxStateResponse = ""
        strControlResponse = ""
        ' &HFF marks mode and filter as not yet read. They keep that value if the model is
        ' unsupported, the address is rejected or no reply arrives.
        bytInitialIcomMode = &HFF
        bytInitialIcomFilter = &HFF

        If strModel <> "Icom 7100" And strModel <> "Icom 7200" And strModel <> "Icom 7300" And strModel <> "Icom 7600" And
            strModel <> "Icom 7610" And strModel <> "Icom 9100" And strModel <> "Icom 705" And strModel <> "Icom 7410" And
            strModel <> "Icom Amateur Radios" And strModel <> "Icom Amateur Radios (Early)" And strModel <> "Icom 706" Then Exit Sub

        RadioLog("Save radio operating mode")
        Dim bytMessage(5) As Byte
        bytMessage(0) = &HFE
        bytMessage(1) = &HFE
        bytMessage(2) = 0
        bytMessage(3) = &HE0
        ' &H4 is the read of mode and filter, as the label passed to SendHybridCommand states.
        bytMessage(4) = &H4
        bytMessage(5) = &HFD
        Try
            bytMessage(2) = CByte("&H" & strIcomAddress)
        Catch
            If MsgBox(strIcomAddress & " is not a valid Icom address. " &
                      "Icom address is set to default of 00. Continue?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                bytMessage(2) = 0
            Else
                Exit Sub
            End If
        End Try

        blnReadingIcomState = True

        ' MUX will send the command directly to the radio

        SendHybridCommand(bytMessage, 0, "Read mode and filter")

        ' Wait for a response to be returned by the MUX.
        ' The initial mode and filter will be extracted in the
        ' MUX ReceiveHandler procedure.

        ' Set a timeout test to a one second timer
        Dim dtmTimeoutTime As DateTime = Now

        ' Wait for a response to be returned by the MUX.
        ' The value will be placed in the 'strMuxStateResponse' variable
        ' using the ReceiveHandler procedure in the MUX class.
        While (Now.Subtract(dtmTimeoutTime).TotalMilliseconds < 1000) And strMuxStateResponse = ""
            Thread.Sleep(20)
        End While

        ' A lone semicolon is treated the same as an empty reply.
        If strMuxStateResponse = "" Or strMuxStateResponse = ";" Then
            RadioLog("No reply received for save operating mode")
            Exit Sub
        End If

        Dim bytReply() = strMuxStateResponse.Split(",")
        ' Tokens 5 and 6 hold the mode and filter. A reply with fewer tokens throws here, with no
        ' Try, and blnSavedOperatingMode stays False.
        bytInitialIcomMode = Convert.ToByte(bytReply(5), 16)
        bytInitialIcomFilter = Convert.ToByte(bytReply(6), 16)
        RadioLog("Initial mode = " & bytReply(5) & ",  Initial filter = " & bytReply(6))
        blnSavedOperatingMode = True

    End Sub

    Private Sub RestoreOperatingMode()

        ' Restore radio to initial operating mode

        If Me Is Nothing OrElse blnSavedOperatingMode = False Then Exit Sub

        Try

            strControlResponse = ""

            If strModel <> "Icom 7100" And strModel <> "Icom 7200" And strModel <> "Icom 7300" And strModel <> "Icom 7410" And
                strModel <> "Icom 7600" And strModel <> "Icom 7610" And strModel <> "Icom 9100" And strModel <> "Icom 705" And
                strModel <> "Icom 706" And strModel <> "Icom Amateur Radios" And strModel <> "Icom Amateur Radios (Early)" Then Exit Sub

            RadioLog("Restore operating mode")

            ' The 0 and 3 at indices 5 and 6 are placeholders that are always overwritten by the
            ' saved mode and filter below.
            Dim bytMessage(7) As Byte
            bytMessage(0) = &HFE
            bytMessage(1) = &HFE
            bytMessage(2) = 0
            bytMessage(3) = &HE0
            bytMessage(4) = &H6
            bytMessage(5) = 0 'Mode
            bytMessage(6) = 3 ' Filter
            bytMessage(7) = &HFD
            ' There is no prompt here. An invalid address throws, the Catch reports it through
            ' Exceptions, and the restore is skipped.
            bytMessage(2) = CByte("&H" & strIcomAddress)
            bytMessage(5) = bytInitialIcomMode
            bytMessage(6) = bytInitialIcomFilter

            SendHybridCommand(bytMessage, -1, "Set mode and filter")

        Catch
            Exceptions("Radio.RestoreOperatingMode exception: " & Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True whenever any reply arrives, even one rejected by the format check. It returns
    ''' False for unsupported models or when no reply arrives.
    ''' </summary>
    Private Function ReadDigitalState() As Boolean

        ' Send a command to the radio to read its current digital setting.
        ' The command is sent directly to the radio - the value response will go to the MUX ReceiveHandler procedure

        blnSavedDigitalState = False
        blnReadingIcomState = False
        strMuxStateResponse = ""
        strControlResponse = ""
        bytInitialIcomData = &HFF

        ' Only these eight models are queried. The early protocol models and the Icom 706 return
        ' False here.
        If strModel <> "Icom 7100" And strModel <> "Icom 7200" And strModel <> "Icom 7300" And strModel <> "Icom 7410" And
            strModel <> "Icom 7600" And strModel <> "Icom 7610" And strModel <> "Icom 9100" And strModel <> "Icom 705" Then Return False

        RadioLog("Save digital mode")

        If strModel = "Icom 7200" Then
            ' Read the radio's current digital setting
            Dim bytMessage() As Byte = {&HFE, &HFE, &H0, &HE0, &H1A, &H4, &HFD}
            ' No Try surrounds this parse, so an invalid address throws out of this function to
            ' its caller.
            bytMessage(2) = CByte("&H" & strIcomAddress)
            blnReadingIcomState = True
            SendHybridCommand(bytMessage, 0, "Read digital state Icom-7200")
        ElseIf strModel = "Icom 7100" Or strModel = "Icom 7300" Or strModel = "Icom 7410" Or strModel = "Icom 7600" Or strModel = "Icom 7610" Or
        strModel = "Icom 9100" Or strModel = "Icom 705" Then
            ' The framing matches the Icom 7200 query, but index 5 carries &H6 instead of &H4.
            Dim bytMessage() As Byte = {&HFE, &HFE, &H0, &HE0, &H1A, &H6, &HFD}
            bytMessage(2) = CByte("&H" & strIcomAddress)
            blnReadingIcomState = True
            SendHybridCommand(bytMessage, 0, "Read digital state")
        Else
            Return False
        End If

        ' Set a timeout test to a one second timer
        Dim dtmTimeoutTime As DateTime = Now

        ' Wait for a response to be returned by the MUX.
        ' The value will be placed in the 'strMuxStateResponse' variable
        ' using the ReceiveHandler procedure in the MUX class.
        While (Now.Subtract(dtmTimeoutTime).TotalMilliseconds < 1000) And strMuxStateResponse = ""
            Thread.Sleep(20)
        End While

        If strMuxStateResponse = "" Or strMuxStateResponse = ";" Then
            RadioLog("No reply received for save digital mode")
            Return False
        End If

        Dim bytReply() = strMuxStateResponse.Split(",")
        Select Case strModel
            Case "Icom 7100", "Icom 7200", "Icom 7300", "Icom 7410", "Icom 7600", "Icom 7610", "Icom 9100", "Icom 705"
                ' Only a nine-token reply whose tokens 2 and 4 are "E0" and "1A" is accepted.
                ' Anything else leaves bytInitialIcomData at &HFF.
                If bytReply.Length = 9 Then
                    If bytReply(2) = "E0" And bytReply(4) = "1A" Then
                        bytInitialIcomData = Convert.ToByte(bytReply(6))
                        If blnLogRadioCommands Then
                            If bytInitialIcomData = 0 Then RadioLog("Initial MOD = Analog") Else RadioLog("Initial MOD = DATA")
                        End If
                    End If
                End If
        End Select

        ' The flag is set even when the reply was rejected above. RestoreDigitalState then relies
        ' on its &HFF check instead.
        blnSavedDigitalState = True
        RadioLog("Successfully saved digital state")
        Return True

    End Function

    Private Sub RestoreDigitalState()

        If blnSavedDigitalState = False Then Exit Sub

        strControlResponse = ""

        If strModel <> "Icom 7100" And strModel <> "Icom 7200" And strModel <> "Icom 7300" And strModel <> "Icom 7410" And
            strModel <> "Icom 7600" And strModel <> "Icom 7610" And strModel <> "Icom 9100" And strModel <> "Icom 705" Then Exit Sub

        ' &HFF means the setting was never captured, so nothing is sent.
        If bytInitialIcomData = &HFF Then Exit Sub

        RadioLog("Restore digital mode")

        If strModel = "Icom 7200" Then
            ' This is a nine-byte set frame; indices 6 and 7 are filled below.
            Dim bytMessage() As Byte = {&HFE, &HFE, &H0, &HE0, &H1A, &H4, &H0, &H0, &HFD}
            bytMessage(2) = CByte("&H" & strIcomAddress)
            bytMessage(6) = bytInitialIcomData
            ' The Icom 7200 frame carries the saved data value in both payload bytes.
            bytMessage(7) = bytInitialIcomData
            SendHybridCommand(bytMessage, -1, "Restore digital state")
        ElseIf strModel = "Icom 7100" Or strModel = "Icom 7300" Or strModel = "Icom 7410" Or strModel = "Icom 7600" Or strModel = "Icom 7610" Or
            strModel = "Icom 9100" Or strModel = "Icom 705" Then
            Dim bytMessage() As Byte = {&HFE, &HFE, &H0, &HE0, &H1A, &H6, &H0, &H0, &HFD}
            bytMessage(2) = CByte("&H" & strIcomAddress)
            bytMessage(6) = bytInitialIcomData
            ' The other models send the saved data value followed by the filter from
            ' ReadOperatingMode. That read should therefore run first; after a failed read this
            ' byte is &HFF.
            bytMessage(7) = bytInitialIcomFilter
            SendHybridCommand(bytMessage, -1, "Restore digital state")
        End If

    End Sub

End Class
