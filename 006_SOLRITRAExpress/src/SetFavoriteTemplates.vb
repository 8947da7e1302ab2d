' Lets the user set up to four favorite templates, each a display name plus a template file,
' stored in the INI section returned by CallsignAndQualifier(). Load reads each pair into its text
' boxes. Save writes the trimmed values back, flushes and closes. In both, a file value with no
' backslash is treated as a bare template name and resolved to a full path through
' FindTemplateFile. The browse buttons fill a file box from the path picked in a TemplateManager
' dialog.
Option Compare Text
Public Class SetFavoriteTemplates
    ''' <summary>
    ''' The four blocks are identical except for the slot number, so a change to one slot's handling
    ''' must be repeated in the other three and in btnSave_Click.
    ''' </summary>
    Private Sub SetFavoriteTemplates_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim strFavoriteTemplateName As String = objINIFile.GetString(CallsignAndQualifier(), "Favorite template name 1", "")
        txtFavoriteTemplateName1.Text = strFavoriteTemplateName
        Dim strFavoriteTemplate As String = objINIFile.GetString(CallsignAndQualifier(), "Favorite template file 1", "")
        ' An empty entry means the slot is unused; it is shown empty and the lookup is skipped.
        If strFavoriteTemplate <> "" Then
            ' A backslash marks a value that already holds a path. Contains is an ordinal method,
            ' so Option Compare Text does not affect this test.
            If strFavoriteTemplate.Contains("\") = False Then
                Dim fd As FileDescriptor = FindTemplateFile(strFavoriteTemplate)
                If fd IsNot Nothing Then strFavoriteTemplate = fd.FullPath
                ' This rewrite runs whenever the value has no backslash, even if the lookup
                ' failed; in that case the same bare name is written back unchanged. A found name
                ' such as Report.txt is stored as the descriptor's FullPath, so later loads skip
                ' the lookup.
                objINIFile.WriteString(CallsignAndQualifier(), "Favorite template file 1", strFavoriteTemplate)
            End If
        End If
        txtFavoriteTemplateFile1.Text = strFavoriteTemplate

        ' Slot 2 repeats the slot 1 steps with its own keys and text boxes.
        strFavoriteTemplateName = objINIFile.GetString(CallsignAndQualifier(), "Favorite template name 2", "")
        txtFavoriteTemplateName2.Text = strFavoriteTemplateName
        strFavoriteTemplate = objINIFile.GetString(CallsignAndQualifier(), "Favorite template file 2", "")
        If strFavoriteTemplate <> "" Then
            If strFavoriteTemplate.Contains("\") = False Then
                Dim fd As FileDescriptor = FindTemplateFile(strFavoriteTemplate)
                If fd IsNot Nothing Then strFavoriteTemplate = fd.FullPath
                objINIFile.WriteString(CallsignAndQualifier(), "Favorite template file 2", strFavoriteTemplate)
            End If
        End If
        txtFavoriteTemplateFile2.Text = strFavoriteTemplate

        strFavoriteTemplateName = objINIFile.GetString(CallsignAndQualifier(), "Favorite template name 3", "")
        txtFavoriteTemplateName3.Text = strFavoriteTemplateName
        strFavoriteTemplate = objINIFile.GetString(CallsignAndQualifier(), "Favorite template file 3", "")
        If strFavoriteTemplate <> "" Then
            If strFavoriteTemplate.Contains("\") = False Then
                Dim fd As FileDescriptor = FindTemplateFile(strFavoriteTemplate)
                If fd IsNot Nothing Then strFavoriteTemplate = fd.FullPath
                objINIFile.WriteString(CallsignAndQualifier(), "Favorite template file 3", strFavoriteTemplate)
            End If
        End If
        txtFavoriteTemplateFile3.Text = strFavoriteTemplate


        strFavoriteTemplateName = objINIFile.GetString(CallsignAndQualifier(), "Favorite template name 4", "")
        txtFavoriteTemplateName4.Text = strFavoriteTemplateName
        strFavoriteTemplate = objINIFile.GetString(CallsignAndQualifier(), "Favorite template file 4", "")
        If strFavoriteTemplate <> "" Then
            If strFavoriteTemplate.Contains("\") = False Then
                Dim fd As FileDescriptor = FindTemplateFile(strFavoriteTemplate)
                If fd IsNot Nothing Then strFavoriteTemplate = fd.FullPath
                objINIFile.WriteString(CallsignAndQualifier(), "Favorite template file 4", strFavoriteTemplate)
            End If
        End If
        txtFavoriteTemplateFile4.Text = strFavoriteTemplate
    End Sub
    ''' <summary>
    ''' Shared by the four browse buttons, it returns the full path of the chosen template, or an
    ''' empty string when there is nothing to use.
    ''' </summary>
    Private Function Browse() As String
        Dim strFavoriteTemplate As String = ""
        Dim frmTemplateMgr As New TemplateManager(True)
        ' Any result other than OK, such as closing the dialog, counts as no choice.
        If frmTemplateMgr.ShowDialog() <> Windows.Forms.DialogResult.OK Then Return ""
        Dim fd As FileDescriptor = frmTemplateMgr.SelectedTemplate()
        ' An OK with no template selected also yields an empty string.
        If fd Is Nothing Then Return ""
        strFavoriteTemplate = fd.FullPath
        Return strFavoriteTemplate
    End Function
    ''' <summary>
    ''' The name is written even when empty, so clearing a text box erases that slot's stored name.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' Trim keeps surrounding spaces out of the stored name and makes a blank-only entry count
        ' as empty.
        Dim strFavoriteTemplateName As String = txtFavoriteTemplateName1.Text.Trim
        objINIFile.WriteString(CallsignAndQualifier(), "Favorite template name 1", strFavoriteTemplateName)
        Dim strFavoriteTemplate As String = txtFavoriteTemplateFile1.Text.Trim
        ' The same resolution as in Load applies to text typed by hand. A bare name that is not
        ' found is saved as typed.
        If strFavoriteTemplate <> "" Then
            If strFavoriteTemplate.Contains("\") = False Then
                Dim fd As FileDescriptor = FindTemplateFile(strFavoriteTemplate)
                If fd IsNot Nothing Then strFavoriteTemplate = fd.FullPath
            End If
        End If
        ' An empty file box is written as an empty value, which Load then treats as an unused
        ' slot.
        objINIFile.WriteString(CallsignAndQualifier(), "Favorite template File 1", strFavoriteTemplate)

        strFavoriteTemplateName = txtFavoriteTemplateName2.Text.Trim
        objINIFile.WriteString(CallsignAndQualifier(), "Favorite template name 2", strFavoriteTemplateName)
        strFavoriteTemplate = txtFavoriteTemplateFile2.Text.Trim
        If strFavoriteTemplate <> "" Then
            If strFavoriteTemplate.Contains("\") = False Then
                Dim fd As FileDescriptor = FindTemplateFile(strFavoriteTemplate)
                If fd IsNot Nothing Then strFavoriteTemplate = fd.FullPath
            End If
        End If
        objINIFile.WriteString(CallsignAndQualifier(), "Favorite template File 2", strFavoriteTemplate)

        strFavoriteTemplateName = txtFavoriteTemplateName3.Text.Trim
        objINIFile.WriteString(CallsignAndQualifier(), "Favorite template name 3", strFavoriteTemplateName)
        strFavoriteTemplate = txtFavoriteTemplateFile3.Text.Trim
        If strFavoriteTemplate <> "" Then
            If strFavoriteTemplate.Contains("\") = False Then
                Dim fd As FileDescriptor = FindTemplateFile(strFavoriteTemplate)
                If fd IsNot Nothing Then strFavoriteTemplate = fd.FullPath
            End If
        End If
        objINIFile.WriteString(CallsignAndQualifier(), "Favorite template File 3", strFavoriteTemplate)

        strFavoriteTemplateName = txtFavoriteTemplateName4.Text.Trim
        objINIFile.WriteString(CallsignAndQualifier(), "Favorite template name 4", strFavoriteTemplateName)
        strFavoriteTemplate = txtFavoriteTemplateFile4.Text.Trim
        If strFavoriteTemplate <> "" Then
            If strFavoriteTemplate.Contains("\") = False Then
                Dim fd As FileDescriptor = FindTemplateFile(strFavoriteTemplate)
                If fd IsNot Nothing Then strFavoriteTemplate = fd.FullPath
            End If
        End If
        objINIFile.WriteString(CallsignAndQualifier(), "Favorite template File 4", strFavoriteTemplate)
        ' The writes are flushed once, after all four slots are written and before the form
        ' closes.
        objINIFile.Flush()
        ' Closing only after Flush means Save leaves the form with every slot written.
        Close()
    End Sub
    ''' <summary>
    ''' Cancel closes without writing or flushing the text boxes' current contents.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Close()
    End Sub

    ''' <summary>
    ''' Browse returns an empty string on cancel, so cancelling the dialog clears whatever this box
    ''' held.
    ''' </summary>
    Private Sub btnBrowse1_Click(sender As Object, e As EventArgs) Handles btnBrowse1.Click
        txtFavoriteTemplateFile1.Text = Browse()
    End Sub

    Private Sub btnBrowse2_Click(sender As Object, e As EventArgs) Handles btnBrowse2.Click
        txtFavoriteTemplateFile2.Text = Browse()
    End Sub

    Private Sub btnBrowse3_Click(sender As Object, e As EventArgs) Handles btnBrowse3.Click
        txtFavoriteTemplateFile3.Text = Browse()
    End Sub

    Private Sub btnBrowse4_Click(sender As Object, e As EventArgs) Handles btnBrowse4.Click
        txtFavoriteTemplateFile4.Text = Browse()
    End Sub
End Class
