Option Compare Text

''' <summary>
''' Returns zero-based column positions for the name, contact, notes and server columns; each stays
''' -1 until Next is clicked.
''' </summary>
Public Class SelectCsvColumns

    Private m_intNumColumns As Integer
    Private m_strColumnNames() As String
    Private m_intSelectedNameColumn As Integer = -1
    Private m_intSelectedContactColumn As Integer = -1
    Private m_intSelectedNotesColumn As Integer = -1
    Private m_intSelectedServerColumn As Integer = -1

    Public ReadOnly Property SelectedNameColumn As Integer
        Get
            Return m_intSelectedNameColumn
        End Get
    End Property

    Public ReadOnly Property SelectedContactColumn As Integer
        Get
            Return m_intSelectedContactColumn
        End Get
    End Property

    Public ReadOnly Property SelectedNotesColumn As Integer
        Get
            Return m_intSelectedNotesColumn
        End Get
    End Property

    Public ReadOnly Property SelectedServerColumn As Integer
        Get
            Return m_intSelectedServerColumn
        End Get
    End Property

    Public Sub SetNumColumns(intNumColumns As Integer)
        m_intNumColumns = intNumColumns
        ' ReDim gives intNumColumns + 1 slots, so indexes 0 to intNumColumns are accepted; call
        ' this before SetColumnName and before showing the form.
        ReDim m_strColumnNames(intNumColumns)
    End Sub

    Public Sub SetColumnName(intIndex As Integer, strName As String)
        m_strColumnNames(intIndex) = strName
    End Sub

    ''' <summary>
    ''' Needs at least one column, since index 0 is selected when no heading matches.
    ''' </summary>
    Private Sub SelectCsvColumns_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim i As Integer
        Dim intContactIndex As Integer
        Dim intAddressIndex As Integer = -1
        Dim intDefaultAddressIndex As Integer = -1
        Dim intNameIndex As Integer = -1
        Dim intNotesIndex As Integer = -1
        Dim strColName As String

        ' Populate the combo boxes.

        cmbNameColumnName.Items.Clear()
        cmbContactColumnName.Items.Clear()
        cmbNotesColumnName.Items.Clear()
        cmbServerColumnName.Items.Clear()

        ' Add a "(none)" option for the notes and mail server columns.

        cmbNotesColumnName.Items.Add("(none)")
        cmbServerColumnName.Items.Add("(none)")

        ' Add the column names to the combo box lists.

        intContactIndex = 0

        For i = 0 To m_intNumColumns - 1
            cmbNameColumnName.Items.Add(m_strColumnNames(i))
            cmbContactColumnName.Items.Add(m_strColumnNames(i))
            cmbNotesColumnName.Items.Add(m_strColumnNames(i))
            cmbServerColumnName.Items.Add(m_strColumnNames(i))
            strColName = m_strColumnNames(i).Trim.ToLower

            ' Try to pick the best column to initially show for the name column.

            If strColName = "e-mail display name" Then
                intNameIndex = i
            ElseIf ((intNameIndex < 0) And (strColName = "last name")) Then
                If intNameIndex < 0 Then intNameIndex = i
            End If

            ' Try to pick the best column to initially show for the e-mail or callsign.

            If strColName = "e-mail address" Then
                intAddressIndex = i
            ElseIf strColName.Contains("e-mail") Or strColName.Contains("address") Or strColName.Contains("callsign") Then
                intDefaultAddressIndex = i
            End If

            ' Try to pick the best column to initially show for notes.

            If strColName = "notes" Then
                intNotesIndex = i
            ElseIf ((intNotesIndex < 0) And (strColName.Contains("notes"))) Then
                intNotesIndex = i
            End If

        Next

        ' Set he name column.

        If intAddressIndex <> -1 Then
            intContactIndex = intAddressIndex
        ElseIf intDefaultAddressIndex <> -1 Then
            intContactIndex = intDefaultAddressIndex
        End If

        If intNameIndex < 0 Then intNameIndex = 0
        cmbNameColumnName.SelectedIndex = intNameIndex
        cmbNameColumnName.Text = m_strColumnNames(intNameIndex)

        ' Set the e-mail address column.

        cmbContactColumnName.SelectedIndex = intContactIndex
        cmbContactColumnName.Text = m_strColumnNames(intContactIndex)

        ' Set the notes column.

        If intNotesIndex < 0 Then
            cmbNotesColumnName.SelectedIndex = 0
            cmbNotesColumnName.Text = "(none)"
        Else
            cmbNotesColumnName.SelectedIndex = intNotesIndex + 1
            cmbNotesColumnName.Text = m_strColumnNames(intNotesIndex)
        End If

        ' Set the mail server column.

        cmbServerColumnName.Text = "(none)"

        ' Set the focus to the e-mail address combo box.

        cmbContactColumnName.Focus()
        ' Focus does nothing while the form is not yet visible during Load; Select makes the combo
        ' the active control.
        cmbContactColumnName.Select()

    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs)
        GetColumnIndexes()
        Me.Close()
    End Sub

    Private Sub btnNext_Click(sender As Object, e As EventArgs) Handles btnNext.Click
        GetColumnIndexes()
        Me.Close()
    End Sub

    Private Sub GetColumnIndexes()

        ' Note: in places where "(none)" is specified, set m_intSelectedNotesColumn or m_intSelectedServerColumn to -1

        ' The Name column.

        m_intSelectedNameColumn = cmbNameColumnName.SelectedIndex

        ' The e-mail (or callsign) contact column.

        m_intSelectedContactColumn = cmbContactColumnName.SelectedIndex

        ' Notes column.

        If cmbNotesColumnName.Text = "(none)" Then
            m_intSelectedNotesColumn = -1
        Else
            ' Subtract one for the "(none)" entry, e.g. list position 3 is column 2.
            m_intSelectedNotesColumn = cmbNotesColumnName.SelectedIndex - 1
        End If

        ' Mail server column.

        If cmbServerColumnName.Text = "(none)" Then
            m_intSelectedServerColumn = -1
        Else
            m_intSelectedServerColumn = cmbServerColumnName.SelectedIndex - 1
        End If

    End Sub

    ''' <summary>
    ''' Back closes the dialog with Retry and reads no selections, so the properties keep their
    ''' previous values.
    ''' </summary>
    Private Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click

    End Sub
End Class
