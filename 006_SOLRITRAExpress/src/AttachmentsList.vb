Option Compare Text

''' <summary>
''' The attachments dialog (Attachments) with adding and deleting allowed separately.
''' </summary>
Public Class AttachmentsList
    Inherits Attachments

    Private blnAllowDelete As Boolean

    Public Overloads Sub View(strMessageId As String, ByRef lstAttachments As List(Of Attachment), blnAllowAdd As Boolean, blnAllowDelete As Boolean)
        Me.blnAllowDelete = blnAllowDelete
        View(strMessageId, lstAttachments, blnAllowAdd)
    End Sub

    Private Sub AttachmentsList_Load(sender As Object, e As EventArgs) Handles Me.Load
        mnuDelete.Enabled = blnAllowDelete
    End Sub

End Class
