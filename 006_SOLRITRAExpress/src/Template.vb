Option Compare Text

''' <summary>
''' Holds what one call to ReadTemplate produces: the recipients, subject, body, attachment list and
''' message-type flags. A caller reads these public fields after ReadTemplate returns True.
''' Attachment and abort state accumulate on the instance, so a fresh Template is needed for each
''' message.
''' </summary>
Public Class Template
    ''' <summary>
    ''' Replaces &lt;name&gt; tags in template text with values from dicVariables, and turns a form
    ''' file into HTML for the form server.
    ''' </summary>
    Private objReplaceFields As New ProcessTagFields
    ''' <summary>
    ''' Handed unchanged to each FormServer that ParseFormStatement creates.
    ''' </summary>
    Private objFormMessageEditor As MessageEditor = Nothing

#Region "'Public Interface'"

    Public strTo As String = ""
    Public strCC As String = ""
    Public strSubject As String = ""
    Public strMessage As String = ""
    ''' <summary>
    ''' Comma-separated list of file paths. Form XML files written during Form processing are added
    ''' first, and the template's Attach line is appended after them.
    ''' </summary>
    Public strAttachments As String = ""

    Public strReplyTemplate As String = ""
    ''' <summary>
    ''' True whenever the template has a non-empty Type line, even if the type is not recognised.
    ''' </summary>
    Public blnFoundMsgType As Boolean = False
    Public blnIsP2P As Boolean = False
    Public blnIsRadioOnly As Boolean = False
    Public blnIsPostOffice As Boolean = False

    ''' <summary>
    ''' Set only by a ReadOnly or Protected line whose value is YES or TRUE, in any case; any other
    ''' value clears it.
    ''' </summary>
    Public blnReadOnly As Boolean = False

    ''' <summary>
    ''' Set when a form file is missing, the user cancels, or the form window is closed. Nothing in
    ''' this class clears it again.
    ''' </summary>
    Public blnAbortMessage As Boolean = False

    ''' <summary>
    ''' Files the user attached inside an HTML form, with their names and text. Entries are only
    ''' ever added here.
    ''' </summary>
    Public lstAttachedFile As List(Of FileDescriptor) = New List(Of FileDescriptor)

    ''' <summary>
    ''' Inputs for ReadTemplate. strTemplateFile must name a template that FindTemplateFile can
    ''' resolve. The other fields become template variables; the msgoriginal ones are kept out of
    ''' the form XML.
    ''' </summary>
    Public Class TemplateReadArgs
        Public strTemplateFile As String = ""
        Public strMsgTo As String = ""
        Public strMsgCC As String = ""
        Public strMsgSubject As String = ""
        Public strMsgBody As String = ""
        Public strMsgSender As String = ""
        Public strName As String = ""
        Public blnMsgP2P As Boolean = False
        Public blnMsgRadioOnly As Boolean = False
        Public blnMsgPostOffice As Boolean = False
        Public blnIsReply As Boolean = False
        Public blnIsForward As Boolean = False
        Public blnIsAcknowledgement As Boolean = False
        Public strReplyTemplate As String = ""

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
        Public strMsgReceivedXML As String = ""  ' message attachment having <form_parameters> at the start of a top-level XML element
    End Class

    ''' <summary>Public constructor for this class.</summary>
    Public Sub New(ByVal objFormMessageEditorArg As MessageEditor)

        ' Kept so every form shown while reading templates opens over the same editor.
        objFormMessageEditor = objFormMessageEditorArg
        blnReadOnly = False
    End Sub

    ''' <summary>
    ''' Public function to read the specified template file and parse the initialization lines
    ''' </summary>
    Public Function ReadTemplate(ByVal objArg As TemplateReadArgs) As Boolean

        Dim intStart As Integer
        Dim intEnd As Integer
        Dim intEndOfInitialization As Integer
        Dim strFileContents As String = ""
        Dim strType As String
        Dim intCurrentSeqNum As Integer
        Dim strSeqNum As String
        Dim intSeqDigits As Integer
        Dim intNextSeqNum As Integer
        Dim strAttachedFiles As String

        ' The name is resolved before reading. A name that can't be resolved and a file that can't
        ' be read both show a message box and return False, with every field left unchanged.
        Dim objTemplateFile As FileDescriptor = FindTemplateFile(objArg.strTemplateFile)
        If objTemplateFile Is Nothing Then
            MsgBox("Error: Unable to open template file: " + objArg.strTemplateFile)
            Return False
        End If

        Try
            strFileContents = IO.File.ReadAllText(objTemplateFile.FullPath)
        Catch ex As Exception
            MsgBox("Error reading template file: " + objTemplateFile.FullPath)
            Return False
        End Try

        ' A new dictionary for each read, so variables from an earlier template never leak into
        ' this one. Every AddVariable and ParseTagLine call below needs it to be set.
        dicVariables = New Dictionary(Of String, TemplateVariable)


        '   Process parameters and make them available as variables

        If objArg.strMsgReceivedXML <> "" Then
            ' Received form values are merged first, so the caller's own msg parameters added next
            ' overwrite any received variable of the same name. A failed merge is only logged and
            ' reading continues.
            If Not MergeInputFormVariables(objArg.strMsgReceivedXML) Then
                Exceptions("[Templates.ReadTemplate] Received form XML could not be merged into the reply template.", True)
            End If
        End If

        AddVariable("msgto", objArg.strMsgTo, True)
        AddVariable("msgcc", objArg.strMsgCC, True)
        AddVariable("msgsender", objArg.strMsgSender, True)
        AddVariable("name", objArg.strName, True)
        AddVariable("msgsubject", objArg.strMsgSubject, True)
        AddVariable("msgbody", objArg.strMsgBody, True)
        AddVariable("msgp2p", objArg.blnMsgP2P.ToString, True)
        AddVariable("msgro", objArg.blnMsgRadioOnly.ToString, True)
        AddVariable("msgpostoffice", objArg.blnMsgPostOffice.ToString, True)
        ' The msgoriginal variables and the received XML are passed False so they stay usable in
        ' tags but are left out of any form XML this message attaches.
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

        '   Find end of template initialization

        intEndOfInitialization = strFileContents.IndexOf("msg:", StringComparison.InvariantCultureIgnoreCase)
        ' Header lines count only before the first msg: or message: marker, found in any case.
        ' With neither marker the whole file is header. The bound is worked out once, before any
        ' Def or Form lines are removed, and moved back by the length of each line cut.
        If intEndOfInitialization < 0 Then
            intEndOfInitialization = strFileContents.IndexOf("message:", StringComparison.InvariantCultureIgnoreCase)
            If intEndOfInitialization < 0 Then intEndOfInitialization = strFileContents.Length
        End If

        '   Process sequence number settings

        intStart = strFileContents.IndexOf("SEQSET:", StringComparison.OrdinalIgnoreCase)
        ' SEQSET stores an absolute counter value for the current callsign in the INI file. The
        ' number is read after the tag and any whitespace, up to the next CR-LF. If there is no
        ' CR-LF or the text is not a number, 0 is stored.
        If intStart >= 0 And intStart < intEndOfInitialization Then
            intStart += 7           ' start of sequence number
            Do While intStart < strFileContents.Length AndAlso Char.IsWhiteSpace(strFileContents.Chars(intStart))
                intStart += 1
            Loop
            intCurrentSeqNum = 0
            intEnd = strFileContents.IndexOf(vbCrLf, intStart)
            If intEnd > intStart Then
                Try
                    intCurrentSeqNum = Convert.ToInt32(strFileContents.Substring(intStart, intEnd - intStart))
                Catch
                End Try
            End If
            ' Written to the INI file so the counter carries over to later messages from the same
            ' callsign.
            objINIFile.WriteInteger(CallsignAndQualifier, "Template seq num", intCurrentSeqNum)
        End If

        intStart = strFileContents.IndexOf("SEQINC:", StringComparison.OrdinalIgnoreCase)
        ' SEQINC adds its value, 1 if missing or invalid, to the stored counter. If a template has
        ' both SEQSET and SEQINC, the set runs first, so SEQSET: 10 with SEQINC: 1 leaves 11.
        If intStart >= 0 And intStart < intEndOfInitialization Then
            intStart += 7           ' start of sequence increment
            Do While intStart < strFileContents.Length AndAlso Char.IsWhiteSpace(strFileContents.Chars(intStart))
                intStart += 1
            Loop
            intNextSeqNum = 1
            intEnd = strFileContents.IndexOf(vbCrLf, intStart)
            If intEnd > intStart Then
                Try
                    intNextSeqNum = Convert.ToInt32(strFileContents.Substring(intStart, intEnd - intStart))
                Catch
                End Try
            End If
            intCurrentSeqNum = objINIFile.GetInteger(CallsignAndQualifier, "Template seq num", 0)
            intCurrentSeqNum += intNextSeqNum
            objINIFile.WriteInteger(CallsignAndQualifier, "Template seq num", intCurrentSeqNum)
        End If

        ' Zero-padded to the stored digit count: counter 7 with 3 digits gives "007". A value
        ' already that long, such as 1234, is left as it is.
        strSeqNum = objINIFile.GetInteger(CallsignAndQualifier, "Template seq num", 0).ToString()
        intSeqDigits = objINIFile.GetInteger(CallsignAndQualifier, "Template seq digits", 1)
        Do Until strSeqNum.Length >= intSeqDigits
            strSeqNum = "0" + strSeqNum
        Loop

        ' Added with the default flag, so the sequence number goes into any form XML.
        AddVariable("msgseqnum", strSeqNum)

        '   Process all 'Def' statements

        While True
            intStart = strFileContents.IndexOf("Def:", StringComparison.OrdinalIgnoreCase)
            ' Each Def line is cut from the text once handled, so the next IndexOf finds the
            ' following one; without the cut the loop would never end. A Def with no CR-LF after
            ' it stops the loop and stays in the text.
            If intStart < 0 Or intStart >= intEndOfInitialization Then Exit While
            intEnd = strFileContents.IndexOf(vbCrLf, intStart)
            If intEnd < 0 Then Exit While
            ' The value after Def: runs to the CR-LF, and ParseDefStatement splits it at the first
            ' '='.
            Dim strInput As String = strFileContents.Substring(intStart + 4, intEnd - intStart - 4).Trim
            If ParseDefStatement(strInput) = False Then
                ' A bad Def only shows a message box. Its line is still removed and reading goes
                ' on.
                MsgBox("Invalid ""Def"" statement in template: " + strInput)
            End If
            ' The CR-LF is kept, so a blank line takes the place of the Def text.
            intEndOfInitialization -= intEnd - intStart
            strFileContents = strFileContents.Substring(0, intStart) + strFileContents.Substring(intEnd)
        End While

        '   Process "ReplyTemplate"

        strReplyTemplate = ParseTagLine("replytemplate:", strFileContents).Trim

        '   Find all 'Form' statements

        While True
            intStart = strFileContents.IndexOf("Form:", StringComparison.OrdinalIgnoreCase)
            ' Forms run here, before Type, To, CC, Subj and Attach are read, so those lines can
            ' use values the user typed. For example, "Subj: <incident>" picks up the form's
            ' incident field.
            If intStart < 0 Or intStart >= intEndOfInitialization Then Exit While
            intEnd = strFileContents.IndexOf(vbCrLf, intStart)
            ' A Form line on the last line of the file, with no CR-LF, runs to the end of the
            ' text.
            If intEnd < 0 Then intEnd = strFileContents.Length

            Dim strInput As String = strFileContents.Substring(intStart + 5, intEnd - intStart - 5).Trim

            ' A missing form, a cancel, or a closed window ends the whole read with False.
            ' ParseFormStatement sets blnAbortMessage in those cases.
            If ParseFormStatement(strInput) = False Then Return False  ' error processing the "Form" statement

            '   Continue looking for additional "Form" statements
            intEndOfInitialization -= intEnd - intStart
            strFileContents = strFileContents.Substring(0, intStart) + strFileContents.Substring(intEnd)
        End While

        '   Use 'Type' statement
        strType = ParseTagLine("type:", strFileContents).Trim.ToUpper
        If strType <> "" Then
            blnFoundMsgType = True

            ' The type has already been upper-cased, and Option Compare Text makes these
            ' comparisons case-insensitive too. Bracketed and spelled-out forms are accepted as
            ' the same type.
            If strType = "P2P" Or strType = "[P2P]" Then
                blnIsP2P = True
                blnIsRadioOnly = False
                blnIsPostOffice = False

            ElseIf strType = "RO" Or strType = "[RO]" Or strType = "RADIO-ONLY" Or strType = "RADIOONLY" Then
                blnIsRadioOnly = True
                blnIsPostOffice = False
                blnIsP2P = False

            ElseIf strType = "PO" Or strType = "[PO]" Or strType = "POST-OFFICE" Or strType = "POSTOFFICE" Then
                blnIsRadioOnly = False
                blnIsPostOffice = True
                blnIsP2P = False
            Else
                ' An unrecognised type clears all three flags, but blnFoundMsgType stays True.
                blnIsRadioOnly = False
                blnIsPostOffice = False
                blnIsP2P = False
            End If

            ' Overwrites the msgp2p, msgro and msgpostoffice values the caller passed in, so
            ' message-body tags show the template's type.
            AddVariable("msgp2p", blnIsP2P.ToString(), True)
            AddVariable("msgro", blnIsRadioOnly.ToString(), True)
            AddVariable("msgpostoffice", blnIsPostOffice.ToString(), True)

        End If

        '    Find 'ReadOnly' statement

        strType = ParseTagLine("readonly:", strFileContents).Trim.ToUpper
        If strType = "" Then
            ' Protected is used only when no ReadOnly line gives a value.
            strType = ParseTagLine("protected:", strFileContents).Trim.ToUpper
        End If
        If strType = "YES" Or strType = "TRUE" Then
            blnReadOnly = True
        Else
            blnReadOnly = False
        End If

        '   Find 'To:' statement

        strTo = ParseTagLine("to:", strFileContents).Trim

        '   Find 'CC:' statement

        strCC = ParseTagLine("cc:", strFileContents).Trim

        '   Find 'Subj:' statement

        strSubject = ParseTagLine("subj:", strFileContents).Trim
        If strSubject = "" Then
            ' Subj is looked for first. Subject: does not contain the text subj:, so each line can
            ' match only its own tag.
            strSubject = ParseTagLine("subject:", strFileContents).Trim
        End If

        '	Find 'Attach:' statement

        strAttachedFiles = ParseTagLine("attach:", strFileContents).Trim
        If strAttachedFiles = "" Then
            ' The template's attachments are appended to any form XML paths already in
            ' strAttachments, not put in their place.
            strAttachedFiles = ParseTagLine("attachments:", strFileContents).Trim
        End If
        If strAttachedFiles <> "" Then
            If strAttachments = "" Then
                strAttachments = strAttachedFiles
            Else
                strAttachments += "," + strAttachedFiles
            End If
        End If

        '   Find 'Message:' statement

        intStart = strFileContents.IndexOf("msg:", StringComparison.InvariantCultureIgnoreCase)
        If intStart >= 0 Then
            intStart += 4
        Else
            intStart = strFileContents.IndexOf("message:", StringComparison.InvariantCultureIgnoreCase)
            If intStart >= 0 Then intStart += 8
        End If
        ' With no marker, everything left after the Def and Form lines are removed becomes the
        ' body.
        If intStart < 0 Then intStart = 0

        '   Extract remainder of template as the message

        If intStart >= 0 Then
            ' Only spaces after the marker are skipped, then one CR and one LF, so text on the
            ' marker line itself stays in the body.
            While intStart < strFileContents.Length AndAlso strFileContents.Chars(intStart) = " "
                intStart += 1
            End While
            If intStart < strFileContents.Length AndAlso strFileContents.Chars(intStart) = vbCr Then intStart += 1
            If intStart < strFileContents.Length AndAlso strFileContents.Chars(intStart) = vbLf Then intStart += 1
            ' The body's tags are filled from every variable, including values the user entered in
            ' forms.
            strMessage = objReplaceFields.ReplaceTagFields(strFileContents.Substring(intStart), "<", ">", dicVariables, "")
        End If

        ' The variables are released. ParseTagLine and AddVariable can't be used again until the
        ' next ReadTemplate. AttachFormVariables takes its dictionary as an argument instead.
        dicVariables = Nothing

        Return True
    End Function

#End Region

#Region "'Private Interface'"

    ''' <summary>
    ''' Lower-cased variable name mapped to its value and its form-XML flag. It exists only while
    ''' ReadTemplate runs.
    ''' </summary>
    Private dicVariables As Dictionary(Of String, TemplateVariable)

    Private Function MergeInputFormVariables(ByVal strXml As String) As Boolean
        '
        '   This merges the variables from form XML attached to a message, into the dicVariables dictionary.
        '
        Dim strError As String = MergeFormVariables.ValidateReceivedFormXml(strXml)
        ' A non-empty string from the validator means the XML was rejected. It is logged, and
        ' nothing is merged.
        If strError <> "" Then
            Exceptions("[Templates.MergeInputFormVariables] " + strError, True)
            Return False
        End If

        Dim objXml As New XMLlib.XMLclass
        Dim objRoot As XMLlib.XMLelement = objXml.Parse(strXml, False)
        If objRoot Is Nothing Then Return False
        Dim objFormParmsElement As XMLlib.XMLelement = objRoot.Find("form_parameters")
        ' The XML counts as a received form only if it has both a form_parameters element and a
        ' variables element; either one missing gives False without a log entry.
        If objFormParmsElement Is Nothing Then Return False

        Dim objVariables As XMLlib.XMLelement = objRoot.Find("variables")
        If objVariables Is Nothing Then Return False
        Dim objVariableList As List(Of XMLlib.XMLelement) = objVariables.Elements("")
        If objVariableList Is Nothing Then Return False
        ' Limits on untrusted input: at most 10,000 variables, and at most 16,777,216 decoded
        ' characters added up across all values.
        If objVariableList.Count > 10000 Then
            Exceptions("[Templates.MergeInputFormVariables] The form XML contains more than 10,000 variables.", True)
            Return False
        End If

        Dim lngTotalBytes As Int64 = 0
        For Each objElement As XMLlib.XMLelement In objVariableList
            Try
                Dim strName As String = objElement.strName.ToLower()
                Dim strValue As String = MergeFormVariables.DecodeReceivedFormVariableValue(objElement.strValue)

                ' Counts characters of the decoded value, not encoded bytes.
                lngTotalBytes += strValue.Length
                If lngTotalBytes > 16777216L Then
                    Exceptions("[Templates.MergeInputFormVariables] The form XML contains more than 16 MB of variable data.", True)
                    Return False
                End If

                ' Received values overwrite variables of the same lower-cased name and are marked
                ' as not for XML. An earlier value of that name is lost.
                If dicVariables.ContainsKey(strName) Then
                    dicVariables(strName).strValue = strValue
                    dicVariables(strName).blnIncludeInXML = False
                Else
                    Dim objVar As New TemplateVariable
                    objVar.strName = strName
                    objVar.strValue = strValue
                    objVar.blnIncludeInXML = False
                    dicVariables.Add(strName, objVar)
                End If
            Catch ex As Exception
                ' Any error on one variable stops the merge. Variables merged before it stay in
                ' the dictionary.
                Exceptions("[Templates.MergeInputFormVariables] Error processing a form variable: " + ex.ToString(), True)
                Return False
            End Try
        Next objElement

        Return True

    End Function

    ''' <summary>
    ''' Private function to find the specified tag (or the content of an unlabeled line if input tag is "") in the template
    ''' </summary>
    Private Function ParseTagLine(ByVal strTag As String, ByVal strTemp As String) As String

        Dim strOutput As String = ""
        Dim intStart As Integer
        Dim intEnd As Integer
        Dim intFirstNonTagLine As Integer

        ' If either argument is Nothing, "" is returned.
        If strTag Is Nothing Or strTemp Is Nothing Then Return ""

        Try
            intStart = 0
            intEnd = intFirstNonTagLine

            '   Find 'Tag:' in template

            If strTag <> "" Then
                ' Only the first case-insensitive match counts, so a later line with the same tag
                ' is ignored.
                intStart = strTemp.IndexOf(strTag, StringComparison.OrdinalIgnoreCase)
                If intStart < 0 Then Return ""
                intStart += strTag.Length
            End If

            '   Find end of initialization

            intFirstNonTagLine = strTemp.IndexOf("msg:", StringComparison.InvariantCultureIgnoreCase)
            If intFirstNonTagLine < 0 Then
                intFirstNonTagLine = strTemp.IndexOf("message:", StringComparison.InvariantCultureIgnoreCase)
                If intFirstNonTagLine < 0 Then
                    intFirstNonTagLine = strTemp.Length
                End If
            End If

            If intStart >= intFirstNonTagLine Then Return ""

            ' The value runs from just after the tag to the next CR, or to the end of the text.
            ' Tags in it are replaced from dicVariables.
            intEnd = strTemp.IndexOf(vbCr, intStart)                   'terminate with CR-LF
            If intEnd < 0 Then intEnd = strTemp.Length

            strOutput = strTemp.Substring(intStart, intEnd - intStart)     '   Extract rest of line
            strOutput = objReplaceFields.ReplaceTagFields(strOutput, "<", ">", dicVariables, "")
        Catch
            ' Any error is logged and gives "", which callers treat the same as a missing tag.
            Exceptions("[ParseTagLine] " + Err.Description, True)
            Return ""
        End Try

        Return strOutput
    End Function

    ''' <summary>
    ''' Parses a 'Form:' statement to load an HTML input form and pass control to the form handler
    ''' </summary>
    Private Function ParseFormStatement(ByVal strInput As String) As Boolean

        Dim strListItem As String
        Dim strFilePath As String = ""
        Dim strXMLFile As String = ""
        Dim strFormHtml As String
        Dim strKey As String
        Dim strValue As String

        ' The first item is the form file. An optional second item is the display name for the
        ' attached form XML.
        Dim lstParam As List(Of String) = ParseList(strInput, ",", ">")
        If lstParam.Count < 1 Then Return False

        strFilePath = lstParam(0)
        If lstParam.Count >= 2 Then
            strXMLFile = lstParam(1)
        End If

        ' A name with no ".htm" anywhere gets ".html" added: "Ics213" becomes "Ics213.html", while
        ' "x.htm" is left alone.
        If strFilePath.IndexOf(".htm", StringComparison.InvariantCultureIgnoreCase) < 0 Then
            strFilePath = strFilePath + ".html"
        End If

        ' Names without a backslash are looked up like templates. If the lookup fails, the bare
        ' name is left as is for the existence check.
        If Not strFilePath.Contains("\") Then
            Dim objFoundFile As FileDescriptor = FindTemplateFile(strFilePath)
            If objFoundFile IsNot Nothing Then strFilePath = objFoundFile.FullPath
        End If

        If Not IO.File.Exists(strFilePath) Then
            MsgBox("Form file does not exist: " + strFilePath)
            blnAbortMessage = True
            Return False
        End If

        '   Convert form <INPUT> fields to HTML

        strFormHtml = objReplaceFields.ConvertFormToHtmlFile(strFilePath, dicVariables)

        '   Launch a browser to display the form

        Dim dicValue As Dictionary(Of String, String)

        ' RunForm blocks until the form is submitted, cancelled or closed. The server is dropped
        ' as soon as RunForm returns.
        objFormServer = New FormServer(objFormMessageEditor)

        dicValue = objFormServer.RunForm(strFormHtml)

        objFormServer = Nothing

        '   The GUI has completed, or exited due to error/cancel

        If dicValue IsNot Nothing Then

            '   Check for user cancel

            If dicValue.ContainsKey(strFormSubmit.Trim.ToLower) Then
                strValue = dicValue(strFormSubmit.Trim.ToLower)

                If strValue.IndexOf(strFormCancel.Trim.ToLower, StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    blnAbortMessage = True      ' cancel message
                    Return False
                End If

                '   Check for "no xml" button

                If strValue.IndexOf(strFormNoXML.Trim.ToLower, StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    strXMLFile = ""             ' blank out file name, so we won't attach the form XML in this message
                End If
            End If

            '   Check for "attach form XML" variable

            If dicValue.ContainsKey(strFormAttachXML.Trim.ToLower) Then
                strValue = dicValue(strFormAttachXML.Trim.ToLower)
                If strValue.IndexOf("false", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    strXMLFile = ""         ' blank out file name so we won't attach the form XML in this message
                End If
            End If

            '   Check for embedded Setting that disables attaching form XML
            If blnAttachFormXML = False Then
                strXMLFile = ""
            End If

            '   Update variables in returned dictionary

            For Each objVar In dicValue

                strKey = objVar.Key.Trim.ToLower
                strValue = objVar.Value

                '   'Attached_file' variable, and secondary variable 'attached_text'

                If strKey.StartsWith("attached_file") Then
                    Dim strSuffix As String = ""
                    If strKey.Length >= 4 + 10 Then
                        strSuffix = strKey.Substring(13)
                    End If
                    Dim strAttachedTextName As String = "attached_text" + strSuffix
                    If dicValue.ContainsKey(strAttachedTextName) Then
                        '   Note: if the dictionary contains both 'attached_file' and 'attached_text' variables then we have a file that should be attached

                        Dim objFile As New FileDescriptor
                        ' The file's name and contents come from form fields, not from disk. These
                        ' pairs are kept out of the variables.
                        objFile.Name = strValue
                        objFile.Text = dicValue(strAttachedTextName)
                        lstAttachedFile.Add(objFile)
                    End If

                ElseIf strKey.StartsWith("attached_text") Then
                    '   Handled above during the 'attached_file' pass through dicValue

                Else
                    '   Normal variable
                    AddVariable(strKey, strValue)
                End If
            Next objVar
        Else
            '   user clicked on the X to close the form, rather than clicking on Send, reply, or cancel
            '   returned value was Nothing
            blnAbortMessage = True
            Return False
        End If

        '   Attach the form XML
        If strXMLFile <> "" Then
            ' A name with no ".html" gets it added. This name is stored as display_form and also
            ' forms the XML file name.
            If strXMLFile.IndexOf(".html", StringComparison.InvariantCultureIgnoreCase) < 0 Then
                strXMLFile = strXMLFile + ".html"
            End If
            ' Runs before the template's Attach line is read, so this file comes first in
            ' strAttachments.
            AttachFormVariables(strXMLFile, dicVariables)
        End If

        Return True

    End Function

    ''' <summary>Attach a file containing data for all form variables as XML. This may be used to save the "state" of the form, or to send a PDF file to the recipient.</summary>
    Public Sub AttachFormVariables(strDisplayName As String, dicVar As Dictionary(Of String, TemplateVariable))


        ' Does nothing when the setting is off, even when called directly.
        If blnAttachFormXML Then        ' can be overridden by a Settings token

            Try
                Dim objXml As New XMLlib.XMLclass()
                objXml.BeginRecord(2)                       ' 2 spaces per level
                objXml.BeginBlock("SOLRITRA_Express_Form", "", "")
                objXml.BeginBlock("form_parameters", "", "")
                objXml.AddElement("xml_file_version", "1.0")
                objXml.AddElement("solritra_express_version", Application.ProductVersion)
                ' form_parameters records who sent the form, when, which display form and which
                ' reply template. A received copy is checked for this element when it is merged
                ' back in.
                objXml.AddElement("submission_datetime", FormatNetTime())
                objXml.AddElement("senders_callsign", strMyCallsign)
                objXml.AddElement("grid_square", strMyGridSquare)
                objXml.AddElement("display_form", strDisplayName)
                objXml.AddElement("reply_template", strReplyTemplate)
                objXml.EndBlock()

                objXml.BeginBlock("variables", "", "")
                For Each objVar In dicVar
                    Dim objVariable As TemplateVariable = objVar.Value
                    ' Only variables flagged for XML are written. Caller parameters for the
                    ' received message and merged received values are left out unless a later step
                    ' added them again.
                    If objVariable.blnIncludeInXML Then
                        '   strip any invalid characters, which would cause the XML to not display in IE
                        Try
                            ' Names that are not valid NCNames are logged and skipped. A key that
                            ' starts with a digit, such as "2nd", is one example, because it can't
                            ' be an element name.
                            Xml.XmlConvert.VerifyNCName(objVar.Key)
                        Catch ex As Xml.XmlException
                            Exceptions("[Templates.AttachFormVariables] Skipped field with invalid XML name: " + objVar.Key, True)
                            Continue For
                        End Try

                        Dim intReplacedInField As Integer = 0
                        ' Characters XML can't hold are replaced and the count is logged, so the
                        ' value stays in the file instead of breaking the whole document.
                        Dim strSafeValue As String = MakeSafeXmlElementValue(objVariable.strValue, intReplacedInField)
                        If intReplacedInField > 0 Then
                            Exceptions("[Templates.AttachFormVariables] Replaced " + intReplacedInField.ToString + " invalid XML character(s) in field " + objVar.Key, True)
                        End If
                        objXml.AddElement(objVar.Key, strSafeValue)
                    End If
                Next objVar
                objXml.EndBlock()
                objXml.EndBlock()
                Dim strFormXML As String = objXml.EndRecord()

                '   Save XML to file

                Dim strPath As String = strExecutionDirectory & CallsignAndQualifier() + "\Temp\"
                If Not IO.Directory.Exists(strPath) Then IO.Directory.CreateDirectory(strPath)

                ' Display name "Ics213_viewer.html" gives "SOLRITRA_Express_Form_Ics213_viewer.xml":
                ' the part after the last dot is replaced by ".xml". The same display name writes
                ' to the same file again.
                Dim strXmlName As String = "SOLRITRA_Express_Form_" + strDisplayName
                Dim intExt As Integer = strXmlName.LastIndexOf(".")
                If intExt > 0 Then strXmlName = strXmlName.Substring(0, intExt)
                strXmlName += ".xml"

                Try
                    If Not IO.Directory.Exists(strPath) Then IO.Directory.CreateDirectory(strPath)
                    IO.File.WriteAllText(strPath + strXmlName, strFormXML)
                    ' Adds the written file's full path to the comma-separated attachment list.
                    If strAttachments = "" Then
                        strAttachments = strPath + strXmlName
                    Else
                        strAttachments += "," + strPath + strXmlName
                    End If

                Catch ex As Exception
                    ' A write failure shows a message box and the path is not attached. Any other
                    ' error is logged by the outer handler.
                    MsgBox("Error writing form data to " + strXmlName + ": " + Err.Description)
                End Try

            Catch ex As Exception
                Exceptions("Templates.AttachFormVariables exception: " + Err.Description, True)
            End Try
        End If
    End Sub


    Private Function MakeSafeXmlElementValue(strValue As String, ByRef intReplacedCharacters As Integer) As String
        '
        '	Filter out invalid characters that are not allowed in XML documents
        '
        intReplacedCharacters = 0

        ' Nothing gives "" and an empty string is returned as is, both with a count of 0.
        If String.IsNullOrEmpty(strValue) Then
            Return If(strValue, "")
        End If

        Dim sb As New Text.StringBuilder(strValue.Length)

        Dim i As Integer = 0
        While i < strValue.Length
            Dim ch As Char = strValue(i)

            ' A high surrogate followed by a low surrogate is kept as one pair, so characters
            ' outside the Basic Multilingual Plane survive.
            If Char.IsHighSurrogate(ch) AndAlso i + 1 < strValue.Length AndAlso Char.IsLowSurrogate(strValue(i + 1)) Then

                sb.Append(ch)
                sb.Append(strValue(i + 1))
                i += 2
                Continue While
            End If

            ' Lone surrogates and characters XML forbids are each replaced by one replacement
            ' character: "A" & ChrW(1) & "B" gives three characters, and the count becomes 1.
            If Not Char.IsSurrogate(ch) AndAlso Xml.XmlConvert.IsXmlChar(ch) Then
                sb.Append(ch)
            Else
                sb.Append("�"c)
                intReplacedCharacters += 1
            End If

            i += 1
        End While

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Private function to process 'Def' statements
    ''' </summary>
    Private Function ParseDefStatement(ByVal strInput As String) As Boolean

        Dim intN As Integer = 0
        Dim strVariable As String
        Dim strValue As String

        '   The syntax is a variable name followed by '=' and then the value

        While intN < strInput.Length AndAlso strInput.Chars(intN) <> "="
            intN += 1
        End While

        If intN >= strInput.Length Then Return False

        strVariable = strInput.Substring(0, intN).Trim.ToLower
        ' The value goes through ParseTagLine with an empty tag. That keeps only its first line
        ' and fills in tags from variables defined so far, so "Def: greeting=Hi <msgsender>"
        ' stores the sender's value.
        strValue = ParseTagLine("", strInput.Substring(intN + 1).Trim).Trim

        AddVariable(strVariable, strValue)

        Return True
    End Function

    ''' <summary>
    ''' Private function to add a variable to the variables list (dictionary)
    ''' </summary>
    Private Sub AddVariable(ByVal strVarName As String, ByVal strVarValue As String, Optional blnIncludeInXML As Boolean = True)
        ' Names are trimmed and lower-cased, so tag lookups ignore case. Adding a name again
        ' updates both the value and the XML flag in place, and the flag defaults to included.
        strVarName = strVarName.Trim.ToLower

        If dicVariables.ContainsKey(strVarName) Then
            dicVariables(strVarName).strValue = strVarValue
            dicVariables(strVarName).blnIncludeInXML = blnIncludeInXML
            Exit Sub
        End If

        Dim objNew As New TemplateVariable
        objNew.strName = strVarName
        objNew.strValue = strVarValue
        objNew.blnIncludeInXML = blnIncludeInXML

        dicVariables.Add(strVarName, objNew)
    End Sub

#End Region
End Class
