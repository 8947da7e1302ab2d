Option Compare Text
Imports System.Net.Configuration
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Web

''' <summary>
''' Collects one browser form submission for the message editor. RunForm starts an HttpListener on
''' the configured server and port, and starts a background thread that waits for a single request.
''' It then opens the form file in the browser and polls on the calling thread with Sleep and
''' DoEvents until blnFinished, blnAbort or program shutdown. The listener thread reads the body
''' under byte and field limits, parses it into dicVar, answers the browser and sets blnFinished.
''' Any rejection clears dicVar and sets blnAbort, so RunForm returns Nothing; Abort can end the
''' wait early by closing the listener, which unblocks the waiting thread.
''' </summary>
Public Class FormServer
    Private listener As HttpListener = Nothing
    Private strFormName As String
    ''' <summary>
    ''' Set by the listener thread once its single request is handled or has failed; RunForm's
    ''' polling loop ends on it.
    ''' </summary>
    Private blnFinished As Boolean = False
    ''' <summary>
    ''' Parsed fields keyed by lower-cased name; written by the listener thread and returned by
    ''' RunForm, and Nothing after any rejection.
    ''' </summary>
    Private dicVar As Dictionary(Of String, String) = Nothing
    ''' <summary>
    ''' Set by Abort, by any rejection and by an unexpected listener error; it makes RunForm return
    ''' Nothing and quiets error logging when the listener is closed on purpose.
    ''' </summary>
    Private blnAbort As Boolean = False
    Private blnWaitingForInput As Boolean = False
    Private procID As Process
    Private objFormMessageEditor As MessageEditor = Nothing
    ''' <summary>
    ''' Milliseconds CloseListener waits for the listener thread to exit before going on without it.
    ''' </summary>
    Private Const intFormListenThreadJoinTimeout As Integer = 2000
    ''' <summary>
    ''' 8 × 1024 × 1024 = 8,388,608 bytes, the most request body TryReadBoundedFormRequest will
    ''' buffer.
    ''' </summary>
    Private Const lngMaxFormRequestBytes As Long = 8L * 1024L * 1024L
    Private Const intMaxFormFields As Integer = 1024
    Private Const intMaxFormFieldNameCharacters As Integer = 128
    ''' <summary>
    ''' 6 × 1024 × 1024 = 6,291,456 characters per field value, counted in decoded text rather than
    ''' bytes.
    ''' </summary>
    Private Const intMaxFormFieldValueCharacters As Integer = 6L * 1024L * 1024L
    Private Const intMaxFormDelimiterCharacters As Integer = 256
    ''' <summary>
    ''' The editor is only brought forward after the form closes; Abort drops it so that no longer
    ''' happens.
    ''' </summary>
    Public Sub New(objFormMessageEditorArg As MessageEditor)
        objFormMessageEditor = objFormMessageEditorArg
    End Sub
    ''' <summary>
    ''' Blocks the caller until one submission arrives or the wait is ended, and returns the parsed
    ''' fields or Nothing.
    ''' </summary>
    Public Function RunForm(strName As String) As Dictionary(Of String, String)
        strFormName = strName
        listener = New HttpListener

        EventsLog("*** Listening for web browser connection on " & strFormServer & ":" & strFormPort, True)

        ' HttpListener requires prefixes to end with a slash; only this host and port are served.
        listener.Prefixes.Add("http://" & strFormServer & ":" & strFormPort & "/")
        listener.AuthenticationSchemes = AuthenticationSchemes.Anonymous
        Try
            listener.Start()
            thrFormListenThread = New Threading.Thread(AddressOf Me.startlistener)
            thrFormListenThread.IsBackground = True
            thrFormListenThread.Start()
            ' Opening a file URL lets the shell launch the default browser on the form; the
            ' listener is already running by now, so an early submit is not refused.
            procID = If(Environment.OSVersion.Platform = PlatformID.Unix, Process.Start("xdg-open", """file://" & strFormName.Replace("\", "/") & """"), Process.Start("file:///" & strFormName))
        Catch
            Exceptions("Error listening for input from web browser for " & strFormName & ": " & Err.Description & vbCrLf & "Possible port conflict on " & strFormServer & ":" & strFormPort, True)
            EventsLog("*** Error listening for input from web browser for " & strFormName & ": " & Err.Description & vbCrLf & "Possible port conflict on " & strFormServer & ":" & strFormPort, True)
            MsgBox("Error listening for input from web browser for " & strFormName & ": " & Err.Description & vbCrLf & "Possible port conflict on " & strFormServer & ":" & strFormPort)

            ' Releases the port and waits for the listener thread so a later call can bind again.
            CloseListener()
            Return Nothing

        End Try

        blnFinished = False
        ' The listener thread does the work; this loop keeps the UI pumping every 100 ms while it
        ' waits.
        While (Not blnFinished And Not blnProgramClosing)
            System.Threading.Thread.Sleep(100)
            System.Windows.Forms.Application.DoEvents()

            ' Abort, or CloseListener elsewhere, may close or clear the listener; either ends the
            ' wait.
            If blnAbort Or listener Is Nothing Then
                If listener IsNot Nothing Then
                    Try
                        listener.Close()
                        System.Threading.Thread.Sleep(100)
                        System.Windows.Forms.Application.DoEvents()
                    Catch
                    End Try
                End If
                blnFinished = True
                Exit While
            End If
        End While

        ' Runs on every exit from the loop, including program shutdown, so the port is freed
        ' before returning.
        CloseListener()

        If blnShowExpressAfterForm Then MakeExpressTopMost()

        ' blnAbort also covers rejected submissions, so those return Nothing just like a user
        ' abort.
        If blnAbort Then
            EventsLog("*** Listen for web response was aborted", True)
            Return Nothing
        End If

        EventsLog("*** Received input From web browser", True)

        Return dicVar

    End Function


    ''' <summary>
    ''' Setting TopMost and clearing it after a brief pause raises the editor above the browser
    ''' without keeping it pinned on top.
    ''' </summary>
    Private Sub MakeExpressTopMost()
        If intMessageEditOpen = 1 Then MainForeground()
        If objFormMessageEditor IsNot Nothing Then
            Try
                objFormMessageEditor.Show()
                objFormMessageEditor.TopMost = True
                Threading.Thread.Sleep(5)
                objFormMessageEditor.TopMost = False
            Catch
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Setting blnAbort before closing makes the listener thread treat the resulting exception as
    ''' expected and stay quiet, and makes RunForm return Nothing.
    ''' </summary>
    Public Sub Abort()
        EventsLog("Received request to abort listen for web browser", True)

        blnAbort = True
        objFormMessageEditor = Nothing
        If listener IsNot Nothing Then
            Try
                listener.Close()
                System.Threading.Thread.Sleep(100)
                System.Windows.Forms.Application.DoEvents()
            Catch
            End Try
        End If
    End Sub

    Private Sub startlistener(ByVal s As Object)
        ProcessRequest()
    End Sub

    Private Sub CloseListener()
        If listener IsNot Nothing Then
            Try
                listener.Close()
            Catch ex As Exception
            End Try
            listener = Nothing
        End If

        If thrFormListenThread IsNot Nothing Then
            Dim thrPreviousFormListenThread As Threading.Thread = thrFormListenThread
            Try
                ' The current-thread check keeps the listener thread from waiting on itself.
                If thrPreviousFormListenThread.IsAlive AndAlso Threading.Thread.CurrentThread IsNot thrPreviousFormListenThread Then
                    thrPreviousFormListenThread.Join(intFormListenThreadJoinTimeout)
                End If
            Catch ex As Threading.ThreadStateException
            Catch ex As Exception
            End Try

            ' Clear the shared field only if it still holds the thread just joined, so a newer
            ' listener thread started in the meantime is kept.
            If ReferenceEquals(thrFormListenThread, thrPreviousFormListenThread) Then
                thrFormListenThread = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' Handles exactly one request, and always sets blnFinished so RunForm stops polling whatever
    ''' the outcome.
    ''' </summary>
    Private Sub ProcessRequest()
        Dim context As HttpListenerContext

        Try
            ' A local copy keeps a concurrent CloseListener, which sets the field to Nothing, from
            ' causing a null reference between the check and GetContext.
            Dim listenerInstance As HttpListener = listener
            If listenerInstance Is Nothing Then Exit Sub
            ' GetContext blocks until a browser connects or the listener is closed; a close
            ' surfaces as one of the exceptions below.
            context = listenerInstance.GetContext()
            ProcessFormInput(context)

        Catch ex As ObjectDisposedException
        Catch ex As HttpListenerException
            ' The HTTP listener can be closed normally when a form completes,
            ' is canceled, or Express closes while this thread blocks on accept.
            If Not blnAbort AndAlso Not blnProgramClosing Then Exceptions("HTTP listener error waiting for form input: " & ex.Message, False)
        Catch ex As InvalidOperationException
            If Not blnAbort AndAlso Not blnProgramClosing Then Exceptions("HTTP listener was not accepting form input: " & ex.Message, False)
        Catch ex As Exception
            ' Only the unexpected case forces an abort; the listener exceptions above leave dicVar
            ' as it was.
            If Not blnAbort AndAlso Not blnProgramClosing Then Exceptions("Unexpected HTTP listener error waiting for form input: " & ex.ToString, False)
            dicVar = Nothing
            blnAbort = True
        End Try

        blnFinished = True
    End Sub

    ' Process the form input.
    Private Sub ProcessFormInput(context As HttpListenerContext)

        System.Threading.Thread.Sleep(200)
        System.Windows.Forms.Application.DoEvents()

        Try
            System.Windows.Forms.Application.DoEvents()

            ' Each failed check answers the browser and sets blnAbort through RejectFormRequest,
            ' so the form yields no fields.
            If Not String.Equals(context.Request.HttpMethod, "POST", StringComparison.OrdinalIgnoreCase) Then
                RejectFormRequest(context, "The form server accepts only POST submissions.", 400)
                Return
            End If

            If String.IsNullOrEmpty(context.Request.ContentType) OrElse Not context.Request.ContentType.StartsWith("multipart/form-data", StringComparison.OrdinalIgnoreCase) Then
                RejectFormRequest(context, "The submitted form is not multipart/form-data.", 400)
                Return
            End If

            Dim strInput As String = ""
            Dim strRejectionReason As String = ""
            ' The listener reports the system code page when no charset is given, so pass Nothing
            ' then and let the reader use UTF-8.
            Dim objContentEncoding As Encoding = If(context.Request.ContentType.IndexOf("charset=", StringComparison.OrdinalIgnoreCase) >= 0, context.Request.ContentEncoding, Nothing)
            ' A false result here can only mean a size overrun, hence status 413.
            If Not TryReadBoundedFormRequest(context.Request.InputStream, objContentEncoding, context.Request.ContentLength64, strInput, strRejectionReason) Then
                RejectFormRequest(context, strRejectionReason, 413)
                Return
            End If

            Dim blnLimitExceeded As Boolean = False
            dicVar = ParseFormInput(strInput, strRejectionReason, blnLimitExceeded)
            If strRejectionReason <> "" Then
                ' Size and count overruns answer 413; malformed structure answers 400.
                RejectFormRequest(context, strRejectionReason, If(blnLimitExceeded, 413, 400))
                Return
            End If

            context.Response.StatusCode = 200
            context.Response.StatusDescription = "OK"
            Dim objRequest As HttpListenerRequest = context.Request

            ' Obtain a response object.
            Dim objResponse As HttpListenerResponse = context.Response

            ' Example: embed javascript in HTML to close the new browser window
            Dim buffer() As Byte = System.Text.Encoding.UTF8.GetBytes("<html><body><script type=""text/javascript"">window.open('', '_self', '');window.opener = null;window.close();</script></body></html>")
            ' The page's script tries to close the browser window that held the form;
            ' ContentLength64 is set before any bytes are written.
            objResponse.ContentLength64 = buffer.Length
            Dim output As System.IO.Stream = objResponse.OutputStream
            output.Write(buffer, 0, buffer.Length)
            output.Close()
            context.Response.Close()

        Catch ex As ObjectDisposedException
            If Not blnAbort AndAlso Not blnProgramClosing Then Exceptions("HTTP listener closed while reading form input: " & ex.Message, False)
        Catch ex As HttpListenerException
            If Not blnAbort AndAlso Not blnProgramClosing Then Exceptions("HTTP listener error reading form input: " & ex.Message, False)
        Catch ex As IO.IOException
            If Not blnAbort AndAlso Not blnProgramClosing Then Exceptions("I/O error reading form input: " & ex.Message, False)
        Catch ex As Exception
            If Not blnAbort AndAlso Not blnProgramClosing Then Exceptions("Unexpected error processing web-browser form input: " & ex.ToString, False)
            ' RejectFormRequest also clears dicVar, so RunForm returns Nothing even if parsing had
            ' already filled it.
            RejectFormRequest(context, "The submitted form could not be processed.", 400)
        End Try

    End Sub

    ' Read at most 8 MB from the HTTP request body. The declared
    ' Content-Length is only a preflight hint because chunked and malformed
    ' requests may omit or understate it, so the actual stream length controls.
    Private Function TryReadBoundedFormRequest(objInputStream As Stream, objContentEncoding As Encoding, lngDeclaredContentLength As Long, ByRef strInput As String, ByRef strRejectionReason As String) As Boolean
        strInput = ""
        strRejectionReason = ""

        If lngDeclaredContentLength > lngMaxFormRequestBytes Then
            strRejectionReason = "The submitted form exceeds the 8 MB request limit."
            Return False
        End If

        ' Falls back to UTF-8 when no encoding is supplied.
        If objContentEncoding Is Nothing Then objContentEncoding = Encoding.UTF8

        Using objBufferStream As New MemoryStream()
            Dim bytBuffer(8191) As Byte
            Do
                Dim intBytesRead As Integer = objInputStream.Read(bytBuffer, 0, bytBuffer.Length)
                If intBytesRead <= 0 Then Exit Do

                ' Compares against the limit minus this read so the sum cannot overflow. For
                ' example, with 8,380,416 bytes held and 8,192 read, 8,380,416 is not greater than
                ' 8,380,416, so a body of exactly 8 MB is accepted, while one more byte is
                ' refused.
                If objBufferStream.Length > lngMaxFormRequestBytes - intBytesRead Then
                    strRejectionReason = "The submitted form exceeds the 8 MB request limit."
                    Return False
                End If
                objBufferStream.Write(bytBuffer, 0, intBytesRead)
            Loop

            ' Decoding the whole buffer at once keeps multi-byte characters that are split across
            ' 8 KB reads intact.
            strInput = objContentEncoding.GetString(objBufferStream.ToArray())
        End Using

        Return True
    End Function

    ' If the listener response is still writable, reject the submitted fixed
    ' form with a simple HTML error body using the caller-selected HTTP status.
    Private Sub RejectFormRequest(context As HttpListenerContext, strRejectionReason As String, intStatusCode As Integer)
        ' Clearing dicVar and setting blnAbort guarantees RunForm returns Nothing for any rejected
        ' submission.
        EventsLog("*** Standard Forms submission rejected: " & strRejectionReason, True)
        dicVar = Nothing
        blnAbort = True

        Try
            Dim objResponse As HttpListenerResponse = context.Response
            objResponse.StatusCode = intStatusCode
            ' Callers pass only 413 or 400; any other code would still be labelled Bad Request.
            If intStatusCode = 413 Then
                objResponse.StatusDescription = "Request Entity Too Large"
            Else
                objResponse.StatusDescription = "Bad Request"
            End If
            objResponse.ContentType = "text/html; charset=utf-8"
            ' HtmlEncode keeps the reason text from being read as markup.
            Dim strResponseBody As String = "<html><body>" & HttpUtility.HtmlEncode(strRejectionReason) & "</body></html>"
            Dim bytBuffer() As Byte = Encoding.UTF8.GetBytes(strResponseBody)
            objResponse.ContentLength64 = bytBuffer.Length
            objResponse.OutputStream.Write(bytBuffer, 0, bytBuffer.Length)
            objResponse.Close()
        Catch ex As ObjectDisposedException
        Catch ex As HttpListenerException
            If Not blnProgramClosing Then Exceptions("HTTP listener error rejecting form input: " & ex.Message, False)
        Catch ex As IO.IOException
            If Not blnProgramClosing Then Exceptions("I/O error rejecting form input: " & ex.Message, False)
        End Try
    End Sub

    ' Parse the bounded multipart body.
    Private Function ParseFormInput(strInput As String, ByRef strRejectionReason As String, ByRef blnLimitExceeded As Boolean) As Dictionary(Of String, String)
        ' Returns Nothing whenever strRejectionReason is set; blnLimitExceeded marks the size and
        ' count failures that the caller answers with 413.
        strRejectionReason = ""
        blnLimitExceeded = False

        If String.IsNullOrWhiteSpace(strInput) Then
            strRejectionReason = "The submitted form is empty."
            Return Nothing
        End If

        ' Trimming drops leading blank lines, so the first line read is the boundary, e.g.
        ' "--xyz".
        Dim objReader As New IO.StringReader(strInput.Trim)
        Dim dicData As New Dictionary(Of String, String)
        Dim intFieldCount As Integer = 0
        Dim blnFoundClosingBoundary As Boolean = False

        Dim strDelimiter As String = objReader.ReadLine()
        If strDelimiter Is Nothing Then Return Nothing
        strDelimiter = strDelimiter.Trim()
        ' The boundary must start with two dashes and fit in 256 characters; every later boundary
        ' is matched against it exactly.
        If strDelimiter = "" OrElse Not strDelimiter.StartsWith("--", StringComparison.Ordinal) OrElse strDelimiter.Length > intMaxFormDelimiterCharacters Then
            strRejectionReason = "The submitted form contains an invalid multipart delimiter."
            Return Nothing
        End If
        Do
            Dim strLine As String = objReader.ReadLine()
            If strLine Is Nothing Then Exit Do
            ' A closing boundary right after a boundary ends the parts; if no part came before it,
            ' the result is an empty dictionary.
            If String.Equals(strLine, strDelimiter & "--", StringComparison.Ordinal) Then
                blnFoundClosingBoundary = True
                Exit Do
            End If

            ' The first line of each part must carry name="...", and the name runs up to the next
            ' quote.
            Dim intPosition As Integer = strLine.IndexOf("name=""", StringComparison.OrdinalIgnoreCase)
            If intPosition < 0 Then
                strRejectionReason = "The submitted form contains a part without a field name."
                Return Nothing
            End If
            intPosition += "name=""".Length
            Dim intEndPosition As Integer = strLine.IndexOf("""", intPosition)
            If intEndPosition < 0 Then
                strRejectionReason = "The submitted form contains an unterminated field name."
                Return Nothing
            End If
            ' Length is checked on the raw text before trimming, so padding counts toward the 128
            ' limit.
            If intEndPosition - intPosition > intMaxFormFieldNameCharacters Then
                strRejectionReason = "The submitted form contains a field name longer than 128 characters."
                blnLimitExceeded = True
                Return Nothing
            End If
            ' Lower-casing makes names case-insensitive, so Subject and subject are the same
            ' field.
            Dim strName As String = strLine.Substring(intPosition, intEndPosition - intPosition).Trim().ToLower()
            If strName = "" Then
                strRejectionReason = "The submitted form contains a blank field name."
                Return Nothing
            End If

            ' Repeated names still count toward the 1,024 limit, even though only the first is
            ' kept.
            intFieldCount += 1
            If intFieldCount > intMaxFormFields Then
                strRejectionReason = "The submitted form contains more than 1,024 fields."
                blnLimitExceeded = True
                Return Nothing
            End If

            ' Skips any other part headers up to the blank line that begins the value; ReadLine
            ' drops the CR and LF.
            Do
                strLine = objReader.ReadLine()
                If strLine Is Nothing Then
                    strRejectionReason = "The submitted form ended inside a part header."
                    Return Nothing
                End If
            Loop Until strLine = ""

            Dim strValue As New StringBuilder
            ' Value lines are gathered until the next boundary or the closing one; that boundary
            ' line stays in strLine for the check below.
            Do
                strLine = objReader.ReadLine()
                If strLine Is Nothing Then
                    strRejectionReason = "The submitted form ended before a multipart delimiter."
                    Return Nothing
                End If
                If String.Equals(strLine, strDelimiter, StringComparison.Ordinal) OrElse String.Equals(strLine, strDelimiter & "--", StringComparison.Ordinal) Then Exit Do
                ' CLng keeps the sum from overflowing; the limit counts characters of decoded
                ' text.
                If CLng(strValue.Length) + strLine.Length > intMaxFormFieldValueCharacters Then
                    strRejectionReason = "The submitted form contains a field value larger than 6 MB."
                    blnLimitExceeded = True
                    Return Nothing
                End If
                ' AppendLine restores the line breaks ReadLine removed, so multi-line values keep
                ' them.
                strValue.AppendLine(strLine)
            Loop

            ' The first occurrence of a name wins; later duplicates are read and dropped.
            If Not dicData.ContainsKey(strName) Then
                ' TrimEnd removes the break appended after the last line, and any trailing spaces
                ' in the value as well.
                Dim strFieldValue As String = strValue.ToString().TrimEnd()
                ' Protecting plus signs keeps UrlDecode from turning them into spaces: a+b becomes
                ' a%2Bb and decodes back to a+b, while %20 still becomes a space.
                strFieldValue = strFieldValue.Replace("+", "%2B")
                strFieldValue = HttpUtility.UrlDecode(strFieldValue)
                dicData.Add(strName, strFieldValue)
            End If

            If String.Equals(strLine, strDelimiter & "--", StringComparison.Ordinal) Then
                blnFoundClosingBoundary = True
                Exit Do
            End If
        Loop

        ' Input that runs out without a closing boundary is rejected, even if every part before it
        ' parsed.
        If Not blnFoundClosingBoundary Then
            strRejectionReason = "The submitted form is missing its final multipart delimiter."
            Return Nothing
        End If

        Return dicData
    End Function

End Class
