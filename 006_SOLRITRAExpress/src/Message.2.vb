Option Compare Text

Imports System.Text
Imports System.IO

Public Class Message
    Public MessageId As String
    Public Body As String
    Public Header As String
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
    Public DownloadServer As String
    Public blnWritePartial As Boolean
    Public intUncompressedSize As Integer
    Private bytDataBlock As Byte() = New Byte(249) {}
    Public Forwarded As String
    Public Replied As String
    Public Acknowledged As String
    Public Attachment As String
    Public AttachmentsOpened As String
    Public Flags As Integer                                     ' Not used by SOLRITRA Express in suppot of the VB6 program
    Public Attachments As List(Of Attachment)

    Private Const NUL As Byte = 0                       ' Binary transfer control characters
    Private Const SOH As Byte = 1
    Private Const STX As Byte = 2
    Private Const EOT As Byte = 4

    Private lstCcAddresses As List(Of String)
    Private lstToAddresses As List(Of String)
    Private bytCompressed() As Byte
    Private bytFormatted() As Byte
    Private bytUncompressed() As Byte
    Private dttExpirationDate As Date = "00:00"
    Private dttMessageDate As Date = "00:00"

#Region "Binary message decoder branch"
    Private bytPartialMessage As Byte()
    Private enmState As DecodeState
    Private intProgress As Integer
    Private intDataBlockBytes As Integer
    Private intInputOffset As Integer
    Private intCheckSum As Integer
    Private blnPartialHeader As Boolean

    ' Load the partial message (if any) from disk, then return the number of bytes loaded
    Public Function SetInputPartialMessage() As Integer
        intInputOffset = 0
        Try
            If IsPlainFileName(MessageId) AndAlso File.Exists(strPartialsDirectory & MessageId & ".bin") Then
                bytPartialMessage = File.ReadAllBytes(strPartialsDirectory & MessageId & ".bin")
                intInputOffset = bytPartialMessage.Length
            End If
        Catch
        End Try

        If intInputOffset = 0 Then
            blnPartialHeader = False
        Else
            blnPartialHeader = True
        End If

        Return intInputOffset
    End Function

    Private Shared Function IsPlainFileName(ByVal strName As String) As Boolean
        ' Function IsPlainFileName: True if the name has no folder separators or other characters not allowed in a file name
        Return strName Is Nothing OrElse strName.IndexOfAny(Path.GetInvalidFileNameChars()) = -1
    End Function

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
#End Region

#Region "Address Functions"
    Public Sub AddAddress(strAddress As String, Optional blnCc As Boolean = False)
        ' Sub AddAddress: Deprecated function to add a valid callsign or email
        ' address to a message, ensures uppercase and strips leading SMTP: (if any)

        If strAddress.ToUpper.StartsWith("SMTP:") Then
            strAddress = strAddress.Substring(5)
        End If

        ' Make sure email addresses are lower case, all other addresses are upper case
        If strAddress.IndexOf("@") <> -1 Then
            strAddress = strAddress.ToLower.Trim
        Else
            strAddress = strAddress.ToUpper.Trim
        End If

        If Not blnCc Then
            lstToAddresses.Add(strAddress)
        Else
            lstCcAddresses.Add(strAddress)
        End If
    End Sub

#End Region

