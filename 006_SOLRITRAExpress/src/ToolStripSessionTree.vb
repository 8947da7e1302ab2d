Option Compare Text

Imports System.Windows.Forms

''' <summary>Treeview toolstrips for session selection on Connect window</summary>
Public Class ToolStripSessionTree
    Inherits ToolStripDropDownButton

    ''' <summary>
    ''' Hosts a TreeView inside the drop-down of a toolbar button, so sessions can be listed under
    ''' collapsible section nodes two levels deep. Callers fill it with ClearSections and then one
    ''' AddSection per section, and each session name widens the button if needed. A click or Enter
    ''' on a session leaf goes through SelectSession into the Text setter, which updates the
    ''' caption, highlights the matching node and closes the drop-down. Expanded sections round-trip
    ''' as a pipe-joined string through GetExpandedSections and RestoreExpandedSections.
    ''' </summary>
    Private ReadOnly trvSessions As TreeView
    Private ReadOnly objTreeHost As ToolStripControlHost

    Public Sub New()
        trvSessions = New TreeView With {
            .BorderStyle = BorderStyle.None,
            .Font = Font,
            .HideSelection = False,
            .ShowLines = True,
            .ShowPlusMinus = True,
            .ShowRootLines = True,
            .Size = New Size(250, 390)
        }
        AddHandler trvSessions.NodeMouseClick, AddressOf SessionNodeMouseClick
        AddHandler trvSessions.KeyDown, AddressOf SessionTreeKeyDown

        ' AutoSize is off and the size is copied from the tree, so the host keeps the tree at 250
        ' by 390 inside the drop-down.
        objTreeHost = New ToolStripControlHost(trvSessions) With {
            .AutoSize = False,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty,
            .Size = trvSessions.Size
        }

        Dim objDropDown As New ToolStripDropDown With {
            .Padding = Padding.Empty
        }
        objDropDown.Items.Add(objTreeHost)
        DropDown = objDropDown

        AutoSize = False
        DisplayStyle = ToolStripItemDisplayStyle.Text
        ShowDropDownArrow = True
        TextAlign = ContentAlignment.MiddleLeft
        Padding = New Padding(0, 0, 0, 4)
        Size = New Size(120, 23)
    End Sub

    Public Sub ClearSections()
        trvSessions.Nodes.Clear()
        ' Resets the width that AddSection only ever grows, so a shorter list after reloading
        ' doesn't keep an old wide button.
        Width = 120
    End Sub

    Public Sub AddSection(strSectionName As String, lstSessions As IEnumerable(Of String))
        Dim objSectionNode As New TreeNode(strSectionName)
        For Each strSession As String In lstSessions
            objSectionNode.Nodes.Add(New TreeNode(strSession))
            ' The button grows to the widest session text plus 20 pixels and never shrinks here;
            ' for example, a name measuring 150 gives a width of 170 when the current width is
            ' 120.
            Width = Math.Max(Width, TextRenderer.MeasureText(strSession, Font).Width + 20)
        Next
        trvSessions.Nodes.Add(objSectionNode)
    End Sub

    Public Function GetExpandedSections() As String
        Dim lstExpandedSections As New List(Of String)
        For Each objNode As TreeNode In trvSessions.Nodes
            If objNode.IsExpanded Then lstExpandedSections.Add(objNode.Text)
        Next
        ' Only top-level section names are stored: expanded sections A and B give "A|B", and none
        ' gives an empty string.
        Return String.Join("|", lstExpandedSections.ToArray)
    End Function

    Public Sub RestoreExpandedSections(strExpandedSections As String)
        ' Ordinal matching is case-sensitive, unlike the text comparison that Option Compare Text
        ' gives the = operator elsewhere in this class.
        Dim objExpandedSections As New HashSet(Of String)(StringComparer.Ordinal)
        If Not String.IsNullOrWhiteSpace(strExpandedSections) Then
            For Each strSection As String In strExpandedSections.Split("|"c)
                objExpandedSections.Add(strSection.Trim)
            Next
        End If

        ' Every section not listed is collapsed, so an empty or blank string collapses all
        ' sections.
        For Each objNode As TreeNode In trvSessions.Nodes
            If objExpandedSections.Contains(objNode.Text) Then
                objNode.Expand()
            Else
                objNode.Collapse()
            End If
        Next
    End Sub

    Public Overloads Property Text As String
        Get
            Return MyBase.Text
        End Get
        Set(value As String)
            MyBase.Text = value
            ' Setting the text in code also highlights the matching session, so the tree shows the
            ' current choice when it is next opened.
            SelectSessionNode(value)
        End Set
    End Property

    Private Sub SelectSessionNode(strSession As String)
        If String.IsNullOrWhiteSpace(strSession) Then Return

        For Each objParentNode As TreeNode In trvSessions.Nodes
            For Each objChildNode As TreeNode In objParentNode.Nodes
                ' Under Option Compare Text this match ignores case. The first match in section
                ' order wins, and if nothing matches, the previous selection stays.
                If objChildNode.Text = strSession Then
                    trvSessions.SelectedNode = objChildNode
                    Return
                End If
            Next
        Next
    End Sub

    Private Sub SessionNodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs)
        ' Makes the clicked node current, so a later Enter acts on it as well.
        trvSessions.SelectedNode = e.Node
        SelectSession(e.Node)
    End Sub

    Private Sub SessionTreeKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            SelectSession(trvSessions.SelectedNode)
            ' Marks the key handled, so the TreeView does no further processing of Enter.
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Set the selected session to the specified node.
    ''' </summary>
    ''' <param name="objNode">The selected node.</param>
    Private Sub SelectSession(objNode As TreeNode)
        ' Nodes with children are section headers and are ignored, so picking a section changes
        ' neither the text nor the drop-down.
        If objNode Is Nothing OrElse objNode.Nodes.Count > 0 Then Return
        ' This goes through the overloaded Text setter, which also reselects the node by name.
        Text = objNode.Text
        DropDown.Hide()
    End Sub

End Class
