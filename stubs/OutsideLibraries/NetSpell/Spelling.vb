' Stand-in for the NetSpell.SpellChecker library (not served by any registry): a small spell checker
' over a word list file (DictionaryFolder + DictionaryFile). The file is either a plain list, one word
' a line (Debian's wamerican), or sectioned with [Replace] and [Words]. SpellCheck walks Text word by
' word; a doubled or unknown word raises its event and opens a small dialog whose Replace and Delete
' raise ReplacedWord and DeletedWord; EndOfText is raised at the end.
Imports System.Collections
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Namespace NetSpell.SpellChecker

    Public Class SpellingEventArgs
        Inherits EventArgs
        Public ReadOnly Property TextIndex As Integer
        Public ReadOnly Property Word As String
        Public Sub New(intTextIndex As Integer, strWord As String)
            TextIndex = intTextIndex
            Word = strWord
        End Sub
    End Class

    Public Class ReplaceWordEventArgs
        Inherits SpellingEventArgs
        Public ReadOnly Property ReplacementWord As String
        Public Sub New(strReplacementWord As String, intTextIndex As Integer, strWord As String)
            MyBase.New(intTextIndex, strWord)
            ReplacementWord = strReplacementWord
        End Sub
    End Class

    Public Class Spelling

        Public Event MisspelledWord(sender As Object, e As SpellingEventArgs)
        Public Event DoubledWord(sender As Object, e As SpellingEventArgs)
        Public Event ReplacedWord(sender As Object, e As ReplaceWordEventArgs)
        Public Event DeletedWord(sender As Object, e As SpellingEventArgs)
        Public Event EndOfText(sender As Object, e As EventArgs)

        Public Property IgnoreWordsWithDigits As Boolean
        Public Property IgnoreAllCapsWords As Boolean = True
        Public Property IgnoreHtml As Boolean = True
        Public Property MaxSuggestions As Integer = 25
        Public Property Text As String = ""
        Public ReadOnly Property Dictionary As New WordDictionary()

        Private ReadOnly colIgnoreAll As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private blnStop As Boolean

        Public Sub SpellCheck()
            Dim intIndex As Integer = 0
            blnStop = False
            Dim strPrevious As String = ""
            Do
                Dim objMatch As Match = Regex.Match(Text.Substring(intIndex), "[\w']+|<[^>]*>")
                If Not objMatch.Success Then Exit Do
                Dim strWord As String = objMatch.Value.Trim("'"c)
                Dim intWordIndex As Integer = intIndex + objMatch.Index + objMatch.Value.IndexOf(strWord)
                intIndex += objMatch.Index + objMatch.Length
                If strWord.StartsWith("<") Then
                    If IgnoreHtml Then Continue Do
                    strWord = strWord.Trim("<"c, ">"c, "/"c)
                End If

                If strWord = "" Then Continue Do
                Dim strAnswer As String = Nothing
                If String.Compare(strWord, strPrevious, True) = 0 Then
                    RaiseEvent DoubledWord(Me, New SpellingEventArgs(intWordIndex, strWord))
                    strAnswer = AskUser("Doubled word", strWord, New List(Of String))
                ElseIf Not IsIgnored(strWord) AndAlso Not Dictionary.Contains(strWord) Then
                    RaiseEvent MisspelledWord(Me, New SpellingEventArgs(intWordIndex, strWord))
                    strAnswer = AskUser("Not in dictionary", strWord, Dictionary.Suggestions(strWord, MaxSuggestions))
                End If
                strPrevious = strWord

                If blnStop Then Exit Sub
                If strAnswer Is Nothing Then Continue Do
                ' Text is changed the same way as the handlers change the caller's copy, so
                ' TextIndex stays valid for both.
                Text = Text.Remove(intWordIndex, strWord.Length).Insert(intWordIndex, strAnswer)
                intIndex = intWordIndex + strAnswer.Length
                If strAnswer = "" Then
                    RaiseEvent DeletedWord(Me, New SpellingEventArgs(intWordIndex, strWord))
                    strPrevious = ""
                Else
                    RaiseEvent ReplacedWord(Me, New ReplaceWordEventArgs(strAnswer, intWordIndex, strWord))
                    strPrevious = strAnswer
                End If
            Loop
            RaiseEvent EndOfText(Me, EventArgs.Empty)
        End Sub

        Private Function IsIgnored(strWord As String) As Boolean
            If colIgnoreAll.Contains(strWord) Then Return True
            If IgnoreWordsWithDigits AndAlso Regex.IsMatch(strWord, "\d") Then Return True
            If IgnoreAllCapsWords AndAlso strWord = strWord.ToUpper AndAlso strWord <> strWord.ToLower Then Return True
            Return False
        End Function

        ' Returns Nothing to leave the word, "" to delete it, or the replacement; Cancel sets blnStop.
        Private Function AskUser(strCaption As String, strWord As String, lstSuggestions As List(Of String)) As String
            Using frmAsk As New Form(), txtWord As New TextBox(), lstWords As New ListBox(), pnlButtons As New FlowLayoutPanel()
                frmAsk.Text = strCaption & ": " & strWord
                frmAsk.Size = New Drawing.Size(380, 300)
                frmAsk.StartPosition = FormStartPosition.CenterParent
                txtWord.Text = If(lstSuggestions.Count > 0, lstSuggestions(0), strWord)
                txtWord.Dock = DockStyle.Top
                lstWords.Items.AddRange(lstSuggestions.ToArray())
                lstWords.Dock = DockStyle.Fill
                AddHandler lstWords.SelectedIndexChanged, Sub() If lstWords.SelectedItem IsNot Nothing Then txtWord.Text = CStr(lstWords.SelectedItem)
                pnlButtons.Dock = DockStyle.Bottom
                pnlButtons.Height = 34
                Dim strResult As String = Nothing
                For Each strButton As String In {"Replace", "Ignore", "Ignore All", "Delete", "Cancel"}
                    Dim btnChoice As New Button()
                    btnChoice.Text = strButton
                    AddHandler btnChoice.Click, Sub()
                                                    Select Case btnChoice.Text
                                                        Case "Replace" : strResult = txtWord.Text
                                                        Case "Ignore All" : colIgnoreAll.Add(strWord)
                                                        Case "Delete" : strResult = ""
                                                        Case "Cancel" : blnStop = True
                                                    End Select
                                                    frmAsk.Close()
                                                End Sub
                    pnlButtons.Controls.Add(btnChoice)
                Next
                frmAsk.Controls.Add(lstWords)
                frmAsk.Controls.Add(txtWord)
                frmAsk.Controls.Add(pnlButtons)
                frmAsk.ShowDialog()
                If strResult = strWord Then Return Nothing
                Return strResult
            End Using
        End Function

    End Class

    Public Class WordDictionary

        Public Property DictionaryFolder As String = ""
        Public Property DictionaryFile As String = "en-US.dic"
        ' Lines of the [Replace] section: "from to" pairs tried when making suggestions.
        Public ReadOnly Property ReplaceCharacters As New ArrayList()

        Private colWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Sub Initialize()
            colWords.Clear()
            ReplaceCharacters.Clear()
            Dim strSection As String = "[Words]"
            For Each strLine As String In File.ReadAllLines(Path.Combine(DictionaryFolder, DictionaryFile))
                strLine = strLine.Trim
                If strLine.StartsWith("[") And strLine.EndsWith("]") Then
                    strSection = strLine
                ElseIf strLine <> "" And strSection = "[Replace]" Then
                    ReplaceCharacters.Add(strLine)
                ElseIf strLine <> "" And strSection = "[Words]" Then
                    colWords.Add(strLine.Split("/"c)(0))
                End If
            Next
        End Sub

        Public Function Contains(strWord As String) As Boolean
            Return colWords.Contains(strWord)
        End Function

        ' Words made by one [Replace] pair, then words one or two edits away, nearest first.
        Public Function Suggestions(strWord As String, intMax As Integer) As List(Of String)
            Dim lstFound As New List(Of String)
            For Each strPair As String In ReplaceCharacters
                Dim arrPair() As String = strPair.Split(" "c)
                If arrPair.Length = 2 AndAlso strWord.Contains(arrPair(0)) Then
                    Dim strTry As String = strWord.Replace(arrPair(0), arrPair(1))
                    If colWords.Contains(strTry) And Not lstFound.Contains(strTry) Then lstFound.Add(strTry)
                End If
            Next
            For intDistance As Integer = 1 To 2
                For Each strEntry As String In colWords
                    If lstFound.Count >= intMax Then Return lstFound
                    If Math.Abs(strEntry.Length - strWord.Length) <= intDistance AndAlso Not lstFound.Contains(strEntry) AndAlso EditDistance(strWord.ToLower, strEntry.ToLower) = intDistance Then lstFound.Add(strEntry)
                Next
            Next
            Return lstFound
        End Function

        ' Edits (insert, delete, change, swap of neighbours) that turn strA into strB.
        Private Shared Function EditDistance(strA As String, strB As String) As Integer
            Dim intCost(strA.Length, strB.Length) As Integer
            For i As Integer = 0 To strA.Length
                For j As Integer = 0 To strB.Length
                    If i = 0 Or j = 0 Then
                        intCost(i, j) = i + j
                    Else
                        intCost(i, j) = Math.Min(Math.Min(intCost(i - 1, j) + 1, intCost(i, j - 1) + 1), intCost(i - 1, j - 1) + If(strA(i - 1) = strB(j - 1), 0, 1))
                        If i > 1 AndAlso j > 1 AndAlso strA(i - 1) = strB(j - 2) AndAlso strA(i - 2) = strB(j - 1) Then intCost(i, j) = Math.Min(intCost(i, j), intCost(i - 2, j - 2) + 1)
                    End If
                Next
            Next
            Return intCost(strA.Length, strB.Length)
        End Function

    End Class

End Namespace
