Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' The B2 forwarding protocol engine every session form owns. The session feeds it the received
''' bytes (B2DataReceived) and sends what it raises through B2DataToSend. It runs both roles: the
''' calling station waits for the remote SID and prompt, then answers with its own SID, ;FW:, ;PR:
''' and its proposals; the answering station (peer-to-peer) sends SID and prompt first. Proposals
''' (FC EM ... F> checksum) are answered by FS, accepted messages go as compressed blocks, and the
''' session ends with FF/FQ. Received messages are saved to the Inbox, sent ones move to Sent Items.
''' </summary>
Public Class B2Protocol

    Public Enum B2SessionType
        CMS
        P2P
        RadioOnly
        PostOffice
        MESH
    End Enum

    Private Enum B2State
        Idle
        WaitPrompt          ' calling station: waiting for the remote SID and prompt
        Commands            ' waiting for the remote side's proposals, FF or FQ
        WaitFS              ' our proposals are out, waiting for FS
        Receiving           ' binary message blocks are coming in
    End Enum

    Public Event B2DataToSend(bytData() As Byte)
    Public Event B2Log(strText As String)
    Public Event B2TextInput(strText As String)
    Public Event B2MsgTransfer(intSize As Integer, enmXfer As Globals.MsgTransferState)
    Public Event B2TransferBinary(blnValue As Boolean)
    Public Event B2SendingBinary(blnValue As Boolean)
    Public Event B2Disconnect(Delay As Integer, Break As Boolean)
    Public Event B2Abort()
    Public Event B2FQ()
    Public Event B2ForceIRR()

    Public B2PeerToPeer As Boolean

    Private enmSessionType As B2SessionType
    Private blnRadio As Boolean
    Private enmState As B2State = B2State.Idle
    Private blnConnected As Boolean
    Private blnInbound As Boolean
    Private blnRemoteSID As Boolean
    Private blnRemoteFF As Boolean
    Private blnReachedFQ As Boolean
    Private strRemoteCallsign As String = ""
    Private strRemoteSID As String = ""
    Private strRemoteGridSquare As String = ""
    Private strLastCommand As String = ""
    Private strChallenge As String = ""
    Private strMessageServer As String = ""
    Private strDownloadServer As String = ""
    Private strSpecificMessage As String = ""
    Private blnSendAll As Boolean = True
    Private intFrequency As Integer
    Private dttStart As Date = Date.UtcNow
    Private intBytesSent As Integer
    Private intBytesReceived As Integer
    Private intBinaryBytes As Integer
    Private intMessagesSent As Integer
    Private intMessagesReceived As Integer
    Private sbdLine As New StringBuilder
    Private lstRemoteProposals As New List(Of String)
    Private lstProposed As New List(Of String)              ' MIDs proposed in this session
    Private lstOutgoing As New List(Of Message)             ' our proposals waiting for FS
    Private lstAwaitingAck As New List(Of Message)          ' sent, confirmed by the next remote command
    Private queIncoming As New Queue(Of Message)            ' accepted remote proposals still to receive

    Public Sub New(Optional enmType As B2SessionType = B2SessionType.CMS, Optional blnRadioArg As Boolean = False)
        enmSessionType = enmType
        blnRadio = blnRadioArg
    End Sub

