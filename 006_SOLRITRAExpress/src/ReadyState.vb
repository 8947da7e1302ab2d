''' <summary>
''' Eight lifecycle values, 0 to 7, from Undefined to Closed; Failed is 3.
''' </summary>
Public Enum ReadyState
    Undefined
    Starting
    Initializing
    Failed
    ReadyCommand
    ReadyHost
    Closing
    Closed
End Enum
