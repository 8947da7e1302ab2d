' A modal window lists one message's attachments and lets the user add files, view them, save
' copies and delete them. A caller passes the message ID and its attachment list to View, which
' stores both in fields and then shows the dialog. Load restores the window bounds from the INI
' file and fills the list box through ShowAttachmentList. Add and delete change that same list
' object, so the caller sees the result once the dialog returns, and each change redraws the box.
' Viewing writes the bytes to a file under MMTemp named by TempAttachmentPath and hands it to
' StartViewer, and view, copy and delete mark the message's attachments as opened in the database.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.IO

Public Class Attachments
    ''' <summary>
    ''' This is the same List object the caller passed to View, not a copy, so Add and RemoveAt here
    ''' change the caller's attachments.
    ''' </summary>
    Private aryAttachments As Generic.List(Of Attachment)
    ''' <summary>
    ''' The ID of the message whose attachments are shown; it goes to the database each time an
    ''' attachment is viewed, copied or deleted.
    ''' </summary>
    Private strMessageID As String

''' <summary>
''' Entry point for the dialog: it fills the fields the menu handlers rely on before the window
''' opens. Passing blnAdd as False gives a read-only view, with Add and Delete disabled while View
''' and Copy stay available.
''' </summary>
Public Overloads Sub View(ByVal strSelectedMessageID As String, ByRef aryAttachmentsReference As Generic.List(Of Attachment), ByVal blnAdd As Boolean)
        strMessageID = strSelectedMessageID
        If blnAdd = True Then
            mnuAdd.Enabled = True
            mnuDelete.Enabled = True
        Else
            mnuAdd.Enabled = False
            mnuDelete.Enabled = False
        End If

        aryAttachments = aryAttachmentsReference
        ' Blocks until the window closes, so any change made to the list is visible to the caller
        ' when this returns.
        Call Me.ShowDialog()
    End Sub

    Private Sub Attachments_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Stored bounds are clamped: a negative Top or Left falls back to 200, and Width and
        ' Height are held to at least 300 and 100, so a saved 250 x 80 window opens as 300 x 100.
        Me.Top = objINIFile.GetInteger("Attachments Form", "Top", 200)
        If Me.Top < 0 Then Me.Top = 200
        Me.Left = objINIFile.GetInteger("Attachments Form", "Left", 200)
        If Me.Left < 0 Then Me.Left = 200
        Me.Width = objINIFile.GetInteger("Attachments Form", "Width", 300)
        If Me.Width < 300 Then Me.Width = 300
        Me.Height = objINIFile.GetInteger("Attachments Form", "Height", 345)
        If Me.Height < 100 Then Me.Height = 100

        Call ShowAttachmentList()
    End Sub

    '*************************************************************************************************
    '*
    '* Close/Add/View/Copy/Delete Attachments Menus
    '*
    '*************************************************************************************************
    Private Sub mnuClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClose.Click
        Me.Close()
    End Sub

    Private Sub mnuAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAdd.Click
        Dim bReader As BinaryReader
        Dim objFileOpenDialog As OpenFileDialog
        Dim strNewAttachment As String
        Dim bytAttachmentImage As Byte()
        Dim objNewAttachment As Attachment
        Dim strFileNameForNewAttachment As String
        Dim strLastAttachmentPath() As String
        Dim index As Integer
        Dim strPath As String

        objFileOpenDialog = New OpenFileDialog
        ' Starts in the folder remembered for the current callsign from the last add or copy.
        objFileOpenDialog.InitialDirectory = objINIFile.GetString(strMyCallsign, "Last Attachment Directory", "")
        objFileOpenDialog.Title = "Select An Attachment"
        objFileOpenDialog.ShowDialog()
        strPath = objFileOpenDialog.FileName.Trim

        ' A cancelled dialog leaves FileName empty, so nothing is read or added.
        If strPath <> "" Then
            Try
                bReader = New BinaryReader(File.Open(objFileOpenDialog.FileName, FileMode.Open, FileAccess.Read))
                ' Reads at most 10,000,000 bytes; a longer file is kept only up to that length.
                bytAttachmentImage = bReader.ReadBytes(1000 * 10000)
                bReader.Close()
                strNewAttachment = objFileOpenDialog.FileName
            Catch
                Call MsgBox("File not found or is not accessable...", MsgBoxStyle.Information)
                Exit Sub
            End Try

            ' Only the last path segment is kept as the attachment name, splitting on either
            ' separator, so "C:\Docs\plan.pdf" becomes "plan.pdf".
            strLastAttachmentPath = objFileOpenDialog.FileName.Split("\"c, "/"c)
            strFileNameForNewAttachment = strLastAttachmentPath(strLastAttachmentPath.Length - 1)
            objNewAttachment = New Attachment
            objNewAttachment.FileName = strFileNameForNewAttachment
            objNewAttachment.Image = bytAttachmentImage
            aryAttachments.Add(objNewAttachment)
            Call ShowAttachmentList()

            ' Keeps the folder up to and including its last separator, e.g. "C:\Docs\plan.pdf"
            ' gives "C:\Docs\", for the next dialog; when no separator is found past position 0
            ' the whole path is stored.
            index = strNewAttachment.LastIndexOfAny({"\"c, "/"c})
            If index > 0 Then strNewAttachment = strNewAttachment.Substring(0, index + 1)
            objINIFile.WriteString(strMyCallsign, "Last Attachment Directory", strNewAttachment)
            objINIFile.Flush()
        End If
    End Sub

    Private Sub mnuView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuView.Click
        Dim objAttachment As New Attachment
        Dim strSelectedAttachmentFileName As String
        Dim bWriter As BinaryWriter

        objAttachment.FileName = ""
        ' The attachment starts with an empty name. If the Try fails before a match is found,
        ' TempAttachmentPath rejects this name in the Catch, and the inner Catch shows the
        ' message.
        ReDim objAttachment.Image(0)

        If lstAttachments.SelectedIndex >= 0 Then
            Try
                ' Check for attachment directory and create if not there...
                If Not Directory.Exists(strExecutionDirectory & "MMTemp") Then
                    Call Directory.CreateDirectory(strExecutionDirectory & "MMTemp")
                End If

                strSelectedAttachmentFileName = CStr(lstAttachments.Items(lstAttachments.SelectedIndex))
                ' Matches by name; under Option Compare Text this equality ignores case.
                For Each objAttachment In aryAttachments
                    If objAttachment.FileName = strSelectedAttachmentFileName Then
                        Exit For
                    End If
                Next
                ' The message is marked opened before the file is written, so the flag is set even
                ' if the viewer later fails.
                objExpressDatabase.SetMessageAttachmentsOpened(strMessageID, True)

                bWriter = New BinaryWriter(System.IO.File.Open(TempAttachmentPath(objAttachment.FileName), FileMode.Create))
                bWriter.Write(objAttachment.Image)
                bWriter.Close()

                StartViewer(objAttachment)
            Catch
                ' Any failure in the Try, from creating the folder to launching the viewer, falls
                ' back to opening the temp file in Notepad.
                Try
                    Process.Start("Notepad.exe", TempAttachmentPath(objAttachment.FileName))
                Catch
                    Call MsgBox("Unable to view this attachment...")
                End Try
            End Try
        Else
            Call MsgBox("No attachment selected...")
        End If
    End Sub

    ''' <summary>
    ''' Saves the selected attachment's bytes to a file the user picks, then remembers that folder
    ''' and marks the message's attachments opened.
    ''' </summary>
    Private Sub mnuCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCopy.Click
        Dim objSaveFile As SaveFileDialog
        Dim objAttachment As New Attachment
        Dim strSelectedAttachmentFileName As String
        Dim bWriter As BinaryWriter

        objAttachment.FileName = ""
        ReDim objAttachment.Image(0)

        ' Make sure an attachment has been selected...
        If lstAttachments.SelectedIndex >= 0 Then

            'Copy selected attachment to another file...
            Try
                strSelectedAttachmentFileName = CStr(lstAttachments.Items(lstAttachments.SelectedIndex))
                For Each objAttachment In aryAttachments
                    If objAttachment.FileName = strSelectedAttachmentFileName Then
                        Exit For
                    End If
                Next

                ' Don't use any of the following strings in an attachment file name...
                strSelectedAttachmentFileName = strSelectedAttachmentFileName.Replace(vbCr, "")
                strSelectedAttachmentFileName = strSelectedAttachmentFileName.Replace(vbLf, "")

                objSaveFile = New SaveFileDialog
                ' The suggested name is the stored name with CR and LF removed.
                objSaveFile.FileName = strSelectedAttachmentFileName
                objSaveFile.InitialDirectory = objINIFile.GetString(strMyCallsign, "Last Attachment Directory", "")
                ' Cancel leaves without writing the file, saving the folder or setting the opened
                ' flag.
                If objSaveFile.ShowDialog() <> DialogResult.OK Then Exit Sub
                bWriter = New BinaryWriter(System.IO.File.Open(objSaveFile.FileName, FileMode.Create))
                bWriter.Write(objAttachment.Image)
                bWriter.Close()

                ' The folder is the chosen path up to and including its last separator, so
                ' "C:\Out\a.txt" gives "C:\Out\".
                objINIFile.WriteString(strMyCallsign, "Last Attachment Directory", objSaveFile.FileName.Substring(0, objSaveFile.FileName.LastIndexOfAny({"\"c, "/"c}) + 1))
                objINIFile.Flush()
                objExpressDatabase.SetMessageAttachmentsOpened(strMessageID, True)
            Catch
                Call MsgBox("Unable to copy this attachment...")
            End Try
        Else
            Call MsgBox("No attachment selected...")
        End If
    End Sub

    ''' <summary>
    ''' Asks for confirmation, then removes the selected entry from the shared list by its index and
    ''' redraws the box.
    ''' </summary>
    Private Sub mnuDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDelete.Click
        Dim intCounter As Integer
        Dim objAttachment As New Attachment
        Dim strSelectedAttachmentFileName As String

        objAttachment.FileName = ""
        ReDim objAttachment.Image(0)

        ' Make sure an attachment has been selected...
        If lstAttachments.SelectedIndex >= 0 Then

            'Find selected attachment to delete...
            Try
                strSelectedAttachmentFileName = CStr(lstAttachments.Items(lstAttachments.SelectedIndex))
                ' The loop exits with intCounter at the matching entry, and RemoveAt uses that
                ' index below.
                For intCounter = 0 To aryAttachments.Count - 1
                    objAttachment = aryAttachments.Item(intCounter)
                    If objAttachment.FileName = strSelectedAttachmentFileName Then
                        Exit For
                    End If
                Next
            Catch
                Call MsgBox("Unable to delete this attachment...")
            End Try

            If MsgBox("Confirm deletion of " & objAttachment.FileName, MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                aryAttachments.RemoveAt(intCounter)
                Call ShowAttachmentList()
                objExpressDatabase.SetMessageAttachmentsOpened(strMessageID, True)
            End If
        End If
    End Sub

    '*************************************************************************************************
    '*
    '* ShowAttachmentList - Display the file names in the file listbox.
    '*
    '*************************************************************************************************
    Private Sub ShowAttachmentList()
        Dim objAttachment As Attachment

        ' Both branches clear the box. Only the non-empty branch refills it and selects entry 0,
        ' so View and Copy have a selection to act on.
        If aryAttachments Is Nothing OrElse aryAttachments.Count = 0 Then
            ' Nothing to display
            lstAttachments.Items.Clear()
        Else
            ' Clear out any previous entries in the attchment list
            lstAttachments.Items.Clear()

            ' Display all attachments in the list.
            For Each objAttachment In aryAttachments
                lstAttachments.Items.Add(objAttachment.FileName)
            Next

            ' Select the first attachment in the list
            If lstAttachments.Items.Count > 0 Then lstAttachments.SetSelected(0, True)
        End If
    End Sub

    ''' <summary>
    ''' Clicking away from the window closes it, which also runs the bounds save in FormClosing.
    ''' </summary>
    Private Sub Attachments_FormDeactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        Me.Close()
    End Sub


    Private Sub Attachments_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Bounds are saved only in the normal state, so a minimized or maximized window does not
        ' overwrite the stored size and position.
        If Me.WindowState = FormWindowState.Normal Then
            objINIFile.WriteInteger("Attachments Form", "Top", Me.Top)
            objINIFile.WriteInteger("Attachments Form", "Left", Me.Left)
            objINIFile.WriteInteger("Attachments Form", "Width", Me.Width)
            objINIFile.WriteInteger("Attachments Form", "Height", Me.Height)
            objINIFile.Flush()
        End If
    End Sub

    Private Sub Attachments_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
    End Sub

    ''' <summary>
    ''' Follows the same steps as the View menu, but creates the folder unconditionally
    ''' (CreateDirectory does nothing if it exists), and a failure shows a message with no Notepad
    ''' fallback.
    ''' </summary>
    Private Sub lstAttachments_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstAttachments.DoubleClick
        Dim intCounter As Integer
        Dim objAttachment As New Attachment
        Dim strSelectedAttachmentFileName As String
        Dim bWriter As BinaryWriter

        objAttachment.FileName = ""
        ReDim objAttachment.Image(0)

        If lstAttachments.SelectedIndex >= 0 Then
            Try
                strSelectedAttachmentFileName = CStr(lstAttachments.Items(lstAttachments.SelectedIndex))
                For intCounter = 0 To aryAttachments.Count - 1
                    objAttachment = aryAttachments.Item(intCounter)
                    If objAttachment.FileName = strSelectedAttachmentFileName Then
                        Exit For
                    End If
                Next
                objExpressDatabase.SetMessageAttachmentsOpened(strMessageID, True)

                Call Directory.CreateDirectory(strExecutionDirectory & "MMTemp")
                bWriter = New BinaryWriter(File.Open(TempAttachmentPath(objAttachment.FileName), FileMode.Create))
                bWriter.Write(objAttachment.Image)
                bWriter.Close()

                StartViewer(objAttachment)
            Catch
                Call MsgBox("Unable to view this attachment...")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' A received form (SOLRITRA_Express_Form_*.xml) opens as its filled HTML form; any other
    ''' attachment, or a form whose display page is missing, opens from its temp file.
    ''' </summary>
    Private Sub StartViewer(ByVal objAttachment As Attachment)
        ' The default target is the temp copy the caller has just written.
        Dim strPath As String = TempAttachmentPath(objAttachment.FileName)
        If objAttachment.FileName.StartsWith("SOLRITRA_Express_Form_") AndAlso objAttachment.FileName.EndsWith(".xml") Then
            Dim objMerge As New MergeFormVariables
            Dim strHtmlFile As String = objMerge.FormToHtmlFile(ByteArrayToString(objAttachment.Image))
            ' An empty HTML path means the merge produced no page; its error, if any, is shown and
            ' the temp file opens instead.
            If strHtmlFile <> "" Then strPath = strHtmlFile Else If objMerge.strLastError <> "" Then MsgBox(objMerge.strLastError)
        End If
        OpenDocument(strPath)
    End Sub

    ''' <summary>
    ''' Builds the temp path from the final name segment only, so "sub\report.txt" maps to
    ''' strExecutionDirectory &amp; "MMTemp\report.txt". A name with no usable segment throws, and
    ''' each caller's Catch turns that into a message.
    ''' </summary>
    Private Function TempAttachmentPath(ByVal strFileName As String) As String
        Dim strName As String = Path.GetFileName(strFileName)
        If strName = "" OrElse strName = "." OrElse strName = ".." Then
            Throw New ArgumentException("Invalid attachment file name.")
        End If
        Return strExecutionDirectory & "MMTemp\" & strName
    End Function
End Class
