''' <summary>
''' Four display modes, numbered 0 through 3: none, first time, update, display only.
''' </summary>
Public Enum LicenseShowType
    None
    FirstTime
    Update
    DisplayOnly
End Enum
