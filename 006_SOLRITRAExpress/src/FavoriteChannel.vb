''' <summary>
''' Pairs a callsign string with an integer frequency in public, writable fields.
''' </summary>
Public Class FavoriteChannel
    Public strCallsign As String
    Public intFrequency As Integer

    ''' <summary>
    ''' Sets the callsign to an empty string instead of leaving it Nothing.
    ''' </summary>
    Sub New()
        strCallsign = ""
        intFrequency = 0
    End Sub

End Class