#Region "Settings and status"

    Public Sub SetFrequency(strFrequency As String)
        ' The frequency is given in kHz; events record it in Hz.
        Try
            intFrequency = CInt(ConvertStringToDouble(strFrequency, "") * 1000)
        Catch
            intFrequency = 0
        End Try
    End Sub

    Public Sub SetCurrentMessageServer(strServer As String)
        strMessageServer = strServer
    End Sub

    Public Sub SetCurrentDownloadServer(strServer As String)
        strDownloadServer = strServer
    End Sub

    Public Sub SetSendAllMessages(blnValue As Boolean)
        blnSendAll = blnValue
    End Sub

    Public Sub SendSpecificMessage(strMessageId As String)
        strSpecificMessage = strMessageId
    End Sub

    Public Sub SetAutoConnectSession(blnValue As Boolean)
        ' The exchange runs the same way in an automatic session.
    End Sub

    ''' <summary>
    ''' True from ResetSession or B2OnConnected until the link is reported down: a background
    ''' sender waits on it while the login still runs.
    ''' </summary>
    Public ReadOnly Property IsConnected As Boolean
        Get
            Return blnConnected
        End Get
    End Property

    ' No link timeout while message blocks are coming in.
    Public ReadOnly Property EnableConnectionTimeout As Boolean
        Get
            Return enmState <> B2State.Receiving
        End Get
    End Property

    Public ReadOnly Property ReachedFQ As Boolean
        Get
            Return blnReachedFQ
        End Get
    End Property

    ' Bytes per minute of message blocks over the session.
    Public ReadOnly Property SessionSpeed As Double
        Get
            Dim dblMinutes As Double = Date.UtcNow.Subtract(dttStart).TotalMinutes
            If dblMinutes <= 0 Then Return 0
            Return intBinaryBytes / dblMinutes
        End Get
    End Property

    Public ReadOnly Property TotalMessagesSent As Integer
        Get
            Return intMessagesSent
        End Get
    End Property

    Public ReadOnly Property TotalMessagesReceived As Integer
        Get
            Return intMessagesReceived
        End Get
    End Property

    Public ReadOnly Property B2BytesSent As Integer
        Get
            Return intBytesSent
        End Get
    End Property

    Public ReadOnly Property B2BytesReceived As Integer
        Get
            Return intBytesReceived
        End Get
    End Property

    ' Seconds since the link came up.
    Public ReadOnly Property SessionTime As Integer
        Get
            Return CInt(Date.UtcNow.Subtract(dttStart).TotalSeconds)
        End Get
    End Property

    Public ReadOnly Property RemoteSID As String
        Get
            Return strRemoteSID
        End Get
    End Property

    Public ReadOnly Property RemoteGridSquare As String
        Get
            Return strRemoteGridSquare
        End Get
    End Property

    Public ReadOnly Property LastCommand As String
        Get
            Return strLastCommand
        End Get
    End Property

#End Region

#Region "Session control"

    Public Sub ResetSession()
        ' Clears the protocol state and counters of the last session; the server and send settings stay.
        enmState = B2State.Idle
        blnConnected = True
        blnRemoteSID = False
        blnRemoteFF = False
        blnReachedFQ = False
        strRemoteSID = ""
        strRemoteGridSquare = ""
        strLastCommand = ""
        strChallenge = ""
        intBytesSent = 0
        intBytesReceived = 0
        intBinaryBytes = 0
        intMessagesSent = 0
        intMessagesReceived = 0
        dttStart = Date.UtcNow
        sbdLine.Length = 0
        lstRemoteProposals.Clear()
        lstProposed.Clear()
        lstOutgoing.Clear()
        lstAwaitingAck.Clear()
        queIncoming.Clear()
    End Sub

    Public Sub B2OnConnected(strRemote As String, blnInboundArg As Boolean)
        ResetSession()
        strRemoteCallsign = strRemote.Trim.ToUpper
        blnInbound = blnInboundArg
        If blnInbound Then
            ' Answering station: our SID and prompt open the exchange.
            SendText(SID() & vbCr & GetBaseCallsign(strMyCallsign) & ">" & vbCr)
            enmState = B2State.Commands
        Else
            enmState = B2State.WaitPrompt
        End If
    End Sub

    Public Sub B2OnDisconnected()
        If enmState = B2State.Receiving Or lstAwaitingAck.Count > 0 Then RaiseEvent B2TransferBinary(False)
        If blnConnected Then RaiseEvent B2Log("*** B2 session ended after " & SessionTime.ToString & " s: " &
            intMessagesSent.ToString & " sent, " & intMessagesReceived.ToString & " received")
        If intMessagesSent > 0 AndAlso objMain IsNot Nothing AndAlso objMain.IsHandleCreated Then objMain.UpdateFolder("", "Outbox")
        blnConnected = False
        enmState = B2State.Idle
        queIncoming.Clear()
        lstOutgoing.Clear()
        lstAwaitingAck.Clear()
    End Sub

    Public Sub Close()
        blnConnected = False
        enmState = B2State.Idle
    End Sub

    Public Sub B2DataReceived(bytData() As Byte)
        If bytData Is Nothing Then Return
        For Each bytSingle As Byte In bytData
            intBytesReceived += 1
            If enmState = B2State.Receiving Then
                ReceiveBinary(bytSingle)
            ElseIf bytSingle = 13 Or bytSingle = 10 Then
                If sbdLine.Length > 0 Then
                    Dim strLine As String = sbdLine.ToString.Trim
                    sbdLine.Length = 0
                    If strLine <> "" Then ProcessLine(strLine)
                End If
            Else
                sbdLine.Append(Chr(bytSingle))
            End If
        Next
    End Sub

#End Region

