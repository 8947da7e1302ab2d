Option Compare Text

Imports System.IO
Imports System.Web

Public Class Template

    ''' <summary>
    ''' Inputs to ReadTemplate. The received-message fields only matter for replies, forwards and
    ''' acknowledgements.
    ''' </summary>
    Class TemplateReadArgs
        Public strTemplateFile As String = ""

        Public strMsgTo As String = ""
        Public strMsgCC As String = ""
        Public strMsgSender As String = ""
        Public strName As String = ""

#Region "Replies/Forwards/Acknowledgements"
        Public blnIsReply As Boolean = False
        Public blnIsForward As Boolean = False
        Public blnIsAcknowledgement As Boolean = False
        Public strReplyTemplate As String = "" ' template provided in message instead of English verbiage

        ' all of the incoming message strings can be empty for messages other than replies, forwards and acknowlegements
        Public strMsgReceivedID As String = ""
        Public strMsgReceivedSeqNum As String = ""
        Public strMsgReceivedSubject As String = ""
        Public strMsgReceivedDate As String = ""
        Public strMsgReceivedDTG As String = ""
        Public strMsgReceivedLocalDate As String = ""
        Public strMsgReceivedLocalTime As String = ""
        Public strMsgReceivedUtcDate As String = ""
        Public strMsgReceivedUtcTime As String = ""
        Public strMsgReceivedSize As String = ""
        Public strMsgReceivedAttachmentCount As String = ""
        Public strMsgReceivedSender As String = ""
        Public strMsgReceivedBody As String = ""

        Public strMsgReceivedXML As String = ""
