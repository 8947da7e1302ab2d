' Lets the user edit a template's name and text, and reports the outcome through DialogResult. The
' caller supplies the name, text, object type, default file type and local folder. If the name is
' empty when the form loads, an AddTemplate dialog runs first, and the editor cancels itself if no
' name comes back. After an OK close, the caller reads GetTemplateName and GetTemplateText. Option
' Compare Text makes the string equality checks case-insensitive.
Option Compare Text

Public Class TemplateEditor
    Private strTemplateName As String = ""
    Private strTemplateText As String = ""
    Private strObjectType As String
    Private strDefFiletype As String
    Private strLocalFolder As String
    Public Sub New(strArgTemplateName As String, strArgTemplateText As String, strType As String,
                   strFileType As String, strArgLocalFolder As String)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        strTemplateName = strArgTemplateName
        ' The template text is held only in the text box, and GetTemplateText reads it back from
        ' there.
        txtTemplate.Text = strArgTemplateText
        strObjectType = strType
        strDefFiletype = strFileType
        strLocalFolder = strArgLocalFolder
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Function GetTemplateName() As String
        Return (strTemplateName)
    End Function

    Public Function GetTemplateText() As String
        Return (txtTemplate.Text)
    End Function

    Private Sub TemplateEditor_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = strObjectType & " Editor"
        mnuTemplateLabel.Text = strObjectType & ":"

        If strTemplateName = "" Then ' new template, specify a name
            Dim addDialog = New AddTemplate(strObjectType, strDefFiletype, strLocalFolder)
            Dim Result As DialogResult = addDialog.ShowDialog()
            strTemplateName = addDialog.GetTemplateName()
            ' Result is compared with 1, the value of DialogResult.OK, so any other result, or OK
            ' with an empty name, closes this editor as cancelled.
            If Result <> 1 Or strTemplateName = "" Then
                DialogResult = Windows.Forms.DialogResult.Cancel
                Close()
                Exit Sub
            End If
        End If

        txtTemplateName.Text = strTemplateName
        txtTemplate.Select(0, 0)
    End Sub

    Private Sub mnuSave_Click(sender As Object, e As EventArgs) Handles mnuSave.Click

        ' The name is trimmed, and the default file type is appended only when the name has no
        ' dot: with ".txt", "report" becomes "report.txt" while "report.v2" stays unchanged.
        strTemplateName = txtTemplateName.Text.Trim
        If strTemplateName = "" Then
            MessageBox.Show("You must specify a name for the " & strObjectType)
            txtTemplateName.Focus()
            Exit Sub
        End If
        If Not strTemplateName.Contains(".") Then
            strTemplateName &= strDefFiletype
        End If

        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub mnuCancel_Click(sender As Object, e As EventArgs) Handles mnuCancel.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub mnuHelp_Click(sender As Object, e As EventArgs) Handles mnuHelp.Click
        Dim helpDialog = New TemplateHelp()
        helpDialog.Show()
    End Sub
End Class
