''' <summary>
''' Explicit codes 0 to 6, from basic through flash, with peer-to-peer at 6.
''' </summary>
Public Enum MessagePrecedence
    enmBasic = 0
    enmMarsGram = 1
    enmRoutine = 2
    enmPriority = 3
    enmImmediate = 4
    enmFlash = 5
    enmPeerToPeer = 6
End Enum
