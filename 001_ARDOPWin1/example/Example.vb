' Counts the CM108-type adapters, opens the first one, keys and releases PTT.
Module Example
    Sub Main()
        Console.WriteLine("CM108 adapters: " & CountCMedia())
        Dim strPath As String = FindCMediaByIndex(1)
        Console.WriteLine("Adapter 1: " & strPath)
        If FindCMediaByPath(strPath) = 0 Then Return
        CMediaPTT(True)
        CMediaPTT(False)
        CloseCMedia()
    End Sub
End Module
