Option Compare Text

''' <summary>
''' The inquiry catalog from "SELSALOR Catalog.txt" (fixed-width records after the CATEGORY
''' header: category, inquiry name, description, size, date). Checked inquiries are requested in one
''' message to INQUIRY with subject REQUEST and one inquiry name a line; the answers come back as
''' "INQUIRY: name". "Request catalog update" asks for LIST in the same way.
''' </summary>
Public Class SELSALORCatalog
    Inherits Form

    Friend WithEvents lvwCatalog As New ListView With {.Left = 12, .Top = 12, .Width = 660, .Height = 320, .View = View.Details, .CheckBoxes = True, .FullRowSelect = True,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
    Friend WithEvents btnRequest As New Button With {.Text = "Request selected", .Left = 12, .Top = 344, .Width = 130, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
    Friend WithEvents btnUpdateCatalog As New Button With {.Text = "Request catalog update", .Left = 152, .Top = 344, .Width = 160, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
    Friend WithEvents btnClose As New Button With {.Text = "Close", .Left = 592, .Top = 344, .Width = 80, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}

    Public Sub New()
        Me.Text = "Tortatra inquiry catalog"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(684, 380)
        Me.CancelButton = btnClose
        lvwCatalog.Columns.Add("Category", 100)
        lvwCatalog.Columns.Add("Inquiry", 120)
        lvwCatalog.Columns.Add("Description", 300)
        lvwCatalog.Columns.Add("Size", 60)
        lvwCatalog.Columns.Add("Date", 75)
        Me.Controls.AddRange(New Control() {lvwCatalog, btnRequest, btnUpdateCatalog, btnClose})
    End Sub

    Private Sub SELSALORCatalog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        SELSALORCatalogLoad()
    End Sub

    ''' <summary>
    ''' Fills the list again from the catalog file; a received catalog update calls it.
    ''' </summary>
    Public Sub SELSALORCatalogLoad()
        lvwCatalog.Items.Clear()
        If Not IO.File.Exists(strDataDirectory & "SELSALOR Catalog.txt") Then Return

        Dim blnCategoryFound As Boolean = False
        For Each strLine As String In IO.File.ReadAllLines(strDataDirectory & "SELSALOR Catalog.txt")
            If Not blnCategoryFound Then
                blnCategoryFound = strLine.StartsWith("CATEGORY", StringComparison.OrdinalIgnoreCase)
                Continue For
            End If
            Dim strSize As String = "", strDate As String = ""
            If strLine.Trim = "" OrElse Not TryParseFixedCatalogSizeAndDate(strLine, strSize, strDate) Then Continue For
            lvwCatalog.Items.Add(New ListViewItem(New String() {strLine.Substring(0, 12).Trim, strLine.Substring(13, 16).Trim, strLine.Substring(29, 62).Trim, strSize, strDate.Trim}))
        Next strLine
    End Sub

    Private Sub btnRequest_Click(sender As Object, e As EventArgs) Handles btnRequest.Click
        Dim lstInquiries As New List(Of String)
        For Each objItem As ListViewItem In lvwCatalog.CheckedItems
            lstInquiries.Add(objItem.SubItems(1).Text)
        Next objItem
        If lstInquiries.Count = 0 Then
            MsgBox("Check the inquiries to request.")
            Exit Sub
        End If
        PostRequest(String.Join(vbCrLf, lstInquiries))
        For Each objItem As ListViewItem In lvwCatalog.CheckedItems
            objItem.Checked = False
        Next objItem
    End Sub

    Private Sub btnUpdateCatalog_Click(sender As Object, e As EventArgs) Handles btnUpdateCatalog.Click
        PostRequest("LIST")
    End Sub

    Private Sub PostRequest(strBody As String)
        Dim objMsg As New Message
        objMsg.AddAddress("INQUIRY", False)
        objMsg.MessageDate = Date.UtcNow
        With objMsg
            .Subject = "REQUEST"
            .Sender = strMyCallsign
            .ReplyTo = strMyCallsign
            .Source = strMyCallsign
            .Body = strBody
        End With
        objExpressDatabase.SaveMessage(objMsg, "Outbox", True, False, False)
        objExpressDatabase.SetMessageSendPending(objMsg.MessageId, True, True)
        objMain.MessageSent()
        MsgBox("The request was posted to the Outbox.", MsgBoxStyle.Information)
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

End Class