#Region "Commands"

    Private Sub ProcessLine(strLine As String)
        RaiseEvent B2Log(strLine)
        If enmState = B2State.Idle Then Return

        If strLine.StartsWith("***") Then
            ' The remote station reports an error (a refused login, for one) and ends the session.
            EndSession(False)
            Return
        End If

        If strLine.StartsWith("[") And strLine.EndsWith("]") Then
            strRemoteSID = strLine
            blnRemoteSID = True
            If Not strLine.ToUpper.Contains("B2F") Then
                RaiseEvent B2Log("*** Remote station does not support the B2 protocol")
                EndSession(False)
            End If
            Return
        End If

        If strLine.StartsWith(";") Then
            If strLine.ToUpper.StartsWith(";PQ:") Then strChallenge = strLine.Substring(4).Trim
            ' A comment such as "; N0CALL DE K1ABC (FN42)" carries the remote grid square.
            Dim intOpen As Integer = strLine.LastIndexOf("(")
            If strLine.ToUpper.Contains(" DE ") And intOpen > 0 And strLine.EndsWith(")") Then
                strRemoteGridSquare = strLine.Substring(intOpen + 1, strLine.Length - intOpen - 2)
            End If
            Return
        End If

        If enmState = B2State.WaitPrompt Then
            If strLine.EndsWith(">") Then
                If Not blnRemoteSID Then
                    RaiseEvent B2Log("*** No SID received from the remote station")
                    EndSession(False)
                    Return
                End If
                Dim sbdHello As New StringBuilder(SID() & vbCr)
                If Not B2PeerToPeer Then sbdHello.Append(";FW: " & strMyCallsign & vbCr)
                If strChallenge <> "" AndAlso objExpressDatabase.IsSecureLogin(strMyCallsign) Then
                    sbdHello.Append(";PR: " & SecureLoginResponse(strChallenge, strMyPassword) & vbCr)
                End If
                sbdHello.Append("; " & strRemoteCallsign & " DE " & strMyCallsign & " (" & strMyGridSquare & ")" & vbCr)
                SendText(sbdHello.ToString)
                enmState = B2State.Commands
                SendProposals()
            End If
            Return
        End If

        Dim strCommand As String = If(strLine.Length >= 2, strLine.Substring(0, 2).ToUpper, strLine.ToUpper)
        Select Case strCommand
            Case "FC"
                ConfirmSent()
                blnRemoteFF = False
                strLastCommand = strLine
                lstRemoteProposals.Add(strLine)
            Case "F>"
                strLastCommand = strLine
                AnswerProposals(strLine)
            Case "FS"
                strLastCommand = strLine
                If enmState = B2State.WaitFS Then SendAccepted(strLine.Substring(2).Trim)
            Case "FF"
                ConfirmSent()
                strLastCommand = strLine
                blnRemoteFF = True
                SendProposals()
            Case "FQ"
                ConfirmSent()
                strLastCommand = strLine
                blnReachedFQ = True
                RaiseEvent B2FQ()
                EndSession(False)
        End Select
    End Sub

    Private Sub SendProposals()
        ' Our turn: propose up to five pending messages, or FF; FQ if the remote side had nothing either.
        lstOutgoing.Clear()
        For Each strMid As String In objExpressDatabase.GetPendingOutboundMessages(PendingSessionType(), If(B2PeerToPeer And strMessageServer <> "", strMessageServer, strRemoteCallsign), If(strMessageServer = strCMSMailServer, "", strMessageServer))
            If lstOutgoing.Count >= 5 Then Exit For
            If lstProposed.Contains(strMid) Then Continue For
            If Not blnSendAll And strMid <> strSpecificMessage Then Continue For
            Dim objMessage As New Message(strMid)
            If objMessage.GetMessage(strMid) Then lstOutgoing.Add(objMessage)
        Next

        If lstOutgoing.Count = 0 Then
            If blnRemoteFF Then
                strLastCommand = "FQ"
                SendText("FQ" & vbCr)
                blnReachedFQ = True
                RaiseEvent B2FQ()
                EndSession(False)
            Else
                strLastCommand = "FF"
                SendText("FF" & vbCr)
                enmState = B2State.Commands
            End If
            Return
        End If

        Dim sbdProposals As New StringBuilder
        For Each objMessage As Message In lstOutgoing
            lstProposed.Add(objMessage.MessageId)
            sbdProposals.Append(objMessage.B2Proposal() & vbCr)
        Next
        strLastCommand = "F>"
        SendText(sbdProposals.ToString & "F> " & ProposalChecksum(sbdProposals.ToString) & vbCr)
        enmState = B2State.WaitFS
    End Sub

    Private Sub SendAccepted(strAnswers As String)
        ' Send the accepted messages as compressed blocks; a rejected one is held by the remote side already.
        Dim intIndex As Integer = 0
        Dim lstSend As New List(Of Message)
        For Each objMessage As Message In lstOutgoing
            Dim chrAnswer As Char = If(intIndex < strAnswers.Length, strAnswers(intIndex), "="c)
            intIndex += 1
            Select Case Char.ToUpper(chrAnswer)
                Case "+"c, "Y"c, "H"c
                    lstSend.Add(objMessage)
                Case "-"c, "N"c, "R"c
                    RaiseEvent B2Log("*** Message " & objMessage.MessageId & " rejected by remote station (already delivered)")
                    lstAwaitingAck.Add(objMessage)
            End Select
        Next
        lstOutgoing.Clear()
        enmState = B2State.Commands

        If lstSend.Count > 0 Then
            RaiseEvent B2TransferBinary(True)
            RaiseEvent B2SendingBinary(True)
            For Each objMessage As Message In lstSend
                RaiseEvent B2MsgTransfer(objMessage.CompressedSize, Globals.MsgTransferState.Sending)
                Dim bytOutput() As Byte = objMessage.B2Output(0)
                intBinaryBytes += bytOutput.Length
                RaiseEvent B2Log("*** Sending " & objMessage.MessageId & " (" & bytOutput.Length.ToString & " bytes)")
                Send(bytOutput)
                lstAwaitingAck.Add(objMessage)
            Next
            RaiseEvent B2SendingBinary(False)
            RaiseEvent B2MsgTransfer(0, Globals.MsgTransferState.Idle)
            If blnRadio Then RaiseEvent B2ForceIRR()
        End If
    End Sub

    Private Sub ConfirmSent()
        ' The remote side's next command shows it took the messages sent before it: the TNC has
        ' echoed the binary blocks by then, and the binary transfer ends.
        If lstAwaitingAck.Count > 0 Then RaiseEvent B2TransferBinary(False)
        For Each objMessage As Message In lstAwaitingAck
            objExpressDatabase.ChangeFolder(objMessage.MessageId, "Sent Items")
            objExpressDatabase.SetMessageEvent(objMessage, objMessage.MessageId, "Sent", Date.UtcNow, intFrequency)
            intMessagesSent += 1
            CountUsage(False)
            RaiseEvent B2Log("*** Message " & objMessage.MessageId & " sent")
        Next
        lstAwaitingAck.Clear()
    End Sub

    Private Sub AnswerProposals(strChecksumLine As String)
        ' Check the block checksum, then accept each FC EM proposal whose MID was not seen before.
        Dim sbdProposals As New StringBuilder
        For Each strProposal As String In lstRemoteProposals
            sbdProposals.Append(strProposal & vbCr)
        Next
        If strChecksumLine.Substring(2).Trim.ToUpper <> ProposalChecksum(sbdProposals.ToString) Then
            RaiseEvent B2Log("*** Proposal checksum error")
            lstRemoteProposals.Clear()
            RaiseEvent B2Abort()
            EndSession(False)
            Return
        End If

        Dim sbdAnswer As New StringBuilder("FS ")
        For Each strProposal As String In lstRemoteProposals
            Dim strFields() As String = strProposal.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim intCompressed As Integer
            If strFields.Length >= 5 AndAlso strFields(1).ToUpper = "EM" AndAlso Integer.TryParse(strFields(4), intCompressed) _
                AndAlso Not objExpressDatabase.IsMidSeen(strFields(2).ToUpper) Then
                Dim objMessage As New Message(strFields(2))
                objMessage.ExpectedCompressedSize = intCompressed
                queIncoming.Enqueue(objMessage)
                sbdAnswer.Append("+")
            Else
                sbdAnswer.Append("-")
            End If
        Next
        lstRemoteProposals.Clear()
        strLastCommand = sbdAnswer.ToString
        SendText(sbdAnswer.ToString & vbCr)

        If queIncoming.Count > 0 Then
            enmState = B2State.Receiving
            RaiseEvent B2TransferBinary(True)
            RaiseEvent B2MsgTransfer(queIncoming.Peek.ExpectedCompressedSize, Globals.MsgTransferState.Receiving)
        Else
            SendProposals()
        End If
    End Sub

    Private Sub ReceiveBinary(bytSingle As Byte)
        Dim objMessage As Message = queIncoming.Peek
        intBinaryBytes += 1
        Dim intResult As Integer = objMessage.B2BinaryInput(bytSingle)
        If intResult < 0 Then
            RaiseEvent B2Log("*** Error receiving message " & objMessage.MessageId & " (code " & intResult.ToString & ")")
            queIncoming.Clear()
            RaiseEvent B2TransferBinary(False)
            RaiseEvent B2Abort()
            EndSession(False)
            Return
        End If
        If intResult <> 1 Then Return

        queIncoming.Dequeue()
        If objMessage.Decompress(True) AndAlso objMessage.B2DecodeMessage() Then
            objMessage.DownloadServer = strDownloadServer
            objMessage.ReceivedViaUnauthenticatedP2P = B2PeerToPeer
            objExpressDatabase.SaveMessage(objMessage, "Inbox", True, True)
            objExpressDatabase.SetMessageEvent(objMessage, objMessage.MessageId, "Received", Date.UtcNow, intFrequency)
            intMessagesReceived += 1
            CountUsage(True)
            RaiseEvent B2Log("*** Received " & objMessage.MessageId & ": " & objMessage.Subject)
        Else
            RaiseEvent B2Log("*** Message " & objMessage.MessageId & " could not be decoded")
        End If

        If queIncoming.Count > 0 Then
            RaiseEvent B2MsgTransfer(queIncoming.Peek.ExpectedCompressedSize, Globals.MsgTransferState.Receiving)
        Else
            RaiseEvent B2TransferBinary(False)
            RaiseEvent B2MsgTransfer(0, Globals.MsgTransferState.Idle)
            enmState = B2State.Commands
            SendProposals()
        End If
    End Sub

    Private Sub EndSession(blnBreak As Boolean)
        enmState = B2State.Idle
        RaiseEvent B2Disconnect(0, blnBreak)
    End Sub