#Region "Binary message assembly"
    Public Function B2AssembleMessage() As Boolean
        ' Function B2AssembleMessage: Uses the info and body of this message
        ' to build a peer-to-peer Tortatra (B2) compliant format used for
        ' both peer-to-peer and for compression preparation.

        Dim buf As New StringBuilder
        buf.Append("MID: " & MessageId & vbCrLf)
        buf.Append("Date: " & FormatDate(dttMessageDate) & vbCrLf)
        buf.Append("Type: Private" & vbCrLf)
        buf.Append("From: " & Sender & vbCrLf)
        For Each addr As String In lstToAddresses
            buf.Append("To: " & addr & vbCrLf)
        Next

        For Each addr As String In lstCcAddresses
            buf.Append("Cc: " & addr & vbCrLf)
        Next

        Subject = objISOEncoder.GetString(objISOEncoder.GetBytes(Subject))
        buf.Append("Subject: " & Subject & vbCrLf)
        buf.Append("Mbo: " & Source & vbCrLf)

        If PeerToPeer Then buf.Append("X-P2P: True" & vbCrLf)

        If Location <> "" Then buf.Append("X-Location: " & Location & vbCrLf)
        Body = objISOEncoder.GetString(objISOEncoder.GetBytes(Body))
        buf.Append("Body: " & Body.Length.ToString & vbCrLf)

        For Each item In Attachments
            buf.Append("File: " & item.Image.Length.ToString & " " & item.FileName & vbCrLf)
        Next

        buf.Append(vbCrLf & Body)
        ReDim bytUncompressed(0)
        bytUncompressed = GetBytes(buf.ToString)

        If Attachments.Count > 0 Then
            Dim cnt1 As Integer = bytUncompressed.Length
            Dim cnt2 As Integer = bytUncompressed.Length + 1

            For Each item In Attachments
                cnt2 += 2 + item.Image.Length
            Next

            ReDim Preserve bytUncompressed(cnt2)

            For Each item In Attachments
                bytUncompressed(cnt1) = 13
                cnt1 += 1
                bytUncompressed(cnt1) = 10
                cnt1 += 1

                For Each b In item.Image
                    bytUncompressed(cnt1) = b
                    cnt1 += 1
                Next
            Next

            bytUncompressed(cnt1) = 13
            cnt1 += 1
            bytUncompressed(cnt1) = 10
        End If

        If Compress(True) = True Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function B2BinaryInput(ByVal bytSingle As Byte) As Integer
        Static strBuffer As New StringBuilder                               ' Text buffer
        Static intHeaderCount As Integer                                    ' Number of header bytes, not used but need to read the right #
        Static strCount As String                                           ' The character that contains the number of bytes in the body offset (we need to parse past).
        Static intCurrent As Integer                                        ' The count of the current data block
        Static intBlockSize As Integer = 130000                             ' Number of bytes to read (initially the largest message)

        ' NB: The preallocated compressed message buffer is only increased when needed.
        ' We handle the first allocation here. The buffer will not increase again, unless needed.

        ' Return Values:
        ' 0: Need more bytes
        ' 1: Message is ready to be parsed
        ' 2: Offset or data block accepted
        ' 3: Partial header block accepted
        ' -1: Non-fatal error, the message is discarded
        ' -2: Checksum error, the message is discarded

        Select Case enmState
            Case DecodeState.GetStartOfHeader
                If bytSingle = SOH Then
                    strBuffer.Length = 0
                    strCount = ""
                    intCheckSum = 0
                    intProgress = 0
                    ReDim bytCompressed(intBlockSize)                       ' Buffer sized for the largest messages
                    enmState = DecodeState.GetHeaderCount
                End If
            Case DecodeState.GetHeaderCount
                intHeaderCount = bytSingle
                enmState = DecodeState.GetSubject
            Case DecodeState.GetSubject
                If bytSingle = NUL Then
                    Subject = strBuffer.ToString
                    If Subject = "" Then Subject = "---"
                    enmState = DecodeState.GetOffset
                Else
                    strBuffer.Append(Chr(bytSingle))
                End If
            Case DecodeState.GetOffset
                If bytSingle = NUL Then
                    enmState = DecodeState.GetStartOfBlock
                    Return 2 ' Accept the message
                Else
                    strCount &= Chr(bytSingle)
                End If
            Case DecodeState.GetStartOfBlock
                If bytSingle = STX Then
                    enmState = DecodeState.GetBlockCount
                ElseIf bytSingle = EOT Then
                    enmState = DecodeState.GetChecksum
                Else
                    Exceptions("Error in received message stream. State=GetStartOfBlock. Expected STX or EOT, got: " & bytSingle.ToString("X2"), True)
                    Return -1                                               ' Reject the message
                End If
            Case DecodeState.GetBlockCount
                intCurrent = bytSingle
                If intCurrent = 0 Then intCurrent = 256
                If blnPartialHeader Then
                    enmState = DecodeState.GetPartialHeaderBlock
                    blnPartialHeader = False
                Else
                    enmState = DecodeState.GetDataBlock
                End If
            Case DecodeState.GetPartialHeaderBlock
                intCheckSum += bytSingle
                intCurrent -= 1
                If intCurrent = 0 Then
                    enmState = DecodeState.GetStartOfBlock
                    Return 3 ' Accept the partial message
                End If

            Case DecodeState.GetDataBlock
                bytCompressed(intProgress) = bytSingle
                intCheckSum += bytSingle
                intProgress += 1
                StoreDataByte(bytSingle)

                ' Since we don't know exactly how large the compressed message will be to allocate memory, we reserve a large buffer.
                ' If this proves to be too small, we increment the preallocated buffer. This
                ' save and restore is repeated until we reach the actual size
                If intProgress > UBound(bytCompressed) Then
                    intBlockSize += 10000
                    ReDim Preserve bytCompressed(intBlockSize)
                End If

                intCurrent -= 1
                If intCurrent = 0 Then
                    enmState = DecodeState.GetStartOfBlock
                    Return 2 ' Accept the message
                End If
            Case DecodeState.GetChecksum
                ReDim Preserve bytCompressed(intProgress - 1)                                               ' Chop off any extra memory
                If blnDebugPartialMessages AndAlso IsPlainFileName(MessageId) Then
                    Try
                        My.Computer.FileSystem.WriteAllBytes(strPartialsDirectory & MessageId & ".full", bytCompressed, False)
                    Catch
                    End Try
                End If
                intCheckSum = (intCheckSum And 255) * -1 And 255
                If bytSingle = intCheckSum Then
                    Return 1 ' Message is ready for parsing
                Else
                    Return -2 ' Check sum error
                End If
        End Select

        Return 0 ' Need more bytes to continue
    End Function

    Private Sub StoreDataByte(ByVal bytSingle As Byte)
        ' Sub StoreDataByte: Checks to see if we're storing a partial message, writes one byte
        ' to the buffer, writes block to disk if needed
        If Not blnStorePartialMessages Then Exit Sub
        If bytDataBlock Is Nothing OrElse intDataBlockBytes > UBound(bytDataBlock) Then ReDim Preserve bytDataBlock(intDataBlockBytes + 250)
        bytDataBlock(intDataBlockBytes) = bytSingle
        intDataBlockBytes += 1
    End Sub

    Public Function FlushDataBlock() As Boolean
        ' Function FlushDataBlock: Writes block to disk and returns true if opertaion
        ' completed successfully; else returns false.

        Dim blnSuccess As Boolean = False
        If intDataBlockBytes = 0 Then
            blnSuccess = True
        Else
            If intDataBlockBytes = intB2BlockSize And bytDataBlock.Length = intB2BlockSize And blnStorePartialMessages AndAlso IsPlainFileName(MessageId) Then
                Try
                    My.Computer.FileSystem.WriteAllBytes(strPartialsDirectory & MessageId & ".bin", bytDataBlock, True)
                    blnSuccess = True
                Catch
                    Exceptions("[FlushDataBlock 1]: " & Err.Description, True)
                End Try
            End If
            intDataBlockBytes = 0
        End If
        Return blnSuccess
    End Function

    Public Function InjectPartialMessage() As Boolean
        ' Function InjectPartialMessage: Inserts the partial message
        ' into the compressed buffer. The state is set to GetStartOfBlock

        If intInputOffset = 0 Then Return False
        If intProgress + intInputOffset >= UBound(bytCompressed) Then
            Dim intNewSize As Integer = UBound(bytCompressed) + intInputOffset + 10000 ' New upper bounds
            ReDim Preserve bytCompressed(intNewSize)
        End If
        For i = 0 To intInputOffset - 1
            bytCompressed(intProgress) = bytPartialMessage(i)
            intProgress += 1
        Next i
        enmState = DecodeState.GetStartOfBlock
        Return True
    End Function
