' Builds an ICS-309 communications log as HTML and converts it to a PDF file with NReco's
' HtmlToPdfConverter, using the folders, date range and header fields chosen in this dialog. On
' load the dialog restores per-callsign settings from the INI file, and SaveValues writes them
' back. Generate309 first gathers and time-sorts the messages through Select309Messages and
' Make309MessageEntry. It then counts the pages, and only after that emits the header, rows and
' footer of each page into the shared sbHtml builder. The counting and generating routines use the
' same line arithmetic, so the "Page N of M" totals match the pages actually produced. With Option
' Compare Text, every string "=" comparison here is case-insensitive, including the folder-name
' matches.
Option Compare Text
Imports System.IO
Imports NReco.PdfGenerator
Public Class DialogGenerate309

    ''' <summary>
    ''' Created fresh by each Generate309 call and appended to by the header, row, blank-line and
    ''' footer routines. Those routines must run in order because each depends on the tags the
    ''' previous one left open.
    ''' </summary>
    Private sbHtml As Text.StringBuilder               ' The project is constructed in this string builder
    ''' <summary>
    ''' Chooses between the two layouts, one row per message with stacked recipients or one row per
    ''' recipient. The loaded value is replaced by the radio button state when Generate is clicked.
    ''' </summary>
    Private blnMultiRecipCombine As Boolean = True   ' True if recipient names are to be combine in a single html row per
    Private bln309UTCtime As Boolean ' True if UTC times are to be used on the ICS-309 report
    Private blnSelectUTCtime As Boolean ' True if UTc times are used to select messages
    Public str309DateFormat As String
    ''' <summary>
    ''' Capacity of one page in line units. The page-break tests compare the running line total
    ''' against this value, and LoadPageParameters can overwrite it from the INI "309 Form" section.
    ''' </summary>
    Private intLinesPerPage As Integer = 38     ' Lines per page
    Private intCellPadding As Integer = 3       ' Pixels of cell padding
    Private dblLineHeight As Double = 1.0       ' Multiples of a normal line
    ''' <summary>
    ''' Added for each recipient after the first in the combined layout. For example, three
    ''' recipients use 1.0 + 0.703 + 0.703 = 2.406 lines.
    ''' </summary>
    Private dblAddToLines As Double = 0.703     ' Multiples of a normal line added by each N recipients
    Private dblEmptyLineSize As Double = 1.0    ' Empty line as a multiple of a normal line (with 3 pix cell padding)
    ''' <summary>
    ''' Width of the FROM, TO and blank-row columns. The TIME header is 1.5 times this, and SUBJECT
    ''' takes intPageWidth minus three times this, so with the defaults it is 1200 - 450 = 750
    ''' pixels.
    ''' </summary>
    Private intTableColWidth As Integer = 150    ' Width of table 1st three columns
    Private intPageWidth As Integer = 1200       ' Page with in pixels

    ' Note that these asr all carefully designed with 3 pixels of padding and no padding added by the browser to
    ' ensure that the display fits on to a single page.

    Private aryStandardFolder As String() = {"Inbox", "Sent Items", "Outbox", "Read Items", "Saved Items", "Drafts", "Deleted Items"}

    ''' <summary>
    ''' Settings are read from the INI section named by Globals.CallsignAndQualifier(), so each
    ''' callsign keeps its own 309 choices. Page geometry is loaded separately by
    ''' LoadPageParameters.
    ''' </summary>
    Private Sub DialogGenerate309_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Set default folder inclusion settings. If none found, set defaults to Inbox, Sent, Outbox, Read, Saved
        Dim strSetting1 As String = Globals.objINIFile.GetString(Globals.CallsignAndQualifier(), "309 Include", "True|True|True|False|True|False|False")
        ' Positions follow the order SaveValues writes: Inbox, Read, Saved, Outbox, Sent, Drafts,
        ' Deleted. The length checks let a shorter stored string leave the missing boxes at their
        ' designer defaults.
        Dim aryFolders = strSetting1.Split("|"c)
        If aryFolders.Length >= 1 AndAlso Convert.ToBoolean(aryFolders(0)) Then chkIncludeInbox.Checked = True
        If aryFolders.Length >= 2 AndAlso Convert.ToBoolean(aryFolders(1)) Then chkIncludeReadMessages.Checked = True
        If aryFolders.Length >= 3 AndAlso Convert.ToBoolean(aryFolders(2)) Then chkIncludeSavedMessages.Checked = True
        If aryFolders.Length >= 4 AndAlso Convert.ToBoolean(aryFolders(3)) Then chkIncludeOutbox.Checked = True
        If aryFolders.Length >= 5 AndAlso Convert.ToBoolean(aryFolders(4)) Then chkIncludeSentMessages.Checked = True
        If aryFolders.Length >= 6 AndAlso Convert.ToBoolean(aryFolders(5)) Then chkIncludeDrafts.Checked = True
        If aryFolders.Length >= 7 AndAlso Convert.ToBoolean(aryFolders(6)) Then chkIncludeDeleted.Checked = True

        ' Both the date picker and the time picker are loaded from the same stored DateTime. Each
        ' picker shows only its own part, and SaveValues merges them back with CombineDateTime.
        chkLimitStartDate.Checked = Globals.objINIFile.GetBoolean(Globals.CallsignAndQualifier(), "309 Limit Start Date", False)
        chkLimitEndDate.Checked = Globals.objINIFile.GetBoolean(Globals.CallsignAndQualifier(), "309 Limit End Date", False)
        dtpStartDate.Value = Globals.objINIFile.GetDateTime(Globals.CallsignAndQualifier(), "309 Start Date", DateTime.Now)
        dtpStartTime.Value = Globals.objINIFile.GetDateTime(Globals.CallsignAndQualifier(), "309 Start Date", DateTime.Now)
        dtpEndDate.Value = Globals.objINIFile.GetDateTime(Globals.CallsignAndQualifier(), "309 End Date", DateTime.Now)
        dtpEndTime.Value = Globals.objINIFile.GetDateTime(Globals.CallsignAndQualifier(), "309 End Date", DateTime.Now)
        txtTaskId.Text = Globals.objINIFile.GetString(Globals.CallsignAndQualifier(), "309 Task ID", "")
        txtTaskName.Text = Globals.objINIFile.GetString(Globals.CallsignAndQualifier(), "309 Task Name", "")
        txtOperationalPeriod.Text = Globals.objINIFile.GetString(Globals.CallsignAndQualifier(), "309 Operational Period", "")
        txtOperatorName.Text = Globals.objINIFile.GetString(Globals.CallsignAndQualifier(), "309 Operator Name", "")
        txtStationId.Text = Globals.objINIFile.GetString(Globals.CallsignAndQualifier(), "309 Station ID", Globals.strMyCallsign)
        txtOutputPdfFile.Text = Globals.objINIFile.GetString(Globals.CallsignAndQualifier(), "309 PDF File", "")

        ' Cached in fields because the event handlers and SaveValues read the fields rather than
        ' the controls.
        blnMultiRecipCombine = Globals.objINIFile.GetBoolean(Globals.CallsignAndQualifier(), "309 Combine Recipients", True)
        str309DateFormat = Globals.objINIFile.GetString(Globals.CallsignAndQualifier(), "309 Date Format", "mm/dd/yy")
        bln309UTCtime = Globals.objINIFile.GetBoolean(Globals.CallsignAndQualifier(), "309 UTC Time", False)
        blnSelectUTCtime = Globals.objINIFile.GetBoolean(Globals.CallsignAndQualifier(), "309 Select UTC Time", False)

        rboCombineRecipients.Checked = blnMultiRecipCombine
        rboSeparateRecipients.Checked = Not (blnMultiRecipCombine)
        cmb309DateFormat.Text = str309DateFormat
        chk309UTCtime.Checked = bln309UTCtime

        ' Sets the checkbox to the loaded value, which raises chkSelectUTC_CheckedChanged only if
        ' the value differs. That handler stores the same value again, so the field and the zone
        ' labels stay in agreement.
        SetSelectZone(blnSelectUTCtime)

        ' The combo lists must be filled before the saved selections are applied, because each
        ' saved name is checked against the list.
        LoadCustomBoxes(cmbCustom1)
        LoadCustomBoxes(cmbCustom2)
        LoadGlobalBoxes(cmbGlobal1)
        LoadGlobalBoxes(cmbGlobal2)

        ' A saved folder name is restored only if it still appears in the list. Otherwise its
        ' include box is cleared, so a folder that no longer exists is never silently selected.
        Dim strCustom1 As String = Globals.objINIFile.GetString(Globals.CallsignAndQualifier(), "309 Custom 1", "")
        If cmbCustom1.Items.Contains(strCustom1) Then
            cmbCustom1.Text = strCustom1
            chkIncludeCustom1.Checked = Globals.objINIFile.GetBoolean(Globals.CallsignAndQualifier(), "309 Use Custom 1", False)
        Else
            chkIncludeCustom1.Checked = False
        End If

        Dim strCustom2 As String = Globals.objINIFile.GetString(Globals.CallsignAndQualifier(), "309 Custom 2", "")
        If cmbCustom2.Items.Contains(strCustom2) Then
            cmbCustom2.Text = strCustom2
            chkIncludeCustom2.Checked = Globals.objINIFile.GetBoolean(Globals.CallsignAndQualifier(), "309 Use Custom 2", False)
        Else
            chkIncludeCustom2.Checked = False
        End If

        Dim strGlobal1 As String = Globals.objINIFile.GetString(Globals.CallsignAndQualifier(), "309 Global 1", "")
        If cmbGlobal1.Items.Contains(strGlobal1) Then
            cmbGlobal1.Text = strGlobal1
            chkIncludeGlobal1.Checked = Globals.objINIFile.GetBoolean(Globals.CallsignAndQualifier(), "309 Use Global 1", False)
        Else
            chkIncludeGlobal1.Checked = False
        End If

        Dim strGlobal2 As String = Globals.objINIFile.GetString(Globals.CallsignAndQualifier(), "309 Global 2", "")
        If cmbGlobal2.Items.Contains(strGlobal2) Then
            cmbGlobal2.Text = strGlobal2
            chkIncludeGlobal2.Checked = Globals.objINIFile.GetBoolean(Globals.CallsignAndQualifier(), "309 Use Global 2", False)
        Else
            chkIncludeGlobal2.Checked = False
        End If

        LoadPageParameters()

    End Sub


    ''' <summary>
    ''' Called both at load and when the checkbox changes. Setting Checked to the value it already
    ''' has raises no further event, so the two calls cannot loop.
    ''' </summary>
    Private Sub SetSelectZone(blnUTC As Boolean)
        chkSelectUTC.Checked = blnUTC
        If blnUTC Then
            lblStartZone.Text = "(UTC)"
            lblEndZone.Text = "(UTC)"
        Else
            lblStartZone.Text = "(Local time)"
            lblEndZone.Text = "(Local time)"
        End If
    End Sub


    ''' <summary>
    ''' Page geometry lives in the shared "309 Form" section, not the per-callsign one. It is
    ''' reloaded after Dialog309PageSize returns OK so that the next report uses the new values.
    ''' </summary>
    Private Sub LoadPageParameters()
        ' Load page parameters from the ini file
        intLinesPerPage = Globals.objINIFile.GetInteger("309 Form", "Lines Per Page", 38)

        intPageWidth = Globals.objINIFile.GetInteger("309 Form", "Page Width", 1200)
        intTableColWidth = Globals.objINIFile.GetInteger("309 Form", "Column Width", 150)
    End Sub


    ' Save all values from the form
    Private Sub SaveValues()

        ' Save the folder inclusion settings
        Dim strSetting1 As String = ""
        ' The order written here must stay aligned with the index checks in
        ' DialogGenerate309_Load, or the boxes will be restored to the wrong folders.
        strSetting1 &= chkIncludeInbox.Checked.ToString & "|"
        strSetting1 &= chkIncludeReadMessages.Checked.ToString & "|"
        strSetting1 &= chkIncludeSavedMessages.Checked.ToString & "|"
        strSetting1 &= chkIncludeOutbox.Checked.ToString & "|"
        strSetting1 &= chkIncludeSentMessages.Checked.ToString & "|"
        strSetting1 &= chkIncludeDrafts.Checked.ToString & "|"
        strSetting1 &= chkIncludeDeleted.Checked.ToString

        Globals.objINIFile.WriteString(Globals.CallsignAndQualifier(), "309 Include", strSetting1)
        Globals.objINIFile.WriteBoolean(Globals.CallsignAndQualifier(), "309 Limit Start Date", chkLimitStartDate.Checked)
        Globals.objINIFile.WriteBoolean(Globals.CallsignAndQualifier(), "309 Limit End Date", chkLimitEndDate.Checked)

        ' The date part and the time part come from separate pickers and are merged into one value
        ' before being stored.
        Dim dttStartDate As DateTime = Globals.CombineDateTime(dtpStartDate.Value, dtpStartTime.Value)
        Globals.objINIFile.WriteDateTime(Globals.CallsignAndQualifier(), "309 Start Date", dttStartDate)
        Dim dttEndDate As DateTime = Globals.CombineDateTime(dtpEndDate.Value, dtpEndTime.Value)
        Globals.objINIFile.WriteDateTime(Globals.CallsignAndQualifier(), "309 End Date", dttEndDate)
        Globals.objINIFile.WriteString(Globals.CallsignAndQualifier(), "309 Task ID", txtTaskId.Text.Trim)
        Globals.objINIFile.WriteString(Globals.CallsignAndQualifier(), "309 Task Name", txtTaskName.Text.Trim)
        Globals.objINIFile.WriteString(Globals.CallsignAndQualifier(), "309 Operational Period", txtOperationalPeriod.Text.Trim)
        Globals.objINIFile.WriteString(Globals.CallsignAndQualifier(), "309 Operator Name", txtOperatorName.Text.Trim)
        Globals.objINIFile.WriteString(Globals.CallsignAndQualifier(), "309 Station ID", txtStationId.Text.Trim)
        Globals.objINIFile.WriteString(Globals.CallsignAndQualifier(), "309 PDF File", txtOutputPdfFile.Text.Trim)
        ' Save the layout settings
        Globals.objINIFile.WriteBoolean(Globals.CallsignAndQualifier(), "309 Combine Recipients", rboCombineRecipients.Checked)
        Globals.objINIFile.WriteBoolean(Globals.CallsignAndQualifier(), "309 Use Custom 1", chkIncludeCustom1.Checked)
        Globals.objINIFile.WriteBoolean(Globals.CallsignAndQualifier(), "309 Use Custom 2", chkIncludeCustom2.Checked)
        Globals.objINIFile.WriteBoolean(Globals.CallsignAndQualifier(), "309 Use Global 1", chkIncludeGlobal1.Checked)
        Globals.objINIFile.WriteBoolean(Globals.CallsignAndQualifier(), "309 Use Global 2", chkIncludeGlobal2.Checked)
        Globals.objINIFile.WriteString(Globals.CallsignAndQualifier(), "309 Custom 1", cmbCustom1.Text)
        Globals.objINIFile.WriteString(Globals.CallsignAndQualifier(), "309 Custom 2", cmbCustom2.Text)
        Globals.objINIFile.WriteString(Globals.CallsignAndQualifier(), "309 Global 1", cmbGlobal1.Text)
        Globals.objINIFile.WriteString(Globals.CallsignAndQualifier(), "309 Global 2", cmbGlobal2.Text)
        Globals.objINIFile.WriteString(Globals.CallsignAndQualifier(), "309 Date Format", str309DateFormat)
        Globals.objINIFile.WriteBoolean(Globals.CallsignAndQualifier(), "309 UTC Time", bln309UTCtime)
        Globals.objINIFile.WriteBoolean(Globals.CallsignAndQualifier(), "309 Select UTC Time", blnSelectUTCtime)

        ' Pushes the written values out through the INI object in one step after all the keys have
        ' been set.
        Globals.objINIFile.Flush()

    End Sub


    ''' <summary>
    ''' The personal folder list is a semicolon-separated string. Entries are trimmed and blanks are
    ''' skipped, so "A; ;B" yields the two items A and B.
    ''' </summary>
    Private Sub LoadCustomBoxes(cmbList As ComboBox)

        cmbList.Items.Clear()
        Dim strFolders As String() = Globals.objINIFile.GetPersonalFolders().Split(";"c)
        For Each strFolder As String In strFolders
            strFolder = strFolder.Trim
            If strFolder <> "" Then
                cmbList.Items.Add(strFolder)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Also refreshes the shared Globals.lstGlobalFolders list. Each entry goes through
    ''' RemoveFolderCount before display, and the displayed text is later matched against
    ''' RegisterEntry.Folder.
    ''' </summary>
    Private Sub LoadGlobalBoxes(cmbList As ComboBox)

        Globals.lstGlobalFolders = Globals.objINIFile.GetGlobalFolders()
        For Each strFolder As String In Globals.lstGlobalFolders
            cmbList.Items.Add(Globals.RemoveFolderCount(strFolder))
        Next

    End Sub

    ''' <summary>
    ''' Validation returns early on the first problem and puts focus on the control concerned, so
    ''' nothing is generated or saved until the path and the folder selection pass.
    ''' </summary>
    Private Sub btnGenerate309_Click(sender As Object, e As EventArgs) Handles btnGenerate309.Click

        ' Make sure we have a pdf file name  with path
        If txtOutputPdfFile.Text.Trim = "" Then
            MsgBox("You must specify the file where the pdf will be written", MsgBoxStyle.Exclamation)
            txtOutputPdfFile.Focus()
            Exit Sub
        End If

        ' Because of the parentheses, a path is accepted if it has both ":" and "\" or if it
        ' starts with "/". For example, "C:\logs\a.pdf" and "/home/a.pdf" pass, but "a.pdf" is
        ' rejected.
        If (Not txtOutputPdfFile.Text.Contains(":") Or Not txtOutputPdfFile.Text.Contains("\")) And Not txtOutputPdfFile.Text.Trim.StartsWith("/") Then
            MsgBox("You must specify the drive letter and folder where the pdf will be written", MsgBoxStyle.Exclamation)
            txtOutputPdfFile.Focus()
            Exit Sub
        End If

        ' Make sure the pdf file name as an extension
        If Not txtOutputPdfFile.Text.Trim.ToLower.EndsWith(".pdf") Then
            txtOutputPdfFile.Text = txtOutputPdfFile.Text.Trim & ".pdf"
        End If

        ' Make sure we have at least one message box selected
        If Not chkIncludeInbox.Checked And
                           Not chkIncludeReadMessages.Checked And
                           Not chkIncludeSavedMessages.Checked And
                           Not chkIncludeOutbox.Checked And
                           Not chkIncludeSentMessages.Checked And
                           Not chkIncludeDrafts.Checked And
                           Not chkIncludeDeleted.Checked And
                           Not chkIncludeCustom1.Checked And
                           Not chkIncludeCustom2.Checked And
                           Not chkIncludeGlobal1.Checked And
                           Not chkIncludeGlobal2.Checked Then
            MsgBox("You must select some of the message boxes", MsgBoxStyle.Exclamation)
            chkIncludeInbox.Focus()
            Exit Sub
        End If

        ' The layout choice is taken from the radio button at click time, before generation reads
        ' the field.
        blnMultiRecipCombine = rboCombineRecipients.Checked

        ' Generate the pdf file
        Generate309()

        ' Settings are saved after generation whether or not the PDF write succeeded, because
        ' Generate309 catches its own exceptions.
        SaveValues()

    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click

        ' Saving on exit keeps the choices even when no report was generated.
        SaveValues()
        Close()

    End Sub


    Private Sub btnPdfBrowse_Click(sender As Object, e As EventArgs) Handles btnPdfBrowse.Click

        ' Only the file name is used. The dialog's extension default and initial name just
        ' pre-fill the path box.
        Dim objFBD As New SaveFileDialog

        objFBD.DefaultExt = ".pdf"

        objFBD.FileName = "ICS-309.pdf"
        objFBD.Title = "PDF file for 309 report"

        ' Allow the user to select the folder the pattern it to.

        If objFBD.ShowDialog() = Windows.Forms.DialogResult.OK Then

            txtOutputPdfFile.Text = objFBD.FileName

        End If

    End Sub

    ''' <summary>
    ''' Control passes through selection, page counting, page generation and then PDF conversion.
    ''' Counting must finish first because every page header and footer needs the total page count.
    ''' </summary>
    Private Sub Generate309()

        Me.Cursor = Cursors.WaitCursor

        ' Generate the contents of the pdf
        sbHtml = New Text.StringBuilder
        sbHtml.AppendLine("<htm><body>")

        ' Selection happens once, and the same list feeds both the count and the output, so the
        ' two passes see identical data.
        Dim lstMessages As List(Of Message309) = Select309Messages()
        Dim intNumberOfPages As Integer

        ' Count how many pages will be required
        If blnMultiRecipCombine Then
            ' The counter used must match the generator chosen below. If they differ, the footers
            ' would show the wrong total.
            intNumberOfPages = CountPagesCombine(lstMessages)
        Else
            intNumberOfPages = CountPagesNoCombine(lstMessages)
        End If

        If blnMultiRecipCombine Then
            GeneratePagesCombine(lstMessages, intNumberOfPages)
        Else
            GeneratePagesNoCombine(lstMessages, intNumberOfPages)
        End If

        sbHtml.AppendLine("</body></html>")

        ' Now we have the html, build and save the pdf

        Try

            ' Set up pdf converter
            Dim objHTMLtoPDFconverter As New HtmlToPdfConverter
            ' Any exception from setting the license is swallowed, so conversion still proceeds
            ' without it.
            Try
                objHTMLtoPDFconverter.License.SetLicenseKey(
                    "YOUR_LICENSE_OWNER",
                    "YOUR_LICENSE_KEY")
            Catch

            End Try

            ' The trimmed text matches what validation checked, and ".pdf" was already appended in
            ' the click handler.
            Dim strOutputFileName As String = txtOutputPdfFile.Text.Trim()
            Dim pdfBytes As Byte() = objHTMLtoPDFconverter.GeneratePdf(sbHtml.ToString())
            IO.File.WriteAllBytes(strOutputFileName, pdfBytes)

            Me.Cursor = Cursors.Default
            MsgBox("The 309 pdf file was written to " & strOutputFileName, MsgBoxStyle.Information)

        Catch ex As Exception
            Me.Cursor = Cursors.Default
            ' Any failure in conversion or in the file write resets the cursor and is reported
            ' here, and no exception leaves the method.
            MsgBox("Error generating pdf file: " & Err.Description, MsgBoxStyle.Exclamation)
        End Try

    End Sub

    ' Select messages to be included in report
    Public Function Select309Messages() As List(Of Message309)

        ' Public so that other code can reuse the same selection. Messages come from the local
        ' database folders first, then Global 1, then Global 2. They are then time-sorted and
        ' renumbered.
        Dim lst309 As New List(Of Message309)
        ' Get the start and end time limits on message selection
        Dim dttLimitStartTime As DateTime
        ' When the bounds are entered in local time they are converted to UTC, so the bounds
        ' passed to GetRegistryList are in UTC in either mode.
        If chkLimitStartDate.Checked Then
            dttLimitStartTime = Globals.CombineDateTime(dtpStartDate.Value, dtpStartTime.Value)
            If Not blnSelectUTCtime Then
                dttLimitStartTime = dttLimitStartTime.ToUniversalTime
            End If
        Else
            ' An unchecked limit uses DateTime.MinValue or MaxValue, the widest possible bounds
            ' for that side of the range.
            dttLimitStartTime = DateTime.MinValue
        End If

        Dim dttLimitEndTime As DateTime
        If chkLimitEndDate.Checked Then
            dttLimitEndTime = Globals.CombineDateTime(dtpEndDate.Value, dtpEndTime.Value)
            If Not blnSelectUTCtime Then
                dttLimitEndTime = dttLimitEndTime.ToUniversalTime
            End If
        Else
            dttLimitEndTime = DateTime.MaxValue
        End If

        ' Get contents of database
        Dim lst = Globals.objExpressDatabase.GetRegistryList(dttLimitStartTime, dttLimitEndTime)
        ' Counts insertion order across all sources. Compare308class uses it to break ties between
        ' messages with equal times.
        Dim intOrder As Integer = 0

        For Each objReg As RegisterEntry In lst

            Dim blnInclude As Boolean = False

            ' Each test can only set blnInclude, never clear it, so a message is kept if any
            ' selected folder matches. The comparisons are case-insensitive because of Option
            ' Compare Text.
            If objReg.Folder = "Inbox" And chkIncludeInbox.Checked Then blnInclude = True
            If objReg.Folder = "Sent Items" And chkIncludeSentMessages.Checked Then blnInclude = True
            If objReg.Folder = "Outbox" And chkIncludeOutbox.Checked Then blnInclude = True
            If objReg.Folder = "Read Items" And chkIncludeReadMessages.Checked Then blnInclude = True
            If objReg.Folder = "Saved Items" And chkIncludeSavedMessages.Checked Then blnInclude = True
            If objReg.Folder = "Drafts" And chkIncludeDrafts.Checked Then blnInclude = True
            If objReg.Folder = "Deleted Items" And chkIncludeDeleted.Checked Then blnInclude = True
            ' Custom folders are matched by the combo text, so the current text is used even if it
            ' was typed rather than picked.
            If chkIncludeCustom1.Checked And objReg.Folder = cmbCustom1.Text Then blnInclude = True
            If chkIncludeCustom2.Checked And objReg.Folder = cmbCustom2.Text Then blnInclude = True

            If blnInclude Then
                Dim objMessage As Message309 = Make309MessageEntry(objReg)
                objMessage.Order = intOrder
                intOrder += 1
                lst309.Add(objMessage)
            End If

        Next

        ' Each global selection runs its own query. If Global 1 and Global 2 name the same folder,
        ' its messages are added twice.
        If chkIncludeGlobal1.Checked Then
            Dim lstGlobal1 As List(Of RegisterEntry) = Globals.objGlobalDatabase.GetRegistryList(dttLimitStartTime, dttLimitEndTime)

            For Each objReg As RegisterEntry In lstGlobal1
                If objReg.Folder = cmbGlobal1.Text Then
                    Dim objMessage As Message309 = Make309MessageEntry(objReg)
                    objMessage.Order = intOrder
                    intOrder += 1
                    lst309.Add(objMessage)
                End If
            Next
        End If

        If chkIncludeGlobal2.Checked Then
            Dim lstGlobal2 As List(Of RegisterEntry) = Globals.objGlobalDatabase.GetRegistryList(dttLimitStartTime, dttLimitEndTime)

            For Each objReg As RegisterEntry In lstGlobal2
                If objReg.Folder = cmbGlobal2.Text Then
                    Dim objMessage As Message309 = Make309MessageEntry(objReg)
                    objMessage.Order = intOrder
                    intOrder += 1
                    lst309.Add(objMessage)
                End If
            Next
        End If

        ' Sort the list by date
        lst309.Sort(New Compare308class)

        ' Renumber to get a sequence order
        intOrder = 0

        ' After sorting, Order is reassigned 0, 1, 2, ... so that it reflects the final report
        ' position rather than the collection order.
        For Each objMessage In lst309
            objMessage.Order = intOrder
            intOrder += 1
        Next   ' Return the list

        Return lst309
    End Function

    ' Create a display entry for each message. Note that dates are converted to local time zone
    Private Function Make309MessageEntry(objReg As RegisterEntry) As Message309

        ' Builds the report row data from one registry entry. It converts the time to local,
        ' classifies the routing, and decides which recipients to show.
        Dim objMessage As New Message309

        ' The MsgDate stored here is local time. Format309Date later decides whether to print it
        ' as local or as UTC.
        objMessage.MsgDate = CDate(objReg.Time).ToLocalTime
        objMessage.MsgId = objReg.MessageId
        objMessage.Subject = objReg.Subject
        objMessage.Location = objReg.Location
        objMessage.Folder = objReg.Folder
        objMessage.Unread = objReg.Unread
        objMessage.Replied = objReg.Replied
        objMessage.Forwarded = objReg.Forwarded
        objMessage.AttachmentsOpened = objReg.AttachmentsOpened
        objMessage.Acknowledged = objReg.Acknowledged
        objMessage.Attachment = objReg.Attachment
        objMessage.CSize = objReg.CSize
        ' "P" routing or a PeerToPeer string that converts to True gives P2P. A Nothing or empty
        ' PeerToPeer skips CBool entirely, and "R" routing gives Radio-Only. Anything else counts
        ' as CMS.
        If objReg.RoutingFlag = "P" OrElse (objReg.PeerToPeer IsNot Nothing AndAlso (objReg.PeerToPeer <> "" AndAlso CBool(objReg.PeerToPeer))) Then
            objMessage.MsgType = "P2P"
        ElseIf objReg.RoutingFlag = "R" Then
            objMessage.MsgType = "Radio-Only"
        Else
            objMessage.MsgType = "CMS"
        End If

        ' The "SMTP:" prefix is stripped so that internet addresses print the same way as
        ' callsigns.
        objMessage.Sender = objReg.Sender.Replace("SMTP:", "")

        objMessage.Recipients = New List(Of String) ' Start a list of recipients
        Dim blnOutboundMsg As Boolean = False
        ' A message is outbound if it sits in an outgoing folder or if its sender is one of our
        ' own callsigns or tactical addresses.
        If objReg.Folder = "Outbox" Or objReg.Folder = "Sent Items" OrElse Globals.IsOurCallsignOrTactical(objMessage.Sender) Then
            blnOutboundMsg = True
        End If

        Dim blnLoopback As Boolean = False
        ' Loopback means at least one destination is ours. This is what switches the recipient
        ' list into filtering mode below.
        If objReg.lstDestinations IsNot Nothing Then
            For Each objDest As DestinationEntry In objReg.lstDestinations
                If Globals.IsOurCallsignOrTactical(objDest.Destination) Then
                    blnLoopback = True
                End If
            Next
        End If

        ' The "(unknown)" placeholder ensures every message contributes at least one row to the
        ' page arithmetic.
        If objReg.lstDestinations Is Nothing OrElse objReg.lstDestinations.Count = 0 Then
            objMessage.Recipients.Add("(unknown)")
        Else
            ' For an inbound message addressed to us, list only our own callsign or tactical addresses
            For Each objDest As DestinationEntry In objReg.lstDestinations
                ' For example, an inbound message from X to [ME, Y] lists only ME. The same
                ' message sent by us lists ME and Y, and an inbound message where no destination
                ' is ours lists every destination.
                If blnOutboundMsg Or Not blnLoopback OrElse Globals.IsOurCallsignOrTactical(objDest.Destination) Then
                    objMessage.Recipients.Add(objDest.Destination.Replace("SMTP:", ""))  ' Remove "SMTP" from any addresses
                End If
            Next
        End If

        Return objMessage

    End Function

    ' Count the pages we need if we are combining recipients into fewer rows
    Private Function CountPagesCombine(lstMessages As List(Of Message309)) As Integer

        ' Mirrors GeneratePagesCombine step by step. Any change to the break rule or line sizes
        ' there must be made here too.
        Dim intNumberOfPages As Integer = 0
        Dim dblCurrentLineNumber As Double = 0.0
        Dim dblLineSize As Double
        ' For example, with 38 lines per page and the running total at 37.5, the next message's
        ' first recipient needs 1.0, and 38.5 > 38, so a new page starts. A follow-on recipient
        ' needs only 0.703.
        For Each objMessage As Message309 In lstMessages
            ' Assume the first line this message takes up one line.
            dblLineSize = dblLineHeight
            For Each strRecipient As String In objMessage.Recipients
                ' We have multiple recipients. The first adds a full line and the rest add a fraction of a line

                If dblCurrentLineNumber + dblLineSize > intLinesPerPage Then
                    ' After a break mid-message, the size goes back to a full line, so the first
                    ' recipient shown on the new page counts as 1.0.
                    intNumberOfPages += 1
                    dblCurrentLineNumber = 0
                    dblLineSize = dblLineHeight
                End If
                dblCurrentLineNumber += dblLineSize
                ' All these calculations set the assumption that additional lines consume a fraction of a line, starting from the second
                dblLineSize = dblAddToLines
            Next
        Next

        ' Counts the final partial page. An empty message list gives zero pages here.
        If dblCurrentLineNumber > 0 Then intNumberOfPages += 1

        Return intNumberOfPages

    End Function

    ' Count the pages if we are not combining recipients in fewer rows
    Private Function CountPagesNoCombine(lstMessages As List(Of Message309)) As Integer

        ' Mirrors GeneratePagesNoCombine: each recipient is a full row of dblLineHeight, with the
        ' same break test.
        Dim intNumberOfPages As Integer = 0
        Dim intNumRows As Integer
        Dim dblCurrentLineNumber As Double = 0.0
        For Each objMessage As Message309 In lstMessages
            ' With 38 lines per page, 40 single-recipient messages fill page 1 with 38 rows and
            ' put 2 rows on page 2, giving a total of 2.
            intNumRows = objMessage.Recipients.Count
            While intNumRows > 0
                If dblCurrentLineNumber + dblLineHeight > intLinesPerPage Then
                    intNumberOfPages += 1
                    dblCurrentLineNumber = 0
                End If
                intNumRows -= 1
                dblCurrentLineNumber += dblLineHeight
            End While
        Next

        ' As in the combined counter, an empty list gives zero pages, yet the generator still
        ' emits one page, so the footer reads "Page 1 of 0".
        If dblCurrentLineNumber > 0 Then intNumberOfPages += 1

        Return intNumberOfPages

    End Function

    ' Put out the standard page header
    Private Sub GeneratePageHeader(intNumberOfPages As Integer, intPageNumber As Integer)

        ' Every page except the last is wrapped in a div that forces a page break after it.
        ' GeneratePageFooter closes that div under the same test.
        If intPageNumber < intNumberOfPages Then
            ' Make sure that everything that precedes is messages between page breaks
            sbHtml.AppendLine("<div style=""PAGE-BREAK-AFTER:always;"">")
        End If

        ' The preparation time is taken when each page header is built, and it is shown in UTC or
        ' local time according to the same flag used for the message times.
        Dim dtNow As DateTime = DateTime.Now
        Dim strTimeNow As String
        If bln309UTCtime Then
            strTimeNow = dtNow.ToUniversalTime.ToString("HH\:mm")
        Else
            strTimeNow = dtNow.ToString("HH\:mm")
        End If

        ' Main border table with one column
        sbHtml.AppendLine("<table border=""1""  cellspacing=""0"" cellpadding=""0"" style=""font-family:Arial;""width:" & intPageWidth.ToString & "px;"">")
        ' The outer border table stays open after this method returns. GeneratePageFooter closes
        ' it, so the two calls must always come in pairs.
        sbHtml.AppendLine("<tr><td>")

        ' First nested table has the preparation date, comms log title and the task number
        sbHtml.Append("<table border=""1""  cellspacing=""0"" cellpadding=""" & intCellPadding.ToString & """ frame=""void"" style=""font-family:Arial;""><tr><td width=""" & (intPageWidth \ 3).ToString & """><b><big>COMMUNICATIONS LOG</big></b></td>")
        sbHtml.Append("<td width=""" & (intPageWidth \ 3).ToString & """><b><big>TASK # " & System.Net.WebUtility.HtmlEncode(txtTaskId.Text.Trim) & "</big></b></td>")
        sbHtml.AppendLine("<td width=""" & (intPageWidth \ 3).ToString & """><table border=""0""  cellspacing=""0"" cellpadding=""" & intCellPadding.ToString & """ frame=""void"" style=""font-family:Arial;""><tr><td>DATE PREPARED: " & Format309Date(dtNow, False) & "</td></tr><tr><td>TIME PREPARED: " & strTimeNow & "</td></tr></table></td>")
        sbHtml.AppendLine("</tr></table></td></tr>")

        ' Second line of the border table
        sbHtml.AppendLine("<tr><td><table border=""1""  cellspacing=""0"" cellpadding=""" & intCellPadding.ToString & """ frame=""void""style=""font-family:Arial;"">")
        sbHtml.AppendLine("<tr><td width=""" & (intPageWidth \ 2).ToString & """>OPERATIONAL PERIOD # " & System.Net.WebUtility.HtmlEncode(txtOperationalPeriod.Text.Trim) & "</td><td width=""" & (intPageWidth \ 2).ToString & """>TASK NAME: " & System.Net.WebUtility.HtmlEncode(txtTaskName.Text.Trim) & "</td></tr></table></td></tr>")

        ' Third line of the border table
        sbHtml.AppendLine("<tr><td><table border=""1""  cellspacing=""0"" cellpadding=""" & intCellPadding.ToString & """ frame=""void"" style=""font-family:Arial;""><tr><td width=""" & ((2 * intPageWidth) \ 3).ToString & """>RADIO OPERATOR NAME: " & System.Net.WebUtility.HtmlEncode(txtOperatorName.Text.Trim) & "</td><td width=""" & (intPageWidth \ 3).ToString & """>STATION I.D. " & System.Net.WebUtility.HtmlEncode(txtStationId.Text.Trim) & "</td></tr></table></td></tr>")

        ' Fourth line of the border table has only one column
        sbHtml.AppendLine("<tr><td align=""center"" style=""background-color:rgb(210,210,210)""><b>LOG</b></td></tr>")
        ' The main table has always 4 columns
        sbHtml.AppendLine("<tr><td><table border=""1"" cellspacing=""0"" cellpadding=""" & intCellPadding.ToString & """ style=""font-family:Arial;""")
        ' TIME gets 1.5 times the column width. With the defaults, the widths are 225, 150, 150
        ' and 750 pixels for SUBJECT.
        sbHtml.AppendLine("<tr><td style=""width:" & ((3 * intTableColWidth) \ 2).ToString & "px"" align=""center""><b>TIME</b></td><td style=""width:" & intTableColWidth.ToString & "px"" align=""center""><b>FROM</b></td><td style=""width:" & intTableColWidth.ToString & "px"" align=""center""><b>TO</b></td><td style=""width:" & (intPageWidth - (3 * intTableColWidth)).ToString & "px"" align=""center""><b>SUBJECT</b></td></tr>")

    End Sub

    ''' <summary>
    ''' Pads the page with empty rows until one more full line would pass intLinesPerPage. For
    ''' example, from 35.2 it adds rows ending at 36.2 and 37.2, then stops because 38.2 &gt; 38. It
    ''' returns the final position.
    ''' </summary>
    Private Function GenerateBlankLines(dblPosition As Double) As Double

        ' Fill out page with blank lines
        While dblPosition + dblLineHeight <= intLinesPerPage
            sbHtml.Append("<tr>")

            ' Blank rows use the same column widths as the data rows, so the grid stays aligned
            ' down to the footer.
            sbHtml.Append("<td style=""width:" & intTableColWidth.ToString & "px"">&nbsp</td>")
            sbHtml.Append("<td style=""width:" & intTableColWidth.ToString & "px"">&nbsp</td>")
            sbHtml.Append("<td style=""width:" & intTableColWidth.ToString & "px"">&nbsp</td>")
            sbHtml.Append("<td style=""width:" & (intPageWidth - intTableColWidth * 3).ToString & "px"">&nbsp</td>")

            sbHtml.AppendLine("</tr>")
            dblPosition += dblLineHeight
        End While

        Return dblPosition

    End Function

    ' Put out the standard page footer
    Private Sub GeneratePageFooter(intNumberOfPages As Integer, intPageNumber As Integer)

        ' Close last table and put out the footer with two columns
        sbHtml.AppendLine("</table></td></tr>")

        ' The page number and total printed here come from the counting pass, so they are correct
        ' only while the counting logic matches the generating logic.
        sbHtml.AppendLine("<tr><td><table border=""1""  cellspacing=""0"" cellpadding=""" & intCellPadding.ToString & """ frame=""void"" style=""font-family:Arial;""><tr><td style=""width:" & (intPageWidth - intTableColWidth).ToString & "px"">Page " & intPageNumber.ToString & " of " & intNumberOfPages.ToString & "</td><td  style=""width:" & intTableColWidth.ToString & "px"" align=""center""><b>309 Form</b></td></tr></table></td></tr>")

        ' Table with last line with credit to WE
        sbHtml.AppendLine("<tr><td><table border=""0"" cellspacing=""0"" cellpadding=""1"" frame=""void"" style=""font-family:Arial;""><tr><td align=""right"" style=""width:" & intPageWidth.ToString & "px"">309 communications log generated by Tortatra Express " & Globals.strTortatraExpressVersion & "</td></tr></table></td></tr>")
        ' Close the border table
        sbHtml.AppendLine("</table>") ' Close the table

        sbHtml.AppendLine("</table>")

        ' This close must match the div opened in GeneratePageHeader for the same page number.
        If intPageNumber < intNumberOfPages Then
            sbHtml.AppendLine("</div>")
        End If

    End Sub

    ' Format and present all the messages in a manner where all recipients are combined in one cell as several lines
    Private Sub GeneratePagesCombine(lstMessages As List(Of Message309), intNumberOfPages As Integer)

        ' Set up a page as a separate table nested within the first column of the "border table"
        Dim dblCurrentLineNumber As Double = 0.0
        ' Put out the page header as a single table with one column
        Dim dblLineSize As Double
        ' Pages are numbered from 1, and the first header is emitted before any rows, even if
        ' there are no messages.
        Dim intPageNumber As Integer = 1

        GeneratePageHeader(intNumberOfPages, intPageNumber)
        Dim blnFirst As Boolean
        For Each objMessage As Message309 In lstMessages

            dblLineSize = dblLineHeight
            blnFirst = True
            ' We will put out all recipients on separate lines
            For Each strRecipient As String In objMessage.Recipients
                ' Checked before each recipient, so a long recipient list can split across pages.
                ' The rest of that message continues on the next page with its time and sender
                ' columns repeated.
                If dblCurrentLineNumber + dblLineSize > intLinesPerPage Then
                    GenerateBlankLines(dblCurrentLineNumber)
                    GeneratePageFooter(intNumberOfPages, intPageNumber)
                    intPageNumber += 1
                    dblCurrentLineNumber = 0.0
                    dblLineSize = dblLineHeight
                    blnFirst = True
                    GeneratePageHeader(intNumberOfPages, intPageNumber)
                End If

                ' The first recipient line of a message, and the first one after a page break,
                ' opens the time, sender and TO cells. Later recipients are added with "<br>"
                ' inside the same TO cell.
                If blnFirst Then
                    ' For the first recipient line, put out the first three columns 
                    sbHtml.Append("<td style=""width:" & intTableColWidth.ToString & "px;white-space:nowrap"" align=""right"">" & Format309Date(objMessage.MsgDate, True) & "</td>")
                    sbHtml.Append("<td style=""width:" & intTableColWidth.ToString & "px;white-space:nowrap"">" & System.Net.WebUtility.HtmlEncode(objMessage.Sender) & "</td>")
                    sbHtml.Append("<td style=""width:" & intTableColWidth.ToString & "px;white-space:nowrap"">")
                Else
                    sbHtml.Append("<br>")
                End If
                ' All recipient lines contain the recipient
                sbHtml.Append(System.Net.WebUtility.HtmlEncode(strRecipient))
                blnFirst = False

                dblCurrentLineNumber += dblLineSize
                ' After the first recipient, each further one adds only dblAddToLines, which
                ' matches CountPagesCombine.
                dblLineSize = dblAddToLines

            Next

            ' The TO cell is closed and SUBJECT written once per message, after all its
            ' recipients.
            sbHtml.Append("</td>")
            sbHtml.Append("<td style=""width:" & (intPageWidth - (3 * intTableColWidth)).ToString & "px;white-space:nowrap"">" & System.Net.WebUtility.HtmlEncode(objMessage.Subject) & "</td>")
            sbHtml.AppendLine("</font></tr>")
        Next

        ' The last page is padded and closed here because the loop only closes pages when a break
        ' is triggered.
        GenerateBlankLines(dblCurrentLineNumber)

        GeneratePageFooter(intNumberOfPages, intPageNumber)

    End Sub

    ' Format and present all the messages in a manner where a rew is generated for every recipient
    Private Sub GeneratePagesNoCombine(lstMessages As List(Of Message309), intNumberOfPages As Integer)

        ' Put out the page header as a single table with one column
        Dim intPageNumber As Integer = 1
        ' Every recipient becomes a full row with repeated time, sender and subject, so the page
        ' math uses whole lines only.
        Dim dblCurrentLineNumber As Double = 0.0

        GeneratePageHeader(intNumberOfPages, intPageNumber)
        ' Put out a separate row for each recipient
        For Each objMessage In lstMessages

            For Each strRecipient In objMessage.Recipients
                ' This break rule matches CountPagesNoCombine exactly, which keeps the page totals
                ' correct.
                If dblCurrentLineNumber + dblLineHeight > intLinesPerPage Then
                    GenerateBlankLines(dblCurrentLineNumber)
                    GeneratePageFooter(intNumberOfPages, intPageNumber)
                    intPageNumber += 1
                    dblCurrentLineNumber = 0
                    GeneratePageHeader(intNumberOfPages, intPageNumber)
                End If
                sbHtml.Append("<tr>")
                sbHtml.Append("<td style=""width:" & intTableColWidth.ToString & "px;white-space:nowrap"" align=""right"">" & Format309Date(objMessage.MsgDate, True) & "</td>")
                sbHtml.Append("<td style=""width:" & intTableColWidth.ToString & "px;white-space:nowrap"">" & System.Net.WebUtility.HtmlEncode(objMessage.Sender) & "</td>")
                sbHtml.Append("<td style=""width:" & intTableColWidth.ToString & "px;white-space:nowrap"">")
                sbHtml.Append(System.Net.WebUtility.HtmlEncode(strRecipient))
                sbHtml.Append("</td>")
                sbHtml.Append("<td style=""width:" & (intPageWidth - (3 * intTableColWidth)).ToString & "px;white-space:nowrap"">" & System.Net.WebUtility.HtmlEncode(objMessage.Subject) & "</td>")
                sbHtml.AppendLine("</font></tr>")

                dblCurrentLineNumber += dblLineHeight
            Next

        Next

        ' Pads and closes the last page. For an empty list this produces one blank page.
        GenerateBlankLines(dblCurrentLineNumber)

        GeneratePageFooter(intNumberOfPages, intPageNumber)

    End Sub


    ''' <summary>
    ''' The geometry is reloaded only if the size dialog returns OK, and it affects the next report
    ''' generated.
    ''' </summary>
    Private Sub btnSetPageSize_Click(sender As Object, e As EventArgs) Handles btnSetPageSize.Click

        Dim objDlg As New Dialog309PageSize
        If objDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            LoadPageParameters()
        End If

    End Sub

    ''' <summary>
    ''' Public, together with str309DateFormat, so that other code can format dates the same way.
    ''' Both the format and the UTC flag are read from the fields at call time.
    ''' </summary>
    Public Function Format309Date(dttDate As DateTime, blnTime As Boolean) As String

        Return Globals.FormatCSVDate(str309DateFormat, bln309UTCtime, dttDate, blnTime)

    End Function


    ''' <summary>
    ''' Orders messages by MsgDate, with Order as the tiebreaker. Messages with equal times
    ''' therefore keep the sequence in which Select309Messages added them.
    ''' </summary>
    Friend Class Compare308class
        Implements IComparer(Of Message309)

        ''' <summary>
        ''' Equal dates with equal Order fall through to 1. This case only arises when a message is
        ''' compared with itself.
        ''' </summary>
        Public Function Compare(objMsg1 As Message309,
                                objMsg2 As Message309) As Integer _
          Implements IComparer(Of Message309).Compare

            ' Sort the list by date
            If objMsg1.MsgDate < objMsg2.MsgDate Then
                Return -1
            ElseIf objMsg1.MsgDate > objMsg2.MsgDate Then
                Return 1
            ElseIf objMsg1.Order < objMsg2.Order Then
                Return -1
            Else
                Return 1
            End If

        End Function
    End Class


    ''' <summary>
    ''' The field, not the combo text, is what Format309Date and SaveValues use.
    ''' </summary>
    Private Sub cmb309DateFormat_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmb309DateFormat.SelectedIndexChanged
        str309DateFormat = cmb309DateFormat.Text
    End Sub

    ''' <summary>
    ''' Affects both the message times and the preparation time in the page headers of the next
    ''' report.
    ''' </summary>
    Private Sub chk309UTCtime_CheckedChanged(sender As Object, e As EventArgs) Handles chk309UTCtime.CheckedChanged
        bln309UTCtime = chk309UTCtime.Checked
    End Sub

    ''' <summary>
    ''' Passes this form to the CSV dialog, which has access to its Public members.
    ''' </summary>
    Private Sub btnGenerateCSV_Click(sender As Object, e As EventArgs) Handles btnGenerateCSV.Click
        Dim objDlg As New DialogGenerate309CSV(Me)
        objDlg.ShowDialog()
    End Sub

    ''' <summary>
    ''' Changing this only relabels the pickers. The entered times are converted to UTC at selection
    ''' time if this box is unchecked.
    ''' </summary>
    Private Sub chkSelectUTC_CheckedChanged(sender As Object, e As EventArgs) Handles chkSelectUTC.CheckedChanged
        blnSelectUTCtime = chkSelectUTC.Checked
        SetSelectZone(blnSelectUTCtime)
    End Sub
End Class
