''' <summary>
''' Keeps running totals for automatic processing of FormData.txt attachments. The counters only
''' grow; a refused call leaves them unchanged and sets strReason, and a successful call clears it.
''' </summary>
Public Class AutomaticFormDataProcessingBudget
    ''' <summary>
    ''' 10 * 1024 * 1024 = 10,485,760 bytes in total across all attachments.
    ''' </summary>
    Public Const lngMaximumAttachmentBytes As Long = 10 * 1024 * 1024
    Public Const intMaximumLines As Integer = 50000
    Public Const intMaximumLineLength As Integer = 65536
    Public Const intMaximumChoicesPerField As Integer = 4096
    Public Const intMaximumTotalChoices As Integer = 100000

    Private lngAttachmentBytes As Long = 0
    Private intLines As Integer = 0
    Private intChoices As Integer = 0

    Public Function TryConsumeAttachmentBytes(intByteCount As Integer, ByRef strReason As String) As Boolean
        strReason = ""

        ' Comparing against the room left avoids overflow: with 10,000,000 bytes already used,
        ' 500,000 more exceeds the 485,760 left and is refused.
        If intByteCount < 0 OrElse intByteCount > lngMaximumAttachmentBytes - lngAttachmentBytes Then
            strReason = "FormData.txt attachments exceed the 10 MiB automatic-processing limit."
            Return False
        End If

        lngAttachmentBytes += intByteCount
        Return True
    End Function

    Public Function TryConsumeLine(intLineLength As Integer, ByRef strReason As String) As Boolean
        strReason = ""

        ' The length test comes first, so an over-long line is refused without being counted.
        If intLineLength > intMaximumLineLength Then
            strReason = "a FormData.txt line exceeds the 64 KiB automatic-processing limit."
            Return False
        End If

        If intLines >= intMaximumLines Then
            strReason = "FormData.txt contains more than 50,000 nonempty lines."
            Return False
        End If

        intLines += 1
        Return True
    End Function

    Public Function TryConsumeChoices(intFieldChoices As Integer, ByRef strReason As String) As Boolean
        strReason = ""

        If intFieldChoices > intMaximumChoicesPerField Then
            strReason = "a FormData.txt field contains more than 4,096 choices."
            Return False
        End If

        ' With 99,000 choices already counted, a field of 2,000 exceeds the 1,000 left and is
        ' refused even though it is under the per-field limit.
        If intFieldChoices < 0 OrElse intFieldChoices > intMaximumTotalChoices - intChoices Then
            strReason = "FormData.txt contains more than 100,000 total choices."
            Return False
        End If

        intChoices += intFieldChoices
        Return True
    End Function
End Class