#End Region

    Public Function B2DecodeMessage() As Boolean
        ' Function B2DecodeMessage: Coverts the binary received message (stored in bytUncompressed)
        ' to header variables and the body variable
        Try
            If UBound(bytCompressed) < 10 Then Return False                         ' There must be at least 10 bytes in a message

            ' Initialize
            Dim cnt As Integer = 0
            Dim lngBodyLength As Integer = 0
            Dim lstAttach As New List(Of FileAttach)
            lstToAddresses.Clear()
            lstCcAddresses.Clear()

            ' Clear the SOLRITRA header fields
            SOLRITRAOriginator = ""
            SOLRITRADestination = ""
            SOLRITRAPath = ""
            Location = ""

            ' Parse the message precedence
            Precedence = ParseMessagePrecedence(Subject)

            ' Find the header
            Do While cnt < bytUncompressed.Length - 5
                If bytUncompressed(cnt) = 13 And
                        bytUncompressed(cnt + 1) = 10 And
                        bytUncompressed(cnt + 2) = 13 And
                        bytUncompressed(cnt + 3) = 10 Then
                    Exit Do
                End If
                cnt += 1
            Loop

            Dim strLines() As String = objISOEncoder.GetString(bytUncompressed, 0, cnt + 1).Split(CChar(vbLf))

            ' Parse the header
            For Each strLine As String In strLines
                Dim arrLine() As String = strLine.Split(CChar(" "))
                arrLine(0) = arrLine(0).ToUpper.Trim
                arrLine(1) = arrLine(1).Trim

                Select Case arrLine(0)
                    Case "DATE:"
                        ' sample:  2016/02/13 18:50
                        Dim strTemp As String = arrLine(1)
                        strTemp = Replace(strTemp, ".", "/").Trim
                        strTemp = Replace(strTemp, "-", "/")

                        ' Append the time and the UTC label of a full NTP date:  2005/08/16 07:19:07 UTC
                        If arrLine.Count >= 3 Then
                            strTemp &= " " & arrLine(2).Trim
                            If arrLine.Count >= 4 Then strTemp &= " " & arrLine(3).Trim     ' Labeled, but UTC
                        End If
                        strTemp = ReformatDate(strTemp)
                        Try
                            MessageDate = CDate(strTemp)
                        Catch
                            MessageDate = Date.UtcNow
                        End Try

                    Case "MID:" : MessageId = arrLine(1)
                    Case "FROM:" : Sender = arrLine(1)
                    Case "TO:" : lstToAddresses.Add(arrLine(1))
                    Case "CC:" : lstCcAddresses.Add(arrLine(1))
                    Case "BODY:" : lngBodyLength = CInt(arrLine(1))
                    Case "MBO:" : Source = arrLine(1)
                    Case "X-P2P:" : PeerToPeer = CBool(arrLine(1))
                    Case "X-SOLRITRA-Originator:" : SOLRITRAOriginator = arrLine(1)
                    Case "X-SOLRITRA-Destination:" : SOLRITRADestination = arrLine(1)
                    Case "X-SOLRITRA-Routing:" : RoutingFlag = arrLine(1)
                    Case "X-SOLRITRA-Path:"
                        SOLRITRAPath = arrLine(1)
                        For i = 2 To arrLine.Count - 1
                            SOLRITRAPath &= " " & arrLine(i)
                        Next
                        SOLRITRAPath = RemoveControl(SOLRITRAPath)
                    ' End B2 Message Standards
                    Case "X-Location:"
                        Location = RemoveControl(strLine.Substring(11))
                    Case "X-MessageServer:"
                        MessageServer = arrLine(1).Trim                                     ' SOLRITRA Relay originating CMS message server

                    Case "FILE:"
                        ' Handle filenames with embedded spaces: Eg: File: 4453 Flower Market.jpg
                        For i = 3 To arrLine.Length - 1
                            arrLine(2) &= " " & arrLine(i).Trim
                        Next
                        lstAttach.Add(New FileAttach(arrLine(2).Trim, CInt(arrLine(1))))
                End Select
            Next

            cnt += 4

            ' Parse the body
            Body = objISOEncoder.GetString(bytUncompressed, cnt, lngBodyLength)

            If lstAttach.Count = 0 Then                                 ' No attachments
                Return True
            End If

            ' Parse the attachments
            Dim intOffset As Integer = cnt + lngBodyLength              ' Start of the attachements after the end of the body

            For Each item As FileAttach In lstAttach
                Dim entry As Attachment
                entry.FileName = item.fileName
                ReDim entry.Image(item.fileSize - 1)
                intOffset += 2                                          ' Skip the CRLF ahead of each attachment
                For i = 0 To item.fileSize - 1
                    entry.Image(i) = bytUncompressed(intOffset)
                    intOffset += 1
                Next
                Attachments.Add(entry)
            Next

            Return True
        Catch ex As Exception
            Exceptions("[Message.B2DecodeMessage] " & ex.ToString, True)
            If IsPlainFileName(MessageId) Then
                IO.File.WriteAllBytes(strLogsDirectory & MessageId & ".Bin", bytUncompressed)
            End If
            Return False
        End Try
    End Function

    Public Class FileAttach                            ' Used for parsing File: headers
        Public fileName As String
        Public fileSize As Integer

        Public Sub New(ByVal n As String, ByVal s As Integer)
            fileName = n
            fileSize = s
        End Sub
    End Class

    Private Function ParseMessagePrecedence(ByVal strSubjectArg As String) As MessagePrecedence
        ' Function ParseMessagePrecedence: Parses the message precedence from the subject header
        Dim strSubject As String = CleanSpaces(strSubjectArg, False).ToUpper
        Dim enmP As MessagePrecedence = MessagePrecedence.enmRoutine
        If strSubject.Contains(" R/") Or strSubject.StartsWith("R/") Then
            enmP = MessagePrecedence.enmRoutine
        ElseIf strSubject.Contains(" P/") Or strSubject.StartsWith("P/") Then
            enmP = MessagePrecedence.enmPriority
        ElseIf strSubject.Contains(" M/") Or strSubject.StartsWith("M/") Then
            enmP = MessagePrecedence.enmMarsGram
        ElseIf strSubject.Contains(" O/") Or strSubject.StartsWith("O/") Then
            enmP = MessagePrecedence.enmImmediate
        ElseIf strSubject.Contains(" Z/") Or strSubject.StartsWith("Z/") Then
            enmP = MessagePrecedence.enmFlash
        End If

        Return enmP
    End Function

    Private Function B2FormatForFBBBinaryTransmission(ByVal intOffset As Integer) As Boolean
        ' Function B2FormatForFBBBinaryTransmission: Copies the current message to a
        ' FBB-compatible binary format for transmission (stored in bytFormatted)

        ' intOffset is the number of compressed bytes previously sent. A normal message would have
        ' an intOffset == 0. If there is a partial message, intOffset points to the first byte not
        ' previously sent.

        ' This technique allows significantly shorter message that are not ACK'ed by the other station
        ' due to the mistuned frequencies. The protocol simply trims off the bytes already received by
        ' the other station (previous message to the same station with the same Mid)

        Dim i, cnt As Integer
        Dim intChecksum As Integer

        ' Figure out how many full and partial data blocks we have
        Dim intFullBlocks As Integer = (UBound(bytCompressed) + 1 - intOffset) \ 250 + 1
        Dim intPartialBytes As Integer = (UBound(bytCompressed) + 1 - intOffset) Mod 250
        Dim intStart As Integer
        Dim strOffset As String = intOffset.ToString

        Try
            ' Calculate the length of the message for memory allocation (and make space for the offset)
            intStart = intOffset
            Dim intLength As Integer
            If intPartialBytes <> 0 Then
                intLength = 6 + Subject.Length + intFullBlocks * 2 + strOffset.Length + UBound(bytCompressed) - intOffset
            Else
                intLength = 4 + Subject.Length + intFullBlocks * 2 + strOffset.Length + UBound(bytCompressed) - intOffset
            End If

            If intOffset > 0 Then                       ' If this is a partial message, add 8 bytes for the PM
                intLength += 8
            End If

            ReDim bytFormatted(intLength)

            ' Add the header
            bytFormatted(cnt) = SOH
            cnt += 1
            bytFormatted(cnt) = Subject.Length + strOffset.Length + 2
            cnt += 1
            For Each c As Char In Subject
                bytFormatted(cnt) = Asc(c)
                cnt += 1
            Next
            bytFormatted(cnt) = NUL
            cnt += 1

            For Each c As Char In strOffset
                bytFormatted(cnt) = Asc(c)
                cnt += 1
            Next
            bytFormatted(cnt) = NUL
            cnt += 1

            ' Write a partial message, if requested
            If intOffset > 0 Then
                bytFormatted(cnt) = 2                                   ' STX
                cnt += 1
                bytFormatted(cnt) = 6                                   ' Six binary bytes (two hex pairs) sequence # of this partial message
                cnt += 1

                For i = 0 To 5
                    bytFormatted(cnt) = bytCompressed(i)
                    cnt += 1
                    intChecksum += bytCompressed(i)
                Next
            End If

        Catch ex As Exception
            Exceptions("[Message.B2FormatForBinaryTransmission A] " & ex.ToString, True)
            Return False
        End Try

        ' Assemble the data blocks
        Try
            Do
                ' Skip the partial message from the beginning, if needed
                If intFullBlocks = 1 And intPartialBytes = 0 Then
                    intFullBlocks -= 1
                Else
                    ' Create a data block
                    bytFormatted(cnt) = 2           ' STX
                    cnt += 1
                    Dim intLimit As Integer
                    If intFullBlocks > 1 Then
                        bytFormatted(cnt) = intB2BlockSize
                        intLimit = intB2BlockSize - 1
                    Else
                        bytFormatted(cnt) = intPartialBytes
                        intLimit = intPartialBytes - 1
                    End If
                    intFullBlocks -= 1
                    cnt += 1
                    For i = 0 To intLimit
                        bytFormatted(cnt) = bytCompressed(intStart)
                        intChecksum += bytCompressed(intStart)
                        cnt += 1
                        intStart += 1
                    Next
                End If
            Loop Until intFullBlocks = 0

            bytFormatted(cnt) = EOT
            cnt += 1
            bytFormatted(cnt) = (intChecksum And 255) * -1 And 255

            If cnt = UBound(bytFormatted) Then
                Return True
            Else
                Return False
            End If
        Catch
            Exceptions("[Message.B2FormatForBinaryTransmission B] " & Err.Description, True)
            Return False
        End Try
    End Function

    Public Function B2Output(ByVal intOffset As Integer) As Byte()
        ' Function B2Output: Returns the binary output used for transmit
        ' in the FBB binary protocol.
        If B2FormatForFBBBinaryTransmission(intOffset) Then
            Return bytFormatted
        Else
            ReDim bytFormatted(0)
            Return bytFormatted

        End If
    End Function

    Public Function B2Proposal() As String
        ' Function B2Proposal: returns a standard size proposal frame for the current message

        ' Sample proposals: FC EM NWJVKYGLUUAC 85 171 0, FC EM XRHYZPSOBZMY 242 441 0

        If MessageId.Length = 0 OrElse B2AssembleMessage() = False Then
            Return ""
        End If
        Return "FC EM " & MessageId & " " & bytUncompressed.Length.ToString & " " & bytCompressed.Length.ToString & " 0"
    End Function

    Public ReadOnly Property CcAddresses() As List(Of String)
        Get
            Return lstCcAddresses
        End Get
    End Property

    Public Sub Close()
        ' Sub Close: Closes the class, clears all variables and sets lists to nothing
        lstToAddresses.Clear()
        lstToAddresses = Nothing
        lstCcAddresses.Clear()
        lstCcAddresses = Nothing
        Sender = Nothing
        Attachments.Clear()
        Attachments = Nothing
    End Sub

    Public Function Compress(ByVal blnCRC As Boolean) As Boolean
        ' Function Compress: Compresses the uncompressed message array into the compressed array.
        ' Returns True if the operation was successful
        Try
            SyncLock objCompressionLock                                                 ' Only one thread can compress/decompress at a time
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

    Public ReadOnly Property CompressedSize() As Integer                                ' Compresses the message, if needed and returns the size
        Get
            If bytCompressed.Length <= 1 Then
                B2AssembleMessage()
            End If
            Return bytCompressed.Length
        End Get
    End Property

    Public Function Decompress(ByVal blnCRC As Boolean) As Boolean
        ' Function Decompress: Decompresses the compressed message array into the uncompressed array
        ' and sets intUncompressedSize. Returns True if the operation was successful
        Try
            SyncLock objCompressionLock                                                ' Only one thread can compress/decompress at a time
                Return Decode(bytCompressed, bytUncompressed, blnCRC, intUncompressedSize) > 0
            End SyncLock
        Catch ex As Exception
            Exceptions("[Message.Decompress] " & ex.ToString, True)
            Return False
        End Try
    End Function

    Public Function DecompressNoCompression(ByVal blnCRC As Boolean) As Boolean
        ' Function DecompressNoCompression: Copies the uncompressed-format message array into the uncompressed array
        ' and sets intUncompressedSize. Returns True if the operation was successful
        Try
            SyncLock objCompressionLock                                                ' Only one thread can compress/decompress at a time
                Return DecodeNoCompression(bytCompressed, bytUncompressed, blnCRC, intUncompressedSize) > 0
            End SyncLock
        Catch ex As Exception
            Exceptions("[Message.Decompress] " & ex.ToString, True)
            Return False
        End Try
    End Function

    Private Sub DecodeHeader()
        ' Sub DecodeHeader: Parses the message header and sets the header variables
        ' Notes: Handles both To: and Date: headers

        lstToAddresses.Clear()
        lstCcAddresses.Clear()

        Header = Header.Replace("," & vbCrLf & " ", ";")  ' Header is formed from Mime.Headers
        Header = Header.Replace(vbLf, "")       ' Technically illegal, but we may see a linefeed if processing a stored message
        Dim strArray() As String = Header.Split(CChar(vbCrLf))

        For Each strLine As String In strArray
            If strLine.StartsWith("From:") Then
                Sender = ReformatAddress(Trim(strLine.Substring(5)))
            ElseIf strLine.StartsWith("Sender:") Then
                Sender = ReformatAddress(Trim(strLine.Substring(7)))
            ElseIf strLine.StartsWith("To:") Then
                strLine = Trim(strLine.Substring(3))
                Dim splt() As String = strLine.Split(";"c)
                For Each item As String In splt
                    lstToAddresses.Add(ReformatAddress(item))
                Next
            ElseIf strLine.StartsWith("Cc:") Then
                strLine = Trim(strLine.Substring(3))
                Dim splt() As String = strLine.Split(";"c)
                For Each item As String In splt
                    lstCcAddresses.Add(ReformatAddress(item))
                Next
            ElseIf strLine.StartsWith("Subject:") Then
                Subject = Trim(strLine.Substring(8))
                If Subject = "" Then Subject = "---"
                Precedence = ParseMessagePrecedence(Subject)
            ElseIf strLine.StartsWith("Date:") Then
                MessageDate = RFC822DateToDate(Trim(strLine.Substring(5)))
            ElseIf strLine.StartsWith("Message-ID:") Then
                MessageId = Trim(strLine.Substring(11)).ToUpper
            ElseIf strLine.StartsWith("X-Cancel:") Then
                ExpirationDate = CDate(Trim(strLine.Substring(9)))
            ElseIf strLine.StartsWith("X-Source:") Then
                Source = ReformatAddress(Trim(strLine.Substring(9)))
            ElseIf strLine.StartsWith("X-CMS:") Then
                CMSSite = Trim(strLine.Substring(6))
            ElseIf strLine.StartsWith("X-P2P:") Then
                PeerToPeer = CBool(strLine.Substring(6).Trim)
            ElseIf strLine.StartsWith("X-AcknowledgeID:") Then
                AcknowledgeID = strLine.Substring(16).Trim
            ElseIf strLine.StartsWith("X-Acknowledge:") Then
                AcknowledgeID = strLine.Substring(14).Trim
            ElseIf strLine.StartsWith("X-SOLRITRA-Originator:") Then
                SOLRITRAOriginator = Trim(strLine.Substring(17))
            ElseIf strLine.StartsWith("X-SOLRITRA-Destination:") Then
                SOLRITRADestination = Trim(strLine.Substring(18))
            ElseIf strLine.StartsWith("X-SOLRITRA-Routing:") Then
                RoutingFlag = Trim(strLine.Substring(14))
            ElseIf strLine.StartsWith("X-SOLRITRA-Path:") Then
                SOLRITRAPath = Trim(RemoveControl(strLine.Substring(11)))
            ElseIf strLine.StartsWith("X-Location:") Then
                Location = RemoveControl(strLine.Substring(12))
                If Location.StartsWith("360") Then Location = ""               ' Non-reporting ARDs
            ElseIf strLine.StartsWith("X-MessageServer:") Then
                MessageServer = Trim(strLine.Substring(16))
            End If
        Next
    End Sub

    Public Function DecodeMime() As Boolean
        ' Function DecodeMime: Decodes a string containing a MIME structure into the header and body strings.
        ' Originally stored and decoded in .eml RFC5322 format, subsequent versions uses Base-64 encoding

        ' This function is called directly by objects that have already retrieved the MIME from storage, networking, etc

        If Mime IsNot Nothing AndAlso Mime <> "" Then
            Dim mimedec As New SOLRITRA_Express.MimeDecoder
            Try
                Dim blnErr As Boolean = mimedec.DecodeMime(Mime)
                If blnErr Then
                    Header = mimedec.Header
                    Body = mimedec.Body
                    Attachments.Clear()
                    For Each item In mimedec.AttachmentCollection
                        Dim at As Attachment = CType(item, Attachment)
                        Attachments.Add(at)
                    Next
                    DecodeHeader()
                End If
                mimedec.Close()
                mimedec = Nothing
                Return blnErr
            Catch
                mimedec.Close()
                mimedec = Nothing
                Return False
            End Try
        Else
            Return False
        End If
    End Function

    Public Function DisplayFormat(Optional ByVal blnNoHeader As Boolean = False,
                                  Optional ByVal blnUTC As Boolean = False) As String
        ' Function DisplayFormat: Returns a message body in a form suitable for display
        If Me Is Nothing Then
            Return ""
        End If
        Dim buf As New StringBuilder

        If blnNoHeader = False Then
            buf.Append("Message ID: " & MessageId & vbCrLf)
            If blnTimeLocal And blnUTC = False Then
                buf.Append("Date: " & FormatLocalDate(dttMessageDate) & "  (local)" & vbCrLf)
            Else
                buf.Append("Date: " & FormatDate(dttMessageDate) & "  (UTC)" & vbCrLf)
            End If

            buf.Append("From: " & Sender & vbCrLf)
            buf.Append("To: ")
            If lstToAddresses.Count > 0 Then
                For Each item As String In lstToAddresses
                    buf.Append(item & "; ")
                Next
                buf.Remove(buf.Length - 2, 1)
            End If
            buf.Append(vbCrLf)
            If lstCcAddresses.Count > 0 Then
                buf.Append("Cc: ")
                For Each item As String In lstCcAddresses
                    buf.Append(item & "; ")
                Next
                buf.Remove(buf.Length - 2, 1)
                buf.Append(vbCrLf)
            End If
            buf.Append("Source: " & Source & vbCrLf)

            If DownloadServer <> "" Then
                buf.Append("Downloaded-from: " & DownloadServer & vbCrLf)
            End If

            If PeerToPeer Then buf.Append("P2P: True" & vbCrLf)     ' P2P indicator
            If CMSSite IsNot Nothing AndAlso CMSSite.Trim <> "" Then
                buf.Append("CMS Site: " & CMSSite & vbCrLf)
            End If

            If SOLRITRAOriginator IsNot Nothing AndAlso SOLRITRAOriginator.Trim <> "" Then
                buf.Append("SOLRITRA Originator: " & SOLRITRAOriginator & vbCrLf)
            End If
            If SOLRITRADestination IsNot Nothing AndAlso SOLRITRADestination.Trim <> "" Then
                buf.Append("SOLRITRA Destination: " & SOLRITRADestination & vbCrLf)
            End If
            If RoutingFlag IsNot Nothing AndAlso RoutingFlag.Trim = "R" Then
                buf.Append("SOLRITRA Routing: Radio-only" & vbCrLf)
            End If
            If SOLRITRAPath IsNot Nothing AndAlso SOLRITRAPath.Trim <> "" Then
                buf.Append("SOLRITRA Path: " & SOLRITRAPath & vbCrLf)
            End If

            If Location IsNot Nothing AndAlso Location <> "" Then
                buf.Append("Location: " & Location & vbCrLf)
            End If

            buf.Append("Subject: " & Subject & vbCrLf & vbCrLf)
        End If

        Dim bd As New StringBuilder(Body.Length + 50)
        Dim blnLastCrLf As Boolean = False
        For Each c As Char In Body
            If c = vbCr Then
                blnLastCrLf = True
                bd.AppendLine()
            ElseIf c = vbLf Then
                If blnLastCrLf = False Then bd.AppendLine()
                blnLastCrLf = False
            Else
                bd.Append(c)
                blnLastCrLf = False
            End If
        Next
        buf.Append(bd.ToString)
        Return buf.ToString
    End Function

    Private Sub EncodeHeader()
        ' Sub EncodeHeader: Encodes the message fields into the header string

        ' Note if you change or delete this sub, you may need either B2AssembleMessage 
        ' or the "To:" header encode to add commas for the second and subsequent addressee

        Dim j As Integer
        Dim strBuilder As New StringBuilder

        If IsDate(MessageDate) Then
            strBuilder.Append("Date: " & DateToRFC822Date(MessageDate) & vbCrLf)
        Else
            strBuilder.Append("Date: " & DateToRFC822Date(Date.UtcNow) & vbCrLf)
        End If

        If Sender <> "" Then strBuilder.Append("From: " & FormatAddressForMime(Sender) & vbCrLf)
        If ReplyTo <> "" Then strBuilder.Append("Reply-To: " & FormatAddressForMime(ReplyTo) & vbCrLf)
        If Subject <> "" Then strBuilder.Append("Subject: " & Subject & vbCrLf)

        ' "To:" header requires both pre-pending commas as well as CrLf embedding
        If lstToAddresses.Count <> 0 Then
            If lstToAddresses.Count = 1 Then
                strBuilder.Append("To: " & FormatAddressForMime(lstToAddresses.Item(0)) & vbCrLf)
            Else
                For j = 0 To lstToAddresses.Count - 1
                    If j = 0 Then
                        strBuilder.Append("To: " & FormatAddressForMime(lstToAddresses.Item(0)) & "," & vbCrLf)
                    ElseIf j = lstToAddresses.Count - 1 Then
                        strBuilder.Append(" " & FormatAddressForMime(lstToAddresses.Item(j)) & vbCrLf)
                    Else
                        strBuilder.Append(" " & FormatAddressForMime(lstToAddresses.Item(j)) & "," & vbCrLf)
                    End If
                Next
            End If
        End If

        ' Write the 'Cc:' header (if any)
        If lstCcAddresses.Count <> 0 Then
            If lstCcAddresses.Count = 1 Then
                strBuilder.Append("Cc: " & FormatAddressForMime(lstCcAddresses.Item(0)) & vbCrLf)
            Else
                For j = 0 To lstCcAddresses.Count - 1
                    If j = 0 Then
                        strBuilder.Append("Cc: " & FormatAddressForMime(lstCcAddresses.Item(0)) & "," & vbCrLf)
                    ElseIf j = lstCcAddresses.Count - 1 Then
                        strBuilder.Append(" " & FormatAddressForMime(lstCcAddresses.Item(j)) & vbCrLf)
                    Else
                        strBuilder.Append(" " & FormatAddressForMime(lstCcAddresses.Item(j)) & "," & vbCrLf)
                    End If
                Next
            End If
        End If

        If MessageId <> "" Then strBuilder.Append("Message-ID: " & MessageId & vbCrLf)
        If AcknowledgeID <> "" Then strBuilder.Append("X-Acknowledge: " & AcknowledgeID & vbCrLf)
        If dttExpirationDate > dttMessageDate Then
            strBuilder.Append("X-Cancel: " & FormatDate(dttExpirationDate) & vbCrLf)
        End If
        If CMSSite IsNot Nothing AndAlso CMSSite <> "" Then strBuilder.Append("X-CMS: " & CMSSite & vbCrLf)
        If Source <> "" Then strBuilder.Append("X-Source: " & Source & vbCrLf)

        ' Extensions:
        If PeerToPeer Then strBuilder.Append("X-P2P: True" & vbCrLf)
        If SOLRITRAOriginator IsNot Nothing AndAlso SOLRITRAOriginator.Trim <> "" Then strBuilder.Append("X-SOLRITRA-Originator: " & SOLRITRAOriginator & vbCrLf)
        If SOLRITRADestination IsNot Nothing AndAlso SOLRITRADestination.Trim <> "" Then strBuilder.Append("X-SOLRITRA-Destination: " & SOLRITRADestination & vbCrLf)
        If RoutingFlag IsNot Nothing AndAlso RoutingFlag.Trim = "R" Then strBuilder.Append("X-SOLRITRA-Routing: " & RoutingFlag & vbCrLf)
        If SOLRITRAPath IsNot Nothing AndAlso SOLRITRAPath.Trim <> "" Then strBuilder.Append("X-SOLRITRA-Path: " & RemoveControl(SOLRITRAPath) & vbCrLf)
        If Location IsNot Nothing AndAlso Location <> "" Then strBuilder.Append("X-Location: " & Location & vbCrLf)
        If MessageServer IsNot Nothing AndAlso MessageServer.Trim <> "" Then strBuilder.Append("X-MessageServer: " & MessageServer & vbCrLf)

        strBuilder.Append("MIME-Version: 1.0" & vbCrLf)

        Header = strBuilder.ToString
        strBuilder = Nothing

    End Sub

    Public Function EncodeMime() As Boolean
        ' Function EncodeMime: Encodes a string containing a MIME structure based on Message. Returns True if successful.

        EncodeHeader()
        Dim mimeenc As New SOLRITRA_Express.MimeEncoder
        mimeenc.MessageId = MessageId
        mimeenc.AddMessageBody(Body)
        mimeenc.Header = Header
        mimeenc.Attachments = Attachments
        If mimeenc.EncodeMime Then
            Mime = String.Copy(mimeenc.Mime)
            mimeenc.Close()
            mimeenc = Nothing
            Return True
        Else
            mimeenc.Close()
            mimeenc = Nothing
            Return False
        End If
    End Function

    Public Property ExpirationDate() As Date
        Get
            Return dttExpirationDate
        End Get
        Set(ByVal Value As Date)
            dttExpirationDate = Value
        End Set
    End Property

    Private Function FormatAddressForMime(ByVal strAddress As String) As String
        ' Function FormatAddressForMime: Adds the @tortatra.org to callsigns for RFC5322/MIME compliance

        If strAddress.IndexOf("@") <> -1 Then           ' If the address contains an @, then it's an email
            FormatAddressForMime = strAddress
        Else                                            ' otherwise: It must be a callsign
            FormatAddressForMime = strAddress & "@tortatra.org"
        End If
    End Function

    Public ReadOnly Property FormattedSize() As Integer
        Get
            If bytFormatted Is Nothing OrElse bytFormatted.Length = 0 Then
                B2AssembleMessage()
                B2FormatForFBBBinaryTransmission(0)
            End If
            Return bytFormatted.Length
        End Get
    End Property

    Public Function GetMessage(ByVal strMessageId As String) As Boolean
        ' Function GetMessage: Loads the details of a message based on Message ID
        ' NB: The message info must already be in the database

        Try
            If objGlobalDatabase.IsGlobalMessage(strMessageId) Then
                Me.Mime = My.Computer.FileSystem.ReadAllText(strGlobalMessagesDirectory & strMessageId & ".mime")
            Else
                Me.Mime = My.Computer.FileSystem.ReadAllText(strMessagesDirectory & strMessageId & ".mime")
            End If
        Catch
            Return False
        End Try
        MessageId = strMessageId                                                                                 ' Primary key

        If DecodeMime() = False Then Return False

        ' Get the other attributes from the database
        RoutingFlag = objExpressDatabase.GetRoutingFlag(strMessageId)
        PeerToPeer = objExpressDatabase.GetPeerToPeer(strMessageId)
        Return B2AssembleMessage()                                                                       ' Set the message size
    End Function

    Public Function IsOnlyAddressee(ByVal strCallsign As String) As Boolean
        ' Function IsOnlyAddressee: Determine if the user is the only addressee.
        ' We could just look at the one item, but a cautious approach would look
        ' at (and ignore) other addressees in the database. Possibly the procedure
        ' was originated by an SOLRITRA Gateway, but the addressee is the EMCOMM net
        ' manager.

        If lstCcAddresses.Count > 0 Then
            Return False
        End If

        If lstToAddresses.Count <> 1 Then
            Return False
        End If
        Return lstToAddresses.Item(0) = strCallsign
    End Function

    Public Property MessageDate() As Date
        Get
            Return dttMessageDate
        End Get
        Set(ByVal Value As Date)
            dttMessageDate = Value
        End Set
    End Property

    Public Sub New()
        ' Sub New: Creates a new Message that has not yet been associated
        ' with a Message ID or stored in the database. Assigns a new random Message ID
        MessageId = objMD5.GetNewRandomMid(strMyCallsign)
        Initialize()
    End Sub

    Public Sub New(ByVal strMessageId As String)
        ' Sub New: Creates an instance of the class normally associated with an existing Message ID
        ' NB: The message info must already be in the database
        MessageId = strMessageId
        Initialize()
    End Sub

    Private Sub Initialize()
        ' Sub Initialize: Initializes the message class.
        ' Note that we do not clear the message ID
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
        Body = ""
        blnWritePartial = True
        PeerToPeer = False
        MessageServer = ""
        DownloadServer = ""
        Attachments = New List(Of Attachment)
    End Sub

    Public Function GetSenderForReply() As String
        ' Function GetSenderForReply: Returns the appropriate sender for a reply to this message
        If ToAddresses.Contains(strMyCallsign) OrElse ToAddresses.Contains(GetBaseCallsign(strMyCallsign)) Then
            Return strMyCallsign
        End If

        For Each strCallsign In ToAddresses
            For Each entry In dicMyAuxCallsigns
                If entry.Value.blnEnabled AndAlso strCallsign = entry.Value.strCallsign Then
                    Return strCallsign
                End If
            Next
        Next

        Dim strDefault As String = objINIFile.GetString(CallsignAndQualifier(), "Default Sender", strMyCallsign)
        If strDefault = "" Then strDefault = strMyCallsign

        Return strDefault
    End Function

    Private Function ReformatAddress(ByVal strAddress As String) As String
        ' Function ReformatAddress: Handles the input of an email address and makes sure it's
        ' formatted correctly upper (callsign) or lower (email), with any SMTP: prefix removed
        strAddress = strAddress.ToUpper

        ' To find addresses that already exist in the database, strip the prefix
        If strAddress.StartsWith("SMTP:") Then
            strAddress = strAddress.Substring(5)
        End If

        strAddress = strAddress.Replace("@TORTATRA.ORG", "").Trim
        If strAddress.IndexOf("@") = -1 Then
            Return strAddress
        Else
            Return strAddress.ToLower
        End If
    End Function

    Private Sub ReformatMessageBody()
    End Sub

    Public Sub RemoveMessage()
        ' Sub RemoveMessage: Server-based purge of the current message from both the database and the hard drive
        If objGlobalDatabase.IsGlobalMessage(MessageId) Then
            objGlobalDatabase.RemoveMessage(MessageId, False)
            If IsPlainFileName(MessageId) AndAlso File.Exists(strGlobalMessagesDirectory & MessageId & ".mime") Then
                Try
                    File.Delete(strGlobalMessagesDirectory & MessageId & ".mime")
                Catch
                End Try
            End If
        Else
            objExpressDatabase.RemoveMessage(MessageId, False)
            If IsPlainFileName(MessageId) AndAlso File.Exists(strMessagesDirectory & MessageId & ".mime") Then
                Try
                    File.Delete(strMessagesDirectory & MessageId & ".mime")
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

    Public ReadOnly Property UncompressedSize() As Integer                                  ' Compresses the message, if needed and returns the size
        Get
            If bytUncompressed.Length <= 1 Then
                B2AssembleMessage()
            End If
            Return bytUncompressed.Length
        End Get
    End Property
End Class
