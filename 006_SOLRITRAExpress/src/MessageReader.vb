' Shows one stored message read-only in a text box and acts on it from the menu: reply, forward,
' acknowledge, delete, view attachments or print. ShowMessage must run first, since it stores the
' message id, folder and subject in fields that every menu handler reads. Printing is split in
' two: mnuPrint_Click fills the shared objPrinterStream reader and starts the job, and
' PrintMessage is then called once per page to pull lines from it. blnFormClosing is set on
' FormClosing and checked by both print routines. The window size is saved to and restored from
' the INI file.
Option Compare Text

Imports System.IO

Public Class MessageReader
    ''' <summary>
    ''' Filled by mnuPrint_Click and read by PrintMessage across all pages of one job, so it must
    ''' stay open until the last page is drawn.
    ''' </summary>
    Dim objPrinterStream As StringReader
    Dim strAttachmentsCount As String
    Dim strFolder, strMessageId, strSubject As String
    Dim blnFormClosing As Boolean = False

    ''' <summary>
    ''' Only a Normal window's size is stored, so a maximized or minimized window never overwrites
    ''' the saved dimensions.
    ''' </summary>
    Private Sub MessageReader_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        'Executes when the form closes

        If Me.WindowState = FormWindowState.Normal Then
            objINIFile.WriteInteger("Message Reader", "Width", Me.Width)
            objINIFile.WriteInteger("Message Reader", "Height", Me.Height)
        End If

    End Sub

    Private Sub MessageReader_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Falls back to 400 by 400 when the INI file has no saved size.
        Me.Width = objINIFile.GetInteger("Message Reader", "Width", 400)
        Me.Height = objINIFile.GetInteger("Message Reader", "Height", 400)
        SetTextFontAndColors(txtMessageReader, True)
    End Sub

    Private Sub mnuClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClose.Click
        Me.Close()
    End Sub

    Private Sub mnuDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDelete.Click

        ' The database is updated before Main redraws its folders, so the refreshed listing no
        ' longer shows the message in its old folder.
        objExpressDatabase.ChangeFolder(strMessageId, "Deleted Items", False)
        objExpressDatabase.SetMessageSendPending(strMessageId, False, False)
        objExpressDatabase.WriteRegistry("mnuDelete_Click")
        Main.DisplayFolder(strFolder)
        Main.RefreshFixedFolders()
        Me.Close()

    End Sub

    Private Sub mnuForward_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuForward.Click

        Dim objMessageEditor As New MessageEditor

        objMessageEditor.ForwardMessage(strMessageId, False)
        Return

    End Sub

    Private Sub mnuPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPrint.Click

        'Print the message to the default printer.

        If Me Is Nothing Then Return
        If blnFormClosing Then Return
        If txtMessageReader.Text.Trim = "" Then Return

        ' Only whole-document printing is offered, because PrintMessage always prints the full
        ' text from the start.
        Dim PrintDialog As New PrintDialog() With {.AllowPrintToFile = False, .AllowSelection = False, .AllowCurrentPage = False, .AllowSomePages = False}

        If PrintDialog.ShowDialog = DialogResult.OK Then
            Try

                'set up the stream to be printed
                objPrinterStream = New StringReader(txtMessageReader.Text)

                'bind the stream to the printdocument
                Dim newdoc As New System.Drawing.Printing.PrintDocument()
                ' The dialog's choices are copied one by one onto a fresh PrintDocument, since the
                ' dialog is not attached to that document.
                With newdoc.PrinterSettings
                    .PrinterName = PrintDialog.PrinterSettings.PrinterName
                    .Collate = PrintDialog.PrinterSettings.Collate
                    .Copies = PrintDialog.PrinterSettings.Copies
                    .Duplex = PrintDialog.PrinterSettings.Duplex
                    .PrintRange = PrintDialog.PrinterSettings.PrintRange
                End With

                ' Print raises PrintPage once per page, and PrintMessage keeps asking for more
                ' pages through HasMorePages.
                AddHandler newdoc.PrintPage, AddressOf PrintMessage
                newdoc.Print()

            Catch
                Exceptions("MessageReader.mnuPrint exception: " & Err.Description, True)
                MessageBox.Show("Error printing message: " & Err.Description, "Printing error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
        End If

    End Sub

    Private Sub mnuReply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuReply.Click

        Dim objMessageEditor As New MessageEditor

        objMessageEditor.ReplyToSender(strMessageId)
        Return

    End Sub

    Private Sub mnuReplyAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuReplyAll.Click

        Dim objMessageEditor As New MessageEditor

        objMessageEditor.ReplyToAll(strMessageId)
        Return

    End Sub

    Private Sub mnuViewAttachments_Click(sender As Object, e As EventArgs) Handles mnuViewAttachments.Click

        Dim objAttachmentsList As New AttachmentsList
        Dim objMessage As New Message

        objMessage.Mime = objExpressDatabase.GetMime(strMessageId)
        objMessage.DecodeMime()

        objAttachmentsList.View(strMessageId, objMessage.Attachments, False, False)

    End Sub

    Private Sub PrintMessage(ByVal s As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)

        'This executes whenever a buffer is printed on the printer.
        'Here we customize what is printed on each page.

        If Me Is Nothing Then Return
        If blnFormClosing Then Return

        Dim count As Integer = 0
        Dim yPos As Single = 0
        Dim xPos As Single = 0
        Dim line As String = ""
        Dim k As Integer = 0
        Dim linesPerPage As Single = 0
        Dim printFont As New Font("Courier New", 10) 'Monospace font
        ' Static, so a wrapped line's remainder carries over from the end of one page to the top
        ' of the next.
        Static nextLine As String = ""
        Dim displayLine As String = ""

        Try
            xPos = e.MarginBounds.Left
            yPos = e.MarginBounds.Top

            ' For example, a margin 900 units tall with a font 15 units high gives 60, so count
            ' runs from 0 through 59.
            linesPerPage = e.MarginBounds.Height / printFont.GetHeight(e.Graphics)

            While count < linesPerPage

                ' Rechecked on every line so a page being drawn stops early once the form starts
                ' closing.
                If Me Is Nothing OrElse blnFormClosing Then Return

                'read in the next input/line

                If nextLine = "" Then
                    line = objPrinterStream.ReadLine
                    If IsNothing(line) Then Exit While
                Else
                    line = nextLine
                    nextLine = ""
                End If

                ' With a wrap length of 10, "hello world again" has its last space at index 5
                ' within the first 10 characters, so "hello" is drawn and "world again" is carried
                ' over; that remainder wraps again into "world" and then "again".
                If line.Length > intPrintLineWrapLength And blnPrintLineWrap Then
                    k = line.Substring(0, intPrintLineWrapLength).LastIndexOf(" ")
                    ' With no space in the first wrap-length characters, the line is cut hard at
                    ' that length, so "abcdefghijkl" prints "abcdefghij" and carries "kl".
                    If k < 0 Then
                        displayLine = line.Substring(0, intPrintLineWrapLength)
                        nextLine = line.Substring(intPrintLineWrapLength)
                    Else
                        displayLine = line.Substring(0, k)
                        If line.Length > k Then
                            ' k + 1 skips the space at the break, so the carried text does not
                            ' start with a blank.
                            nextLine = line.Substring(k + 1)
                        Else
                            nextLine = ""
                        End If
                    End If
                Else
                    displayLine = line
                    nextLine = ""
                End If

                ' Each line is placed count line-heights below the top margin, regardless of how
                ' long the previous line was.
                yPos = e.MarginBounds.Top + count * printFont.GetHeight(e.Graphics)
                e.Graphics.DrawString(displayLine, printFont, Brushes.Black, xPos, yPos, New StringFormat)
                count += 1
            End While

            ' Another page is requested while a wrapped remainder is pending or the reader still
            ' has characters, since Peek returns -1 only at the end.
            If (nextLine <> "" Or objPrinterStream.Peek() <> -1) Then
                e.HasMorePages = True
            Else
                e.HasMorePages = False
            End If

        Catch
            Exceptions("[Main.PrintMessage] " & Err.Description, True)
            ' An error ends the job rather than asking for further pages.
            e.HasMorePages = False
        Finally
            printFont.Dispose()
        End Try

    End Sub

    Public Sub ShowMessage(strMessageId As String, strMessage As String, blnHasAttachments As Boolean, strSubject As String, strFolder As String)

        strAttachmentsCount = strAttachmentsCount

        ' The menu item is only ever disabled here, never re-enabled.
        If Not blnHasAttachments Then mnuViewAttachments.Enabled = False 'You cannot view attachments if there are none

        Me.strSubject = strSubject
        Me.strFolder = strFolder
        Me.strMessageId = strMessageId

        ' An empty message id closes the form without it ever being shown.
        If strMessageId <> "" Then
            Me.Text = strMessageId & " - " & strSubject.Trim
            txtMessageReader.Text = strMessage
            ' The caret and selection are set to the start of the text, leaving no text
            ' highlighted.
            txtMessageReader.SelectionStart = 0
            txtMessageReader.SelectionLength = 0
            Me.Show()
        Else
            Me.Close()
        End If

    End Sub

    Private Sub mnuAcknowledge_Click(sender As Object, e As EventArgs) Handles mnuAcknowledge.Click

        Dim blnGo As Boolean

        If strMessageId = "" Then Return

        blnGo = True
        ' An earlier acknowledgement is checked first, so the reply prompt appears only when no
        ' acknowledgement has been sent yet; cancelling either prompt posts nothing.
        If objExpressDatabase.MessageSentAck(strMessageId) Then
            If MessageBox.Show("You have already sent an acknowledgement for this message." & vbCr & "Do you want to send annother one?", "Confirm acknowledgement", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) <> Windows.Forms.DialogResult.OK Then blnGo = False
        Else
            If objExpressDatabase.MessageReplied(strMessageId) Then
                If MessageBox.Show("You have already sent a reply for this message." & vbCr & "Do you want to send an acknowledgement too?", "Confirm acknowledgement", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) <> Windows.Forms.DialogResult.OK Then blnGo = False
            End If
        End If

        If blnGo Then
            objExpressDatabase.PostMessageReadAcknowledgement(strMessageId)
            MessageBox.Show("An acknowledgement has posted to the Outbox.")
        End If


    End Sub

    Private Sub MessageReader_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        ' Set before the form closes so that PrintMessage and mnuPrint_Click stop at their next
        ' check.
        blnFormClosing = True

    End Sub
End Class