#End Region

#Region "Helpers"

    Private Function PendingSessionType() As SessionType
        If B2PeerToPeer Then Return SessionType.P2P
        Select Case enmSessionType
            Case B2SessionType.P2P
                Return SessionType.P2P
            Case B2SessionType.RadioOnly
                Return SessionType.RadioOnly
            Case B2SessionType.PostOffice, B2SessionType.MESH
                Return SessionType.PostOffice
            Case Else
                Return SessionType.CMS
        End Select
    End Function

    Private Sub CountUsage(blnIncoming As Boolean)
        ' Usage statistics count each message by session type, as the session forms count the
        ' connections: a post office over telnet is a MESH link, over radio a radio one.
        If objUsageStats Is Nothing Then Return
        If B2PeerToPeer Or enmSessionType = B2SessionType.P2P Then
            If blnIncoming Then objUsageStats.CountIncomingP2P() Else objUsageStats.CountOutgoingP2P()
        ElseIf enmSessionType = B2SessionType.MESH Or (enmSessionType = B2SessionType.PostOffice And Not blnRadio) Then
            If blnIncoming Then objUsageStats.CountIncomingMESH() Else objUsageStats.CountOutgoingMESH()
        ElseIf enmSessionType <> B2SessionType.CMS Then
            If blnIncoming Then objUsageStats.CountIncomingRadio() Else objUsageStats.CountOutgoingRadio()
        Else
            If blnIncoming Then objUsageStats.CountIncomingCMS() Else objUsageStats.CountOutgoingCMS()
        End If
    End Sub

    Private Function SID() As String
        Return "[SOLRITRA-" & strTortatraExpressVersion & "-B2FHM$]"
    End Function

    Private Sub SendText(strText As String)
        Send(GetBytes(strText))
    End Sub

    Private Sub Send(bytData() As Byte)
        intBytesSent += bytData.Length
        RaiseEvent B2DataToSend(bytData)
    End Sub

    ' Two hex digits: the negated sum of all proposal bytes, CRs included.
    Private Shared Function ProposalChecksum(strProposals As String) As String
        Dim intSum As Integer = 0
        For Each chrSingle As Char In strProposals
            intSum += AscW(chrSingle) And &HFF
        Next
        Return ((-intSum) And &HFF).ToString("X2")
    End Function

    ''' <summary>
    ''' Answer to a ;PQ: challenge: the MD5 hash of challenge and password, its first four bytes
    ''' taken as a number, as eight decimal digits.
    ''' </summary>
    Private Shared Function SecureLoginResponse(strChallengeArg As String, strPassword As String) As String
        Dim bytHash() As Byte
        Using objMD5Hash As MD5 = MD5.Create()
            bytHash = objMD5Hash.ComputeHash(Encoding.ASCII.GetBytes(strChallengeArg & strPassword))
        End Using
        Dim lngValue As Long = (CLng(bytHash(3) And &H3F) << 24) Or (CLng(bytHash(2)) << 16) Or (CLng(bytHash(1)) << 8) Or bytHash(0)
        Return (lngValue Mod 100000000).ToString("00000000")
    End Function