#End Region

        Public strMsgSubject As String = ""
        Public strMsgBody As String = ""
        Public blnMsgP2P As Boolean = False ' entered when compsing a p2p messages
        Public blnMsgRadioOnly As Boolean = False ' entered when composing a Radio-only message

    End Class


    Public strTo As String = ""
    Public strCC As String = ""
    Public strSubject As String = ""
    Public strMessage As String = ""

    Public strAttachments As String = ""
    Public strReplyTemplate As String = "" ' used in template file; if included, its value is returned to MessageEditor.vb to insert into new message

    Public blnFoundMsgType As Boolean = False
    Public blnIsP2P As Boolean = False
    Public blnIsRadioOnly As Boolean = False
    Public blnReadOnly As Boolean = False
    ''' <summary>
    ''' Set when a form file is missing, a form is cancelled, or a form window returns no data.
    ''' </summary>
    Public blnAbortMessage As Boolean = False

    ' each attached form can contain its own attached files. Test/Collect those here
    Public lstAttachedFile As New List(Of FileDescriptor)

    Private dicVariables As Dictionary(Of String, TemplateVariable) 'template variable dictionary
    Private objReplaceFields As ProcessTagFields = New ProcessTagFields
    Dim objFormMessageEditor As MessageEditor = Nothing

    Public Sub New(ByVal objFormMessageEditorArg As MessageEditor)

        objFormMessageEditor = objFormMessageEditorArg ' save form for access to methods and elements
        blnReadOnly = False

    End Sub


    ''' <summary>
    ''' Reads a template file and fills the public result fields. Order matters: received form XML,
    ''' passed variables, sequence tags, Defs, forms, then header tags and the body. Returns False
    ''' if the template is missing or unreadable, or if a form fails. strAttachments and
    ''' lstAttachedFile are never cleared here, so they build up over repeated calls on one
    ''' instance.
    ''' </summary>
    Public Function ReadTemplate(objArg As TemplateReadArgs) As Boolean

        Dim intIndex1 As Integer
        Dim intIndex2 As Integer
        Dim intIndexEndOfBody As Integer
        Dim strBodyTemp As String = ""
        Dim strReadOnly As String
        Dim intSeqNum As Integer
        Dim intSeqInc As Integer

        ' Read the template file
        Dim objLookupFile As FileDescriptor = FindTemplateFile(objArg.strTemplateFile)
        If objLookupFile Is Nothing Then
            MsgBox("Error: Unable to open template file: " & objArg.strTemplateFile)
            Return False
        End If
        Try
            strBodyTemp = File.ReadAllText(objLookupFile.FullPath)
        Catch ex As Exception
            MsgBox("Error reading template file: " & objLookupFile.FullPath)
            Return False
        End Try

        ' Make a new template variable dictionary and insert into it all variables passed to this sub
        dicVariables = New Dictionary(Of String, TemplateVariable)
        ' While collectting variables, Merge in any embedded variables (from a returned Form) first. A variable defined after that will perform a new insert.

        ' Merge in any returned variables from input forms (specified with <form ..> tag)
        If objArg.strMsgReceivedXML <> "" Then
            MergeInputFormVariables(objArg.strMsgReceivedXML)
        End If

        ' Add to the table of variables all variables passed in. These are only those needed by the template for standard replacement fields
        ' If any are later redefined by a <Def: statement, they will be overwritten.

        AddVariable("msgto", objArg.strMsgTo, True)
        AddVariable("msgcc", objArg.strMsgCC, True)
        AddVariable("msgsender", objArg.strMsgSender, True)
        AddVariable("name", objArg.strName, True)
        AddVariable("msgsubject", objArg.strMsgSubject, True)
        AddVariable("msgbody", objArg.strMsgBody, True)
        AddVariable("msgp2p", objArg.blnMsgP2P.ToString, True)
        AddVariable("msgro", objArg.blnMsgRadioOnly.ToString, True)

        ' These all begin "msgoriginal" and do not need to go in an attachment form, as this only gets done for forms
        AddVariable("msgoriginalsubject", objArg.strMsgReceivedSubject, False)
        AddVariable("msgoriginalid", objArg.strMsgReceivedID, False)
        AddVariable("msgoriginalseqnum", objArg.strMsgReceivedSeqNum, False)
        AddVariable("msgoriginalsender", objArg.strMsgReceivedSender, False)
        AddVariable("msgoriginalattachmentcount", objArg.strMsgReceivedAttachmentCount, False)
        AddVariable("msgoriginalsize", objArg.strMsgReceivedSize, False)
        AddVariable("msgoriginaldate", objArg.strMsgReceivedDate, False)
        AddVariable("msgoriginalutcdate", objArg.strMsgReceivedUtcDate, False)
        AddVariable("msgoriginalutctime", objArg.strMsgReceivedUtcTime, False)
        AddVariable("msgoriginallocaldate", objArg.strMsgReceivedLocalDate, False)
        AddVariable("msgoriginallocaltime", objArg.strMsgReceivedLocalTime, False)
        AddVariable("msgoriginaldtg", objArg.strMsgReceivedDTG, False)
        AddVariable("msgoriginalbody", objArg.strMsgReceivedBody, False)
        AddVariable("msgoriginalxml", objArg.strMsgReceivedXML, False)
        AddVariable("msgisreply", objArg.blnIsReply.ToString, True)
        AddVariable("msgisforward", objArg.blnIsForward.ToString, True)
        AddVariable("msgisacknowledgement", objArg.blnIsAcknowledgement.ToString, True)

        ' Get the message sequence number from the template file and write it back incremented.
        ' The tag parameter is SEQSET: <n> or SEQINC: <n> to set or increment the outgoing message sequence number

        ' Determine if there is the "Seqset: " string in the template before the message body begins. SEQSET: sets the message sequence number to a specific value
        intIndexEndOfBody = strBodyTemp.IndexOf("msg:", StringComparison.InvariantCultureIgnoreCase)   ' location of end of header in message
        ' The header ends at the first "msg:", or else at "message:", or else at the end of the
        ' file. Def, Form, SEQSET and SEQINC tags are only honoured before this point.
        If intIndexEndOfBody < 0 Then
            intIndexEndOfBody = strBodyTemp.IndexOf("message:", StringComparison.InvariantCultureIgnoreCase)
            If intIndexEndOfBody < 0 Then
                intIndexEndOfBody = strBodyTemp.Length                                      ' if no header this would be last character
            End If
        End If
        intIndex1 = strBodyTemp.IndexOf("SEQSET:", StringComparison.OrdinalIgnoreCase)
        If intIndex1 >= 0 And intIndex1 < intIndexEndOfBody Then
            intIndex1 += 7
            While strBodyTemp(intIndex1) = " " : intIndex1 += 1 : End While
            ' An empty or non-numeric SEQSET value stores 0.
            intSeqNum = 0
            intIndex2 = strBodyTemp.IndexOf(vbCrLf, intIndex1)
            If intIndex2 > intIndex1 Then
                Try
                    intSeqNum = System.Convert.ToInt32(strBodyTemp.Substring(intIndex1, intIndex2 - intIndex1))
                Catch
                End Try
            End If
            ' The number is kept in the INI file under the callsign section, so it carries over to
            ' later messages and other templates.
            objINIFile.WriteInteger(CallsignAndQualifier(), "Template seq num", intSeqNum)
        End If
        ' Determine if there is the "Seqinc: " string in the template before the message body begins, which increments the sequence number by the value that follows
        intIndex1 = strBodyTemp.IndexOf("SEQINC:", StringComparison.OrdinalIgnoreCase)
        If intIndex1 >= 0 And intIndex1 < intIndexEndOfBody Then
            intIndex1 += 7
            While strBodyTemp(intIndex1) = " " : intIndex1 += 1 : End While
            ' An empty or non-numeric SEQINC value keeps the default step of 1.
            intSeqInc = 1
            intIndex2 = strBodyTemp.IndexOf(vbCrLf, intIndex1)
            If intIndex2 > intIndex1 Then
                Try
                    intSeqInc = System.Convert.ToInt32(strBodyTemp.Substring(intIndex1, intIndex2 - intIndex1))
                Catch
                End Try
            End If
            intSeqNum = objINIFile.GetInteger(CallsignAndQualifier(), "Template seq num", 0)
            intSeqNum += intSeqInc
            objINIFile.WriteInteger(CallsignAndQualifier(), "Template seq num", intSeqNum)
        End If

        ' Retrieve the sequence number to be used
        Dim strSeqNum As String = objINIFile.GetInteger(CallsignAndQualifier(), "Template seq num", 0).ToString ' eliminate leading zeroes
        Dim intSeqDigits = objINIFile.GetInteger(CallsignAndQualifier(), "Template seq digits", 1)
        While strSeqNum.Length < intSeqDigits ' pad with leading zeroes until desired the length specified by intSeqDigits
            strSeqNum = "0" & strSeqNum
        End While

        ' Add msgSeqnum to template variables, as it comes from a tag above the beginning of the message body
        AddVariable("msgseqnum", strSeqNum, True)


        ' Parse lines in template that define a message template variable substitution.  Look for the string "Def:" before the start of the message
        While True
            ' Each pass cuts out the Def text it found, up to but not including its CRLF, so the
            ' next IndexOf finds the next Def. Defs run after the passed-in variables and can
            ' override them.
            intIndex1 = strBodyTemp.IndexOf("Def:", StringComparison.OrdinalIgnoreCase)
            If intIndex1 < 0 Or intIndex1 >= intIndexEndOfBody Then Exit While
            intIndex2 = strBodyTemp.IndexOf(vbCrLf, intIndex1)
            ' A Def with no CRLF after it ends the loop and stays in the text.
            If intIndex2 < 0 Then Exit While
            Dim strThisDef As String = strBodyTemp.Substring(intIndex1 + 4, intIndex2 - intIndex1 - 4).Trim

            ' A malformed Def only warns; parsing goes on.
            If ParseDefStatement(strThisDef) = False Then
                MsgBox("Invalid ""Def"" statement in template: " & strThisDef)
            End If

            ' Remove the Def statement from the body template just read in
            strBodyTemp = strBodyTemp.Substring(0, intIndex1) & strBodyTemp.Substring(intIndex2)
            intIndexEndOfBody -= intIndex2 - intIndex1
        End While


        ' Parse optional Reply template line of the form "ReplyTemplate: <filename>" which insert the filename of a template
        ' to be used when the user replies to a message which contains that template file name in this field
        ' If this field is not present in a message, the current template is used.
        strReplyTemplate = ParseTagLine("replytemplate:", strBodyTemp).Trim

        ' Parse attached input form line <form: formfilename, attachmentfilename> if it exists
        ' There can be more than one, so we loop to find all.
        While True
            ' <Form: formname, attachmentname>
            intIndex1 = strBodyTemp.IndexOf("Form:", StringComparison.OrdinalIgnoreCase)
            ' Each Form tag opens a window and waits for the user. One missing, cancelled or
            ' closed form makes the whole read fail. Values from earlier forms are available to
            ' later ones.
            If intIndex1 < 0 Or intIndex1 >= intIndexEndOfBody Then Exit While
            intIndex2 = strBodyTemp.IndexOf(vbCrLf, intIndex1)
            ' A Form tag with no line end after it runs to the end of the text.
            If intIndex2 < 0 Then intIndex2 = strBodyTemp.Length
            Dim strForm As String = strBodyTemp.Substring(intIndex1 + 5, intIndex2 - intIndex1 - 5).Trim
            If ParseFormStatement(strForm) = False Then
                Return False
            End If
            ' remove the form statement from the txt file
            strBodyTemp = strBodyTemp.Substring(0, intIndex1) & strBodyTemp.Substring(intIndex2)
            intIndexEndOfBody -= intIndex2 - intIndex1
        End While

        ' Parse out subject and attachments from current template variables
        strMessage = ""

        ' Check for msg type, which if specified, will be only "radio-only", "P2P" or "normal" as valid. Default is normal
        ' Look for a possible Message Type tag, which can be "RO" for radio-only or "P2P" for P2P. The template can override what the user selected
        ' If spelled fully, es "RADIO-ONLY", we allow that as well. Anything else defaults to "Normal"
        strReadOnly = ParseTagLine("type:", strBodyTemp).Trim.ToUpper
        ' Any non-empty Type value marks the type as found; values other than the P2P and
        ' radio-only spellings set a normal message.
        If strReadOnly <> "" Then
            blnFoundMsgType = True
            If strReadOnly = "P2P" Or strReadOnly = "[P2P]" Then
                blnIsP2P = True
                blnIsRadioOnly = False
            ElseIf strReadOnly = "RO" Or strReadOnly = "[RO]" Or strReadOnly = "RADIO-ONLY" Or strReadOnly = "RADIOONLY" Then
                blnIsRadioOnly = True
                blnIsP2P = False
            Else
                blnIsRadioOnly = False
                blnIsP2P = False
            End If
            ' Update the p2p and ro template variables
            AddVariable("msgp2p", blnIsP2P.ToString, True)
            AddVariable("msgro", blnIsRadioOnly.ToString, True)
        End If

        ' Check for template read-only status. Template can indicate that the message is not yet ready. 
        strReadOnly = ParseTagLine("readonly:", strBodyTemp).Trim.ToUpper
        ' "protected:" is only consulted when "readonly:" is absent or empty.
        If strReadOnly = "" Then strReadOnly = ParseTagLine("protected:", strBodyTemp).Trim.ToUpper

        ' Set the read-only status
        If strReadOnly = "YES" Or strReadOnly = "TRUE" Then
            blnReadOnly = True
        Else
            blnReadOnly = False
        End If

        ' Also allow to: and cc: addresses in the template
        strTo = ParseTagLine("to:", strBodyTemp).Trim
        strCC = ParseTagLine("cc:", strBodyTemp).Trim

        strSubject = ParseTagLine("subj:", strBodyTemp).Trim
        If strSubject = "" Then strSubject = ParseTagLine("subject:", strBodyTemp).Trim
        ' New attachments are appended after any form XML files that AttachFormVariables already
        ' added during the Form loop.
        Dim strNewAttachments As String = ParseTagLine("attach:", strBodyTemp).Trim
        If strNewAttachments = "" Then strNewAttachments = ParseTagLine("attachments:", strBodyTemp).Trim
        If strNewAttachments <> "" Then
            If strAttachments = "" Then
                strAttachments = strNewAttachments
            Else
                strAttachments &= "," & strNewAttachments
            End If
        End If

        ' Get message body
        intIndex1 = strBodyTemp.IndexOf("msg:", StringComparison.InvariantCultureIgnoreCase)
        If intIndex1 >= 0 Then
            intIndex1 = intIndex1 + 4
        Else
            intIndex1 = strBodyTemp.IndexOf("message:", StringComparison.InvariantCultureIgnoreCase)
            If intIndex1 >= 0 Then
                intIndex1 = intIndex1 + 8
            End If
        End If
        If intIndex1 < 0 Then intIndex1 = 0
        If intIndex1 >= 0 Then
            ' Skips spaces and at most one CRLF after the tag, so the body starts on the next
            ' line.
            While intIndex1 < strBodyTemp.Length AndAlso strBodyTemp(intIndex1) = " " : intIndex1 += 1 : End While
            If intIndex1 < strBodyTemp.Length AndAlso strBodyTemp(intIndex1) = vbCr Then intIndex1 += 1
            If intIndex1 < strBodyTemp.Length AndAlso strBodyTemp(intIndex1) = vbLf Then intIndex1 += 1
            strMessage = objReplaceFields.ReplaceTagFields(strBodyTemp.Substring(intIndex1), "<", ">", dicVariables, "")
        End If

        ' Release the dictionary of variables when we are done substituting for variables
        dicVariables = Nothing

        Return True

    End Function

    ''' <summary>
    ''' Only merges when both "form_parameters" and "variables" blocks exist. The caller ignores the
    ''' result.
    ''' </summary>
    Private Function MergeInputFormVariables(ByVal strXml As String) As Boolean

        ' the XML passed in contains form data. The values in its variables block replace values in the variable dictionary
        Dim objParse As XMLlib.XMLclass = New XMLlib.XMLclass
        Dim objMessage As XMLlib.XMLelement = objParse.Parse(strXml, False)
        If objMessage Is Nothing Then Return False
        Dim objFormParams As XMLlib.XMLelement = objMessage.Find("form_parameters")
        If objFormParams Is Nothing Then Return False
        Dim objVariables As XMLlib.XMLelement = objMessage.Find("variables")
        If objVariables Is Nothing Then Return False
        Dim idx As Integer


        Dim lstVariables As List(Of XMLlib.XMLelement) = objVariables.Elements("")
        If lstVariables Is Nothing Then Return False

        ' Loop through the variables adding their data to our dictionary of variables
        For Each objVar As XMLlib.XMLelement In lstVariables
            Try
                Dim strVarName As String = objVar.strName.ToLower
                Dim strVarValue As String = objVar.strValue

                ' This UrlDecode function will cause any plus sign in the string to be converted to a space. In a URL string, plus sign cannot be used as blank, so it is always a plus sign
                ' We change + to %2B, so that in URL decoding it is properly decodecd as plus. We do this before decoding in case real spaces are in the string which must stay as spaces
                Dim strTemp As String = strVarValue
                ' Plus signs are escaped before decoding so they survive, while %20 still becomes
                ' a space. Example: "a+b%20c" becomes "a%2Bb%20c", which decodes to "a+b c".
                strTemp = strTemp.Replace("+", "%2B")
                ' This call to UrlDecode restores real spaces which were encoded to the string "%20" by the Url Encoding step when building the field.
                strVarValue = HttpUtility.UrlDecode(strTemp)

                ' Replace line feeds with <br> and drop carriage returns
                strTemp = ""
                ' Line feeds become "<br>" and carriage returns are dropped. Example: "x" CR LF
                ' "y" becomes "x<br>y".
                For idx = 0 To strVarValue.Length - 1
                    If strVarValue(idx) = vbLf Then
                        strTemp &= "<br>"
                    ElseIf strVarValue(idx) = vbCr Then
                    Else
                        strTemp &= strVarValue(idx) ' copy in the current character (ASCII char in a Unicode string)
                    End If
                Next
                strVarValue = strTemp

                ' Store variable name and value in the global variable dictionary
                ' If a variable exists, update its value, in case more than one of the same variable name exists
                If dicVariables.ContainsKey(strVarName) Then
                    ' Merged values are flagged out of the form XML. They only get written again
                    ' if they are re-added later with the flag set, such as by a returned form
                    ' field.
                    dicVariables(strVarName).strValue = strVarValue
                    dicVariables(strVarName).blnIncludeInXML = False
                Else
                    Dim objVariable As New TemplateVariable
                    objVariable.strName = strVarName
                    objVariable.strValue = strVarValue
                    objVariable.blnIncludeInXML = False

                    ' Add this variable and its value to the dictionary of variables
                    dicVariables.Add(strVarName, objVariable)
                End If
            Catch
                ' One bad variable stops the merge; those already stored are kept.
                Return False
            End Try

        Next

        Return True

    End Function

    Private Function ParseTagLine(ByVal strTag As String, ByVal strTemp As String) As String

        Dim intIndex1 As Integer
        Dim intIndex2 As Integer
        Dim intIndexEndOfBody As Integer
        Dim strLine As String = ""

        If strTag Is Nothing Or strTemp Is Nothing Then Return ""
        Try

            intIndex1 = 0
            intIndex2 = intIndexEndOfBody
            ' An empty tag means the value starts at the beginning of the text. ParseDefStatement
            ' uses this to substitute variables into a Def value.
            If strTag <> "" Then
                intIndex1 = strTemp.IndexOf(strTag, StringComparison.OrdinalIgnoreCase)
                If intIndex1 < 0 Then Return ""
                intIndex1 = intIndex1 + strTag.Length
            End If
            intIndexEndOfBody = strTemp.IndexOf("msg:", StringComparison.InvariantCultureIgnoreCase)   ' location of end of header in message
            If intIndexEndOfBody < 0 Then
                intIndexEndOfBody = strTemp.IndexOf("message:", StringComparison.InvariantCultureIgnoreCase)
                If intIndexEndOfBody < 0 Then
                    intIndexEndOfBody = strTemp.Length
                End If
            End If
            ' A tag found at or after the body start counts as absent.
            If intIndex1 >= intIndexEndOfBody Then Return ""
            ' The value ends at the next CR, or at the end of the text if there is none.
            intIndex2 = strTemp.IndexOf(vbCr, intIndex1)
            If intIndex2 < 0 Then intIndex2 = strTemp.Length
            strLine = strTemp.Substring(intIndex1, intIndex2 - intIndex1)
            ' Substitution uses the dictionary as it is at this moment, so a tag only sees
            ' variables defined before it is parsed.
            strLine = objReplaceFields.ReplaceTagFields(strLine, "<", ">", dicVariables, "")
        Catch
            Exceptions("[ParseTagLine] " & Err.Description, True)
            Return ""
        End Try

        Return strLine
    End Function

    ''' <summary>
    ''' Runs one form window and merges its returned fields. Returns False, usually with
    ''' blnAbortMessage set, when the form file is missing or the window is cancelled or closed
    ''' without data.
    ''' </summary>
    Private Function ParseFormStatement(ByVal strInput As String) As Boolean
        ' Statement is in the form <form:formfilename, attachmentfilename >
        ' The attachment filename is optional.

        Dim strFormName As String = ""
        Dim strAttachmentName As String = ""

        Dim strVal As String

        Dim lstParams As List(Of String) = ParseList(strInput, ",", ">")    ' terminate on ">"
        If lstParams.Count < 1 Then Return False
        strFormName = lstParams(0)
        If lstParams.Count >= 2 Then strAttachmentName = lstParams(1)
        ' A name without ".htm" gets ".html" appended. Example: "report" becomes "report.html".
        If strFormName.IndexOf(".htm", StringComparison.InvariantCultureIgnoreCase) < 0 Then
            strFormName = strFormName & ".html"
        End If

        ' Only names without a backslash are looked up in the template directories. If the lookup
        ' fails, the bare name is checked as given.
        If strFormName.Contains("\") = False Then
            ' if no path given, look in template directories
            Dim objFileDescriptor As FileDescriptor = FindTemplateFile(strFormName)
            If objFileDescriptor IsNot Nothing Then
                strFormName = objFileDescriptor.FullPath
            End If
        End If
        If File.Exists(strFormName) = False Then
            MsgBox("Form file does not exist: " & strFormName)
            blnAbortMessage = True
            Return False
        End If

        ' Make substitutions in this form text and return new html file
        Dim strHTMLfilename As String = objReplaceFields.ConvertFormToHtmlFile(strFormName, dicVariables)

        ' This calls a new Form (window) for our request
        objFormServer = New FormServer(objFormMessageEditor)

        ' Pause until request completes (user closes form)
        ' Pause here and execute the form.
        ' The dictionary is created in formserver based on what input fields are present.
        ' For the forms we create without a template, there is a submit button with value of "Submit" we will use to key off "Send" and Cancel
        Dim dicVarFromForm As Dictionary(Of String, String) = objFormServer.RunForm(strHTMLfilename)


        objFormServer = Nothing

        ' Here we take the dictionary and insert it into our current 'substitute' value dictionary for 
        ' keyword replacement

        ' Get the "Submit" results and look for instructions as to whether to include the form XML in the attached data or not, and include the attached files
        Dim strKey1 As String
        Dim strData As String

        ' If form was submitted, look for data which is attached with to tag "FormSubmit". This data tells
        '   <Submit:Cancel>
        '   <Submit:NoXML>
        '   'Type:initial response>

        If dicVarFromForm IsNot Nothing Then
            ' Cancel is checked before any returned fields are merged, so a cancelled form adds no
            ' variables.
            If dicVarFromForm.ContainsKey(strFormSubmit.Trim.ToLower) = True Then
                strData = dicVarFromForm.Item(strFormSubmit.Trim.ToLower)
                If strData.IndexOf(strFormCancel.Trim.ToLower, 0, StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    blnAbortMessage = True
                    Return False
                End If
                ' NoXML only stops the XML attachment; the returned fields are still merged below.
                If strData.IndexOf(strFormNoXML.Trim.ToLower, 0, StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    ' If the Submit button contains NoXML, we don't attach the form XML data (or see preview below for other occurences)
                    strAttachmentName = ""
                End If
            End If
            ' If data is returned with tag AttachForm indicating whether to attach the Form XML data or not, allow the window to be closed and not saved
            If dicVarFromForm.ContainsKey(strFormAttachXML.Trim.ToLower) = True Then
                strData = dicVarFromForm.Item(strFormAttachXML.Trim.ToLower)
                If strData.IndexOf("false", 0, StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    ' If the Submit button contains NoXML, we don't attach the form XML data (or see preview below for other occurences)
                    strAttachmentName = ""
                End If
            End If
            ' We now look at the global attach form variables.
            If blnAttachFormXML = False Then strAttachmentName = ""

            ' Insert all the user-returned fields into our variable dictionary. Note that any returned variables known from above the body section of messages, 
            ' such as Sender Name, message subject, body, etc to, from, etc. will overwrite the windows values, allowing set values in the template to be overridden. That's the most intuitive, I believe.

            For Each kvpair As KeyValuePair(Of String, String) In dicVarFromForm
                strKey1 = kvpair.Key.Trim.ToLower
                strVal = kvpair.Value
                ' Form fields come in pairs: "attached_file2" takes the index after position 13
                ' ("2") and is paired with "attached_text2"; a bare "attached_file" pairs with
                ' "attached_text". A file entry without its text entry is dropped, and neither key
                ' becomes a template variable.
                If strKey1.StartsWith("attached_file") Then
                    ' this hides the attached_file* and attached_text* fields from being put in the general variables dictionary
                    Dim strIndex As String = ""
                    If strKey1.Length >= 14 Then strIndex = strKey1.Substring(13)
                    Dim strTextKey As String = "attached_text" & strIndex
                    If dicVarFromForm.ContainsKey(strTextKey) Then
                        Dim fdAttachment As New FileDescriptor
                        fdAttachment.Name = strVal
                        fdAttachment.Text = dicVarFromForm(strTextKey)
                        lstAttachedFile.Add(fdAttachment)
                    End If
                ElseIf strKey1.StartsWith("attached_text") Then
                    ' handled with above processing of attached_file*
                Else
                    ' Returned fields are flagged for XML and replace any value of the same name,
                    ' including header values such as msgto or msgsubject.
                    AddVariable(strKey1, strVal, True)
                End If
            Next
        Else
            blnAbortMessage = True
            Return False
        End If


        ' Write out the form XML which contains those items that are not template variables, for use later in displaying in the message composition window
        ' If multiple forms are attached, we need to increment the name of the attached input form 
        If strAttachmentName <> "" Then
            ' A name without ".html" gets it appended. Example: "report" becomes "report.html".
            If strAttachmentName.IndexOf(".html", StringComparison.InvariantCultureIgnoreCase) < 0 Then
                strAttachmentName = strAttachmentName & ".html"
            End If
            AttachFormVariables(strAttachmentName, dicVariables)
        End If

        Return True
    End Function

    Public Sub AttachFormVariables(ByVal strDisplayName As String, ByVal dicVar As Dictionary(Of String, TemplateVariable))
        ' Write all variables in dictionary to the attached file
        If blnAttachFormXML = False Then Exit Sub   ' don't do the following processing if global attach form = off
        Dim objXML As XMLlib.XMLclass
        Dim strXml As String
        Dim strTempDirectory As String
        Dim strDatafileName As String
        Dim intPeriodIndex As Integer

        Try

            objXML = New XMLlib.XMLclass
            objXML.BeginRecord(2)

            objXML.BeginBlock("SOLRITRA_Express_Form", "", "")

            ' Write a form_parameters block with metadata about the transmission
            objXML.BeginBlock("form_parameters", "", "")
            objXML.AddElement("xml_file_version", "1.0")
            objXML.AddElement("solritra_express_version", Application.ProductVersion)
            objXML.AddElement("submission_datetime", FormatNetTime())
            objXML.AddElement("senders_callsign", strMyCallsign)
            objXML.AddElement("grid_square", strMyGridSquare)
            objXML.AddElement("display_form", strDisplayName)
            objXML.AddElement("reply_template", strReplyTemplate)
            objXML.EndBlock()

            ' Write a "variables" block for variables 
            objXML.BeginBlock("variables", "", "")

            ' Only variables flagged for XML are written; msgoriginal* values and merged form
            ' values are left out.
            For Each kvpair As KeyValuePair(Of String, TemplateVariable) In dicVar
                Dim objTv As TemplateVariable = kvpair.Value
                If objTv.blnIncludeInXML Then objXML.AddElement(kvpair.Key, objTv.strValue)
            Next
            objXML.EndBlock() ' end of variables block

            ' End of main block
            objXML.EndBlock()

            strXml = objXML.EndRecord()

            ' Create a temporary file containing this XML form data. The compose message sub will attach it after being read in from the template file

            ' Make sure the directory where temp file will go is present
            strTempDirectory = strExecutionDirectory & CallsignAndQualifier() & "\Temp\"
            If Directory.Exists(strTempDirectory) = False Then
                Directory.CreateDirectory(strTempDirectory)
            End If
            ' The last extension is replaced with ".xml". Example: "report.html" becomes
            ' "SOLRITRA_Express_Form_report.xml".
            strDatafileName = "SOLRITRA_Express_Form_" & strDisplayName
            intPeriodIndex = strDatafileName.LastIndexOf(".")
            If intPeriodIndex > 0 Then
                strDatafileName = strDatafileName.Substring(0, intPeriodIndex)
            End If
            strDatafileName = strDatafileName & ".xml"
            Try
                If Directory.Exists(strTempDirectory) = False Then Directory.CreateDirectory(strTempDirectory)
                File.WriteAllText(strTempDirectory & strDatafileName, strXml)
                ' The XML path is added to the comma-separated list that ReadTemplate later
                ' extends with the attach: tag.
                If strAttachments = "" Then
                    strAttachments = strTempDirectory & strDatafileName
                Else
                    strAttachments &= "," & strTempDirectory & strDatafileName
                End If
            Catch ex As Exception
                MsgBox("Error writing form data to " & strDatafileName & ": " & Err.Description)
            End Try
        Catch ex As Exception
            Exceptions("Templates.AttachFormVariables exception: " & Err.Description, True)
        End Try
    End Sub

    Private Function ParseDefStatement(ByVal strInput As String) As Boolean
        ' Statement is in the form <variable tag> = <variable value>
        ' The variable tag is delimited by an equals sign

        Dim intIndex As Integer = 0
        ' Only the first "=" splits, so the value may contain more. Example: "a = b=c" gives name
        ' "a" and value "b=c".
        While intIndex < strInput.Length AndAlso strInput(intIndex) <> "="
            intIndex += 1
        End While
        ' A Def without "=" is rejected.
        If intIndex >= strInput.Length Then Return False
        Dim strVariable As String = strInput.Substring(0, intIndex).Trim.ToLower
        ' The value gets variable substitution and is cut at the first CR.
        Dim strValue As String = ParseTagLine("", strInput.Substring(intIndex + 1).Trim).Trim

        ' Def variables take the default flag, so they are included in any form XML.
        AddVariable(strVariable, strValue)

        Return True
    End Function

    Private Sub AddVariable(ByVal strVarName As String, ByVal strVarValue As String, Optional blnIncludeInXML As Boolean = True)

        ' Names are trimmed and lower-cased, so lookups ignore case. An update also replaces the
        ' XML flag.
        strVarName = strVarName.Trim.ToLower

        If Me.dicVariables.ContainsKey(strVarName) Then
            ' update variable data in dictionary
            dicVariables(strVarName).strValue = strVarValue
            dicVariables(strVarName).blnIncludeInXML = blnIncludeInXML
        Else
            Dim objTemplateVariable As New TemplateVariable
            objTemplateVariable.strName = strVarName
            objTemplateVariable.strValue = strVarValue
            objTemplateVariable.blnIncludeInXML = blnIncludeInXML
            dicVariables.Add(strVarName, objTemplateVariable)
        End If
    End Sub


End Class
