Class CompareChannel
        Implements IComparer(Of Globals.HFChannel)

        ''' <summary>
        ''' A negative result puts objChan1 first, so higher sort order and path quality lead, then
        ''' shorter range.
        ''' </summary>
        Function Compare(ByVal objChan1 As Globals.HFChannel, objChan2 As Globals.HFChannel) As Integer _
            Implements IComparer(Of Globals.HFChannel).Compare
        ' SELSALOR Transmit Rules:
        ' - Display list sorted by Sort
        ' - Always select a higher sort channel
        ' - Select highest sort channel
        ' - In the event of a tie, select highest path value
        ' - if tie, Select closest channel

        Try
            If objChan2.SortOrder > objChan1.SortOrder Then
                Return 1
            ElseIf objChan1.SortOrder > objChan2.SortOrder Then
                Return -1
            End If

            If objChan2.PathQuality > objChan1.PathQuality Then
                Return 1
            ElseIf objChan1.PathQuality > objChan2.PathQuality Then
                Return -1
            End If

            If objChan1.Range < objChan2.Range Then
                Return -1
            ElseIf objChan2.Range < objChan1.Range Then
                Return 1
            End If

            ' Lower frequency comes first as the final tie-break.
            If objChan2.Frequency < objChan1.Frequency Then
                Return 1
            ElseIf objChan1.Frequency < objChan2.Frequency Then
                Return -1
            End If

            Return 0 ' they match, so pick any.
        Catch
            ' Any exception makes the pair compare equal instead of throwing.
            Return 0
        End Try
    End Function

End Class
