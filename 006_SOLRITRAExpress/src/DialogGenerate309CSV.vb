Option Compare Text
Public Class DialogGenerate309CSV


    Private obj309Dialog As DialogGenerate309
    Private sbOutput As System.Text.StringBuilder
    Private strDelim As String = ","
    ''' <summary>
    ''' Order here is the output column order. Names also form INI keys and Select Case labels, so
    ''' renaming one loses its saved choice and must be matched below.
    ''' </summary>
    Private lstColumns As New List(Of Globals.CSVColumn) From {New Globals.CSVColumn("Message ID", True),
        New Globals.CSVColumn("Time", True),
        New Globals.CSVColumn("From", True),
        New Globals.CSVColumn("To", True),
        New Globals.CSVColumn("Subject", True),
        New Globals.CSVColumn("Location", True),
        New Globals.CSVColumn("Mailbox"),
        New Globals.CSVColumn("Message Type"),
        New Globals.CSVColumn("Compressed Size"),
        New Globals.CSVColumn("Viewed"),
        New Globals.CSVColumn("Replied"),
        New Globals.CSVColumn("Forwarded"),
        New Globals.CSVColumn("Acknowledged"),
        New Globals.CSVColumn("Attachment"),
        New Globals.CSVColumn("Attachment Opened")}

    ''' <summary>
    ''' obj309 supplies the messages to export and the date formatting.
    ''' </summary>
    Public Sub New(ByVal obj309 As DialogGenerate309)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        obj309Dialog = obj309

    End Sub

    Private Sub DialogGenerate309CSV_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Fill the checked list box

        cblColumns.Items.Clear()
        ' One click toggles a check without first selecting the item.
        cblColumns.CheckOnClick = True
        For Each objColumn In lstColumns
            ' Saved choice per station; the flag given in the list is the default when no entry
            ' exists.
            objColumn.blnSelected = Globals.objINIFile.GetBoolean(Globals.CallsignAndQualifier, "309 CSV Column " & objColumn.strColName, objColumn.blnSelected)
            cblColumns.Items.Add(objColumn.strColName, objColumn.blnSelected)
        Next


        ' Fill in the filename for output CSV file

        txtCSVFile.Text = Globals.objINIFile.GetString(Globals.CallsignAndQualifier, "309 CSV File", "")

        ' Fill in the delimiter

        Dim strDelim As String = Globals.objINIFile.GetString(Globals.CallsignAndQualifier, "309 CSV Delimiter", "Comma")

        ' Option Compare Text makes this case-insensitive. Any other saved value checks neither
        ' button and keeps the comma; the next save then stores Comma.
        If strDelim = "Comma" Then

            Me.strDelim = ","
            rboDelimComma.Checked = True

        ElseIf strDelim = "Tab" Then

            Me.strDelim = vbTab
            rboDelimTab.Checked = True

        End If

    End Sub

    Private Sub btnGenerateFile_Click(sender As Object, e As EventArgs) Handles btnGenerateFile.Click


        ' Check for entry into filename 
        If txtCSVFile.Text.Trim = "" Then

            MsgBox("You must specify the CSV file for the output", vbExclamation)
            txtCSVFile.Focus()
            Exit Sub
        End If
        ' Both a colon and a backslash must appear somewhere, so a relative name or a path such as
        ' \\host\share\a.csv is rejected.
        If (txtCSVFile.Text.Contains(":") = False Or txtCSVFile.Text.Contains("\") = False) And Not txtCSVFile.Text.Trim.StartsWith("/") Then

            MsgBox("You must specify the drive letter and folder where the CSV file will be written", vbExclamation)
            txtCSVFile.Focus()
            Exit Sub
        End If

        ' append .csv if needed
        If txtCSVFile.Text.Trim.ToLower.EndsWith(".csv") = False Then txtCSVFile.Text = txtCSVFile.Text.Trim & ".csv"

        ' Save the settings
        SaveParameters()

        ' Generate the CSV file
        GenerateCSVFile()

    End Sub

    ''' <summary>
    ''' Relies on SaveParameters having just run, since it refreshes strDelim and each column's
    ''' blnSelected from the form.
    ''' </summary>
    Private Sub GenerateCSVFile()

        ' Use the entries on the form to write the CSV file

        Dim objMessages As List(Of Message309)

        ' Generate the CSV text


        If txtCSVFile.Text.Trim <> "" Then

            Me.Cursor = Cursors.WaitCursor

            ' Initialize the string builder

            sbOutput = New System.Text.StringBuilder

            ' Generate the column headers

            GenerateColumnHeaders()

            ' Generate the line for each message

            objMessages = obj309Dialog.Select309Messages

            For Each objMessage As Message309 In objMessages

                GenerateCSVLine(objMessage)

            Next

            ' Write the file

            Try

                ' Overwrites any existing file and writes UTF-8 without a byte order mark.
                System.IO.File.WriteAllText(txtCSVFile.Text.Trim, sbOutput.ToString)
                Me.Cursor = Cursors.Default
                MsgBox("The CSV file with " & objMessages.Count.ToString & " entries was written to " & txtCSVFile.Text.Trim, vbInformation)

            Catch
                Me.Cursor = Cursors.Default
                MsgBox("Error generating CSV file: " & Err.Description, vbExclamation)
            End Try


        End If

    End Sub

    Private Sub GenerateColumnHeaders()

        ' Generate the line with the column headers

        Dim blnFirst As Boolean = True

        For Each objColumn In lstColumns

            If objColumn.blnSelected = True Then

                ' A delimiter precedes every selected column but the first, e.g. "Message
                ' ID,Time,From".
                If blnFirst = False Then sbOutput.Append(strDelim)
                blnFirst = False

                sbOutput.Append(objColumn.strColName)

            End If
        Next

        sbOutput.AppendLine()

    End Sub

    Private Sub GenerateCSVLine(ByVal objMessage As Message309)

        ' Generate a line with the info for this message

        Dim blnFirst As Boolean = True

        For Each objColumn In lstColumns

            If objColumn.blnSelected = True Then

                If blnFirst = False Then sbOutput.Append(strDelim)
                blnFirst = False

                ' These matches are case-insensitive. A selected name with no Case still gets its
                ' delimiter, leaving an empty field so columns stay aligned.
                Select Case objColumn.strColName

                    Case "Message ID"

                        ' Written unquoted; the True/False columns below need no quoting since
                        ' they only hold True or False.
                        sbOutput.Append(objMessage.MsgId)

                    Case "Time"

                        sbOutput.Append(QuoteIfNeeded(obj309Dialog.Format309Date(objMessage.MsgDate, True)))

                    Case "From"

                        sbOutput.Append(QuoteIfNeeded(objMessage.Sender))

                    Case "To"

                        Dim strTo As String = ""

                        For Each strTo1 As String In objMessage.Recipients

                            ' Recipients are joined with semicolons, e.g. a and b give "a;b",
                            ' quoted only if the delimiter or a quote appears.
                            If strTo <> "" Then strTo = strTo & ";"
                            strTo = strTo & strTo1

                        Next

                        sbOutput.Append(QuoteIfNeeded(strTo))

                    Case "Subject"

                        sbOutput.Append(QuoteIfNeeded(objMessage.Subject))

                    Case "Location"

                        sbOutput.Append(QuoteIfNeeded(objMessage.Location))

                    Case "Mailbox"

                        sbOutput.Append(QuoteIfNeeded(objMessage.Folder))

                    Case "Compressed Size"

                        sbOutput.Append(QuoteIfNeeded(objMessage.CSize))

                    Case "Message Type"

                        sbOutput.Append(QuoteIfNeeded(objMessage.MsgType))

                    Case "Viewed"

                        ' Viewed is the inverse of Unread, so a missing or unrecognised Unread
                        ' value exports as True.
                        Dim strViewed As String = "True"
                        If ParseTrueFalse(objMessage.Unread) = "True" Then strViewed = "False"
                        sbOutput.Append(strViewed)

                    Case "Replied"

                        sbOutput.Append(ParseTrueFalse(objMessage.Replied))

                    Case "Acknowledged"

                        sbOutput.Append(ParseTrueFalse(objMessage.Acknowledged))

                    Case "Forwarded"

                        sbOutput.Append(ParseTrueFalse(objMessage.Forwarded))

                    Case "Attachment"

                        sbOutput.Append(ParseTrueFalse(objMessage.Attachment))

                    Case "Attachment Opened"

                        sbOutput.Append(ParseTrueFalse(objMessage.AttachmentsOpened))

                End Select

            End If

        Next

        sbOutput.AppendLine()

    End Sub

    ''' <summary>
    ''' Any case of "true" gives "True"; Nothing or any other text gives "False".
    ''' </summary>
    Private Function ParseTrueFalse(ByVal strIn As String) As String

        ' Given a text representation of true or false, return the standard capitalized version in English

        If strIn Is Nothing Then

            ParseTrueFalse = "False"

        ElseIf strIn.ToUpper = "TRUE" Then

            ParseTrueFalse = "True"

        Else

            ParseTrueFalse = "False"

        End If

    End Function

    ''' <summary>
    ''' Only the current delimiter or a double quote triggers quoting; Nothing becomes an empty
    ''' field. Quoted values are trimmed, unquoted ones are not.
    ''' </summary>
    Private Function QuoteIfNeeded(ByVal strInput As String) As String

        ' If there is a delimiter or double quote in the string, quote it

        If strInput Is Nothing Then

            QuoteIfNeeded = ""

        ElseIf strInput.Contains(strDelim) Or strInput.Contains("""") Then

            QuoteIfNeeded = QuoteText(strInput)

        Else

            QuoteIfNeeded = strInput

        End If
    End Function

    ''' <summary>
    ''' Example: He said "hi" becomes "He said ""hi""".
    ''' </summary>
    Private Function QuoteText(ByVal strInput As String) As String

        ' Make a double-quote delimited string for the argument
        ' Any double quotes in the argument are converted to two adjacent double quotes
        ' and the string as a whole is enclosed in double quotes

        Dim strOut As String

        If strInput Is Nothing Then

            QuoteText = ""

        Else

            strInput = strInput.Trim

            If strInput.Contains("""") Then

                ' Double up the quotes if needed

                strOut = Nothing

                ' Iterating a String yields Chars, compared here as one-character strings; strOut
                ' starting as Nothing concatenates as empty.
                For Each strChar As String In strInput

                    If strChar = """" Then strOut = strOut & """"
                    strOut = strOut & strChar

                Next

            Else

                strOut = strInput

            End If

            QuoteText = """" & strOut & """"

        End If

    End Function

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click

        ' Settings are saved on exit even if no file was generated.
        SaveParameters()
        Me.Close()

    End Sub

    Private Sub btnFileBrowse_Click(sender As Object, e As EventArgs) Handles btnFileBrowse.Click

        ' Invoke the save file dialog

        Dim ofdObject As New SaveFileDialog

        ofdObject.DefaultExt = ".csv"
        ofdObject.FileName = "Tortatra_Messages.csv"
        ofdObject.Title = "CSV file for messages"

        If ofdObject.ShowDialog = Windows.Forms.DialogResult.OK Then

            txtCSVFile.Text = ofdObject.FileName

        End If

    End Sub

    Private Sub SaveParameters()

        ' Write the most recent entries to the INI file

        ' Columns

        For Each objItem In cblColumns.Items

            ' GetItemCheckState 0 is Unchecked, so an Indeterminate item counts as checked.
            ' IndexOf finds the first match, which relies on unique column names.
            Dim strItem As String = objItem.ToString

            ' Convert string to true or false

            Dim blnChecked As Boolean = Not (cblColumns.GetItemCheckState(cblColumns.Items.IndexOf(objItem)) = 0)

            ' Find the entry in the list of columns
            For Each objColumn In lstColumns

                If objColumn.strColName = strItem Then

                    ' Update the selection value and rewrite the item to the INI file
                    objColumn.blnSelected = blnChecked
                    Globals.objINIFile.WriteBoolean(Globals.CallsignAndQualifier, "309 CSV Column " & objColumn.strColName, objColumn.blnSelected)
                    Exit For

                End If

            Next

        Next

        ' Output file

        Globals.objINIFile.WriteString(Globals.CallsignAndQualifier, "309 CSV File", txtCSVFile.Text.Trim)

        ' Delimiter

        If rboDelimTab.Checked Then

            ' strDelim is set only on load and here, so the export uses the delimiter chosen at
            ' click time.
            strDelim = vbTab
            Globals.objINIFile.WriteString(Globals.CallsignAndQualifier, "309 CSV Delimiter", "Tab")

        Else

            strDelim = ","
            Globals.objINIFile.WriteString(Globals.CallsignAndQualifier, "309 CSV Delimiter", "Comma")

        End If

    End Sub
End Class
