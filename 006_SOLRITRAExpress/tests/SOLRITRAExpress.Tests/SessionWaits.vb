''' <summary>
''' Waits for a session form's state while the window messages are pumped, as the session tests need.
''' </summary>
Public Module SessionWaits
    Public Function WaitFor(fncCondition As Func(Of Boolean), intSeconds As Integer) As Boolean
        Dim dttLimit As Date = Now.AddSeconds(intSeconds)
        Do Until fncCondition()
            If Now > dttLimit Then Return False
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function
End Module
