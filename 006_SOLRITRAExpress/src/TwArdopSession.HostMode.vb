' TwArdopSession members that no numbered piece holds: sending host-mode frames, closing the serial
' port and the radio, and the favourite and best-channel lists.
Imports System.IO.Ports
Imports System.Threading

Partial Public Class TwArdopSession

    ''' <summary>
    ''' Set by the first Activated event, so the TNC is set up only once.
    ''' </summary>
    Private eh As Boolean
    Private bytLastFrameSent() As Byte
    Private intRepeatCount As Integer

    ''' <summary>
    ''' Builds a host frame the way Command does and writes it at once with its CRC, in or out of
    ''' host mode; used to take a TNC left in host mode back out of it.
    ''' </summary>
    Private Sub CommandForce(strCommand As String, Optional intChannel As Byte = &H20, Optional bytOpcode As Byte = &H0)
        Dim bytCmd((strCommand.Length + 6)) As Byte
        bytCmd(0) = &HAA
        bytCmd(1) = &HAA
        bytCmd(2) = intChannel
        bytCmd(3) = bytOpcode
        bytCmd(4) = CByte(strCommand.Length - 1)
        For i As Integer = 0 To strCommand.Length - 1
            bytCmd(i + 5) = CByte(Asc(strCommand.Chars(i)))
        Next
        Dim bytCrc() As Byte = ComputeCRC(bytCmd, bytCmd.Length - 1)
        bytCmd(bytCmd.Length - 2) = bytCrc(0)
        bytCmd(bytCmd.Length - 1) = bytCrc(1)
        Globals.ArdopLog("Out forced: " & strCommand & " (" & Globals.ByteArrayToHexString(bytCmd, "-", 0) & ")", True)
        Try
            objSerialPort.Write(bytCmd, 0, bytCmd.Length)
        Catch
            Globals.Exceptions("[TwArdopSession.CommandForce] Error writing to serial port: " & Err.Description, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the next queued frame (commands before data), or with blnRepeatLast the last frame
    ''' again. A new frame gets the alternating sequence bit and its CRC; it is not sent until the
    ''' previous one was acknowledged. Returns True only when a new frame went out.
    ''' </summary>
    Private Function SendNextFrame(blnRepeatLast As Boolean, blnLogRepeat As Boolean) As Boolean
        Static blnSentDataAlternator As Boolean = True

        If objSerialPort Is Nothing OrElse Not objSerialPort.IsOpen Then Return False

        If blnRepeatLast Then
            If bytLastFrameSent Is Nothing Then Return False
            intRepeatCount += 1
            If intRepeatCount >= 10 Then
                Globals.ArdopLog("No host mode frame acknowledged after 10 repeats", True)
                Return False
            End If
            If blnLogRepeat Then Globals.ArdopLog("Repeat host frame (" & Globals.ByteArrayToHexString(bytLastFrameSent, "-", 0) & ")", True)
            blnAcknowledged = False
            Try
                objSerialPort.Write(bytLastFrameSent, 0, bytLastFrameSent.Length)
            Catch
                Globals.Exceptions("[TwArdopSession.SendNextFrame] " & Err.Description, False)
            End Try
            Return False
        End If

        If Not blnAcknowledged Then Return False

        Dim bytFrame() As Byte
        If queCommands.Count > 0 Then
            bytFrame = queCommands.Dequeue()
        ElseIf queOutbound.Count > 0 Then
            bytFrame = queOutbound.Dequeue()
        Else
            Return False
        End If

        ' The high bit of the opcode alternates between new frames; a frame that already has it
        ' set (the poll frame) restarts the sequence.
        If bytFrame(3) >= &H80 Then blnSentDataAlternator = True
        If blnSentDataAlternator Then bytFrame(3) = bytFrame(3) Or CByte(&H80)
        blnSentDataAlternator = Not blnSentDataAlternator

        Dim bytCrc() As Byte = ComputeCRC(bytFrame, bytFrame.Length - 1)
        bytFrame(bytFrame.Length - 2) = bytCrc(0)
        bytFrame(bytFrame.Length - 1) = bytCrc(1)

        ' Every AA after the sync pair is followed by a 00, as AssembleReceivedHostFrame expects.
        Dim lstStuffed As New List(Of Byte)
        For i As Integer = 0 To bytFrame.Length - 1
            lstStuffed.Add(bytFrame(i))
            If i > 1 AndAlso bytFrame(i) = &HAA Then lstStuffed.Add(0)
        Next
        bytLastFrameSent = lstStuffed.ToArray()
        intRepeatCount = 0
        blnAcknowledged = False
        dttReplyTimer = Now
        Try
            objSerialPort.Write(bytLastFrameSent, 0, bytLastFrameSent.Length)
        Catch
            Globals.Exceptions("[TwArdopSession.SendNextFrame] " & Err.Description, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Queues up to 128 bytes of session data as a host frame on the data channel (33), opcode 0,
    ''' with two CRC slots that SendNextFrame fills.
    ''' </summary>
    Private Sub PostDataPacket(bytData() As Byte)
        If Not blnHostMode Then
            Globals.ArdopLog("PostDataPacket: not in host mode", True)
            Exit Sub
        End If
        Dim bytFrame(bytData.Length + 6) As Byte
        bytFrame(0) = &HAA
        bytFrame(1) = &HAA
        bytFrame(2) = 33
        bytFrame(3) = 0
        bytFrame(4) = CByte(bytData.Length - 1)
        Array.Copy(bytData, 0, bytFrame, 5, bytData.Length)
        queOutbound.Enqueue(bytFrame)
        intBytesQueued += bytData.Length
    End Sub

    ''' <summary>
    ''' Closes the TNC's serial port; with blnExitHostMode a TNC in host mode is first told to leave
    ''' it.
    ''' </summary>
    Private Sub CloseSerialPort(blnExitHostMode As Boolean)
        If objSerialPort Is Nothing Then Exit Sub
        Try
            If objSerialPort.IsOpen Then
                If blnExitHostMode And blnHostMode Then
                    CommandForce("JHOST0", 32, 1)
                    Thread.Sleep(200)
                End If
                objSerialPort.DiscardInBuffer()
                objSerialPort.DiscardOutBuffer()
                objSerialPort.Close()
                Thread.Sleep(intComCloseTime)
            End If
            objSerialPort.Dispose()
            RecordSerialPortDiagnostic("ARD", strTwArdopSerialPort, "-")
        Catch
            Globals.Exceptions("[TwArdopSession.CloseSerialPort] " & Err.Description, False)
        End Try
        blnHostMode = False
        objSerialPort = Nothing
    End Sub

    Private Sub CloseRadio()
        If objRadio IsNot Nothing Then
            objRadio.CloseRadio()
            objRadio = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Shows the TNC's computer speed test result.
    ''' </summary>
    Private Sub BtechLog(strText As String)
        Log("*** " & strText & vbCr)
        MsgBox(strText, MsgBoxStyle.Information)
    End Sub

    ''' <summary>
    ''' Loads the favourites file of the session type into the combo box and shows the first entry.
    ''' </summary>
    Private Sub SetupFavoriteChannelList()
        blnFavoritesInitialized = False
        Dim strFavoriteChannels() As String
        If blnPeerToPeer Then
            strFavoriteChannels = GetFavoriteChannels("Ardop P2P Favorites.dat", False)
        Else
            strFavoriteChannels = GetFavoriteChannels("Ardop SELSALOR Favorites.dat", True)
        End If
        cmbFavoriteChannels.Items.Clear()
        For i = 0 To strFavoriteChannels.Count - 1
            cmbFavoriteChannels.Items.Add(strFavoriteChannels(i))
        Next
        If strFavoriteChannels.Count > 0 Then
            cmbFavoriteChannels.Text = strFavoriteChannels(0)
        Else
            cmbFavoriteChannels.Text = ""
        End If
        blnFavoritesInitialized = True
    End Sub

    ''' <summary>
    ''' Looks up each favourite's current path quality and rewrites the entries whose quality
    ''' changed.
    ''' </summary>
    Private Sub RecomputeFavoritesPaths()
        If blnFormClosing Then Exit Sub
        Dim strChannel As String = ""
        Dim strRmtCallsign As String = "", strCenterFrequency As String = ""
        Dim strRadioOne As String = "", strRadioTwo As String = ""
        Dim intPathQuality As Integer, intCurrPathQuality As Integer
        Dim intFavoriteBandwidth As Integer
        For intChan = 0 To cmbFavoriteChannels.Items.Count - 1
            Try
                strChannel = cmbFavoriteChannels.Items(intChan).ToString
                ParseFavoriteChannel(strChannel, strRmtCallsign, strCenterFrequency, intFavoriteBandwidth, intCurrPathQuality, strRadioOne, strRadioTwo)
                If intFavoriteBandwidth = 0 Then intFavoriteBandwidth = 2500
                intPathQuality = LookupChannelPathQuality(strRmtCallsign, strCenterFrequency)
                If intPathQuality <> intCurrPathQuality Then
                    cmbFavoriteChannels.Items(intChan) = FormatFavoriteChannel(strRmtCallsign, strCenterFrequency, intFavoriteBandwidth, intPathQuality, "", "")
                End If
            Catch
                If blnFormClosing Then Exit Sub
                Exceptions("TwArdopSession.RecomputeFavoritesPaths (" & strChannel & ") Exception: " & Err.Description, True)
            End Try
        Next
        blnRecomputeFavoritePaths = False
    End Sub

    Private Sub mnuBestChan_Click(sender As Object, e As EventArgs) Handles mnuBestChan.Click
        If blnFormClosing Then Exit Sub
        If LoadBestChannels() Then
            SelectNextBestChannel()
        End If
    End Sub

End Class
