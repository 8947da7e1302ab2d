' Stand-in for the TNCKissInterface library (outside code, not served by any registry), part 1: the
' KISS link to the TNC over TCP or a serial port (COMPort), its channels (TNCChannel: KISS port
' number and TNC parameters) and the data-link providers (DataLinkProvider: one station callsign,
' its connections). Frames are KISS-framed (FEND/FESC); a background thread reads the TNC.
Imports System.IO
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Threading

Namespace TNCKissInterface

    Public Class Support
        ' Log file named by the caller; this stand-in writes no frame log.
        Public Shared pktLogFile As String = ""
    End Class

    Public Class COMPort

        Private Const FEND As Byte = &HC0
        Private Const FESC As Byte = &HDB
        Private Const TFEND As Byte = &HDC
        Private Const TFESC As Byte = &HDD

        ' Characters a TNC type wants escaped; kept as given (standard KISS escaping only is applied).
        Public escapedCharList As String = ""
        ' The TCP link to the TNC; Nothing when it could not be made.
        Public client As TcpClient
        Public ReadOnly Property TCPMode As Boolean

        Private objSerial As SerialPort
        Private objStream As Stream
        Private ReadOnly lstChannels As New List(Of TNCChannel)
        Private ReadOnly objWriteLock As New Object

        Public Sub New(strPortName As String, intBaud As Integer)
            Try
                objSerial = New SerialPort(strPortName, intBaud, Parity.None, 8, StopBits.One)
                objSerial.Open()
                objStream = objSerial.BaseStream
                StartReader()
            Catch
                objStream = Nothing
            End Try
        End Sub

        Public Sub New(strTCP As String, strHost As String, intPort As Integer)
            TCPMode = True
            Try
                client = New TcpClient(strHost, intPort)
                objStream = client.GetStream()
                StartReader()
            Catch
                client = Nothing
            End Try
        End Sub

        Public ReadOnly Property Enabled As Boolean
            Get
                Return objStream IsNot Nothing
            End Get
        End Property

        Public Function CreateChannel(intKissPort As Integer) As TNCChannel
            Dim objChannel As New TNCChannel(Me, intKissPort)
            SyncLock lstChannels
                lstChannels.Add(objChannel)
            End SyncLock
            Return objChannel
        End Function

        Friend Sub RemoveChannel(objChannel As TNCChannel)
            SyncLock lstChannels
                lstChannels.Remove(objChannel)
            End SyncLock
        End Sub

        Public Sub Close()
            Dim objOld As Stream = objStream
            objStream = Nothing
            Try
                If objOld IsNot Nothing Then objOld.Close()
                If client IsNot Nothing Then client.Close()
                If objSerial IsNot Nothing Then objSerial.Close()
            Catch
            End Try
        End Sub

        ' Sends one KISS frame: command byte (port in the high nibble, type in the low) and data.
        Friend Sub SendFrame(intKissPort As Integer, intType As Integer, bytData() As Byte)
            Dim lstOut As New List(Of Byte) From {FEND, CByte((intKissPort << 4) Or intType)}
            For Each bytValue As Byte In bytData
                If bytValue = FEND Then
                    lstOut.Add(FESC) : lstOut.Add(TFEND)
                ElseIf bytValue = FESC Then
                    lstOut.Add(FESC) : lstOut.Add(TFESC)
                Else
                    lstOut.Add(bytValue)
                End If
            Next
            lstOut.Add(FEND)
            Dim objOut As Stream = objStream
            If objOut Is Nothing Then Exit Sub
            SyncLock objWriteLock
                Try
                    objOut.Write(lstOut.ToArray(), 0, lstOut.Count)
                Catch
                    ' A lost link shows up as unanswered frames; the connection's retries end it.
                End Try
            End SyncLock
        End Sub

        Private Sub StartReader()
            Dim objReader As New Thread(AddressOf ReadLoop)
            objReader.IsBackground = True
            objReader.Start(objStream)
        End Sub

        Private Sub ReadLoop(objState As Object)
            Dim objIn As Stream = CType(objState, Stream)
            Dim lstFrame As New List(Of Byte)
            Dim blnEscape As Boolean
            Dim bytBuffer(4095) As Byte
            Try
                Do
                    Dim intCount As Integer = objIn.Read(bytBuffer, 0, bytBuffer.Length)
                    If intCount <= 0 Then Exit Do
                    For intIndex As Integer = 0 To intCount - 1
                        Dim bytValue As Byte = bytBuffer(intIndex)
                        If bytValue = FEND Then
                            If lstFrame.Count > 1 AndAlso (lstFrame(0) And &HF) = 0 Then Deliver(lstFrame(0) >> 4, lstFrame.GetRange(1, lstFrame.Count - 1).ToArray())
                            lstFrame.Clear()
                            blnEscape = False
                        ElseIf bytValue = FESC Then
                            blnEscape = True
                        Else
                            If blnEscape Then
                                If bytValue = TFEND Then bytValue = FEND
                                If bytValue = TFESC Then bytValue = FESC
                                blnEscape = False
                            End If
                            lstFrame.Add(bytValue)
                        End If
                    Next
                Loop
            Catch
                ' Closed by Close or by the TNC.
            End Try
        End Sub

        Private Sub Deliver(intKissPort As Integer, bytFrame() As Byte)
            Dim objFrame As AX25Frame = AX25Frame.Decode(bytFrame)
            If objFrame Is Nothing Then Exit Sub
            Dim arrChannels() As TNCChannel
            SyncLock lstChannels
                arrChannels = lstChannels.ToArray()
            End SyncLock
            For Each objChannel As TNCChannel In arrChannels
                If objChannel.intKissPort = intKissPort Then objChannel.Receive(objFrame)
            Next
        End Sub

    End Class

    Public Class TNCChannel

        Public Enum PacketMonitorType
            pktMonOff
            pktMonFull
        End Enum

        ' Kept as set; this stand-in keeps no monitor queue.
        Public packetMonitorEnable As PacketMonitorType

        Private ReadOnly objPort As COMPort
        Friend ReadOnly intKissPort As Integer
        Private ReadOnly lstProviders As New List(Of DataLinkProvider)

        Friend Sub New(objComPort As COMPort, intPort As Integer)
            objPort = objComPort
            intKissPort = intPort
        End Sub

        ' KISS parameter commands: 1 TX delay (10 ms units), 2 persistence, 3 slot time, 5 full duplex.
        Public Sub SetTXDelay(intValue As Integer)
            objPort.SendFrame(intKissPort, 1, {CByte(intValue)})
        End Sub

        Public Sub SetPersistence(intValue As Integer)
            objPort.SendFrame(intKissPort, 2, {CByte(intValue)})
        End Sub

        Public Sub SetSlotTime(intValue As Integer)
            objPort.SendFrame(intKissPort, 3, {CByte(intValue)})
        End Sub

        Public Sub SetTXFullDuplex(intValue As Integer)
            objPort.SendFrame(intKissPort, 5, {CByte(intValue)})
        End Sub

        Public Function CreateProvider(strCallsign As String) As DataLinkProvider
            Dim objProvider As New DataLinkProvider(Me, strCallsign)
            SyncLock lstProviders
                lstProviders.Add(objProvider)
            End SyncLock
            Return objProvider
        End Function

        Public Sub Close()
            SyncLock lstProviders
                lstProviders.Clear()
            End SyncLock
            objPort.RemoveChannel(Me)
        End Sub

        Friend Sub Send(objFrame As AX25Frame)
            objPort.SendFrame(intKissPort, 0, objFrame.Encode())
        End Sub

        Friend Sub Receive(objFrame As AX25Frame)
            Dim arrProviders() As DataLinkProvider
            SyncLock lstProviders
                arrProviders = lstProviders.ToArray()
            End SyncLock
            For Each objProvider As DataLinkProvider In arrProviders
                objProvider.Receive(objFrame)
            Next
        End Sub

    End Class

    Public Class DataLinkProvider

        ' Kept as set; this stand-in does not digipeat.
        Public digipeatEnable As Boolean

        Friend ReadOnly objChannel As TNCChannel
        Friend ReadOnly strLocalStation As String
        Private ReadOnly lstConnections As New List(Of Connection)

        Friend Sub New(objTNCChannel As TNCChannel, strCallsign As String)
            objChannel = objTNCChannel
            strLocalStation = AX25Frame.StationID(strCallsign)
        End Sub

        Public Function CreateConnection(objParameters As Connection.ConnectionParameterBuf) As Connection
            Dim objConnection As New Connection(Me, objParameters)
            SyncLock lstConnections
                lstConnections.Add(objConnection)
            End SyncLock
            Return objConnection
        End Function

        Public Sub RemoveConnection(objConnection As Connection)
            SyncLock lstConnections
                lstConnections.Remove(objConnection)
            End SyncLock
        End Sub

        Public Sub Close()
            SyncLock lstConnections
                lstConnections.Clear()
            End SyncLock
        End Sub

        ' A frame for this station goes to the first connection that takes it.
        Friend Sub Receive(objFrame As AX25Frame)
            If objFrame.strDestination <> strLocalStation OrElse Not objFrame.blnRepeated Then Exit Sub
            Dim arrConnections() As Connection
            SyncLock lstConnections
                arrConnections = lstConnections.ToArray()
            End SyncLock
            For Each objConnection As Connection In arrConnections
                If objConnection.Receive(objFrame) Then Exit Sub
            Next
        End Sub

    End Class

End Namespace
