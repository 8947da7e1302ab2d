''' <summary>
''' A dialog that lists template text files in a tree and lets the user add, edit or remove them, or
''' pick one when it is built in select mode. The tree has three roots, standard, global and
''' per-callsign, and is rebuilt from disk by DisplayTemplates on load and after every change.
''' Choosing a node stores its FileDescriptor in objSelectedTemplate, which the edit, remove, select
''' and SelectedTemplate paths all read; folders and roots leave it Nothing. Paths containing
''' "\Standard Templates\" get no Edit or Remove menu, and EditTemplate skips them. A caller reads
''' SelectedTemplate once ShowDialog returns OK.
''' </summary>
Public Class TemplateManager

    ''' <summary>
    ''' Set at construction; shows the Select menu and decides whether a double-click returns the
    ''' chosen file or opens the editor.
    ''' </summary>
    Dim blnSelect As Boolean
    Dim strTemplateDirectory As String

    ''' <summary>
    ''' Last file chosen in the tree, or Nothing when a folder, a root or nothing is chosen.
    ''' </summary>
    Dim objSelectedTemplate As Globals.FileDescriptor = Nothing

    Public Sub New(ByVal blnArgSelect As Boolean)

        ' This call is required by the designer.
        InitializeComponent()
        Me.blnSelect = blnArgSelect

    End Sub
    ''' <summary>
    ''' Meaningful after the dialog closes with OK; may be Nothing if no file was chosen.
    ''' </summary>
    Public Function SelectedTemplate() As Globals.FileDescriptor
        Return objSelectedTemplate
    End Function
    Private Sub TemplateManager_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.mnuSelect.Visible = blnSelect

        ' New templates are written under this path, which is built the same way as the third tree
        ' root.
        strTemplateDirectory = strExecutionDirectory & CallsignAndQualifier() & "\Templates\"
        DisplayTemplates()

    End Sub
    Private Sub DisplayTemplates()

        ' Clearing first lets this run again after each change without duplicating the three
        ' roots.
        Me.tvTemplates.Nodes.Clear()

        ' All three roots are filled by MakeFileTree calls with the same filter arguments, so the
        ' tree always has these three top-level nodes in this order, each possibly empty.
        Dim lstTemplateFiles As List(Of FileDescriptor) = MakeFileTree(strStandardTemplatesDirectory, New String() {"txt"}, New String() {"instructions"}, False)
        Dim StandardTemplatesNode As New TreeNode("Standard Forms (version " & strStandardFormsVersion & ")")
        tvTemplates.Nodes.Add(StandardTemplatesNode)
        AddTreeEntries(StandardTemplatesNode, lstTemplateFiles, strStandardTemplatesDirectory)

        lstTemplateFiles = MakeFileTree(strGlobalTemplatesDirectory, New String() {"txt"}, New String() {"instructions"}, False)
        Dim GlobalTemplatesNode As New TreeNode("Global Templates")
        tvTemplates.Nodes.Add(GlobalTemplatesNode)
        AddTreeEntries(GlobalTemplatesNode, lstTemplateFiles, strGlobalTemplatesDirectory)

        Dim strTPath As String = strExecutionDirectory & CallsignAndQualifier() & "\Templates\"
        lstTemplateFiles = MakeFileTree(strTPath, New String() {"txt"}, New String() {"instructions"}, False)
        Dim CallsignTemplatesNode As New TreeNode(CallsignAndQualifier() & " Templates")
        tvTemplates.Nodes.Add(CallsignTemplatesNode)
        AddTreeEntries(CallsignTemplatesNode, lstTemplateFiles, strTPath)

    End Sub
    Private Sub AddTreeEntries(ByVal objTopNode As TreeNode, ByVal lstFiles As List(Of FileDescriptor), ByVal strBasePath As String)

        'Each directory gets its own tree branch, built recursively.

        If Not lstFiles Is Nothing Then

            ' Folder labels are relative to strBasePath; with base "C:\T\" (length 5) the folder
            ' "C:\T\Net" is shown as "Net".
            Dim intBaseLength As Integer = strBasePath.Length

            For Each objFileEntry As FileDescriptor In lstFiles

                Dim objNewNode As TreeNode
                If objFileEntry.Folder Then
                    objNewNode = New TreeNode(objFileEntry.FullPath.Substring(intBaseLength))
                Else
                    objNewNode = New TreeNode(objFileEntry.Name)
                End If

                ' The Tag carries the descriptor back to tvTemplates_AfterSelect.
                objNewNode.Tag = objFileEntry
                objTopNode.Nodes.Add(objNewNode)

                If objFileEntry.Folder Then
                    ' The folder's own path becomes the base, so each child label is relative to
                    ' its parent folder.
                    AddTreeEntries(objNewNode, objFileEntry.lstFiles, objFileEntry.FullPath)
                End If

            Next
        End If

    End Sub

    Private Sub mnuAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAdd.Click

        ' Empty name and text open a blank editor rooted in the callsign template directory.
        Dim objEditor As New TemplateEditor("", "", "Template", ".txt", strTemplateDirectory)

        If objEditor.ShowDialog = Windows.Forms.DialogResult.OK Then

            Dim strFileName As String = objEditor.GetTemplateName()
            Dim strFileText As String = objEditor.GetTemplateText()

            ' Any ".txt" anywhere in the name, in any case, prevents the append; "Checkin" becomes
            ' "Checkin.txt" while "Log.TXT" is kept.
            If strFileName.IndexOf(".txt", StringComparison.InvariantCultureIgnoreCase) < 0 Then
                strFileName = strFileName & ".txt"
            End If

            ' The name is used as a path, so a directory part before the last backslash is created
            ' first to keep WriteAllText from failing on a missing folder.
            Dim slash As Integer = strFileName.LastIndexOf("\")

            If slash >= 0 Then
                Dim strDirectoryName As String = strFileName.Substring(0, slash)
                If Not IO.Directory.Exists(strDirectoryName) Then
                    IO.Directory.CreateDirectory(strDirectoryName)
                End If
            End If


            Try
                System.IO.File.WriteAllText(strFileName, strFileText)
            Catch ex As Exception
                MessageBox.Show("Error writing template to " & strFileName)
                MsgBox("Error writing template to " & strFileName & ": " & Err.Description)

            End Try

            ' The tree is rebuilt even when the write failed.
            DisplayTemplates()

        End If

    End Sub

    Private Sub mnuRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRemove.Click

        RemoveTemplate()

    End Sub
    Private Sub RemoveTemplate()

        ' Reached only through the Remove menu, which tvTemplates_AfterSelect disables for
        ' standard forms and when no file is chosen.
        If Not objSelectedTemplate Is Nothing Then

            If Not objSelectedTemplate.Folder Then
                If MessageBox.Show("Remove template " & objSelectedTemplate.Name, "Confirm removal", MessageBoxButtons.OKCancel) = Windows.Forms.DialogResult.OK Then
                    Try
                        ' A failed delete is ignored; the selection is still cleared and the tree
                        ' rebuilt, so the file stays listed if it remains on disk.
                        System.IO.File.Delete(objSelectedTemplate.FullPath)
                    Catch ex As Exception

                    End Try
                    objSelectedTemplate = Nothing
                    DisplayTemplates()
                End If
            End If
        End If

    End Sub

    Private Sub mnuEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEdit.Click

        EditTemplate()

    End Sub

    Private Sub EditTemplate()

        If Not objSelectedTemplate Is Nothing Then

            If Not objSelectedTemplate.Folder Then

                Dim strOldFileName As String = objSelectedTemplate.FullPath


                ' Standard forms are read-only: this empty branch makes editing them do nothing.
                If strOldFileName.Contains("\Standard Templates\") Then
                Else

                    Dim strFileText As String

                    Try
                        strFileText = System.IO.File.ReadAllText(strOldFileName)
                    Catch ex As Exception
                        MessageBox.Show("Unable to open template: " & strOldFileName & vbCr)
                        Return
                    End Try

                    ' Kept so the old file can be deleted if the editor returns a different name.
                    Dim strDeleteFile As String = strOldFileName

                    Dim objEditor As New TemplateEditor(strOldFileName, strFileText, "Template", ".txt", strTemplateDirectory)

                    If objEditor.ShowDialog = Windows.Forms.DialogResult.OK Then

                        Dim strFileName As String = objEditor.GetTemplateName()
                        Dim strNewText As String = objEditor.GetTemplateText()

                        ' Any extension in the file name counts here. A name like "notes.md" is kept as
                        ' it is, unlike the ".txt" test used when adding.
                        If IO.Path.GetExtension(strFileName) = "" Then
                            strFileName = strFileName & ".txt"
                        End If

                        ' The delete sits after the write in the same Try, so if the write fails
                        ' the old file is left in place.
                        Try
                            System.IO.File.WriteAllText(strFileName, strNewText)
                            ' The old file is deleted after the new one is written, so a rename
                            ' does not leave a copy under the old name.
                            If Not String.Equals(IO.Path.GetFullPath(strFileName), IO.Path.GetFullPath(strDeleteFile), StringComparison.OrdinalIgnoreCase) Then
                                Try
                                    IO.File.Delete(strDeleteFile)
                                Catch exDelete As Exception

                                End Try
                            End If
                        Catch ex As Exception
                            MessageBox.Show("Error writing template to " & strFileName)
                        End Try

                        ' Cleared because the stored descriptor may now name a renamed or deleted
                        ' file.
                        objSelectedTemplate = Nothing
                        DisplayTemplates()

                    End If

                End If

            End If

        End If

    End Sub

    Private Sub mnuClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClose.Click

        ' objSelectedTemplate is not cleared here, so the Cancel result is what tells the caller
        ' no choice was made.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()

    End Sub

    Private Sub mnuSelect_Click(sender As Object, e As EventArgs) Handles mnuSelect.Click

        SelectAndExit()

    End Sub
    ''' <summary>
    ''' Shared by the Select menu and double-click; with a folder or no selection nothing happens.
    ''' </summary>
    Private Sub SelectAndExit()

        If Not objSelectedTemplate Is Nothing AndAlso Not objSelectedTemplate.Folder Then

            If Me.blnSelect Then
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
                Me.Close()
            Else
                ' In manage mode a double-click opens the editor, which ignores standard forms.
                EditTemplate()
            End If

        End If

    End Sub

    Private Sub tvTemplates_DoubleClick(sender As Object, e As EventArgs) Handles tvTemplates.DoubleClick

        SelectAndExit()

    End Sub

    Private Sub tvTemplates_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles tvTemplates.AfterSelect

        ' Root nodes have no Tag, so this yields Nothing and choosing a root clears the selection.
        objSelectedTemplate = CType(e.Node.Tag, Globals.FileDescriptor)
        If Not objSelectedTemplate Is Nothing AndAlso objSelectedTemplate.Folder Then objSelectedTemplate = Nothing

        Dim blnEnableMenus As Boolean = False
        If Not objSelectedTemplate Is Nothing Then
            ' Edit and Remove are enabled only for a file outside a "\Standard Templates\" path.
            If Not objSelectedTemplate.FullPath.Contains("\Standard Templates\") Then blnEnableMenus = True
        End If

        Me.mnuEdit.Enabled = blnEnableMenus
        Me.mnuRemove.Enabled = blnEnableMenus

    End Sub

End Class
