Option Compare Text

''' <summary>
''' Holds a delimited file as a two-dimensional string array. Row and column counts come from the
''' last successful read.
''' </summary>
Public Class CSVparse
    Private m_strColDelim As String
    Private m_strLines(,) As String
    Private m_intNumColumns As Integer
    Private m_intNumLines As Integer

    Public Property ColumnDelimiter() As String
        Get
            Return m_strColDelim
        End Get
        Set(ByVal value As String)
            m_strColDelim = value
        End Set
    End Property

    Public ReadOnly Property NumberOfColumns() As Integer
        Get
            Return m_intNumColumns
        End Get
    End Property

    Public ReadOnly Property NumberOfLines() As Integer
        Get
            Return m_intNumLines
        End Get
    End Property

    Public ReadOnly Property CSVarray() As String(,)
        Get
            Return m_strLines
        End Get
    End Property

    ''' <summary>
    ''' The column count is taken from the first non-blank line only. Longer lines are cut to that
    ''' count, and shorter lines are padded with empty strings.
    ''' </summary>
    Public Function ReadFile(ByVal strFileName As String, ByVal strColumnDelimiter As String) As Boolean
        ' *** Reads a delimited file
        '
        ' If success then returns true with strLines() containing the columns for each line.
        ' If fails then returns false.
        ' strColumnDelimiter set to tab ("\t"), semicolon (";"), comma (",") or "*" to auto-detect delimiter.

        Dim strFileLineArray() As String
        Dim intIndex As Integer
        Dim intIndex2 As Integer
        Dim intFirstNonEmptyLine As Integer

        Try

            ' Stored before the file is read, so ColumnDelimiter keeps the requested value even if
            ' the read fails.
            m_strColDelim = strColumnDelimiter

            Try
                ' A read failure returns False without being logged. Later failures go through
                ' Exceptions.
                strFileLineArray = System.IO.File.ReadAllLines(strFileName)
                If strFileLineArray.Length = 0 Then
                    m_intNumLines = 0
                    m_intNumColumns = 0
                    m_strLines = Nothing
                    Return True
                End If

            Catch
                Return False
            End Try

            ' *** First determine number of lines and columns ***
            ' Find first non-empty line and count number of total lines
            m_intNumLines = 0
            intFirstNonEmptyLine = -1
            For intIndex = 0 To strFileLineArray.Length - 1
                ' Whitespace-only lines are neither counted nor parsed. The test at the parse loop
                ' must stay identical to this one, or rows would go past the counted size.
                If strFileLineArray(intIndex).Trim <> "" Then
                    m_intNumLines += 1
                    If intFirstNonEmptyLine < 0 Then
                        intFirstNonEmptyLine = intIndex
                    End If
                End If
            Next

            If intFirstNonEmptyLine < 0 Then
                m_intNumColumns = 0
                m_strLines = Nothing
                Return True
            End If

            ' Figure out column delimiter if not specified
            If m_strColDelim = "*" Then
                ' With "*", the delimiter is guessed from the first non-blank line.
                m_strColDelim = FigureOutColumnDelimiter(strFileLineArray(intFirstNonEmptyLine))
            End If

            ' Determine number of fields
            m_intNumColumns = CountColumns(strFileLineArray(intFirstNonEmptyLine))

            ' *** Parse input file ***
            If (m_intNumLines > 0) And (m_intNumColumns > 0) Then
                ' VB upper bounds are inclusive, so the array has one spare row and column. For
                ' example, 3 lines of 4 fields give a 4 x 5 array, with data in rows 0-2 and
                ' columns 0-3.
                ReDim m_strLines(m_intNumLines, m_intNumColumns)
                intIndex2 = 0
                For intIndex = 0 To strFileLineArray.Length - 1
                    If strFileLineArray(intIndex).Trim <> "" Then
                        ' *** Skip empty lines ***
                        ParseLine(strFileLineArray(intIndex), intIndex2)
                        intIndex2 += 1
                    End If
                Next intIndex
            End If

        Catch
            Exceptions("CSVparse.ReadFile exception: " & Err.Description, True)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Row 0 is a synthetic "Column" header and data starts at row 1. Values are trimmed and blank
    ''' lines are dropped.
    ''' </summary>
    Public Function ReadSingleColumnFile(ByVal strFileName As String) As Boolean

        ' *** Reads a single-column file (no delimiters)
        '
        ' If success then returns true with strLines() containing the columns for each line.
        ' If fails then returns false.
        '
        ' Output file: strLines(x,0) where x is the line number and strLines(0,0) = "Column"

        Dim strFileLineArray() As String
        Dim intIndex As Integer
        Dim intIndex2 As Integer
        Dim intFirstNonEmptyLine As Integer

        Try
            strFileLineArray = System.IO.File.ReadAllLines(strFileName)
        Catch
            Return False
        End Try

        m_intNumColumns = 1

        ' *** First determine number of lines ***
        ' Find first non-empty line and count number of total lines
        m_intNumLines = 0
        intFirstNonEmptyLine = -1
        For intIndex = 0 To strFileLineArray.Length - 1
            If strFileLineArray(intIndex).Trim <> "" Then
                m_intNumLines += 1
                If intFirstNonEmptyLine < 0 Then
                    intFirstNonEmptyLine = intIndex
                End If
            End If
        Next
        ' Adds one to count the header row. For example, 2 non-blank lines give NumberOfLines = 3.
        m_intNumLines += 1

        ' *** Parse input file ***
        ReDim m_strLines(m_intNumLines, m_intNumColumns)
        m_strLines(0, 0) = "Column"
        intIndex2 = 1
        For intIndex = 0 To strFileLineArray.Length - 1
            If strFileLineArray(intIndex).Trim <> "" Then
                ' *** Skip empty lines ***
                m_strLines(intIndex2, 0) = strFileLineArray(intIndex).Trim
                intIndex2 += 1
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Tab wins over semicolon, and semicolon wins over comma. A line with none of these falls back
    ''' to tab, which makes the whole line one column.
    ''' </summary>
    Private Function FigureOutColumnDelimiter(ByVal strInLine As String) As String

        ' *** Determine file column delimiter in input line

        If strInLine.Contains(vbTab) Then
            Return vbTab
        ElseIf strInLine.Contains(";") Then
            Return ";"
        ElseIf strInLine.Contains(",") Then
            Return ","
        Else
            Return vbTab
        End If

    End Function

    ''' <summary>
    ''' A delimiter at the very end adds no extra column, so "a,b," counts 2.
    ''' </summary>
    Private Function CountColumns(ByVal strInLine As String) As Integer

        Dim intNumChars As Integer
        Dim intIndex2 As Integer
        Dim intColCount As Integer

        intNumChars = strInLine.Length
        intIndex2 = 0
        intColCount = 0
        While intIndex2 < intNumChars

            If strInLine(intIndex2) = """" Then
                ' Ignore characters inside of quotes
                intIndex2 = FindClosingQuote(strInLine, intIndex2 + 1)
                intIndex2 += 1 ' *** Skip over close-quote
                ' Spaces after a closing quote are skipped so the following delimiter is found.
                While (intIndex2 < intNumChars) AndAlso (strInLine(intIndex2) = " ")
                    intIndex2 += 1
                End While
            Else
                ' Each character is compared with the whole delimiter string, so only a
                ' one-character delimiter can ever match.
                While (intIndex2 < intNumChars) AndAlso (strInLine(intIndex2) <> m_strColDelim)
                    intIndex2 += 1
                End While
            End If
            intColCount += 1
            If (intIndex2 < intNumChars) AndAlso (strInLine(intIndex2) = m_strColDelim) Then
                intIndex2 += 1
            End If
        End While

        Return intColCount

    End Function

    ''' <summary>
    ''' Returns the index of the quote that ends a quoted field whose text starts at intIndex,
    ''' stepping over doubled quotes; the line length when no quote ends it.
    ''' </summary>
    Private Function FindClosingQuote(ByVal strInLine As String, ByVal intIndex As Integer) As Integer

        While intIndex < strInLine.Length
            If (strInLine(intIndex) = """") Then
                If (intIndex < strInLine.Length - 1) AndAlso (strInLine(intIndex + 1) = """") Then ' *** Check for two quotes together
                    intIndex += 2
                Else
                    Exit While
                End If
            Else
                intIndex += 1
            End If
        End While
        Return intIndex

    End Function

    Private Sub ParseLine(ByVal strInLine As String, ByVal intIndex As Integer)

        Dim intNumChars As Integer
        Dim intField As Integer
        Dim intIndex2 As Integer
        Dim intStartUnquotedString As Integer

        intNumChars = strInLine.Length
        intIndex2 = 0
        For intField = 0 To m_intNumColumns - 1
            If intIndex2 >= intNumChars Then
                Exit For
            End If
            If strInLine(intIndex2) = """" Then
                ' We are in a quoted string
                intIndex2 += 1
                intStartUnquotedString = intIndex2
                ' An unclosed quote takes the rest of the line as the field.
                intIndex2 = FindClosingQuote(strInLine, intIndex2)
                ' We've reached the end or found a non-quoted-quote
                m_strLines(intIndex, intField) = strInLine.Substring(intStartUnquotedString, intIndex2 - intStartUnquotedString)
                ' For example, "say ""hi""" becomes say "hi".
                m_strLines(intIndex, intField) = m_strLines(intIndex, intField).Replace("""""", """") ' *** Change two quotes to one in string
                ' *** Now check for extra garbage after quoted string
                intIndex2 += 1 ' *** Skip close-quote
                While (intIndex2 < intNumChars) AndAlso (strInLine(intIndex2) = " ")
                    intIndex2 += 1
                End While
            Else
                ' String is not in quotes
                intStartUnquotedString = intIndex2
                While (intIndex2 < intNumChars) AndAlso (strInLine(intIndex2) <> m_strColDelim)
                    intIndex2 += 1
                End While
                m_strLines(intIndex, intField) = strInLine.Substring(intStartUnquotedString, intIndex2 - intStartUnquotedString)
            End If
            ' Skip delimiter
            If intIndex2 < intNumChars Then
                If strInLine(intIndex2) = m_strColDelim Then
                    intIndex2 += 1
                End If
            End If
        Next
        ' If any fields are missing then pad with empty strings
        While intField < m_intNumColumns
            m_strLines(intIndex, intField) = ""
            intField += 1
        End While

    End Sub

    ''' <summary>
    ''' Indexes outside the array bounds throw. Valid rows for data are 0 to NumberOfLines - 1.
    ''' </summary>
    Public Function CellValue(ByVal intRow As Integer, ByVal intColumn As Integer) As String

        Return m_strLines(intRow, intColumn)

    End Function

End Class
