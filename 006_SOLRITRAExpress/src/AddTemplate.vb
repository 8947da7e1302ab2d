' A dialog that asks for a new template's name and turns it into a full file path. The caller
' passes the object type, a default file type and a local folder, shows the form, then reads the
' path with GetTemplateName. On load, the global or callsign-specific choice is restored from the
' INI file, and Create saves it back.
Option Compare Text

Public Class AddTemplate

    ''' <summary>
    ''' Stays "" unless Create is clicked with non-blank text, so a cancelled dialog yields "".
    ''' </summary>
    Public strTemplateName As String = ""
    Public strObjectType As String
    Public strDefFiletype As String
    Public strLocalFolder As String

    Sub New(strType As String, strFileType As String, strArgLocalFolder As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        strObjectType = strType
        strDefFiletype = strFileType
        strLocalFolder = strArgLocalFolder
    End Sub

    Public Function GetTemplateName() As String
        Return strTemplateName
    End Function

    Private Sub AddTemplate_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Text = "Add New " & strObjectType
        lblTemplateName.Text = strObjectType & " name:"
        rbLocalTemplate.Text = "Callsign-specific -- Associate with " & CallsignAndQualifier()
        Dim blnAddGlobal As Boolean = objINIFile.GetBoolean("Properties", "Add Global Template", True)
        rbLocalTemplate.Checked = Not blnAddGlobal
        rbGlobalTemplate.Checked = blnAddGlobal
        txtFileName.Focus()
    End Sub

    Private Sub btnCreate_Click(sender As Object, e As EventArgs) Handles btnCreate.Click
        ' Process click on 'Create' button
        Dim strRawName As String = txtFileName.Text.Trim

        If Not strRawName = "" Then
            ' Any dot, even mid-name, stops the default type being added; with a default of
            ' ".txt", "notes" becomes "notes.txt".
            If strRawName.IndexOf(".") < 0 Then
                ' Append default file type if none specified
                strRawName = strRawName & strDefFiletype
            End If

            ' A name with a backslash is kept as typed. Otherwise the folder is joined directly,
            ' so it needs its own trailing separator.
            If strRawName.IndexOf("\") < 0 Then
                ' Build the full path for this user-specified file name
                If rbGlobalTemplate.Checked Then
                    strRawName = strGlobalTemplatesDirectory & strRawName
                Else
                    strRawName = strLocalFolder & strRawName
                End If
            End If

            strTemplateName = strRawName
            DialogResult = DialogResult.OK
        Else
            DialogResult = DialogResult.Cancel
        End If

        ' Saved even when blank input closes the dialog as Cancel.
        objINIFile.WriteBoolean("Properties", "Add Global Template", rbGlobalTemplate.Checked)

        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
