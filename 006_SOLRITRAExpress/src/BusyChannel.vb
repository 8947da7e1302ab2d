''' <summary>
''' Asked before a call when the TNC reports the channel busy: Connect (OK) calls anyway, Cancel
''' drops the call.
''' </summary>
Public Class BusyChannel

End Class
