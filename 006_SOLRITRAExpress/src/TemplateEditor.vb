Option Compare Text
''' <summary>
''' Modal editor for one named text of the kind given by strObjectType; after ShowDialog returns OK,
''' the caller reads GetTemplateName and GetTemplateText.
''' </summary>
Public Class TemplateEditor
    Dim strTemplateName As String = ""
    Dim strTemplateText As String = ""
    Dim strObjectType As String

    Dim strDefFiletype As String
    Dim strLocalFolder As String

    ''' <summary>
    ''' The initial text goes straight into the text box, which GetTemplateText later reads, so
    ''' edits need no copying back.
    ''' </summary>
    Public Sub New(ByVal strArgTemplateName As String, ByVal strArgTemplateText As String, ByVal strType As String, ByVal strFileType As String, ByVal strArgLocalFolder As String)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        strTemplateName = strArgTemplateName
        txtTemplate.Text = strArgTemplateText
        strObjectType = strType
        strDefFiletype = strFileType
        strLocalFolder = strArgLocalFolder
    End Sub

    Public Function GetTemplateName() As String
        Return strTemplateName
    End Function

    Public Function GetTemplateText() As String
        Return txtTemplate.Text
    End Function

    Private Sub TemplateEditor_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' With strObjectType "Template", the title becomes "Template Editor" and the menu label
        ' "Template:".
        Me.Text = strObjectType & " Editor"
        mnuTemplateLabel.Text = strObjectType & ":"


            ' If we were called with no template name then display the template selector form
            If strTemplateName = "" Then
                Dim frmSelect As New AddTemplate(strObjectType, strDefFiletype, strLocalFolder)
                Dim dgReply As DialogResult = frmSelect.ShowDialog

                ' Either a non-OK reply or an empty name cancels the editor before the name box is
                ' filled.
                strTemplateName = frmSelect.GetTemplateName
                If dgReply <> Windows.Forms.DialogResult.OK Or strTemplateName = "" Then
                    Me.DialogResult = DialogResult.Cancel
                    Exit Sub
                End If
            End If

        txtTemplateName.Text = strTemplateName

            ' Puts the caret at the start of the text with nothing selected.
            txtTemplate.Select(0, 0)
    End Sub

    Private Sub mnuSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSave.Click
        ' An empty or blank name keeps the form open for another try.
        strTemplateName = txtTemplateName.Text.Trim
        If strTemplateName = "" Then
            MessageBox.Show("You must specify a name for the " & strObjectType)
            txtTemplateName.Focus()
            Exit Sub
        End If
        ' The default type is appended as is, so with ".txt" the name "Weather" becomes
        ' "Weather.txt", while "Weather.v2" stays unchanged.
        If Not strTemplateName.Contains(".") Then strTemplateName &= strDefFiletype
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub mnuCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()

    End Sub

    Private Sub mnuHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelp.Click
        ' A new, non-modal help window opens on each click.
        Dim frmHelp As New TemplateHelp
        frmHelp.Show()

    End Sub
End Class
