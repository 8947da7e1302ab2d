''' <summary>
''' Six statuses, 0 to 5: three standby variants, ARQ, FEC, then Unknown.
''' </summary>
Public Enum LinkStatus
    Standby
    StandbyIdle
    StandbyBusy
    ARQ
    FEC
    Unknown
End Enum
