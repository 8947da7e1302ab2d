Option Compare Text

Imports System.Text
Imports System.IO

Public Class Message

    Private Const NUL As Byte = 0
    Private Const SOH As Byte = 1
    Private Const STX As Byte = 2
    Private Const EOT As Byte = 4
    Private Const intMaxB2EnvelopeHeaderBytes As Integer = 1024
    Private Const intMaxReceivedB2HeaderBytes As Integer = 1024 * 1024
    Private Const intMaxReceivedB2HeaderLines As Integer = 8192
    Private Const intMaxReceivedB2HeaderLineLength As Integer = 4096
    Private Const intMaxReceivedB2Addresses As Integer = 4096
    Private Const intMaxReceivedB2Attachments As Integer = 100

    Public Class FileAttach
        Public fileName As String
        Public fileSize As Integer

        Public Sub New(n As String, s As Integer)
            fileName = n
            fileSize = s
        End Sub
    End Class

    Public Body As String
    Public Header As String
    Public MessageId As String
    Public Mime As String
    Public Precedence As MessagePrecedence
    Public ReplyTo As String
    Public CMSSite As String
    Public Sender As String
    Public Source As String
    Public Subject As String
    Public Location As String = ""
    Public PeerToPeer As Boolean
    Public Unread As Boolean
    Public AcknowledgeID As String
    Public SOLRITRAOriginator As String
    Public SOLRITRADestination As String
    Public RoutingFlag As String
    Public SOLRITRAPath As String
    Public MessageServer As String
    Public DownloadServer As String         ' If downloaded from MessageServer, the address used for that message server.
    Public blnWritePartial As Boolean
    Public intUncompressedSize As Integer
    Public Forwarded As String
    Public Replied As String
    Public Acknowledged As String
    Public Attachment As String
    Public AttachmentsOpened As String
    Public Flags As Integer         ' Used to store a collection of boolean flags.
    Public Attachments As List(Of Attachment)

    Friend ReceivedViaUnauthenticatedP2P As Boolean

    Private lstCcAddresses As List(Of String)
    Private lstToAddresses As List(Of String)

    Private bytCompressed() As Byte
    Private bytFormatted() As Byte
    Private bytUncompressed() As Byte

    Private bytDataBlock(249) As Byte           ' Used to collect the data and then write to disk as a single buffer
    Private bytPartialMessage() As Byte         ' Optionally used when a reception attempt is/was aborted.
    Private dttExpirationDate As Date = "00:00"
    Private dttMessageDate As Date = "00:00"

    Private enmState As DecodeState
    Private intProgress As Integer
    Private intDataBlockBytes As Integer
    Private intInputOffset As Integer
    Private intCheckSum As Integer
    Private intExpectedCompressedSize As Integer = 0
    Private strB2EnvelopeRepairLog As String = ""
    Private blnPartialHeader As Boolean

    Public Function SetInputPartialMessage() As Integer
        ' Retrieve a partial message (if any) from disk and prepend it to the incoming data. This is done
        ' when we are resuming a message download. Returns zero if no partial message was found.
        intInputOffset = 0
        Try
            Dim strPartialMessageFilename As String = strPartialsDirectory & CleanMID(MessageId) & ".bin"

            If File.Exists(strPartialMessageFilename) Then
                Dim fInfo As FileInfo = New FileInfo(strPartialMessageFilename)
                Dim lngLen As Long = fInfo.Length

                'We do not want to resume the download if it will retrieve the complete or oversize message,
                'as these conditions are cause for the protocol to halt, and we won't read it ever because its
                'larger than the app will save. So, if we are going to retrieve the entire message size
                'or an oversize message, then just delete the partial.
                If intExpectedCompressedSize > 0 Then
                    If lngLen <= 0 OrElse lngLen >= intExpectedCompressedSize Then
                        File.Delete(strPartialMessageFilename)
                        Return 0
                    End If
                End If

                bytPartialMessage = File.ReadAllBytes(strPartialMessageFilename)
                intInputOffset = bytPartialMessage.Length
            End If
        Catch ex As Exception
            'Do nothing
        End Try
        If intInputOffset = 0 Then blnPartialHeader = False Else blnPartialHeader = True

        Return intInputOffset
    End Function

    Public Sub AddAddress(ByVal strAddress As String, Optional ByVal blnCc As Boolean = False)
        ' Add a single destination address
        ' The caller can optionally include the prefix SMTP: in the address
        If strAddress.ToUpper.StartsWith("SMTP:") Then strAddress = strAddress.Substring(5)

        ' Flatten internet addresses to lower case and callsigns to upper case.
        If strAddress.IndexOf("@"c) <> -1 Then strAddress = strAddress.ToLower.Trim Else strAddress = strAddress.ToUpper.Trim

        If Not blnCc Then lstToAddresses.Add(strAddress) Else lstCcAddresses.Add(strAddress)
    End Sub

    Public Function B2AssembleMessage() As Boolean
        ' Given an existing message object, format the B2 headers and the message body.
        ' Then compress the result and save in bytCompressed().
        ' Return a boolean indicating success (true) or failure (false).
        Dim sbdHeader As StringBuilder = New StringBuilder

        ' first, populate standard B2 headers (ordered as per style of standard ham productivity apps)...
        sbdHeader.Append("MID: " & MessageId & vbCrLf)
        sbdHeader.Append("Date: " & FormatDate(dttMessageDate) & vbCrLf)
        sbdHeader.Append("Type: Private" & vbCrLf)
        sbdHeader.Append("From: " & Sender & vbCrLf)

        ' add all To: addresses...
        For Each strTo As String In lstToAddresses
            sbdHeader.Append("To: " & strTo & vbCrLf)
        Next

        ' add all Cc: addresses...
        For Each strCc As String In lstCcAddresses
            sbdHeader.Append("Cc: " & strCc & vbCrLf)
        Next

        Subject = objISOEncoder.GetString(objISOEncoder.GetBytes(Subject))
        sbdHeader.Append("Subject: " & Subject & vbCrLf)
        sbdHeader.Append("Mbo: " & Source & vbCrLf)

        If PeerToPeer Then sbdHeader.Append("X-P2P: True" & vbCrLf)
        If Location <> "" Then sbdHeader.Append("X-Location: " & Location & vbCrLf)

        Body = objISOEncoder.GetString(objISOEncoder.GetBytes(Body))
        sbdHeader.Append("Body: " & Body.Length.ToString & vbCrLf)

        ' add attachments...
        For Each ff As Attachment In Attachments
            sbdHeader.Append("File: " & ff.Image.Length.ToString & " " & ff.FileName & vbCrLf)
        Next

        ' at this point sbdHeader is complete; append the blank line and the message body...
        sbdHeader.Append(vbCrLf + Body)

        ReDim bytUncompressed(0)
        bytUncompressed = GetBytes(sbdHeader.ToString)
        Dim intInsertPos As Integer
        Dim intFinalKickinBytesSize As Integer

        If Attachments.Count > 0 Then
            ' if we get to this point, we have attachments...
            ' remember that bytUncompressed right now holds the final header and plain text message data...
            intInsertPos = bytUncompressed.Length
            ' account also for the final <CR><LF> pair that goes in at the end...  CRLF (2 bytes)
            intFinalKickinBytesSize = bytUncompressed.Length + 2

            ' figure out how many total bytes we will need...
            ' this "2" accounts for the <CR><LF> pair ahead of each attachment...
            For Each att As Attachment In Attachments
                intFinalKickinBytesSize = intFinalKickinBytesSize + (2 + att.Image.Length)
            Next

            ' now let's get the array sized properly so that we can start inserting attachment bytes...
            ReDim Preserve bytUncompressed(intFinalKickinBytesSize - 1)

            For Each att As Attachment In Attachments
                ' Now insert a <CR><LF> and then the attachment
                bytUncompressed(intInsertPos) = 13                  ' Add <cr>
                intInsertPos += 1
                bytUncompressed(intInsertPos) = 10                  ' Add <lf>
                intInsertPos += 1

                For Each bt As Byte In att.Image
                    bytUncompressed(intInsertPos) = bt              ' Add data
                    intInsertPos += 1
                Next
            Next

            ' add that final CRLF...
            bytUncompressed(intInsertPos) = 13                      ' we have to terminate with a <CR><LF>
            intInsertPos += 1
            bytUncompressed(intInsertPos) = 10

        End If

        If Compress(True) Then Return True Else Return False
    End Function

    Public Function B2BinaryInput(ByVal bytSingle As Byte) As Integer
        ' Input a received byte. Returns code: 0 if successful so far, 1 if checksum correct, 2 or 3 if block handshake required,
        ' -1 if an error occurred, -2 on checksum failure, -3 on size mismatch
        Static sbdSubject As New StringBuilder
        Static strOffset As String
        Static intBlockCount As Integer
        Static intHeaderCount As Integer
        Static intHeaderReceived As Integer

        ' Examine current state and handle input appropriately...
        Select Case enmState

            Case DecodeState.GetStartOfHeader
                If bytSingle = SOH Then
                    sbdSubject.Length = 0
                    strOffset = ""
                    strB2EnvelopeRepairLog = ""
                    intCheckSum = 0
                    intProgress = 0
                    Dim intReserved As Integer = 130001
                    If intExpectedCompressedSize > 0 Then intReserved = Math.Min(intReserved, intExpectedCompressedSize)
                    ReDim bytCompressed(intReserved - 1)   'Initial Size
                    enmState = DecodeState.GetHeaderCount
                End If

            Case DecodeState.GetHeaderCount
                intHeaderCount = bytSingle
                intHeaderReceived = 0
                enmState = DecodeState.GetSubject

            Case DecodeState.GetSubject
                If intHeaderReceived >= intMaxB2EnvelopeHeaderBytes Then Return -1
                intHeaderReceived += 1

                If bytSingle <> NUL Then
                    sbdSubject.Append(Chr(bytSingle))
                Else
                    Subject = DecodeReceivedB2EnvelopeSubject(sbdSubject, strB2EnvelopeRepairLog)
                    Subject = NormalizeReceivedB2HeaderValue(Subject)
                    If Subject = "" Then Subject = "(No subject)"
                    enmState = DecodeState.GetOffset

                End If

            Case DecodeState.GetOffset
                If intHeaderReceived >= intMaxB2EnvelopeHeaderBytes Then Return -1
                intHeaderReceived += 1

                If bytSingle <> NUL Then
                    strOffset = strOffset + Chr(bytSingle)
                Else
                    If intHeaderReceived <> intHeaderCount Then
                        AppendB2EnvelopeRepair(strB2EnvelopeRepairLog, "declared header length " & intHeaderCount.ToString() & " bytes, actual length " & intHeaderReceived.ToString() & " bytes")
                    End If

                    enmState = DecodeState.GetStartOfBlock
                    Return 2    ' Block handshake
                End If

            Case DecodeState.GetStartOfBlock        ' Data or checksum
                If bytSingle = STX Then
                    enmState = DecodeState.GetBlockCount
                ElseIf bytSingle = EOT Then
                    enmState = DecodeState.GetChecksum
                Else
                    Exceptions("Error in received message stream. State=GetStartOfBlock. Expected STX or EOT, got: " & bytSingle.ToString("X2"), True)
                    Return -1
                End If

            Case DecodeState.GetBlockCount
                intBlockCount = bytSingle
                If intBlockCount = 0 Then intBlockCount = 256
                If blnPartialHeader Then
                    enmState = DecodeState.GetPartialHeaderBlock
                    blnPartialHeader = False
                Else
                    enmState = DecodeState.GetDataBlock

                End If


            Case DecodeState.GetPartialHeaderBlock
                ' Handle resume past a partial header (compressed data exists but our header is incomplete).
                intCheckSum = intCheckSum + bytSingle
                intCheckSum = intCheckSum And &HFF
                intBlockCount -= 1
                If intBlockCount = 0 Then
                    enmState = DecodeState.GetStartOfBlock
                    Return 3   ' Block handshake for resume past partial header
                End If
                Return 0


            Case DecodeState.GetDataBlock
                ' If the confirmed size of the transfer is known, it's a protocol error to go
                ' beyond that size. If we detect that we went beyond that, return to the caller
                ' with error code -3.
                If intExpectedCompressedSize > 0 AndAlso intProgress >= intExpectedCompressedSize Then
                    Return -3
                End If
                bytCompressed(intProgress) = bytSingle
                intCheckSum = intCheckSum + bytSingle
                intCheckSum = intCheckSum And &HFF
                intProgress += 1
                StoreDataByte(bytSingle)
                If intProgress > UBound(bytCompressed) Then
                    ' The data is larger than we initially allocated. Expand in large increments to improve efficiency.
                    If intExpectedCompressedSize = 0 OrElse intProgress < intExpectedCompressedSize Then
                        Dim intNewCompressedSize As Integer = UBound(bytCompressed) + 10000
                        If intExpectedCompressedSize > 0 Then intNewCompressedSize = Math.Min(intNewCompressedSize, intExpectedCompressedSize - 1)
                        ReDim Preserve bytCompressed(intNewCompressedSize)
                    End If
                End If
                intBlockCount -= 1
                If intBlockCount = 0 Then
                    enmState = DecodeState.GetStartOfBlock
                    Return 2  ' Block handshake
                End If
                Return 0   ' Get more data

            Case DecodeState.GetChecksum
                ' Handle complete, partial, or oversize messages. If we just received a checksum, that indicates a completed
                ' actual message that matches the expected size (the checksum immediately follows the data). If we received an
                ' EOT (end of transmission) when we were not expecting all the data, then its a partial data and the EOT was
                ' sent prematurely as an abort.
                If intExpectedCompressedSize > 0 AndAlso intProgress <> intExpectedCompressedSize Then
                    Return -3  'This is a received message condition where the message is partial
                End If
                ReDim Preserve bytCompressed(intProgress - 1) 'Size to actual

                If blnDebugPartialMessages Then
                    Try
                        My.Computer.FileSystem.WriteAllBytes(strPartialsDirectory & CleanMID(MessageId) & ".full", bytCompressed, False)
                    Catch

                    End Try
                End If

                intCheckSum = (intCheckSum And &HFF) * -1
                intCheckSum = intCheckSum And &HFF
                If bytSingle = intCheckSum Then
                    Return 1  ' Checksum is correct
                End If
                Return -2  'Checksum fail

        End Select

        Return 0

    End Function

    Public Function TakeB2EnvelopeRepairLog() As String
        Dim strRepairLog As String = strB2EnvelopeRepairLog
        strB2EnvelopeRepairLog = ""
        Return strRepairLog
    End Function

    Private Shared Sub AppendB2EnvelopeRepair(ByRef strRepairLog As String, ByVal strRepair As String)
        If strRepairLog <> "" Then strRepairLog = strRepairLog & "; "
        strRepairLog = strRepairLog & strRepair
    End Sub

    Private Shared Function DecodeReceivedB2EnvelopeSubject(ByVal sbdSubjectBytes As StringBuilder, ByRef strRepairLog As String) As String
        ' The serialized MID/subject/offset envelope is B2 probe data before it is a human-facing
        ' subject string. It must remain 8-bit clean so that the declared header length can be
        ' validated before any attachment bytes begin. Attempt to decode UTF-8 subjects strictly,
        ' otherwise fall back to the ISO-8859-1 byte map already used by the legacy application.
        If sbdSubjectBytes Is Nothing OrElse sbdSubjectBytes.Length = 0 Then Return ""

        Dim bytSubject(sbdSubjectBytes.Length - 1) As Byte
        Dim blnHasUtf8Lead As Boolean = False
        For i As Integer = 0 To sbdSubjectBytes.Length - 1
            bytSubject(i) = CByte(AscW(sbdSubjectBytes(i)) And &HFF)
            If bytSubject(i) >= &H80 Then blnHasUtf8Lead = True
        Next

        Dim strDecoded As String = objISOEncoder.GetString(bytSubject)
        If blnHasUtf8Lead Then
            Try
                strDecoded = (New Text.UTF8Encoding(False, True)).GetString(bytSubject)
                AppendB2EnvelopeRepair(strRepairLog, "decoded a UTF-8 subject")
            Catch ex As Text.DecoderFallbackException
                ' Keep the ISO-8859-1 fallback above for non-UTF-8 legacy input.
            End Try
        End If

        ' .NET cannot give us the original legacy 8-bit byte for every Unicode character, and
        ' Windows forms use some C0 controls. Preserve representable characters, but neutralize
        ' characters the UI cannot render or use so Subject is always safe for later UI use.
        Dim sbdSafe As New StringBuilder()
        Dim blnReplacedUnrepresentable As Boolean = False
        For Each ch As Char In strDecoded
            Dim intChar As Integer = AscW(ch)
            If intChar = &HFFFD OrElse intChar > 255 Then
                sbdSafe.Append("?"c)
                blnReplacedUnrepresentable = True
            Else
                sbdSafe.Append(ch)
            End If
        Next

        If blnReplacedUnrepresentable Then AppendB2EnvelopeRepair(strRepairLog, "replaced an unrepresentable subject character")
        Return sbdSafe.ToString()
    End Function

    Private Sub StoreDataByte(ByVal bytSingle As Byte)
        If blnStorePartialMessages Then             ' Store the data
            If bytDataBlock Is Nothing OrElse intDataBlockBytes > UBound(bytDataBlock) Then
                ReDim Preserve bytDataBlock(intDataBlockBytes + 250)
            End If
            bytDataBlock(intDataBlockBytes) = bytSingle
            intDataBlockBytes += 1
        End If
    End Sub

    Public Function FlushDataBlock() As Boolean
        ' Write the data block to disk.
        ' This is called when a new connection begins from a remote station (indicting
        ' an abort of the last message download attempt). It is called after reception
        ' of a full data block. Return value = TRUE if successful, FALSE if not.
        Dim blnResult As Boolean = False
        If intDataBlockBytes = 0 Then Return True

        If intDataBlockBytes = intB2BlockSize And bytDataBlock.Length = intB2BlockSize And blnStorePartialMessages Then
            ' Occasionally calls come here to flush the data block after we received the checksum.
            ' Since this routine empties he datablock, it appears that it gets flushed a second time.
            ' This additional call found the datablock to be empty and returned badly.
            ' We will correct this chcek to be for the complete full datablock.
            ' This function now checks to see if the data block is a full datablock.
            Try
                My.Computer.FileSystem.WriteAllBytes(strPartialsDirectory & CleanMID(MessageId) & ".bin", bytDataBlock, True)
                blnResult = True
            Catch
                Exceptions("[FlushDataBlock 1]: " & Err.Description, True)
            End Try
        End If
        intDataBlockBytes = 0
        Return blnResult
    End Function

    Public Function InjectPartialMessage() As Boolean
        ' Prepend the contents of the data block and unflushed data to the incoming data to
        ' resume from a broken download. Return TRUE if successful, FALSE otherwise.
        If intInputOffset = 0 Then Return False

        ' If the confirmed size of the transfer is known, it's a protocol error to go
        ' beyond that size. If we detect that we went beyond that, return to the caller
        ' with error code FALSE.
        If intExpectedCompressedSize > 0 AndAlso intProgress + intInputOffset >= intExpectedCompressedSize Then
            Return False
        End If

        If intProgress + intInputOffset > bytCompressed.Length Then
            Dim intNewCompressedSize As Integer = intProgress + intInputOffset + 10000
            If intExpectedCompressedSize > 0 Then intNewCompressedSize = Math.Min(intNewCompressedSize, intExpectedCompressedSize)
            ReDim Preserve bytCompressed(intNewCompressedSize - 1)
        End If

        For i = 0 To intInputOffset - 1
            bytCompressed(intProgress) = bytPartialMessage(i)
            intProgress += 1
        Next
        enmState = DecodeState.GetStartOfBlock
        Return True
    End Function

    Private Shared Function TryParseNonNegativeB2Size(ByVal strValue As String, ByRef intSize As Integer) As Boolean
        intSize = 0
        If strValue Is Nothing Then Return False

        Dim lngSize As Integer = 0
        If Not Integer.TryParse(strValue.Trim(), lngSize) Then Return False
        If lngSize < 0 Then Return False

        intSize = lngSize
        Return True
    End Function

    Private Shared Function ValidateB2ContentLayout(ByVal bytMessage() As Byte, ByVal intBodyStart As Integer, ByVal intBodySize As Integer, ByVal lstAttachments As List(Of Message.FileAttach)) As Boolean
        ' Validate the CRLF-delimited layout before the message is accepted by the app,
        ' deep-cloned, persisted, or turned into a MIME message.
        If bytMessage Is Nothing OrElse intBodyStart < 0 OrElse intBodySize < 0 Then Return False

        Dim intMessageLength As Long = bytMessage.Length
        Dim intBodyEnd As Long = CLng(intBodyStart) + CLng(intBodySize)
        If intBodyEnd > intMessageLength Then Return False

        Dim intBoundary As Long = intBodyEnd
        For Each fa As Message.FileAttach In lstAttachments
            If fa.fileSize < 0 Then Return False
            If intBoundary + 2 > intMessageLength Then Return False
            If bytMessage(intBoundary) <> &HD OrElse bytMessage(intBoundary + 1) <> &HA Then Return False

            intBoundary += 2
            If fa.fileSize > intMessageLength - intBoundary Then Return False

            intBoundary += CLng(fa.fileSize)
        Next

        Return True
    End Function

    Private Shared Function NormalizeReceivedB2HeaderValue(ByVal strInput As String) As String
        ' Received B2 envelope fields are later joined into the generated RFC-822-like MIME
        ' header. Strip line/control characters during initial decoding so parsed user text
        ' cannot become a CRLF-delimited request header in the outbound HTTP POST.
        If strInput Is Nothing OrElse strInput = "" Then Return ""

        strInput = strInput.Replace(vbCrLf, " ")
        Dim sbd As New StringBuilder()
        For Each ch As Char In strInput
            Dim intChar As Integer = AscW(ch)
            If intChar <= 31 OrElse intChar = 127 Then
                sbd.Append(" "c)
            Else
                sbd.Append(ch)
            End If
        Next
        Return sbd.ToString()
    End Function

    Public Function B2DecodeMessage() As Boolean
        ' Decode the uncompressed bytes representing the headers and message.
        ' Intended to parse an uncompressed, properly formatted message with B2 headers plus
        ' message body. See the B2 reference documents for details of this format.
        Dim objAttachment As Attachment
        Try
            If UBound(bytCompressed) < 10 Then Return False       ' give up if received junk

            Dim intBytes As Integer
            Dim intDataSize As Integer
            Dim objFileInfo As Message.FileAttach
            Dim dicFiles As List(Of Message.FileAttach) = New List(Of Message.FileAttach)
            Dim strAssignedMid As String
            Dim blnMidParsed As Boolean = False
            Dim blnBodyParsed As Boolean = False

            intBytes = 0
            intDataSize = 0

            ' initialize message to a clean state before adding each part
            strAssignedMid = MessageId
            lstToAddresses.Clear()
            lstCcAddresses.Clear()
            SOLRITRAOriginator = ""
            SOLRITRADestination = ""
            SOLRITRAPath = ""
            Location = ""

            Precedence = ParseMessagePrecedence(Subject)
            Dim headerFound As Boolean = False
            While intBytes <= Math.Min(bytUncompressed.Length - 4, intMaxReceivedB2HeaderBytes - 1)

                ' Have we reached the end of header string?
                If bytUncompressed(intBytes) = 13 And bytUncompressed(intBytes + 1) = 10 _
                    And bytUncompressed(intBytes + 2) = 13 And bytUncompressed(intBytes + 3) = 10 Then
                    headerFound = True
                    Exit While
                End If
                intBytes += 1
            End While

            If Not headerFound Then
                ' we have a bad message (doesn't terminate header) ... reject
                Exceptions("[Message.B2DecodeMessage] Rejected message with an incomplete or oversized B2 header.", True)
                Return False
            End If

            Dim strAllHeaders() As String = objISOEncoder.GetString(bytUncompressed, 0, intBytes + 1).Split(New Char() {Chr(10)})
            If strAllHeaders.Length > intMaxReceivedB2HeaderLines Then
                Exceptions("[Message.B2DecodeMessage] Rejected message with too many B2 header lines.", True)
                Return False
            End If

            Dim vntElement As String
            For Each vntElement In strAllHeaders
                If vntElement.Length > intMaxReceivedB2HeaderLineLength Then
                    Exceptions("[Message.B2DecodeMessage] Rejected message with an oversized B2 header line.", True)
                    Return False
                End If

                Dim strHeaderFields() As String = vntElement.Split(New Char() {Chr(32)}, StringSplitOptions.RemoveEmptyEntries)
                If strHeaderFields.Length < 2 Then
                    Dim strRequiredHeader As String = vntElement.Trim().ToUpperInvariant()
                    If strRequiredHeader = "MID:" OrElse strRequiredHeader = "BODY:" OrElse strRequiredHeader = "FILE:" Then
                        Exceptions("[Message.B2DecodeMessage] Rejected malformed required B2 header line: " & strRequiredHeader, True)
                        Return False
                    End If
                    Exceptions("[Message.B2DecodeMessage] Ignored malformed optional or unknown B2 header line: " & strRequiredHeader, True)
                    Continue For
                End If

                strHeaderFields(0) = strHeaderFields(0).ToUpper.Trim
                strHeaderFields(1) = strHeaderFields(1).Trim

                Select Case strHeaderFields(0)
                    Case "DATE:"
                        Dim strDate As String = strHeaderFields(1)
                        strDate = Replace(strDate, ".", "/").Trim
                        strDate = Replace(strDate, "-", "/")
                        ' Remember that it could or would include hr:min:sec...
                        If strHeaderFields.Count >= 3 Then
                            strDate = strDate + " " + strHeaderFields(2).Trim
                            If strHeaderFields.Count >= 4 Then strDate = strDate + " " + strHeaderFields(3).Trim
                        End If
                        strDate = ReformatDate(strDate)
                        Try
                            MessageDate = CDate(strDate)
                        Catch
                            MessageDate = Date.UtcNow           ' assume the time has some bad data in it
                        End Try
                    Case "MID:"
                        Dim strReceivedMid As String = strHeaderFields(1).Trim()
                        If blnMidParsed OrElse Not IsValidMessageId(strReceivedMid) OrElse Not String.Equals(strReceivedMid, strAssignedMid, StringComparison.OrdinalIgnoreCase) Then
                            Exceptions("[Message.B2DecodeMessage] Rejected message whose MID header does not match its accepted proposal.", True)
                            Return False
                        End If
                        MessageId = strAssignedMid
                        blnMidParsed = True
                    Case "FROM:"
                        Sender = NormalizeReceivedB2HeaderValue(strHeaderFields(1))
                    Case "TO:"
                        If (lstToAddresses.Count + lstCcAddresses.Count) >= intMaxReceivedB2Addresses Then
                            Exceptions("[Message.B2DecodeMessage] Rejected message with too many destination addresses.", True)
                            Return False
                        End If
                        lstToAddresses.Add(NormalizeReceivedB2HeaderValue(strHeaderFields(1)))
                    Case "CC:"
                        If (lstToAddresses.Count + lstCcAddresses.Count) >= intMaxReceivedB2Addresses Then
                            Exceptions("[Message.B2DecodeMessage] Rejected message with too many destination addresses.", True)
                            Return False
                        End If
                        lstCcAddresses.Add(NormalizeReceivedB2HeaderValue(strHeaderFields(1)))
                    Case "BODY:"
                        If blnBodyParsed OrElse Not TryParseNonNegativeB2Size(strHeaderFields(1), intDataSize) Then
                            Exceptions("[Message.B2DecodeMessage] Rejected message with an invalid Body size.", True)
                            Return False
                        End If
                        blnBodyParsed = True
                    Case "MBO:"
                        Source = NormalizeReceivedB2HeaderValue(strHeaderFields(1))

                    Case "X-P2P:"
                        Dim blnPeerToPeer As Boolean = False
                        If Not Boolean.TryParse(strHeaderFields(1), blnPeerToPeer) Then
                            Exceptions("[Message.B2DecodeMessage] Ignored an invalid X-P2P value.", True)
                            blnPeerToPeer = False
                        End If
                        PeerToPeer = blnPeerToPeer
                    Case "X-SOLRITRA-Originator:"
                        SOLRITRAOriginator = NormalizeReceivedB2HeaderValue(strHeaderFields(1))
                    Case "X-SOLRITRA-Destination:"
                        SOLRITRADestination = NormalizeReceivedB2HeaderValue(strHeaderFields(1))
                    Case "X-SOLRITRA-Routing:"
                        RoutingFlag = NormalizeReceivedB2HeaderValue(strHeaderFields(1))
                    Case "X-SOLRITRA-Path:"
                        SOLRITRAPath = strHeaderFields(1)
                        For j = 2 To strHeaderFields.Count - 1
                            SOLRITRAPath = SOLRITRAPath + " " + strHeaderFields(j)
                        Next
                        SOLRITRAPath = RemoveControl(SOLRITRAPath)

                    Case "X-Location:"
                        Location = RemoveControl(vntElement.Substring(11))

                    Case "X-MessageServer:"
                        MessageServer = NormalizeReceivedB2HeaderValue(strHeaderFields(1)).Trim()

                    Case "FILE:"
                        ' This is an attachment!  get the size and the filename
                        If dicFiles.Count >= intMaxReceivedB2Attachments Then
                            Exceptions("[Message.B2DecodeMessage] Rejected message with too many attachments.", True)
                            Return False
                        End If

                        Dim intAttachmentSize As Integer = 0
                        If Not TryParseNonNegativeB2Size(strHeaderFields(1), intAttachmentSize) Then
                            Exceptions("[Message.B2DecodeMessage] Rejected message with an invalid File size.", True)
                            Return False
                        End If

                        Dim strFileName As String = ""
                        If strHeaderFields.Length >= 3 Then
                            strFileName = strHeaderFields(2)
                            For j = 3 To strHeaderFields.Length - 1
                                strFileName = strFileName + " " + strHeaderFields(j).Trim()
                            Next
                        End If
                        Dim strSafeFileName As String = SanitizeReceivedAttachmentFileName(strFileName)
                        If strSafeFileName <> strFileName.Trim() Then
                            Exceptions("[Message.B2DecodeMessage] Sanitized an unsafe received attachment file name.", True)
                        End If
                        objFileInfo = New Message.FileAttach(strSafeFileName, intAttachmentSize)
                        dicFiles.Add(objFileInfo)
                End Select

            Next
            If Not blnMidParsed OrElse Not blnBodyParsed Then
                Exceptions("[Message.B2DecodeMessage] Rejected message missing a required MID or Body header.", True)
                Return False
            End If
            intBytes += 4           ' Add size of <cr><lf><cr><lf>

            If Not ValidateB2ContentLayout(bytUncompressed, intBytes, intDataSize, dicFiles) Then
                Exceptions("[Message.B2DecodeMessage] Rejected message with invalid body or attachment boundaries.", True)
                Return False
            End If

            ' Now treat the Body of the message as a body-of-message data to avoid potential parsing errors
            ' inside tag objects.  Handled as a stream, we don't care what those bytes and chars are.
            Body = objISOEncoder.GetString(bytUncompressed, intBytes, intDataSize)

            If dicFiles.Count = 0 Then Return True          ' If no attachments, return the results so far

            Dim intOffset As Integer
            intOffset = intBytes + intDataSize
            For Each objFile As Message.FileAttach In dicFiles
                objAttachment.FileName = objFile.fileName
                If objFile.fileSize = 0 Then
                    ReDim objAttachment.Image(-1)
                Else
                    ReDim objAttachment.Image(objFile.fileSize - 1)
                End If
                intOffset += 2              ' skip the <cr><lf> separator at the start of the attachment
                For i As Integer = 0 To objFile.fileSize - 1
                    objAttachment.Image(i) = bytUncompressed(intOffset)
                    intOffset += 1
                Next
                Attachments.Add(objAttachment)
            Next

            Return True
        Catch ex As Exception
            Exceptions("[Message.B2DecodeMessage] " & ex.ToString, True)
            Return False
        End Try


    End Function

    Public Function ParseMessagePrecedence(ByVal strSubjectArg As String) As MessagePrecedence
        ' Given the subject line of a message, decode the beginning to get the message precedence
        Dim strSubject As String = CleanSpaces(strSubjectArg, False).ToUpper
        Dim retVal As MessagePrecedence = MessagePrecedence.enmRoutine

        If strSubject.Contains(" R/") Or strSubject.StartsWith("R/") Then
            retVal = MessagePrecedence.enmRoutine
        ElseIf strSubject.Contains(" P/") Or strSubject.StartsWith("P/") Then
            retVal = MessagePrecedence.enmPriority
        ElseIf strSubject.Contains(" M/") Or strSubject.StartsWith("M/") Then
            retVal = MessagePrecedence.enmMarsGram
        ElseIf strSubject.Contains(" O/") Or strSubject.StartsWith("O/") Then
            retVal = MessagePrecedence.enmImmediate
        ElseIf strSubject.Contains(" Z/") Or strSubject.StartsWith("Z/") Then
            retVal = MessagePrecedence.enmFlash
        End If

        Return retVal
    End Function

    Private Function B2FormatForFBBBinaryTransmission(ByVal intOffset As Integer) As Boolean
        ' Format the message for over-the-air transmission. This takes the compressed data and adds
        ' framing (block size, checksum, block counts and the like), then formats it to be transmitted.
        ' It will now contain the EOT and checksum...
        ' Input: offset is where we start to format the message
        ' Return value: TRUE if successful; otherwise FALSE
        ' NOTE: Most of the time (the offset = 0), this mehod just fomats the entire message.  The only
        '           time offset is anything other than zero is when we need to resume a broken message
        '           and we're only formatting what is left of the message that wasn't successfully transmitted
        '           the first time.  Hence, offset parameter is the offset of where we need to start
        '           formatting this message.
        Dim intBytesA As Integer            ' write position in bytFormatted
        Dim intBytesB As Integer            ' read position in bytCompressed
        Dim bytCheckSum As Integer
        Dim intBlocks As Integer
        Dim intLastBlockSize As Integer
        Dim intBytesInBlock As Integer
        Dim strStartOffset As String
        strStartOffset = intOffset.ToString
        intBlocks = ((UBound(bytCompressed) + 1 - intOffset) \ 250) + 1
        intLastBlockSize = ((UBound(bytCompressed) + 1 - intOffset) Mod 250)

        'To build the message...  We add the blocks to the array starting with the SOH through the subject to NUL

        Try
            intBytesB = intOffset

            ' First, place the header data into bytFormatted
            If intLastBlockSize = 0 Then
                ReDim bytFormatted(4 + Subject.Length + (intBlocks * 2) + strStartOffset.Length + (UBound(bytCompressed) - intOffset))
            Else
                ReDim bytFormatted(6 + Subject.Length + (intBlocks * 2) + strStartOffset.Length + ((UBound(bytCompressed) - intOffset)))
            End If
            If intOffset > 0 Then
                ReDim Preserve bytFormatted(bytFormatted.Length + 7)
            End If
            bytFormatted(intBytesA) = SOH    '0x01 'SOH 
            intBytesA += 1

            'Next is one byte to indicate subject length and include the offset length plus 2 bytes for the terminating nulls for
            'the subject and offset
            ' This code does not take into consideration the rare condition that the header + subject are more than 255 chars.
            bytFormatted(intBytesA) = CByte(Subject.Length + strStartOffset.Length + 2)    'subject length
            intBytesA += 1

            For Each ch As Char In Subject
                bytFormatted(intBytesA) = CByte(Asc(ch))  ' Add subject 
                intBytesA += 1
            Next

            bytFormatted(intBytesA) = NUL     'NUL
            intBytesA += 1

            For Each ch As Char In strStartOffset
                bytFormatted(intBytesA) = CByte(Asc(ch)) 'Add offset
                intBytesA += 1
            Next

            bytFormatted(intBytesA) = NUL     ' Terminate the offset
            intBytesA += 1

            If intOffset > 0 Then
                bytFormatted(intBytesA) = STX   'STX Indicates Compressed file length to follow
                intBytesA += 1
                bytFormatted(intBytesA) = 6     '6 = 4 Length, 2 CRC Compressed File Length
                intBytesA += 1

                For intBytesInBlock = 0 To 5
                    bytFormatted(intBytesA) = bytCompressed(intBytesInBlock)  ' Add 4 byte Compressed file length + 2 byte CRC
                    intBytesA += 1
                    bytCheckSum += CInt(bytCompressed(intBytesInBlock))
                    bytCheckSum = bytCheckSum And &HFF
                Next
            End If
        Catch ex As Exception
            Exceptions("[Message.B2FormatForBinaryTransmission A] " & ex.ToString, True)
            Return False
        End Try

        Try
            'now add the data blocks...
            Do
                'We now have the number of blocks to send in intBlocks
                '   We now count down to 0x01
                '   intBlocks - number of blocks, intLastBlockSize - last block length
                '   intBytesInBlocks = counter within block

                If intBlocks = 1 And intLastBlockSize = 0 Then
                    ' The data ended exactly on a block boundary, so there is no final partial block
                    intBlocks -= 1
                Else
                    bytFormatted(intBytesA) = STX   ' STX Indicates Data Blocks to Follow
                    intBytesA += 1

                    ' For each block, the leading byte is one of:
                    ' - the intB2BlockSize value, if there are additional blocks of full size,
                    ' - If last block, then the size of the last block 

                    Dim intBlockDataSize As Integer

                    If intBlocks > 1 Then
                        ' there are more blocks after this one
                        bytFormatted(intBytesA) = CByte(intB2BlockSize)
                        intBlockDataSize = intB2BlockSize - 1
                    Else
                        ' we reach this one if we are on the final block
                        bytFormatted(intBytesA) = CByte(intLastBlockSize)   'Indicates last block length
                        intBlockDataSize = intLastBlockSize - 1
                    End If
                    intBlocks -= 1
                    intBytesA += 1
                    For intBytesInBlock = 0 To intBlockDataSize
                        bytFormatted(intBytesA) = bytCompressed(intBytesB)
                        bytCheckSum += CInt(bytCompressed(intBytesB))
                        bytCheckSum = bytCheckSum And &HFF
                        intBytesA += 1
                        intBytesB += 1
                    Next

                End If
            Loop While intBlocks <> 0

            ' indicate end of transmission
            bytFormatted(intBytesA) = EOT       'End of transmission
            intBytesA += 1
            bytCheckSum = (bytCheckSum And &HFF) * -1
            bytCheckSum = bytCheckSum And &HFF
            bytFormatted(intBytesA) = CByte(bytCheckSum And &HFF)   ' Add checksum after the EOT
            If intBytesA = UBound(bytFormatted) Then Return True Else Return False
        Catch
            Exceptions("[Message.B2FormatForBinaryTransmission B] " & Err.Description, True)
            Return False
        End Try
    End Function

    Public Function B2Output(ByVal intOffset As Integer) As Byte()
        If B2FormatForFBBBinaryTransmission(intOffset) Then
            Return bytFormatted
        Else
            Dim bytErr(0) As Byte
            Return bytErr
        End If
    End Function


    Public Function B2Proposal() As String
        ' Return a string representing a standard B2 proposal to be sent to a remote system

        If MessageId.Length = 0 Then Return ""
        If Not B2AssembleMessage() Then Return ""
        Return "FC EM " & MessageId & " " & bytUncompressed.Length.ToString & " " & bytCompressed.Length.ToString & " 0"

    End Function

    Public ReadOnly Property CcAddresses() As List(Of String)
        Get
            Return lstCcAddresses
        End Get
    End Property

    Public Sub Close()
        ' Close a message

        lstToAddresses.Clear()
        lstToAddresses = Nothing

        lstCcAddresses.Clear()
        lstCcAddresses = Nothing

        Sender = Nothing

        Attachments.Clear()
        Attachments = Nothing

    End Sub

    Public Function Compress(ByVal blnCRC As Boolean) As Boolean
        ' Compress the message data using the B2 protocol. Returns true if successful (no error).
        Try
            SyncLock objCompressionLock         ' Prevent simultaneous access to the compression code which
                ' sets global variables that may stomp on each
                ' other if called from different threads.
                If blnDoCompression Then
                    Return Encode(bytUncompressed, bytCompressed, blnCRC) > 0
                Else
                    Return EncodeNoCompression(bytUncompressed, bytCompressed, blnCRC) > 0
                End If

            End SyncLock

        Catch ex As Exception
            Exceptions("[Message.Compress] " & ex.ToString, True)
            Return False
        End Try

    End Function

    Public ReadOnly Property CompressedSize() As Integer
        ' Return the compressed message size
        Get
            If bytCompressed.Length <= 1 Then B2AssembleMessage()
            Return bytCompressed.Length
        End Get
    End Property

    Public Property ExpectedCompressedSize() As Integer
        ' Compressed message size
        Get
            Return intExpectedCompressedSize
        End Get
        Set(ByVal value As Integer)
            intExpectedCompressedSize = value
        End Set
    End Property

    Public Function Decompress(ByVal blnCRC As Boolean) As Boolean
        Try
            SyncLock objCompressionLock         ' Prevent simultaneous access to the compression code which
                ' sets global variables than may stomp on each
                ' other if called from different threads.
                Return Decode(bytCompressed, bytUncompressed, blnCRC, intUncompressedSize) > 0
            End SyncLock

        Catch ex As Exception
            Exceptions("[Message.Decompress] " & ex.ToString, True)
            Return False
        End Try

    End Function

    Public Function DecompressNoCompression(ByVal blnCRC As Boolean) As Boolean
        Try
            SyncLock objCompressionLock         ' Prevent simultaneous access to the compression code which
                ' sets global variables than may stomp on each
                ' other if called from different threads.
                Return DecodeNoCompression(bytCompressed, bytUncompressed, blnCRC, intUncompressedSize) > 0
            End SyncLock

        Catch ex As Exception
            Exceptions("[Message.Decompress] " & ex.ToString, True)
            Return False
        End Try

    End Function

    Private Sub DecodeHeader()
        ' Decode the message header and populate the various message properties
        lstToAddresses.Clear()
        lstCcAddresses.Clear()

        Header = Header.Replace("," & vbCrLf & " ", ";")             ' handle multiple addresses on a continuation line
        Header = Header.Replace(vbLf, "")                 ' the DecodeMime procedure will leave linefeeds in the header and body; remove them
        Dim strLines() As String = Header.Split(New Char() {Chr(13)})

        For Each lncurrent As String In strLines
            If lncurrent.StartsWith("From:") Then
                Sender = ReformatAddress(Trim(lncurrent.Substring(5)))

            ElseIf lncurrent.StartsWith("Sender:") Then
                Sender = ReformatAddress(Trim(lncurrent.Substring(7)))

            ElseIf lncurrent.StartsWith("To:") Then
                lncurrent = Trim(lncurrent.Substring(3))
                Dim addresses() As String = lncurrent.Split(";"c)
                For Each address As String In addresses
                    lstToAddresses.Add(ReformatAddress(address))
                Next

            ElseIf lncurrent.StartsWith("Cc:") Then
                lncurrent = Trim(lncurrent.Substring(3))
                Dim addresses() As String = lncurrent.Split(";"c)
                For Each address As String In addresses
                    lstCcAddresses.Add(ReformatAddress(address))
                Next

            ElseIf lncurrent.StartsWith("Subject:") Then
                Subject = Trim(lncurrent.Substring(8))
                If Subject = "" Then Subject = "---"
                Precedence = ParseMessagePrecedence(Subject)

            ElseIf lncurrent.StartsWith("Date:") Then
                MessageDate = RFC822DateToDate(Trim(lncurrent.Substring(5)))

            ElseIf lncurrent.StartsWith("Message-ID:") Then
                MessageId = Trim(lncurrent.Substring(11)).ToUpper

            ElseIf lncurrent.StartsWith("X-Cancel:") Then
                Dim objExpirationDate As Date
                If Date.TryParse(Trim(lncurrent.Substring(9)), objExpirationDate) Then
                    ExpirationDate = objExpirationDate
                Else
                    Exceptions("[Message.DecodeHeader] Ignored an invalid X-Cancel value.", True)
                End If

            ElseIf lncurrent.StartsWith("X-Source:") Then
                Source = ReformatAddress(Trim(lncurrent.Substring(9)))

            ElseIf lncurrent.StartsWith("X-CMS:") Then
                CMSSite = Trim(lncurrent.Substring(6))

            ElseIf lncurrent.StartsWith("X-P2P:") Then
                Dim objPeerToPeer As Boolean
                If Boolean.TryParse(lncurrent.Substring(6).Trim(), objPeerToPeer) Then
                    PeerToPeer = objPeerToPeer
                Else
                    PeerToPeer = False
                    Exceptions("[Message.DecodeHeader] Ignored an invalid X-P2P value.", True)
                End If

            ElseIf lncurrent.StartsWith("X-AcknowledgeID:") Then
                AcknowledgeID = lncurrent.Substring(16).Trim()

            ElseIf lncurrent.StartsWith("X-Acknowledge:") Then
                AcknowledgeID = lncurrent.Substring(14).Trim()

            ElseIf lncurrent.StartsWith("X-SOLRITRA-Originator:") Then
                SOLRITRAOriginator = Trim(lncurrent.Substring(22))

            ElseIf lncurrent.StartsWith("X-SOLRITRA-Destination:") Then
                SOLRITRADestination = Trim(lncurrent.Substring(23))

            ElseIf lncurrent.StartsWith("X-SOLRITRA-Routing:") Then
                RoutingFlag = Trim(lncurrent.Substring(19))

            ElseIf lncurrent.StartsWith("X-SOLRITRA-Path:") Then
                SOLRITRAPath = Trim(RemoveControl(lncurrent.Substring(16)))

            ElseIf lncurrent.StartsWith("X-Location:") Then
                Location = RemoveControl(lncurrent.Substring(12))
                If Location.StartsWith("360") Then Location = ""

            ElseIf lncurrent.StartsWith("X-MessageServer:") Then
                MessageServer = Trim(lncurrent.Substring(16))

            End If


        Next lncurrent

    End Sub

    Private Sub ResetFieldsAfterMimeDecodeFailure(ByVal strOriginalMessageId As String)
        ' Restore the pre-decode state when Header, Body and attachments were already
        ' replaced but the resulting MIME metadata or representation is not trustworthy.
        Header = ""
        Body = ""
        Attachments.Clear()

        lstToAddresses.Clear()
        lstCcAddresses.Clear()
        Sender = ""
        Subject = ""
        Precedence = MessagePrecedence.enmRoutine
        MessageDate = Date.MinValue
        MessageId = strOriginalMessageId
        ExpirationDate = Date.MinValue
        Source = ""
        CMSSite = ""
        PeerToPeer = False
        AcknowledgeID = ""
        SOLRITRAOriginator = ""
        SOLRITRADestination = ""
        RoutingFlag = ""
        SOLRITRAPath = ""
        Location = ""
        MessageServer = ""
    End Sub

    Public Function DecodeMime() As Boolean
        ' Decode a MIME-coded message and extract the various message properties.
        ' Return TRUE for success; FALSE if unable to decode properly
        If Mime Is Nothing OrElse Mime = "" Then Return False

        Dim strOriginalMessageId As String = MessageId
        Dim objMimeDecoder As MimeDecoder = New MimeDecoder()
        Try
            If Not objMimeDecoder.DecodeMime(Mime) Then
                ResetFieldsAfterMimeDecodeFailure(strOriginalMessageId)
                objMimeDecoder.Close()
                objMimeDecoder = Nothing
                Return False
            End If

            Header = objMimeDecoder.Header
            Body = objMimeDecoder.Body

            Attachments.Clear()
            For Each objItem As Object In objMimeDecoder.AttachmentCollection
                Dim objAttachment As Attachment = DirectCast(objItem, Attachment)
                Me.Attachments.Add(objAttachment)
            Next

            DecodeHeader()

            objMimeDecoder.Close()
            objMimeDecoder = Nothing
            Return True

        Catch ex As Exception
            Exceptions("[Message.DecodeMime] " & ex.ToString, True)
            ResetFieldsAfterMimeDecodeFailure(strOriginalMessageId)
            objMimeDecoder.Close()
            objMimeDecoder = Nothing
            Return False
        End Try

    End Function

    Public Function DisplayFormat(Optional blnNoHeader As Boolean = False, Optional blnUTC As Boolean = False) As String
        ' Display the message.
        If Me Is Nothing Then Return ""
        Dim sbdTemp As New StringBuilder

        If Not blnNoHeader Then
            sbdTemp.Append("Message ID: " & MessageId & vbCrLf)
            If blnTimeLocal And Not blnUTC Then sbdTemp.Append("Date: " & FormatLocalDate(dttMessageDate) & "  (local)" & vbCrLf) _
            Else sbdTemp.Append("Date: " & FormatDate(dttMessageDate) & "  (UTC)" & vbCrLf)

            sbdTemp.Append("From: " & Sender & vbCrLf)
            sbdTemp.Append("To: ")
            If lstToAddresses.Count > 0 Then
                For Each strTo As String In lstToAddresses
                    sbdTemp.Append(strTo & "; ")
                Next
                sbdTemp.Remove(sbdTemp.Length - 2, 1)           ' remove last semicolon
            End If

            sbdTemp.Append(vbCrLf)

            If lstCcAddresses.Count > 0 Then
                sbdTemp.Append("Cc: ")
                For Each strCc As String In lstCcAddresses
                    sbdTemp.Append(strCc & "; ")
                Next
                sbdTemp.Remove(sbdTemp.Length - 2, 1)           ' remove last semicolon
                sbdTemp.Append(vbCrLf)
            End If

            sbdTemp.Append("Source: " & Source & vbCrLf)

            If DownloadServer <> "" Then sbdTemp.Append("Downloaded-from: " & DownloadServer & vbCrLf)
            If PeerToPeer Then sbdTemp.Append("P2P: True" & vbCrLf)
            If CMSSite IsNot Nothing AndAlso CMSSite.Trim() <> "" Then sbdTemp.Append("CMS Site: " & CMSSite & vbCrLf)
            If SOLRITRAOriginator IsNot Nothing AndAlso SOLRITRAOriginator.Trim() <> "" Then sbdTemp.Append("SOLRITRA Originator: " & SOLRITRAOriginator & vbCrLf)
            If SOLRITRADestination IsNot Nothing AndAlso SOLRITRADestination.Trim() <> "" Then sbdTemp.Append("SOLRITRA Destination: " & SOLRITRADestination & vbCrLf)
            If RoutingFlag IsNot Nothing Then
                If RoutingFlag.Trim = "R" Then
                    sbdTemp.Append("SOLRITRA Routing: Radio-only" & vbCrLf)
                ElseIf RoutingFlag.Trim = "L" Then
                    sbdTemp.Append("SOLRITRA Routing: Post Office" & vbCrLf)
                End If
            End If
            If SOLRITRAPath IsNot Nothing AndAlso SOLRITRAPath.Trim() <> "" Then sbdTemp.Append("SOLRITRA Path: " & SOLRITRAPath & vbCrLf)
            If Location IsNot Nothing AndAlso Location <> "" Then sbdTemp.Append("Location: " & Location & vbCrLf)

            sbdTemp.Append("Subject: " & Subject & vbCrLf & vbCrLf)
        End If

        ' Process body
        ' Display with Windows newlines.
        Dim sbdBody As New StringBuilder(Body.Length + 50)
        Dim previousCharWasCR = False

        ' Convert \r\n, \r and \n to \r\n
        For Each ch As Char In Body
            If CStr(ch) = vbCr Then
                previousCharWasCR = True
                sbdBody.AppendLine()
            Else
                If CStr(ch) = vbLf Then
                    If Not previousCharWasCR Then sbdBody.AppendLine()
                    previousCharWasCR = False
                Else
                    sbdBody.Append(ch)
                    previousCharWasCR = False
                End If
            End If
        Next

        sbdTemp.Append(sbdBody.ToString)
        Return sbdTemp.ToString
    End Function

    Private Shared Function NormalizeGeneratedMimeHeaderValue(ByVal strValue As String) As String
        ' Header values supplied by clients or parsed from B2 envelopes are later serialized into
        ' a line-oriented SOLRITRA request header. Normalize control characters to spaces without rejecting ordinary text.
        If String.IsNullOrEmpty(strValue) Then Return ""

        Dim sbdValue As New StringBuilder(strValue.Length)
        For Each chValue As Char In strValue
            If Char.IsControl(chValue) Then
                sbdValue.Append(" "c)
            Else
                sbdValue.Append(chValue)
            End If
        Next

        Return sbdValue.ToString()
    End Function

    Private Sub EncodeHeader()
        ' Encode the message header and populate the Header property.
        Dim sbdHeader As New StringBuilder
        Dim intIndex As Integer

        If IsDate(MessageDate) Then sbdHeader.Append("Date: " & DateToRFC822Date(MessageDate) & vbCrLf) Else _
            sbdHeader.Append("Date: " & DateToRFC822Date(Date.UtcNow) & vbCrLf)
        If Sender <> "" Then sbdHeader.Append("From: " & NormalizeGeneratedMimeHeaderValue(FormatAddressForMime(Sender)) & vbCrLf)
        If ReplyTo <> "" Then sbdHeader.Append("Reply-To: " & NormalizeGeneratedMimeHeaderValue(FormatAddressForMime(ReplyTo)) & vbCrLf)
        If Subject <> "" Then sbdHeader.Append("Subject: " & NormalizeGeneratedMimeHeaderValue(Subject) & vbCrLf)

        If lstToAddresses.Count = 0 Then
            ' Do not include the "To:" addresses in the header
        ElseIf lstToAddresses.Count = 1 Then
            ' If it's the only addressee, add it now...
            sbdHeader.Append("To: " & NormalizeGeneratedMimeHeaderValue(FormatAddressForMime(lstToAddresses(0))) & vbCrLf)
        Else
            For intIndex = 0 To lstToAddresses.Count - 1
                If intIndex = 0 Then
                    ' First one requires the To: and a comma
                    sbdHeader.Append("To: " & NormalizeGeneratedMimeHeaderValue(FormatAddressForMime(lstToAddresses(0))) & "," & vbCrLf)
                ElseIf intIndex = lstToAddresses.Count - 1 Then
                    ' Last one does not need a comma at the end
                    sbdHeader.Append(" " & NormalizeGeneratedMimeHeaderValue(FormatAddressForMime(lstToAddresses(intIndex))) & vbCrLf)
                Else
                    ' Interstitial lines have address and comma at end of line
                    sbdHeader.Append(" " & NormalizeGeneratedMimeHeaderValue(FormatAddressForMime(lstToAddresses(intIndex))) & "," & vbCrLf)
                End If
            Next
        End If

        If lstCcAddresses.Count = 0 Then
            ' Do not include the "Cc:" addresses in the header
        ElseIf lstCcAddresses.Count = 1 Then
            ' If it's the only addressee, add it now...
            sbdHeader.Append("Cc: " & NormalizeGeneratedMimeHeaderValue(FormatAddressForMime(lstCcAddresses(0))) & vbCrLf)
        Else
            For intIndex = 0 To lstCcAddresses.Count - 1
                If intIndex = 0 Then
                    ' First one requires the Cc: and a comma
                    sbdHeader.Append("Cc: " & NormalizeGeneratedMimeHeaderValue(FormatAddressForMime(lstCcAddresses(0))) & "," & vbCrLf)
                ElseIf intIndex = lstCcAddresses.Count - 1 Then
                    ' Last one does not need a comma at the end
                    sbdHeader.Append(" " & NormalizeGeneratedMimeHeaderValue(FormatAddressForMime(lstCcAddresses(intIndex))) & vbCrLf)
                Else
                    ' Interstitial lines have address and comma at end of line
                    sbdHeader.Append(" " & NormalizeGeneratedMimeHeaderValue(FormatAddressForMime(lstCcAddresses(intIndex))) & "," & vbCrLf)
                End If
            Next
        End If

        If MessageId <> "" Then sbdHeader.Append("Message-ID: " & NormalizeGeneratedMimeHeaderValue(MessageId) & vbCrLf)
        If AcknowledgeID <> "" Then sbdHeader.Append("X-Acknowledge: " & NormalizeGeneratedMimeHeaderValue(AcknowledgeID) & vbCrLf)
        If dttExpirationDate > dttMessageDate Then sbdHeader.Append("X-Cancel: " & FormatDate(dttExpirationDate) & vbCrLf)
        If CMSSite IsNot Nothing AndAlso CMSSite <> "" Then sbdHeader.Append("X-CMS: " & NormalizeGeneratedMimeHeaderValue(CMSSite) & vbCrLf)
        If Source <> "" Then sbdHeader.Append("X-Source: " & NormalizeGeneratedMimeHeaderValue(Source) & vbCrLf)
        If PeerToPeer Then sbdHeader.Append("X-P2P: True" & vbCrLf)
        If SOLRITRAOriginator IsNot Nothing AndAlso SOLRITRAOriginator.Trim() <> "" Then sbdHeader.Append("X-SOLRITRA-Originator: " & NormalizeGeneratedMimeHeaderValue(SOLRITRAOriginator) & vbCrLf)
        If SOLRITRADestination IsNot Nothing AndAlso SOLRITRADestination.Trim() <> "" Then sbdHeader.Append("X-SOLRITRA-Destination: " & NormalizeGeneratedMimeHeaderValue(SOLRITRADestination) & vbCrLf)

        ' preserve previously received routing/path data when exporting a decoded MIME message
        If RoutingFlag IsNot Nothing AndAlso RoutingFlag.Trim = "R" Then
            sbdHeader.Append("X-SOLRITRA-Routing: " & NormalizeGeneratedMimeHeaderValue(RoutingFlag) & vbCrLf)
        ElseIf RoutingFlag IsNot Nothing AndAlso RoutingFlag.Trim = "L" Then
            sbdHeader.Append("X-SOLRITRA-Routing: " & NormalizeGeneratedMimeHeaderValue(RoutingFlag) & vbCrLf)
        End If

        If SOLRITRAPath IsNot Nothing AndAlso SOLRITRAPath.Trim() <> "" Then sbdHeader.Append("X-SOLRITRA-Path: " & NormalizeGeneratedMimeHeaderValue(RemoveControl(SOLRITRAPath)) & vbCrLf)
        If Location IsNot Nothing AndAlso Location <> "" Then sbdHeader.Append("X-Location: " & NormalizeGeneratedMimeHeaderValue(Location) & vbCrLf)
        If MessageServer IsNot Nothing AndAlso MessageServer.Trim() <> "" Then sbdHeader.Append("X-MessageServer: " & NormalizeGeneratedMimeHeaderValue(MessageServer) & vbCrLf)
        Header = sbdHeader.ToString

        sbdHeader = Nothing

    End Sub

    Public Function EncodeMime() As Boolean
        ' Encode the message header + body into MIME format. Return TRUE if success.
        EncodeHeader()
        Dim objMimeEncoder As MimeEncoder = New MimeEncoder()
        objMimeEncoder.MessageId = MessageId
        objMimeEncoder.AddMessageBody(Body)
        objMimeEncoder.Header = Header
        objMimeEncoder.Attachments = Attachments

        If objMimeEncoder.EncodeMime() Then
            Mime = String.Copy(objMimeEncoder.Mime)
            objMimeEncoder.Close()
            objMimeEncoder = Nothing
            Return True
        Else
            objMimeEncoder.Close()
            objMimeEncoder = Nothing
            Return False
        End If

    End Function

    Public Property ExpirationDate() As Date
        ' Expiration date of the message
        Get
            Return dttExpirationDate
        End Get
        Set(ByVal value As Date)
            dttExpirationDate = value
        End Set
    End Property

    Private Function FormatAddressForMime(ByVal strAddress As String) As String
        ' Format a single address by appending "@tortatra.org" if no @ included in the call
        If strAddress.IndexOf("@"c) <> -1 Then Return strAddress
        Return strAddress & "@tortatra.org"
    End Function

    Public Function UsesReservedSystemIdentity() As Boolean
        ' These received identities are protocol-reserved and must never be treated as ordinary
        ' user mailboxes by an SOLRITRA/MPS that can retain emergency/system messages locally.
        Dim strNormalizedSender As String = NormalizeReservedSender(Sender)
        If strNormalizedSender = "SYSTEM" OrElse strNormalizedSender = "SERVICE" Then Return True

        Dim strNormalizedSource As String = (Source & "").Trim().ToUpperInvariant()
        If strNormalizedSource = "SYSTEM" OrElse strNormalizedSource = "SELSALOR" Then Return True

        Return False
    End Function

    Private Function NormalizeReservedSender(ByVal strSender As String) As String
        ' Sender strings may arrive in SOLRITRA/SMTP form. Normalize only for reserved-name detection
        ' without altering the business object's original Sender so replies can still choose the
        ' proper personal/auxiliary callsign later in the reply workflow.
        Dim strReserved As String = (strSender & "").Trim().ToUpperInvariant()
        If strReserved.StartsWith("SMTP:", StringComparison.Ordinal) Then strReserved = strReserved.Substring(5).Trim()
        If strReserved.EndsWith("@TORTATRA.ORG", StringComparison.Ordinal) Then strReserved = strReserved.Substring(0, strReserved.Length - 12).Trim()
        Return strReserved
    End Function

    Public ReadOnly Property FormattedSize() As Integer
        ' Size of the message when formatted for FBB binary/B2F transmission.
        Get
            If bytFormatted Is Nothing OrElse bytFormatted.Length = 0 Then
                B2AssembleMessage()
                B2FormatForFBBBinaryTransmission(0)
            End If
            Return bytFormatted.Length
        End Get
    End Property

    Public Function GetMessage(ByVal strMessageId As String) As Boolean
        ' Find the specified message in the global or local folder, and retrieve it
        ' from disk.
        ' Returns true if successful, false if not (or if the message is unreadable).

        ' Read the message MIME data into the Mime variable.
        Try
            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                Mime = My.Computer.FileSystem.ReadAllText(strGlobalMessagesDirectory & CleanMID(strMessageId) & ".mime")
            Else
                Mime = My.Computer.FileSystem.ReadAllText(strMessagesDirectory & CleanMID(strMessageId) & ".mime")
            End If
        Catch
            GetMessage = False
            Exit Function
        End Try

        MessageId = strMessageId
        If Not DecodeMime() Then Return False

        ' Get values from SQLite database
        RoutingFlag = objExpressDatabase.GetRoutingFlag(strMessageId)       ' It gets lost during MIME -> Message conversion
        PeerToPeer = objExpressDatabase.GetPeerToPeer(strMessageId)

        Return B2AssembleMessage()
    End Function

    Public Function IsOnlyAddressee(ByVal strCallsign As String) As Boolean
        ' Return true if this message has exactly one To: address and no Cc: addresses, and that
        ' the To: address matches the specified callsign.
        If lstCcAddresses.Count > 0 Then Return False
        If lstToAddresses.Count <> 1 Then Return False
        Return lstToAddresses(0) = strCallsign
    End Function

    Public Property MessageDate() As Date
        ' Date of the message as indicated by the sending station.
        ' Note: not all stations provide this! If a messages does not include a date,
        'Then the server (PMBO) fills in the date it received the message.
        Get
            Return dttMessageDate
        End Get
        Set(ByVal value As Date)
            dttMessageDate = value
        End Set
    End Property

    Public Sub New()
        MessageId = objMD5.GetNewRandomMid(strMyCallsign)
        Initialize()
    End Sub

    Public Sub New(ByVal strMessageId As String)
        MessageId = strMessageId
        Initialize()
    End Sub

    Private Sub Initialize()
        ' Initialize the message structure       
        enmState = DecodeState.GetStartOfHeader
        ReDim bytUncompressed(0)
        ReDim bytCompressed(0)
        intDataBlockBytes = 0
        lstToAddresses = New List(Of String)
        lstCcAddresses = New List(Of String)
        Sender = ""
        Subject = ""
        Header = ""
        Mime = ""
        Precedence = MessagePrecedence.enmRoutine
        ReplyTo = ""
        CMSSite = ""
        Source = ""
        Unread = True
        AcknowledgeID = ""
        SOLRITRAOriginator = ""
        SOLRITRADestination = ""
        RoutingFlag = ""
        SOLRITRAPath = ""
        Location = ""
        intUncompressedSize = 0
        intExpectedCompressedSize = 0
        Body = ""
        blnWritePartial = True
        PeerToPeer = False
        MessageServer = ""
        DownloadServer = ""
        ReceivedViaUnauthenticatedP2P = False
        Attachments = New List(Of Attachment)
    End Sub

    Public Function GetSenderForReply() As String
        ' Determine the appropriate sender to address a reply to this message
        If ToAddresses.Contains(strMyCallsign) OrElse ToAddresses.Contains(GetBaseCallsign(strMyCallsign)) Then Return strMyCallsign

        ' Check To: recipients for enabled Aux callsigns
        For Each strTo As String In ToAddresses
            For Each objItem In dicMyAuxCallsigns
                Dim objAuxCallsign As AuxCallsign = objItem.Value
                If objAuxCallsign.blnEnabled AndAlso strTo = objAuxCallsign.strCallsign Then Return strTo
            Next
        Next

        ' Couldn't find an enabled Aux To: recipient, so choose the default (General section)
        Dim strDefaultSender As String = objINIFile.GetString(CallsignAndQualifier(), "Default Sender", strMyCallsign)
        If strDefaultSender = "" Then strDefaultSender = strMyCallsign

        Return strDefaultSender
    End Function

    Private Function ReformatAddress(ByVal strAddress As String) As String
        ' Format addresses to standardize across platforms
        strAddress = strAddress.ToUpper
        If strAddress.StartsWith("SMTP:") Then strAddress = strAddress.Substring(5)
        strAddress = strAddress.Replace("@TORTATRA.ORG", "").Trim
        If strAddress.IndexOf("@"c) = -1 Then Return strAddress Else Return strAddress.ToLower
    End Function

    Private Sub ReformatMessageBody()
    End Sub

    Public Sub RemoveMessage()
        ' Delete the MIME of the message and the Message Records

        If objGlobalDatabase.IsGlobalMessage(MessageId) Then
            objGlobalDatabase.RemoveMessage(MessageId, False)
            ' Also remove the MIME file.
            If File.Exists(strGlobalMessagesDirectory & CleanMID(MessageId) & ".mime") Then
                Try
                    File.Delete(strGlobalMessagesDirectory & CleanMID(MessageId) & ".mime")
                Catch

                End Try

            End If
        Else
            objExpressDatabase.RemoveMessage(MessageId, False)
            ' Also remove the MIME file.
            If File.Exists(strMessagesDirectory & CleanMID(MessageId) & ".mime") Then
                Try
                    File.Delete(strMessagesDirectory & CleanMID(MessageId) & ".mime")
                Catch

                End Try

            End If
        End If


    End Sub

    Public ReadOnly Property ToAddresses() As List(Of String)
        Get
            Return lstToAddresses
        End Get
    End Property

    Public ReadOnly Property UncompressedSize() As Integer
        ' Return the uncompressed message size.
        Get
            If bytUncompressed.Length <= 1 Then B2AssembleMessage()
            Return bytUncompressed.Length
        End Get
    End Property

    Private Enum DecodeState
        GetStartOfHeader
        GetHeaderCount
        GetSubject
        GetOffset
        GetStartOfBlock
        GetBlockCount
        GetPartialHeaderBlock
        GetDataBlock
        GetChecksum
    End Enum
End Class
