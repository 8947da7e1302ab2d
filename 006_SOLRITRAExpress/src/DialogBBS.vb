Option Compare Text

Imports System.IO
Imports Globals = SOLRITRA_Express.Globals

Public Class DialogBBS
    Dim strGlobalBBSFolder As String

    Private Sub DialogBBS_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        ' Load the global templated messages
        strGlobalBBSFolder = Globals.strExecutionDirectory & "Global Folders\Templates\"

        ' Must run after the folder path is set, since LoadBBSList reads it.
        LoadBBSList()

    End Sub

    Private Sub LoadBBSList()
        ' Get the global BBS folders

        ' Make sure the folder exists
        If Not Directory.Exists(strGlobalBBSFolder) Then Directory.CreateDirectory(strGlobalBBSFolder)

        ' Recursive
        Dim fl As List(Of Globals.FileEntry) = Globals.GetFileList(strGlobalBBSFolder, ".xml", True)

        ' Sort Alphabetically on Display Name
        Dim a = From t In fl Order By t.strDisplayName

        ' Now, traverse the list, and split the folder name to get a tidy bbs name
        cmbKnownBBS.Items.Clear()
        Dim ss() As String
        For Each BBS In a
            ' Only the second underscore-separated piece is listed, so "A_B_C" shows as "B"; names
            ' without an underscore are skipped.
            ss = BBS.strDisplayName.Split("_"c)
            If ss.Count >= 2 Then
                cmbKnownBBS.Items.Add(ss(1))
            End If
        Next

    End Sub

    Private Sub DisplayBBSTopics()

    End Sub

    ''' <summary>
    ''' Returns an empty string when parsing succeeds, or an error message when it fails.
    ''' </summary>
    Private Function ParseBBSXML(strXml As String) As String

        ' Parse the XML
        Dim thisXML As New XMLlib.XMLclass
        Dim e As XMLlib.XMLelement = thisXML.Parse(strXml, True)
        If e Is Nothing Then Return "Error parsing XML file: The header is missing"

        Return ""
    End Function

End Class
