Option Compare Text

''' <summary>
''' Represents one saved VARA FM TNC host favorite.
''' Name and host address are trimmed; any further fields are kept as read.
''' </summary>
Public Class VaraFMTNCFavorite
    Public strName As String
    Public strHostAddress As String
    ''' <summary>
    ''' Fields that follow the host address in a record. They are kept untrimmed and in file order,
    ''' and ReadOnly fixes only the list reference, not its contents.
    ''' </summary>
    Public ReadOnly lstAdditionalFields As List(Of String)

    Public Sub New()
        Me.lstAdditionalFields = New List(Of String)
        Me.strName = ""
        Me.strHostAddress = ""
    End Sub

    Public Sub New(strFavoriteName As String, strFavoriteHostAddress As String)
        Me.lstAdditionalFields = New List(Of String)
        Me.strName = If(strFavoriteName, "").Trim()
        Me.strHostAddress = If(strFavoriteHostAddress, "").Trim()
    End Sub

    Public Sub TrimValues()
        Me.strName = If(Me.strName, "").Trim()
        Me.strHostAddress = If(Me.strHostAddress, "").Trim()
    End Sub

    Public Function Copy() As VaraFMTNCFavorite
        ' The constructor trims the name and host address, and the copy gets its own list, so
        ' changes to its extra fields never reach this favorite.
        Dim objCopy As New VaraFMTNCFavorite(Me.strName, Me.strHostAddress)

        For Each strField As String In Me.lstAdditionalFields
            objCopy.lstAdditionalFields.Add(strField)
        Next

        Return objCopy
    End Function

    Public Overrides Function ToString() As String
        ' Trimming here overwrites the stored fields as a side effect of displaying the favorite.
        Me.TrimValues()

        If Me.strName = "" Then
            Return Me.strHostAddress
        End If

        Return Me.strName + " - " + Me.strHostAddress
    End Function
    Public Function ToFileRecord() As String
        Me.TrimValues()

        ' With no name and no extra fields, the record is just the host address. For example, host
        ' "h" is written as "h" rather than "|h", which is the one-field form TryParse reads back.
        If Me.strName = "" AndAlso Me.lstAdditionalFields.Count = 0 Then
            Return Me.strHostAddress
        End If

        Dim lstFields As New List(Of String)
        lstFields.Add(Me.strName)
        lstFields.Add(Me.strHostAddress)
        lstFields.AddRange(Me.lstAdditionalFields)

        Return String.Join("|", lstFields.ToArray())
    End Function
    ''' <summary>
    ''' Parses one favorites record.
    ''' Format: Favorite Name|Host Address|Additional setting
    ''' </summary>
    Public Shared Function TryParse(strRecord As String, ByRef objFavorite As VaraFMTNCFavorite) As Boolean
        objFavorite = Nothing

        If strRecord Is Nothing OrElse strRecord.Trim() = "" Then
            Return False
        End If

        ' Split keeps empty fields, so "|h" yields name "" and host "h", while "a|" yields an
        ' empty host.
        Dim arrFields As String() = strRecord.Split("|"c)
        Dim strName As String
        Dim strHostAddress As String
        Dim test As VaraFMTNCFavorite

        If arrFields.Length = 1 Then
            strName = ""
            strHostAddress = arrFields(0)
        Else
            strName = arrFields(0)
            strHostAddress = arrFields(1)
        End If

        ' The constructor trims the host address, so a host of only spaces becomes "" and fails
        ' the check below.
        test = New VaraFMTNCFavorite(strName, strHostAddress)

        For intCount As Integer = 2 To arrFields.Length - 1
            test.lstAdditionalFields.Add(arrFields(intCount))
        Next

        If test.strHostAddress = "" Then
            Return False
        End If

        ' On every False return, objFavorite stays Nothing.
        objFavorite = test
        Return True
    End Function
End Class
