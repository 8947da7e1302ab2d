''' <summary>
''' Lists the form templates as a tree, lets the user add, edit or remove non-standard forms, and,
''' when opened in select mode, returns the chosen form through SelectedForm after closing with OK.
''' </summary>
Public Class FormManager
    ''' <summary>
    ''' Chosen by the caller in the constructor: True turns the dialog into a picker, False makes
    ''' Select and double-click open the editor instead.
    ''' </summary>
    Private blnSelect As Boolean
    Private strFormsDirectory As String
    Public Sub New(blnArgSelect As Boolean)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        blnSelect = blnArgSelect
        ' Built the same way as the station folder in DisplayForms; it is handed to TemplateEditor
        ' as the folder in which new and edited forms are saved.
        strFormsDirectory = strExecutionDirectory & CallsignAndQualifier() & "\Templates\"
    End Sub
    Private objSelectedForm As FileDescriptor = Nothing

    ''' <summary>
    ''' Holds the last file node picked in the tree, or Nothing when a header or folder node is
    ''' selected, so callers should test for Nothing after an OK result.
    ''' </summary>
    Public Function SelectedForm() As FileDescriptor
        Return objSelectedForm
    End Function

    Private Sub FormManager_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If fntLists IsNot Nothing Then
            tvForms.Font = fntLists
        End If
        tvForms.ForeColor = clrForeColorLists
        tvForms.BackColor = clrBackColorLists
        ' The Select menu only appears in select mode.
        mnuSelect.Visible = blnSelect
        DisplayForms()
    End Sub

    Private Sub DisplayForms()
        ' Rebuilt from disk after each add, edit or remove, so the tree always shows the files as
        ' they now stand.
        tvForms.Nodes.Clear()

        Dim lst As List(Of FileDescriptor) = MakeFileTree(strStandardTemplatesDirectory, {"htm", "html"}, Nothing, False)
        ' The three top nodes have no Tag, so selecting one of them leaves objSelectedForm empty.
        Dim objTN As New TreeNode("Standard Forms (version " & strStandardFormsVersion & ")")
        tvForms.Nodes.Add(objTN)
        AddTreeEntries(objTN, lst, strStandardTemplatesDirectory)
        lst = MakeFileTree(strGlobalTemplatesDirectory, {"htm", "html"}, Nothing, False)
        objTN = New TreeNode("Global Forms")
        tvForms.Nodes.Add(objTN)
        AddTreeEntries(objTN, lst, strGlobalTemplatesDirectory)

        Dim strLocalFormsDirectory As String = strExecutionDirectory & CallsignAndQualifier() & "\Templates\"
        lst = MakeFileTree(strLocalFormsDirectory, {"htm", "html"}, Nothing, False)
        objTN = New TreeNode(CallsignAndQualifier() & " Forms")
        tvForms.Nodes.Add(objTN)
        AddTreeEntries(objTN, lst, strLocalFormsDirectory)

    End Sub

    ''' <summary>
    ''' Walks the FileDescriptor tree recursively; a Nothing list adds no children.
    ''' </summary>
    Private Sub AddTreeEntries(ByVal objTopNode As TreeNode, ByVal lstFiles As List(Of FileDescriptor), ByVal strBasePath As String)
        If lstFiles IsNot Nothing Then
            Dim intBasePathLength As Integer = strBasePath.Length
            Dim objNN As TreeNode
            For Each objFD As FileDescriptor In lstFiles
                If objFD.Folder Then
                    ' Folder nodes show their path with strBasePath stripped off, for example
                    ' "C:\T\Sub" under base "C:\T\" shows "Sub"; this relies on each folder's
                    ' FullPath beginning with the base it is given.
                    objNN = New TreeNode(objFD.FullPath.Substring(intBasePathLength))
                Else
                    objNN = New TreeNode(objFD.Name)
                End If
                ' The descriptor is kept in Tag so tvForms_AfterSelect can recover it.
                objNN.Tag = objFD
                objTopNode.Nodes.Add(objNN)
                If objFD.Folder Then
                    AddTreeEntries(objNN, objFD.lstFiles, objFD.FullPath)
                End If
            Next
        End If
    End Sub

    Private Sub mnuAdd_Click(sender As Object, e As EventArgs) Handles mnuAdd.Click
        Dim strTemplateText As String = ""
        Try
            ' A missing or unreadable skeleton just starts the editor with empty text.
            strTemplateText = System.IO.File.ReadAllText(strExecutionDirectory & "SkeletonForm.html")
        Catch
            strTemplateText = ""
        End Try

        Dim objDialog As New TemplateEditor("", strTemplateText, "Form", ".html", strFormsDirectory)
        If objDialog.ShowDialog() = DialogResult.OK Then
            Dim strTemplateName As String = objDialog.GetTemplateName()
            Dim strText As String = objDialog.GetTemplateText()
            ' The parent folder is created first because WriteAllText does not create directories,
            ' for example "...\Templates\Sub\My.html" creates "...\Templates\Sub".
            Dim intOffset As Integer = strTemplateName.LastIndexOf("\")
            If intOffset >= 0 Then
                Dim strParentFolderPath As String = strTemplateName.Substring(0, intOffset)
                If Not System.IO.Directory.Exists(strParentFolderPath) Then
                    System.IO.Directory.CreateDirectory(strParentFolderPath)
                End If
            End If
            Try
                System.IO.File.WriteAllText(strTemplateName, strText)
            Catch ex As Exception
                MsgBox("Error writing form to " & strTemplateName & ": " & Err.Description)
            End Try
            DisplayForms()
        End If
    End Sub

    Private Sub mnuRemove_Click(sender As Object, e As EventArgs) Handles mnuRemove.Click
        RemoveForm()
    End Sub

    Private Sub RemoveForm()
        If objSelectedForm IsNot Nothing Then
            ' Cancel leaves the file untouched.
            If MessageBox.Show("Remove form " & objSelectedForm.Name, "Confirm removal", MessageBoxButtons.OKCancel) = DialogResult.OK Then
                Try
                    ' Failures are ignored and the tree is refreshed either way.
                    System.IO.File.Delete(objSelectedForm.FullPath)
                Catch
                End Try
                DisplayForms()
            End If
        End If
    End Sub

    Private Sub mnuEdit_Click(sender As Object, e As EventArgs) Handles mnuEdit.Click
        EditForm()
    End Sub

    Private Sub EditForm()
        If objSelectedForm IsNot Nothing Then
            ' Will need the full path later...
            Dim strText As String
            Try
                strText = System.IO.File.ReadAllText(objSelectedForm.FullPath)
            Catch ex As Exception
                MessageBox.Show("Unable to open form: " & objSelectedForm.FullPath & vbCr)
                Exit Sub
            End Try
            ' Kept so the old file can be deleted if the editor returns a different name.
            Dim strOldPath = objSelectedForm.FullPath
            Dim objDialog As New TemplateEditor(objSelectedForm.FullPath, strText, "Form", ".html", strFormsDirectory)
            If objDialog.ShowDialog() = DialogResult.OK Then
                Dim strTemplateName As String = objDialog.GetTemplateName()
                strText = objDialog.GetTemplateText()
                Dim blnOK As Boolean = False
                ' A name with no dot gets ".html", so "Report" becomes "Report.html" while
                ' "Report.htm" is left as it is.
                If Not strTemplateName.Contains(".") Then
                    strTemplateName &= ".html"
                End If
                Try
                    System.IO.File.WriteAllText(strTemplateName, strText)
                    blnOK = True
                Catch ex As Exception
                    MessageBox.Show("Error writing form to " & strTemplateName)
                End Try
                If blnOK Then
                    ' The old file is removed only after the new one was written, and only when
                    ' the paths differ ignoring case, so a failed write or an in-place save never
                    ' loses the form.
                    If Not String.Equals(strOldPath, strTemplateName, StringComparison.OrdinalIgnoreCase) Then
                        ' Different names
                        Try
                            System.IO.File.Delete(strOldPath)
                        Catch
                            ' Ignore
                        End Try
                    End If
                End If
                DisplayForms()
            End If
        End If
    End Sub

    Private Sub mnuClose_Click(sender As Object, e As EventArgs) Handles mnuClose.Click
        ' Cancel tells the caller nothing was chosen.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub grdForms_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        SelectAndExit()
    End Sub

    Private Sub mnuSelect_Click(sender As Object, e As EventArgs) Handles mnuSelect.Click
        SelectAndExit()
    End Sub

    ''' <summary>
    ''' Shared by the Select menu and tree double-click: in select mode it closes with OK, otherwise
    ''' it opens the editor.
    ''' </summary>
    Private Sub SelectAndExit()
        If objSelectedForm IsNot Nothing Then
            ' Standard forms can be neither picked nor edited, so this does nothing for them.
            If Not objSelectedForm.FullPath.Contains("\Standard Templates\") Then
                If blnSelect Then
                    DialogResult = Windows.Forms.DialogResult.OK
                    Me.Close()
                Else
                    EditForm()
                End If
            End If
        End If
    End Sub

    Private Sub tvForms_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles tvForms.AfterSelect
        objSelectedForm = CType(e.Node.Tag, FileDescriptor)
        ' Folders are cleared so that only files can become the selected form.
        If objSelectedForm IsNot Nothing AndAlso objSelectedForm.Folder Then
            objSelectedForm = Nothing
        End If
        Dim blnEnable As Boolean = False
        If objSelectedForm IsNot Nothing Then
            If Not objSelectedForm.FullPath.Contains("\Standard Templates\") Then
                blnEnable = True
            End If
        End If
        ' Edit and Remove are enabled only for non-standard files.
        mnuEdit.Enabled = blnEnable
        mnuRemove.Enabled = blnEnable
    End Sub

    Private Sub tvForms_DoubleClick(sender As Object, e As EventArgs) Handles tvForms.DoubleClick
        SelectAndExit()
    End Sub
End Class
