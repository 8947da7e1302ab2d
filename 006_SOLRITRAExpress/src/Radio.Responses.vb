Option Compare Text

Imports System.IO.Ports
Imports System.Threading

Partial Public Class Radio
    Inherits Form

    ''' <summary>
    ''' SerialPort raises DataReceived on a worker thread, not the form's UI thread. The model
    ''' string picks one framing rule. Each branch reads only the bytes counted on entry and keeps
    ''' any unfinished frame in a field for the next event. Finished replies and flags are left in
    ''' fields for other methods to read, and read errors go to Globals.Exceptions instead of being
    ''' thrown.
    ''' </summary>
    Private Sub OnRadioResponse(s As Object, e As SerialDataReceivedEventArgs) Handles objControlPort.DataReceived
        Dim intBytes As Integer
        Dim strByte As String = ""
        Dim strLine As String = ""
        Dim strFields() As String

        ' Because some radios echo our command back to us, via port reading depends on what the radio should tell us...
        If strModel = "Icom 7100" Or strModel = "Icom 7200" Or strModel = "Icom 7300" Or strModel = "Icom 7300MK2" Or strModel = "Icom 7410" Or strModel = "Icom 7600" Or strModel = "Icom 7610" Or strModel = "Icom 9100" Or strModel = "Icom 705" Or strModel = "Icom Amateur Radios" Or strModel = "Icom Amateur Radios (Early)" Or strModel = "Icom 706" Or strModel = "Icom IC-F8101" Then
            If Not objControlPort Is Nothing Then
                If objControlPort.IsOpen Then
                    Try
                        ' Bytes that arrive after this count is taken wait for the next
                        ' DataReceived event.
                        intBytes = objControlPort.BytesToRead
                    Catch
                        Globals.Exceptions("Exception trying to read from radio control port: " & Err.Description, True)
                        intBytes = 0
                    End Try

                    For intNth = 1 To intBytes
                        Try
                            ' Hex writes no leading zero, so 0x03 becomes "3" and 0x1A stays "1A".
                            ' Every field test below relies on this form, for example strFields(4)
                            ' = "3" rather than "03".
                            strByte = Hex(objControlPort.ReadByte).ToUpper
                        Catch
                            Globals.Exceptions("Radio.OnRadioResponse exception reading Icom byte: " & Err.Description, False)
                            strByte = ""
                        End Try

                        ' FD ends a CI-V frame. Example: bytes FE FE E0 94 03 00 00 10 14 07 FD
                        ' build up as "FE,FE,E0,94,3,0,0,10,14,7,", then become an 11-field line.
                        ' Field 4 is the command and fields 2 and 3 are the two addresses.
                        If strByte = "FD" Then
                            ' For debugging
                            strLine = strControlResponse & strByte

                            ' Parse the response and see if we have a reply
                            strFields = strLine.Split(CChar(","))

                            ' This test runs first for every model in this branch. A frame it
                            ' accepts skips the rejection checks below and leaves
                            ' blnReadingIcomState set.
                            If blnReadingIcomState AndAlso IsAutomaticFilterResponse(strFields) Then
                                strMuxStateResponse = strLine

                                If blnLogRadioCommands Then RadioLog("Icom input->" & strLine)
                            ElseIf IsIcom7300Family(strModel) Then
                                If IsIcom7300ResponseAddressedToController(strFields) Then
                                    ' A six-field frame with FA in the command position is the
                                    ' CI-V NG reply: FE,FE,to,from,FA,FD.
                                    If strFields.Length = 6 AndAlso strFields(4) = "FA" Then
                                        blnIcom7300CommandRejected = True
                                        EventsLog("The " & strModel & " rejected a CI-V command.", True)

                                    ElseIf blnReadingIcomState AndAlso IsIcom7300ExpectedResponse(strFields) Then
                                        strMuxStateResponse = strLine
                                    End If
                                End If

                                If blnLogRadioCommands Then RadioLog("Icom input->" & strLine)
                            ElseIf strModel = "Icom 7610" Then
                                If IsIcom7610ResponseAddressedToController(strFields) Then
                                    If strFields.Length = 6 AndAlso strFields(4) = "FA" Then
                                        blnIcom7610CommandRejected = True
                                        EventsLog("The Icom 7610 rejected a CI-V command.", True)

                                    ElseIf blnReadingIcomState AndAlso IsIcom7610ExpectedResponse(strFields) Then
                                        strMuxStateResponse = strLine
                                    End If
                                End If

                                If blnLogRadioCommands Then RadioLog("Icom input->" & strLine)
                            ElseIf strModel = "Icom IC-F8101" Then
                                If IsIcomF8101ResponseAddressedToController(strFields) Then
                                    If strFields.Length = 6 AndAlso strFields(4) = "FA" Then
                                        blnIcomF8101CommandRejected = True
                                        EventsLog("The Icom IC-F8101 rejected a CI-V command.", True)

                                    ElseIf blnReadingIcomState AndAlso IsIcomF8101ExpectedResponse(strFields) Then
                                        strMuxStateResponse = strLine
                                    End If
                                End If
                                If blnLogRadioCommands Then RadioLog("Icom input->" & strLine)
                            ElseIf blnReadingIcomState And strFields.Length > 6 Then
                                ' strFields.Length is byte count + 1. So the length of strFields is currently one more than the length without 
                                ' the delimeters. 
                                If strFields.Length >= 10 AndAlso strFields(4) = "3" Then
                                    ' The frequency reply carries five BCD bytes after the
                                    ' command, giving 11 fields, checked loosely here as at least
                                    ' 10. Clearing the flag means only the first matching frame is
                                    ' kept.
                                    blnReadingIcomState = False
                                    strMuxStateResponse = strLine
                                ElseIf strFields.Length >= 8 AndAlso strFields(4) = "4" Then
                                    ' The mode reply FE,FE,to,from,4,mode,filter,FD has 8 fields.
                                    blnReadingIcomState = False
                                    strMuxStateResponse = strLine
                                ElseIf strFields.Length >= 8 AndAlso strFields(4) = "1A" And strFields(5) = "6" Then
                                    ' Length 8 is the normal size for 0x1A 0x06.
                                    blnReadingIcomState = False
                                    strMuxStateResponse = strLine
                                ElseIf strFields.Length >= 9 AndAlso strFields(4) = "1A" AndAlso (strFields(strFields.Length - 3) = strIcomMuxCmd Or strModel = "Icom 7200") Then
                                    ' Length varies depending on the amount of data in the response. For the Icom 7200 we're ignoring that, though:
                                    blnReadingIcomState = False
                                    ' Other 1A replies are matched by the third field from the
                                    ' end. In a 9-field frame FE,FE,to,from,1A,5,x,y,FD, that is
                                    ' field 6 (x), compared with strIcomMuxCmd. The Icom 7200
                                    ' accepts any 1A reply of 9 or more fields.
                                    strMuxStateResponse = strLine
                                End If
                                ' This branch logs without checking blnLogRadioCommands, but only
                                ' frames longer than six fields seen while a read is pending.
                                If strLine.Length > 0 Then
                                    RadioLog("Icom input->" & strLine)
                                End If
                            End If
                            ' Cleared after every FD, matched or not, so each frame is judged on
                            ' its own.
                            strControlResponse = ""
                        Else
                            ' Each non-terminator byte is stored with a trailing comma, so the
                            ' finished line splits into one field per byte.
                            strControlResponse &= strByte & ","
                        End If
                    Next
                End If
            End If

        ElseIf strModel = "Icom HF Marine Radios" Or strModel.StartsWith("Icom M80") Then
            If Not objControlPort Is Nothing Then
                If objControlPort.IsOpen Then
                    Try
                        intBytes = objControlPort.BytesToRead
                    Catch
                        Globals.Exceptions("Radio.OnRadioResponse exception getting Icom marine bytes to read: " & Err.Description, False)
                        intBytes = 0
                    End Try
                    Dim blnLineEnded As Boolean = False

                    For intNth = 1 To intBytes
                        Dim intByte As Integer
                        Try
                            intByte = objControlPort.ReadByte
                        Catch
                            Globals.Exceptions("Radio.OnRadioResponse exception reading Icom marine byte: " & Err.Description, False)
                            Continue For
                        End Try
                        ' LF ends the sentence and stops the loop, leaving any later bytes in the
                        ' port for the next event. CR and NUL bytes are dropped.
                        If intByte = 10 Then
                            ' End of response detected, time to parse
                            blnLineEnded = True
                            Exit For
                        ElseIf intByte <> 0 And intByte <> 13 Then
                            ' Save this byte
                            strIcomMarineInput &= Convert.ToChar(intByte)
                        End If
                    Next
                    ' The split runs after every event, but the sentence is parsed only once its
                    ' LF has arrived.
                    strFields = strIcomMarineInput.Split(","c)
                    ' Expected layout: $PICOA,x,y,NAME,value*hh. Field 3 names the setting and
                    ' field 4 carries its value. For example, "$PICOA,x,y,RXF,8.123000*hh" stores
                    ' "8.123000" in strSavedIcomMarineRXF.
                    If blnLineEnded AndAlso strFields.Length >= 5 AndAlso strFields(0) = "$PICOA" Then
                        Dim strValue As String = strFields(4)
                        Dim intCheck = strValue.IndexOf("*"c)

                        If intCheck >= 0 Then
                            strValue = strValue.Substring(0, intCheck)
                        End If

                        ' The match ignores case under Option Compare Text. Other names store
                        ' nothing but still set blnIcomMarineReplyReceived.
                        Select Case strFields(3)
                            Case "RXF"
                                strSavedIcomMarineRXF = strValue

                            Case "TXF"
                                strSavedIcomMarineTXF = strValue

                            Case "MODE"
                                strSavedIcomMarineMode = strValue

                        End Select
                        blnIcomMarineReplyReceived = True
                    End If
                End If
            End If
        ElseIf IsAutomaticFilterAsciiModel(strModel) AndAlso strAutomaticFilterAsciiExpectedPrefix <> "" Then
            If Not objControlPort Is Nothing Then
                If objControlPort.IsOpen Then
                    Try
                        intBytes = objControlPort.BytesToRead
                    Catch
                        Globals.Exceptions("Radio.OnRadioResponse exception getting Elecraft bytes to read: " & Err.Description, False)
                        intBytes = 0
                    End Try

                    For intNth = 1 To intBytes
                        Try
                            ' Byte values 0 to 127 map to the same ASCII characters.
                            strByte = Chr(objControlPort.ReadByte)
                        Catch
                            Globals.Exceptions("Radio.OnRadioResponse exception reading Elecraft byte: " & Err.Description, False)
                            ' A read failure ends the event and leaves the partial reply in
                            ' strControlResponse.
                            Return
                        End Try
                        strControlResponse &= strByte
                        ' The terminator is appended before this test, so a stored response always
                        ' ends with its ";" or CR.
                        If strByte = ";" OrElse (strModel = "Ten-Tec Omni-7" AndAlso strByte = vbCr) Then
                            ' Kenwood/Elecraft use semicolons; Ten-Tec sends CR.

                            If strControlResponse.StartsWith(strAutomaticFilterAsciiExpectedPrefix, StringComparison.Ordinal) Then
                                ' Replies that do not start with the prefix are dropped when the
                                ' buffer is reset just below.
                                strAutomaticFilterAsciiResponse = strControlResponse
                            End If

                            strControlResponse = ""
                        End If
                    Next
                End If
            End If

        ElseIf strModel = "Kenwood TS-590S" Or strModel = "Kenwood TS-590SG" Or strModel = "Kenwood TS-850S" Or strModel = "Kenwood TS-890S" Then
            If Not objControlPort Is Nothing Then
                If objControlPort.IsOpen Then
                    Try
                        intBytes = objControlPort.BytesToRead
                    Catch
                        Globals.Exceptions("Radio.OnRadioResponse exception getting Kenwood bytes to read: " & Err.Description, False)
                        intBytes = 0
                    End Try

                    Try
                        For intNth = 1 To intBytes
                            Try
                                strByte = Chr(objControlPort.ReadByte)
                            Catch
                                Globals.Exceptions("Radio.OnRadioResponse exception reading Kenwood byte: " & Err.Description, False)
                            End Try

                            ' Every complete reply replaces strMuxStateResponse, so after a burst
                            ' only the last one remains.
                            If strByte = ";" Then
                                ' For logging & debugging
                                strMuxStateResponse = strControlResponse & strByte

                                strControlResponse = ""
                            Else
                                strControlResponse &= strByte
                            End If
                        Next
                    Catch
                        ' Any exception escaping the loop ends the event and keeps the partial
                        ' reply for the next one.
                        Return
                    End Try
                End If
            End If
        ElseIf strModel.StartsWith("Codan") = True Then
            If Not objControlPort Is Nothing Then
                If objControlPort.IsOpen Then
                    Dim chPort As Char

                    Try
                        intBytes = objControlPort.BytesToRead
                    Catch
                        Globals.Exceptions("Radio.OnRadioResponse exception getting Codan bytes to read: " & Err.Description, False)
                        intBytes = 0
                    End Try

                    Try
                        For intNth = 1 To intBytes
                            Try
                                ' Convert.ToChar turns the byte value 0 to 255 into the character
                                ' with that code.
                                chPort = Convert.ToChar(objControlPort.ReadByte)
                            Catch
                                Globals.Exceptions("Radio.OnRadioResponse exception reading Codan byte: " & Err.Description, False)
                            End Try

                            ' The terminator is not stored and the loop stops, so bytes after it,
                            ' such as the LF of a CR LF pair, are read by the next event. That LF
                            ' sets the flag again while adding nothing, and strCodanRcvBuf is not
                            ' cleared here.
                            If chPort = ControlChars.Lf Or chPort = ControlChars.Cr Then
                                ' Codan terminates end of reply with a CR; OK, this is an end of reply, so stop reading the port but don't clear what we got
                                blnCodanReplyComplete = True

                                Exit For
                            End If

                            strCodanRcvBuf &= chPort
                        Next
                    Catch
                        Return
                    End Try
                End If
            End If
        ElseIf strModel.StartsWith("Yaesu FT-991") Or strModel = "Yaesu FT-891" Or (strModel.StartsWith("Yaesu FTDX10")) Or strModel = "Yaesu FT-710" Then

            If Not objControlPort Is Nothing Then
                If objControlPort.IsOpen Then
                    Try
                        ' Loop 3 times reading the port until a ";" terminates the reply
                        For Cnt As Integer = 1 To 3
                            Try
                                ' Counted again on each pass, so bytes that arrived during the
                                ' sleep below are picked up.
                                intBytes = objControlPort.BytesToRead
                            Catch
                                Globals.Exceptions("Radio.OnRadioResponse exception getting Yaesu bytes to read: " & Err.Description, False)
                                intBytes = 0
                            End Try

                            For intNth = 1 To intBytes
                                Try
                                    strByte = Chr(objControlPort.ReadByte)
                                Catch
                                    Globals.Exceptions("Radio.OnRadioResponse exception reading Yaesu byte: " & Err.Description, False)
                                End Try

                                ' On the semicolon the reply goes into both fields and the handler
                                ' returns at once, leaving any later bytes for the next event.
                                If strByte = ";" Then
                                    strMuxStateResponse = strControlResponse & strByte
                                    strYaesuRcvBuf = strMuxStateResponse
                                    strControlResponse = ""

                                    blnYaesuReplyComplete = True
                                    Return
                                End If

                                strControlResponse &= strByte
                            Next

                            ' If no terminator arrives, each pass waits 100 ms. One event can
                            ' therefore hold this thread for about 300 ms before leaving the
                            ' partial reply in strControlResponse.
                            Thread.Sleep(100)
                        Next
                    Catch
                        Return
                    End Try
                End If
            End If
        ElseIf strModel.StartsWith("Micom") Then
            ' We just keep seeing what we can add to our receive buffer while doing nothing if we can't add anything.
            If Not objControlPort Is Nothing Then
                If objControlPort.IsOpen Then
                    Try
                        intBytes = objControlPort.BytesToRead
                    Catch
                        Globals.Exceptions("Radio.OnRadioResponse exception getting Micom bytes to read: " & Err.Description, False)
                        intBytes = 0
                    End Try

                    Try
                        For intNth = 1 To intBytes
                            ' The test includes the upper bound, so every slot can be filled.
                            ' Once the buffer is full, the loop keeps going without
                            ' reading, leaving extra bytes in the port. If bytMicomRcv is Nothing,
                            ' the resulting exception is swallowed by the empty outer Catch.
                            If intMicomRcvIndex <= bytMicomRcv.GetUpperBound(0) Then
                                Try
                                    bytMicomRcv(intMicomRcvIndex) = CByte(objControlPort.ReadByte)
                                Catch
                                    Globals.Exceptions("Radio.OnRadioResponse exception reading Micom byte: " & Err.Description, False)
                                    Exit For
                                End Try

                                intMicomRcvIndex += 1
                            End If
                        Next
                    Catch
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only for a frame addressed to the controller whose shape fits the code in
    ''' strIcomF8101ExpectedResponse. That code is written with leading zeros but matched against
    ''' Hex fields without them, so "1A050803" matches fields 1A,5,8,3.
    ''' </summary>
    Private Function IsIcomF8101ExpectedResponse(strReply() As String) As Boolean
        If IsIcomF8101ResponseAddressedToController(strReply) = False Then Return False

        Select Case strIcomF8101ExpectedResponse
            Case "03"
                ' 11 fields: FE,FE,to,from,3, five frequency bytes, FD.
                Return strReply.Length = 11 AndAlso strReply(4) = "3"
            Case "1A34"
                ' Automatic filter
                Return strReply.Length = 9 AndAlso strReply(4) = "1A" AndAlso strReply(5) = "34"
            Case "1A050803"
                ' NB (noise blanker)
                Return strReply.Length = 11 AndAlso strReply(4) = "1A" AndAlso strReply(5) = "5" AndAlso strReply(6) = "8" AndAlso strReply(7) = "3"
            ' Both 1A 05 settings expect two data bytes in fields 8 and 9 before FD, making 11
            ' fields.
            Case "1A051303"
                ' TX power level
                Return strReply.Length = 11 AndAlso strReply(4) = "1A" AndAlso strReply(5) = "5" AndAlso strReply(6) = "13" AndAlso strReply(7) = "3"
            Case Else
                Return False

        End Select
    End Function

    ''' <summary>
    ''' Uses the same scheme as the IC-F8101 check, but for the 7300 family. Example for "1A050066":
    ''' FE,FE,to,from,1A,5,0,66,value,FD is 10 fields with a single data byte.
    ''' </summary>
    Private Function IsIcom7300ExpectedResponse(strReply() As String) As Boolean
        If IsIcom7300ResponseAddressedToController(strReply) = False Then Return False

        Select Case strIcom7300ExpectedResponse
            Case "03"
                Return strReply.Length = 11 AndAlso strReply(4) = "3"
            Case "04"
                ' Get mode
                Return strReply.Length = 8 AndAlso strReply(4) = "4"
            ' Nine fields leave two bytes between the 1A,6 pair and FD.
            Case "1A06"
                ' Get NB & NR on or off
                Return strReply.Length = 9 AndAlso strReply(4) = "1A" AndAlso strReply(5) = "6"
            Case "1A050066"
                ' DATA mode AFIL
                Return strReply.Length = 10 AndAlso strReply(4) = "1A" AndAlso strReply(5) = "5" AndAlso strReply(6) = "0" AndAlso strReply(7) = "66"
            Case "1A050067"
                ' DATA mode AFIL2
                Return strReply.Length = 10 AndAlso strReply(4) = "1A" AndAlso strReply(5) = "5" AndAlso strReply(6) = "0" AndAlso strReply(7) = "67"
            ' The 84 and 85 replies share the one-data-byte layout of 66 and 67.
            Case "1A050084"
                Return strReply.Length = 10 AndAlso strReply(4) = "1A" AndAlso strReply(5) = "5" AndAlso strReply(6) = "0" AndAlso strReply(7) = "84"
            Case "1A050085"
                Return strReply.Length = 10 AndAlso strReply(4) = "1A" AndAlso strReply(5) = "5" AndAlso strReply(6) = "0" AndAlso strReply(7) = "85"
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Follows the same rules as IsIcom7300ExpectedResponse, with the 7610 sub-command numbers 91
    ''' and 92 in place of 66 and 67.
    ''' </summary>
    Private Function IsIcom7610ExpectedResponse(strReply() As String) As Boolean
        If IsIcom7610ResponseAddressedToController(strReply) = False Then Return False

        Select Case strIcom7610ExpectedResponse
            Case "03"
                Return strReply.Length = 11 AndAlso strReply(4) = "3"
            Case "04"
                ' Get mode
                Return strReply.Length = 8 AndAlso strReply(4) = "4"
            Case "1A06"
                ' Get NB & NR on or off
                Return strReply.Length = 9 AndAlso strReply(4) = "1A" AndAlso strReply(5) = "6"
            Case "1A050091"
                ' DATA mode AFIL
                Return strReply.Length = 10 AndAlso strReply(4) = "1A" AndAlso strReply(5) = "5" AndAlso strReply(6) = "0" AndAlso strReply(7) = "91"
            Case "1A050092"
                ' DATA mode AFIL2
                Return strReply.Length = 10 AndAlso strReply(4) = "1A" AndAlso strReply(5) = "5" AndAlso strReply(6) = "0" AndAlso strReply(7) = "92"
            ' An empty or unknown expected code never matches, so strMuxStateResponse is not
            ' updated for it.
            Case Else
                Return False
        End Select
    End Function

End Class