#End Region

End Class

''' <summary>
''' The B2 message compression Message.Compress and Message.Decompress call: an optional CRC-16
''' (2 bytes, low byte first) over the rest, the uncompressed length (4 bytes, low byte first) and
''' the LZHUF stream (2048-byte ring buffer, matches of 3 to 60 bytes, adaptive Huffman codes).
''' </summary>
Public Module B2Compression

    Private Const N As Integer = 2048
    Private Const F As Integer = 60
    Private Const THRESHOLD As Integer = 2
    Private Const N_CHAR As Integer = 256 - THRESHOLD + F
    Private Const T As Integer = N_CHAR * 2 - 1
    Private Const R As Integer = T - 1
    Private Const MAX_FREQ As Integer = &H8000

    Private ReadOnly intPLen(63) As Integer
    Private ReadOnly intPCode(63) As Integer
    Private ReadOnly intDCode(255) As Integer
    Private ReadOnly intDLen(255) As Integer

    Private intFreq(T) As Integer
    Private intPrnt(T + N_CHAR - 1) As Integer
    Private intSon(T - 1) As Integer

    Private lstOutput As List(Of Byte)
    Private intPutBuf As Integer
    Private intPutLen As Integer
    Private bytInput() As Byte
    Private intInputPos As Integer
    Private intGetBuf As Integer
    Private intGetLen As Integer

    Sub New()
        ' Position table: the upper 6 bits of a match position take 3 to 8 bit codes.
        Dim intCounts() As Integer = {1, 3, 8, 12, 24, 16}
        Dim intIndex As Integer = 0
        Dim intCode As Integer = 0
        For intLength As Integer = 3 To 8
            For intCount As Integer = 1 To intCounts(intLength - 3)
                intPLen(intIndex) = intLength
                intPCode(intIndex) = intCode
                For j As Integer = 0 To (1 << (8 - intLength)) - 1
                    intDCode(intCode + j) = intIndex
                    intDLen(intCode + j) = intLength
                Next
                intCode += 1 << (8 - intLength)
                intIndex += 1
            Next
        Next
    End Sub

    Public Function Encode(bytIn() As Byte, ByRef bytOut() As Byte, blnCRC As Boolean) As Integer
        lstOutput = New List(Of Byte)
        intPutBuf = 0
        intPutLen = 0
        StartHuff()
        Dim intLength As Integer = bytIn.Length
        Dim intHead(65535) As Integer
        Dim intPrev(Math.Max(intLength - 1, 0)) As Integer
        For i As Integer = 0 To 65535
            intHead(i) = -1
        Next

        Dim intPos As Integer = 0
        While intPos < intLength
            Dim intMatchLength As Integer = 0
            Dim intMatchDistance As Integer = 0
            If intPos + 2 < intLength Then
                Dim intHash As Integer = Hash(bytIn, intPos)
                Dim intCandidate As Integer = intHead(intHash)
                Dim intChain As Integer = 0
                While intCandidate >= 0 And intChain < 256 And intPos - intCandidate <= N - F
                    Dim k As Integer = 0
                    While k < F And intPos + k < intLength AndAlso bytIn(intCandidate + k) = bytIn(intPos + k)
                        k += 1
                    End While
                    If k > intMatchLength Then
                        intMatchLength = k
                        intMatchDistance = intPos - intCandidate
                        If k = F Then Exit While
                    End If
                    intCandidate = intPrev(intCandidate)
                    intChain += 1
                End While
            End If

            Dim intStep As Integer
            If intMatchLength > THRESHOLD Then
                EncodeChar(255 - THRESHOLD + intMatchLength)
                EncodePosition(intMatchDistance - 1)
                intStep = intMatchLength
            Else
                EncodeChar(bytIn(intPos))
                intStep = 1
            End If
            For i As Integer = 1 To intStep
                If intPos + 2 < intLength Then
                    Dim intHash As Integer = Hash(bytIn, intPos)
                    intPrev(intPos) = intHead(intHash)
                    intHead(intHash) = intPos
                End If
                intPos += 1
            Next
        End While
        If intPutLen > 0 Then lstOutput.Add(CByte((intPutBuf >> 8) And &HFF))

        Return Frame(BitConverter.GetBytes(intLength), lstOutput.ToArray, bytOut, blnCRC)
    End Function

    Public Function Decode(bytIn() As Byte, ByRef bytOut() As Byte, blnCRC As Boolean, ByRef intSize As Integer) As Integer
        Dim intStart As Integer = If(blnCRC, 2, 0)
        If Not CheckFrame(bytIn, blnCRC) Then Return 0
        intSize = BitConverter.ToInt32(bytIn, intStart)
        If intSize < 0 Then Return 0
        Dim bytText(N + F - 1) As Byte
        For i As Integer = 0 To N - F - 1
            bytText(i) = 32
        Next
        Dim intR As Integer = N - F
        Dim bytResult(intSize - 1) As Byte
        bytInput = bytIn
        intInputPos = intStart + 4
        intGetBuf = 0
        intGetLen = 0
        StartHuff()

        Dim intCount As Integer = 0
        While intCount < intSize
            Dim c As Integer = DecodeChar()
            If c < 256 Then
                bytResult(intCount) = CByte(c)
                intCount += 1
                bytText(intR) = CByte(c)
                intR = (intR + 1) And (N - 1)
            Else
                Dim i As Integer = (intR - DecodePosition() - 1) And (N - 1)
                Dim j As Integer = c - 255 + THRESHOLD
                For k As Integer = 0 To j - 1
                    If intCount >= intSize Then Exit For
                    Dim bytSingle As Byte = bytText((i + k) And (N - 1))
                    bytResult(intCount) = bytSingle
                    intCount += 1
                    bytText(intR) = bytSingle
                    intR = (intR + 1) And (N - 1)
                Next
            End If
        End While
        bytOut = bytResult
        Return Math.Max(intSize, 1)
    End Function

    Public Function EncodeNoCompression(bytIn() As Byte, ByRef bytOut() As Byte, blnCRC As Boolean) As Integer
        Return Frame(BitConverter.GetBytes(bytIn.Length), bytIn, bytOut, blnCRC)
    End Function

    Public Function DecodeNoCompression(bytIn() As Byte, ByRef bytOut() As Byte, blnCRC As Boolean, ByRef intSize As Integer) As Integer
        Dim intStart As Integer = If(blnCRC, 2, 0) + 4
        If Not CheckFrame(bytIn, blnCRC) Then Return 0
        intSize = bytIn.Length - intStart
        ReDim bytOut(intSize - 1)
        Array.Copy(bytIn, intStart, bytOut, 0, intSize)
        Return Math.Max(intSize, 1)
    End Function

    Private Function Frame(bytLength() As Byte, bytData() As Byte, ByRef bytOut() As Byte, blnCRC As Boolean) As Integer
        Dim intStart As Integer = If(blnCRC, 2, 0)
        ReDim bytOut(intStart + 4 + bytData.Length - 1)
        Array.Copy(bytLength, 0, bytOut, intStart, 4)
        Array.Copy(bytData, 0, bytOut, intStart + 4, bytData.Length)
        If blnCRC Then
            Dim intCrc As Integer = Crc16(bytOut, 2)
            bytOut(0) = CByte(intCrc And &HFF)
            bytOut(1) = CByte(intCrc >> 8)
        End If
        Return bytOut.Length
    End Function

    Private Function CheckFrame(bytIn() As Byte, blnCRC As Boolean) As Boolean
        If bytIn Is Nothing OrElse bytIn.Length < If(blnCRC, 6, 4) Then Return False
        If Not blnCRC Then Return True
        Return Crc16(bytIn, 2) = (bytIn(0) Or (CInt(bytIn(1)) << 8))
    End Function

    ' CRC-16 CCITT (polynomial &H1021, start 0).
    Private Function Crc16(bytData() As Byte, intStart As Integer) As Integer
        Dim intCrc As Integer = 0
        For i As Integer = intStart To bytData.Length - 1
            intCrc = intCrc Xor (CInt(bytData(i)) << 8)
            For intBit As Integer = 1 To 8
                If (intCrc And &H8000) <> 0 Then intCrc = ((intCrc << 1) Xor &H1021) And &HFFFF Else intCrc = (intCrc << 1) And &HFFFF
            Next
        Next
        Return intCrc
    End Function

    Private Function Hash(bytIn() As Byte, intPos As Integer) As Integer
        Return ((CInt(bytIn(intPos)) << 8) Xor (CInt(bytIn(intPos + 1)) << 4) Xor bytIn(intPos + 2)) And &HFFFF
    End Function

    Private Sub StartHuff()
        For i As Integer = 0 To N_CHAR - 1
            intFreq(i) = 1
            intSon(i) = i + T
            intPrnt(i + T) = i
        Next
        Dim j As Integer = N_CHAR
        Dim k As Integer = 0
        While j <= R
            intFreq(j) = intFreq(k) + intFreq(k + 1)
            intSon(j) = k
            intPrnt(k) = j
            intPrnt(k + 1) = j
            k += 2
            j += 1
        End While
        intFreq(T) = &HFFFF
        intPrnt(R) = 0
    End Sub

    Private Sub Reconstruct()
        ' Halve the frequencies and rebuild the tree when the root count reaches MAX_FREQ.
        Dim j As Integer = 0
        For i As Integer = 0 To T - 1
            If intSon(i) >= T Then
                intFreq(j) = (intFreq(i) + 1) \ 2
                intSon(j) = intSon(i)
                j += 1
            End If
        Next
        Dim k As Integer = 0
        For j = N_CHAR To T - 1
            Dim intF As Integer = intFreq(k) + intFreq(k + 1)
            intFreq(j) = intF
            Dim l As Integer = j - 1
            While intF < intFreq(l)
                l -= 1
            End While
            l += 1
            Array.Copy(intFreq, l, intFreq, l + 1, j - l)
            intFreq(l) = intF
            Array.Copy(intSon, l, intSon, l + 1, j - l)
            intSon(l) = k
            k += 2
        Next
        For i As Integer = 0 To T - 1
            k = intSon(i)
            intPrnt(k) = i
            If k < T Then intPrnt(k + 1) = i
        Next
    End Sub

    Private Sub Update(intChar As Integer)
        If intFreq(R) = MAX_FREQ Then Reconstruct()
        Dim c As Integer = intPrnt(intChar + T)
        Do
            intFreq(c) += 1
            Dim k As Integer = intFreq(c)
            Dim l As Integer = c + 1
            If k > intFreq(l) Then
                l += 1
                While k > intFreq(l)
                    l += 1
                End While
                l -= 1
                intFreq(c) = intFreq(l)
                intFreq(l) = k
                Dim i As Integer = intSon(c)
                intPrnt(i) = l
                If i < T Then intPrnt(i + 1) = l
                Dim j As Integer = intSon(l)
                intSon(l) = i
                intPrnt(j) = c
                If j < T Then intPrnt(j + 1) = c
                intSon(c) = j
                c = l
            End If
            c = intPrnt(c)
        Loop While c <> 0
    End Sub

    Private Sub PutCode(intLength As Integer, intCode As Integer)
        intPutBuf = intPutBuf Or (intCode >> intPutLen)
        intPutLen += intLength
        If intPutLen >= 8 Then
            lstOutput.Add(CByte((intPutBuf >> 8) And &HFF))
            intPutLen -= 8
            If intPutLen >= 8 Then
                lstOutput.Add(CByte(intPutBuf And &HFF))
                intPutLen -= 8
                intPutBuf = (intCode << (intLength - intPutLen)) And &HFFFF
            Else
                intPutBuf = (intPutBuf << 8) And &HFFFF
            End If
        End If
    End Sub

    Private Sub EncodeChar(intChar As Integer)
        ' Walk from the leaf to the root, collecting the code bits from the top down.
        Dim lstBits As New List(Of Integer)
        Dim k As Integer = intPrnt(intChar + T)
        Do
            lstBits.Add(k And 1)
            k = intPrnt(k)
        Loop While k <> R
        For i As Integer = lstBits.Count - 1 To 0 Step -1
            PutCode(1, lstBits(i) << 15)
        Next
        Update(intChar)
    End Sub

    Private Sub EncodePosition(intPosition As Integer)
        Dim i As Integer = intPosition >> 6
        PutCode(intPLen(i), intPCode(i) << 8)
        PutCode(6, (intPosition And &H3F) << 10)
    End Sub

    Private Function GetBit() As Integer
        If intGetLen = 0 Then
            intGetBuf = If(intInputPos < bytInput.Length, bytInput(intInputPos), 0)
            intInputPos += 1
            intGetLen = 8
        End If
        intGetLen -= 1
        Return (intGetBuf >> intGetLen) And 1
    End Function

    Private Function GetByte() As Integer
        Dim intValue As Integer = 0
        For i As Integer = 1 To 8
            intValue = (intValue << 1) Or GetBit()
        Next
        Return intValue
    End Function

    Private Function DecodeChar() As Integer
        Dim c As Integer = intSon(R)
        While c < T
            c = intSon(c + GetBit())
        End While
        c -= T
        Update(c)
        Return c
    End Function

    Private Function DecodePosition() As Integer
        Dim i As Integer = GetByte()
        Dim c As Integer = intDCode(i) << 6
        Dim j As Integer = intDLen(i) - 2
        While j > 0
            i = (i << 1) + GetBit()
            j -= 1
        End While
        Return c Or (i And &H3F)
    End Function

End Module
