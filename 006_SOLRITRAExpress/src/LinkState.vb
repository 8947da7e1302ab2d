''' <summary>
''' Nine link states numbered 0 to 8 by default; Unknown is the last value.
''' </summary>
Public Enum LinkState
    Standby
    Repeating
    Traffic
    Idle
    Over
    Phasing
    Linking
    Calling
    Unknown
End Enum
