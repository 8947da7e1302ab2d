' Stand-in for the TNCKissInterface library (outside code, not served by any registry), part 2: the
' AX.25 (v2.0, modulo 8) connected-mode link the caller drives: SABM/UA to connect, I frames with
' RR/REJ acknowledgement and retransmission after ackTimer, DISC/UA or DM to end, an RR poll after
' pollThresh of silence; incoming SABMs are answered while the connection is idle. State changes and
' errors are reported through registerStateHandlersFull and registerIndicationHandlers.
Imports System.Threading

Namespace TNCKissInterface

    Public Class Connection

        Public Enum ConnectionState
            connStateDisconnected
            connStatePending
            connStateConnected
            connStateDisconnectPending
        End Enum

        Public Enum IndicationTypes
            indicationError
        End Enum

        ' Link timers in milliseconds; maxIFrame is the most data bytes in one I frame.
        Public Class ConnectionParameterBuf
            Public ackTimer As Integer = 3000
            Public pendingAckTimer As Integer = 500
            Public pollThresh As Integer = 30000
            Public maxRetry As Integer = 10
            Public maxIFrame As Integer = 128
            Public maxWindowSize As Integer = 4
            ' Kept as set: a timeout always resends the unacknowledged I frames, the last one polling.
            Public useIPoll As Boolean
            ' Kept as set: KISS ACKMODE frames are not used.
            Public useAckMode As Boolean
        End Class

        Public Class StateHandlers
            Public Event ReportConnectionEvents(src As Object, cev As ConnectionEvents)
            Friend Sub Report(objSource As Object, enmState As ConnectionState)
                RaiseEvent ReportConnectionEvents(objSource, New ConnectionEvents(enmState))
            End Sub
        End Class

        Public Class IndicationHandlers
            Public Event ReportIndicationEvents(src As Object, iev As IndicationEvents)
            Friend Sub Report(objSource As Object, enmType As IndicationTypes, objData As Object)
                RaiseEvent ReportIndicationEvents(objSource, New IndicationEvents(enmType, objData))
            End Sub
        End Class

        Public ReadOnly registerStateHandlersFull As New StateHandlers()
        Public ReadOnly registerIndicationHandlers As New IndicationHandlers()
        Public ReadOnly connectedStation As New ConnectionPath()

        Private Const RR As Integer = &H1, RNR As Integer = &H5, REJ As Integer = &H9
        Private Const SABM As Integer = &H2F, UA As Integer = &H63, DISC As Integer = &H43, DM As Integer = &HF

        Private ReadOnly objProvider As DataLinkProvider
        Private ReadOnly objParameters As ConnectionParameterBuf
        Private ReadOnly objTimer As Timer
        Private enmState As ConnectionState = ConnectionState.connStateDisconnected
        Private lstPath As New List(Of String)
        Private intVS, intVR, intVA, intRetry As Integer
        Private ReadOnly lstUnacked As New List(Of Byte())
        Private ReadOnly lstToSend As New List(Of Byte)
        Private ReadOnly lstReceived As New List(Of Byte)
        Private blnRemoteBusy As Boolean
        Private dtmT1 As Date = Date.MaxValue
        Private dtmAckDue As Date = Date.MaxValue
        Private dtmLastHeard As Date
        Private intBytesSent, intBytesReceived As Integer

        Friend Sub New(objDataLinkProvider As DataLinkProvider, objParameterBuf As ConnectionParameterBuf)
            objProvider = objDataLinkProvider
            objParameters = objParameterBuf
            objTimer = New Timer(AddressOf OnTimer, Nothing, 50, 50)
        End Sub

        Public ReadOnly Property isConnected As Boolean
            Get
                Return enmState = ConnectionState.connStateConnected
            End Get
        End Property

        ' Data bytes sent in new I frames and data bytes received in sequence.
        Public ReadOnly Property bytesSent As Integer
            Get
                Return intBytesSent
            End Get
        End Property

        Public ReadOnly Property bytesReceived As Integer
            Get
                Return intBytesReceived
            End Get
        End Property

        Public Sub ConnectNoWait(strDestination As String, Optional strRelayOne As String = "", Optional strRelayTwo As String = "")
            SyncLock Me
                connectedStation.destinationStation.stationIDString = AX25Frame.StationID(strDestination)
                lstPath = New List(Of String)
                For Each strRelay As String In {strRelayOne, strRelayTwo}
                    If strRelay <> "" Then lstPath.Add(AX25Frame.StationID(strRelay))
                Next
                ResetLink()
                SetState(ConnectionState.connStatePending)
                SendControl(SABM, True, True)
                StartT1()
            End SyncLock
        End Sub

        Public Sub DisconnectNoWait()
            SyncLock Me
                If enmState = ConnectionState.connStateConnected Or enmState = ConnectionState.connStatePending Then
                    intRetry = 0
                    SetState(ConnectionState.connStateDisconnectPending)
                    SendControl(DISC, True, True)
                    StartT1()
                End If
            End SyncLock
        End Sub

        ' Waits until the link is down or the retries for the DISC have run out.
        Public Sub Disconnect()
            DisconnectNoWait()
            Dim dtmLimit As Date = Now.AddMilliseconds(objParameters.ackTimer * (objParameters.maxRetry + 1) + 1000)
            While enmState <> ConnectionState.connStateDisconnected And Now < dtmLimit
                Thread.Sleep(50)
            End While
        End Sub

        Public Sub Close()
            objTimer.Dispose()
        End Sub

        Public Sub Send(bytData() As Byte)
            SyncLock Me
                lstToSend.AddRange(bytData)
                SendNewFrames()
            End SyncLock
        End Sub

        ' Copies received data into bytBuffer and returns the count; blocking waits for data.
        Public Function Recv(bytBuffer() As Byte, blnBlocking As Boolean) As Integer
            Do
                SyncLock Me
                    Dim intCount As Integer = Math.Min(bytBuffer.Length, lstReceived.Count)
                    If intCount > 0 Or Not blnBlocking Or enmState = ConnectionState.connStateDisconnected Then
                        lstReceived.CopyTo(0, bytBuffer, 0, intCount)
                        lstReceived.RemoveRange(0, intCount)
                        Return intCount
                    End If
                End SyncLock
                Thread.Sleep(50)
            Loop
        End Function

        Private Sub ResetLink()
            intVS = 0 : intVR = 0 : intVA = 0 : intRetry = 0
            lstUnacked.Clear()
            blnRemoteBusy = False
            dtmT1 = Date.MaxValue
            dtmAckDue = Date.MaxValue
            dtmLastHeard = Now
        End Sub

        Private Sub SetState(enmNew As ConnectionState)
            If enmNew = enmState Then Exit Sub
            enmState = enmNew
            If enmNew = ConnectionState.connStateDisconnected Then dtmT1 = Date.MaxValue : lstToSend.Clear()
            registerStateHandlersFull.Report(Me, enmNew)
        End Sub

        Private Sub StartT1()
            dtmT1 = Now.AddMilliseconds(objParameters.ackTimer)
        End Sub

        Private Sub SendFrame(intControl As Integer, blnCommand As Boolean, Optional bytInfo() As Byte = Nothing)
            Dim objFrame As New AX25Frame()
            objFrame.strDestination = connectedStation.destinationStation.stationIDString
            objFrame.strSource = objProvider.strLocalStation
            objFrame.lstDigipeaters = lstPath
            objFrame.blnCommand = blnCommand
            objFrame.bytControl = CByte(intControl)
            objFrame.bytInfo = bytInfo
            objProvider.objChannel.Send(objFrame)
        End Sub

        ' U frames carry the P/F bit; S frames also N(R).
        Private Sub SendControl(intType As Integer, blnCommand As Boolean, blnPollFinal As Boolean)
            Dim intControl As Integer = intType Or If(blnPollFinal, &H10, 0)
            If (intType And 3) = 1 Then intControl = intControl Or (intVR << 5)
            If intType = RR Then dtmAckDue = Date.MaxValue
            SendFrame(intControl, blnCommand)
        End Sub

        Private Sub SendIFrame(intNS As Integer, bytInfo() As Byte, blnPoll As Boolean)
            SendFrame((intVR << 5) Or If(blnPoll, &H10, 0) Or (intNS << 1), True, bytInfo)
            dtmAckDue = Date.MaxValue
        End Sub

        ' Sends queued data as new I frames while the window allows.
        Private Sub SendNewFrames()
            If enmState <> ConnectionState.connStateConnected Or blnRemoteBusy Then Exit Sub
            While lstToSend.Count > 0 And lstUnacked.Count < Math.Min(7, objParameters.maxWindowSize)
                Dim intLength As Integer = Math.Min(lstToSend.Count, objParameters.maxIFrame)
                Dim bytInfo() As Byte = lstToSend.GetRange(0, intLength).ToArray()
                lstToSend.RemoveRange(0, intLength)
                SendIFrame(intVS, bytInfo, False)
                lstUnacked.Add(bytInfo)
                intVS = (intVS + 1) Mod 8
                intBytesSent += intLength
                If dtmT1 = Date.MaxValue Then StartT1()
            End While
        End Sub

        ' Sends again every unacknowledged I frame, the last one with the poll bit.
        Private Sub Resend()
            For intIndex As Integer = 0 To lstUnacked.Count - 1
                SendIFrame((intVA + intIndex) Mod 8, lstUnacked(intIndex), intIndex = lstUnacked.Count - 1)
            Next
        End Sub

        Private Sub Acknowledge(intNR As Integer)
            Dim intAcked As Integer = (intNR - intVA + 8) Mod 8
            If intAcked = 0 Or intAcked > lstUnacked.Count Then Exit Sub
            lstUnacked.RemoveRange(0, intAcked)
            intVA = intNR
            intRetry = 0
            dtmT1 = If(lstUnacked.Count > 0, Now.AddMilliseconds(objParameters.ackTimer), Date.MaxValue)
        End Sub

        Private Sub OnTimer(objState As Object)
            SyncLock Me
                If enmState = ConnectionState.connStateConnected Then
                    SendNewFrames()
                    If Now >= dtmAckDue Then SendControl(RR, False, False)
                    If dtmT1 = Date.MaxValue And Now > dtmLastHeard.AddMilliseconds(objParameters.pollThresh) Then
                        SendControl(RR, True, True)
                        StartT1()
                    End If
                End If
                If Now < dtmT1 Then Exit Sub

                intRetry += 1
                If intRetry > objParameters.maxRetry Then
                    If enmState = ConnectionState.connStateConnected Then SendControl(DM, False, True)
                    registerIndicationHandlers.Report(Me, IndicationTypes.indicationError, "Retry count exceeded with " & connectedStation.destinationStation.stationIDString)
                    SetState(ConnectionState.connStateDisconnected)
                    Exit Sub
                End If
                Select Case enmState
                    Case ConnectionState.connStatePending : SendControl(SABM, True, True)
                    Case ConnectionState.connStateDisconnectPending : SendControl(DISC, True, True)
                    Case ConnectionState.connStateConnected
                        If lstUnacked.Count > 0 Then Resend() Else SendControl(RR, True, True)
                End Select
                StartT1()
            End SyncLock
        End Sub

        ' Returns True when the frame belonged to this connection.
        Friend Function Receive(objFrame As AX25Frame) As Boolean
            SyncLock Me
                Dim intControl As Integer = objFrame.bytControl
                Dim blnPF As Boolean = (intControl And &H10) <> 0
                Dim intType As Integer = If((intControl And 1) = 0, 0, If((intControl And 3) = 1, intControl And &HF, intControl And &HEF))
                Dim intNR As Integer = (intControl >> 5) And 7

                If enmState = ConnectionState.connStateDisconnected Then
                    If intType <> SABM Then Return False
                    ' An incoming connection: answer over the reversed digipeater path.
                    connectedStation.destinationStation.stationIDString = objFrame.strSource
                    lstPath = New List(Of String)(objFrame.lstDigipeaters)
                    lstPath.Reverse()
                    ResetLink()
                    SendControl(UA, False, blnPF)
                    SetState(ConnectionState.connStateConnected)
                    Return True
                End If
                If objFrame.strSource <> connectedStation.destinationStation.stationIDString Then Return False
                dtmLastHeard = Now

                Select Case enmState
                    Case ConnectionState.connStatePending
                        If intType = UA Or intType = SABM Then
                            If intType = SABM Then SendControl(UA, False, blnPF)
                            ResetLink()
                            SetState(ConnectionState.connStateConnected)
                        ElseIf intType = DM Then
                            SetState(ConnectionState.connStateDisconnected)
                        End If
                    Case ConnectionState.connStateDisconnectPending
                        If intType = DISC Then SendControl(UA, False, blnPF)
                        If intType = UA Or intType = DM Or intType = DISC Then SetState(ConnectionState.connStateDisconnected)
                    Case ConnectionState.connStateConnected
                        ReceiveConnected(objFrame, intType, intNR, blnPF)
                End Select
                Return True
            End SyncLock
        End Function

        Private Sub ReceiveConnected(objFrame As AX25Frame, intType As Integer, intNR As Integer, blnPF As Boolean)
            Select Case intType
                Case SABM
                    SendControl(UA, False, blnPF)
                    ResetLink()
                Case DISC
                    SendControl(UA, False, blnPF)
                    SetState(ConnectionState.connStateDisconnected)
                Case DM
                    SetState(ConnectionState.connStateDisconnected)
                Case 0
                    Acknowledge(intNR)
                    Dim intNS As Integer = (objFrame.bytControl >> 1) And 7
                    If intNS = intVR Then
                        If objFrame.bytInfo IsNot Nothing Then
                            lstReceived.AddRange(objFrame.bytInfo)
                            intBytesReceived += objFrame.bytInfo.Length
                        End If
                        intVR = (intVR + 1) Mod 8
                        If blnPF Then
                            SendControl(RR, False, True)
                        ElseIf dtmAckDue = Date.MaxValue Then
                            dtmAckDue = Now.AddMilliseconds(objParameters.pendingAckTimer)
                        End If
                    Else
                        SendControl(REJ, False, blnPF)
                    End If
                    SendNewFrames()
                Case RR, RNR, REJ
                    Acknowledge(intNR)
                    blnRemoteBusy = (intType = RNR)
                    If objFrame.blnCommand And blnPF Then SendControl(RR, False, True)
                    If intType = REJ Or (Not objFrame.blnCommand And blnPF) Then
                        ' The remote asked again from N(R), or answered our poll.
                        intRetry = 0
                        Resend()
                        dtmT1 = If(lstUnacked.Count > 0, Now.AddMilliseconds(objParameters.ackTimer), Date.MaxValue)
                    End If
                    SendNewFrames()
            End Select
        End Sub

    End Class

    Public Class ConnectionEvents
        Private ReadOnly enmState As Connection.ConnectionState
        Friend Sub New(enmConnectionState As Connection.ConnectionState)
            enmState = enmConnectionState
        End Sub
        Public Function GetState() As Connection.ConnectionState
            Return enmState
        End Function
    End Class

    Public Class IndicationEvents
        Private ReadOnly enmIndication As Connection.IndicationTypes
        Private ReadOnly objData As Object
        Friend Sub New(enmType As Connection.IndicationTypes, objIndicationData As Object)
            enmIndication = enmType
            objData = objIndicationData
        End Sub
        Public Function GetIndication() As Connection.IndicationTypes
            Return enmIndication
        End Function
        Public Function GetData() As Object
            Return objData
        End Function
    End Class

    Public Class Station
        ' "CALL-SSID", e.g. "N0CALL-0".
        Public stationIDString As String = ""
    End Class

    Public Class ConnectionPath
        Public ReadOnly destinationStation As New Station()
    End Class

End Namespace
