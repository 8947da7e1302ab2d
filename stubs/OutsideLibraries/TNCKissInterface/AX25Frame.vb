' Stand-in for the TNCKissInterface library (outside code, not served by any registry), part 3: one
' AX.25 frame (addresses with command/response and has-been-repeated bits, control, PID F0, info).
Namespace TNCKissInterface

    Friend Class AX25Frame

        Public strDestination As String
        Public strSource As String
        Public lstDigipeaters As New List(Of String)
        ' True when every digipeater has repeated the frame (or there are none).
        Public blnRepeated As Boolean = True
        Public blnCommand As Boolean
        Public bytControl As Byte
        Public bytInfo() As Byte

        ' "n0call" gives "N0CALL-0"; "N0CALL-5" stays.
        Public Shared Function StationID(strCallsign As String) As String
            Dim arrParts() As String = strCallsign.Trim.ToUpper.Split("-"c)
            Return arrParts(0) & "-" & If(arrParts.Length > 1, CInt(Val(arrParts(1))), 0).ToString
        End Function

        Public Function Encode() As Byte()
            Dim lstOut As New List(Of Byte)
            AddAddress(lstOut, strDestination, blnCommand, False)
            AddAddress(lstOut, strSource, Not blnCommand, lstDigipeaters.Count = 0)
            For intIndex As Integer = 0 To lstDigipeaters.Count - 1
                AddAddress(lstOut, lstDigipeaters(intIndex), False, intIndex = lstDigipeaters.Count - 1)
            Next
            lstOut.Add(bytControl)
            ' I frames (bit 0 clear) carry the PID "no layer 3".
            If (bytControl And 1) = 0 Then lstOut.Add(&HF0)
            If bytInfo IsNot Nothing Then lstOut.AddRange(bytInfo)
            Return lstOut.ToArray()
        End Function

        Private Shared Sub AddAddress(lstOut As List(Of Byte), strStation As String, blnHighBit As Boolean, blnLast As Boolean)
            Dim arrParts() As String = StationID(strStation).Split("-"c)
            For Each chrValue As Char In arrParts(0).PadRight(6).Substring(0, 6)
                lstOut.Add(CByte(AscW(chrValue) << 1))
            Next
            lstOut.Add(CByte(&H60 Or (CInt(arrParts(1)) << 1) Or If(blnHighBit, &H80, 0) Or If(blnLast, 1, 0)))
        End Sub

        ' Returns Nothing for a frame too short to hold two addresses and a control byte.
        Public Shared Function Decode(bytFrame() As Byte) As AX25Frame
            Dim objFrame As New AX25Frame()
            Dim lstAddresses As New List(Of String)
            Dim intIndex As Integer = 0
            Do
                If intIndex + 7 > bytFrame.Length Then Return Nothing
                Dim strCall As String = ""
                For intChar As Integer = 0 To 5
                    strCall &= ChrW(bytFrame(intIndex + intChar) >> 1)
                Next
                Dim bytSSID As Byte = bytFrame(intIndex + 6)
                lstAddresses.Add(strCall.Trim & "-" & ((bytSSID >> 1) And &HF).ToString)
                If lstAddresses.Count = 1 Then objFrame.blnCommand = (bytSSID And &H80) <> 0
                If lstAddresses.Count > 2 Then objFrame.blnRepeated = (bytSSID And &H80) <> 0
                intIndex += 7
                If (bytSSID And 1) = 1 Then Exit Do
            Loop
            If lstAddresses.Count < 2 Or intIndex >= bytFrame.Length Then Return Nothing
            objFrame.strDestination = lstAddresses(0)
            objFrame.strSource = lstAddresses(1)
            objFrame.lstDigipeaters = lstAddresses.GetRange(2, lstAddresses.Count - 2)
            objFrame.bytControl = bytFrame(intIndex)
            intIndex += 1
            ' I frames skip their PID byte.
            If (objFrame.bytControl And 1) = 0 Then intIndex += 1
            If intIndex < bytFrame.Length Then
                objFrame.bytInfo = New Byte(bytFrame.Length - intIndex - 1) {}
                Array.Copy(bytFrame, intIndex, objFrame.bytInfo, 0, objFrame.bytInfo.Length)
            End If
            Return objFrame
        End Function

    End Class

End Namespace
