''' <summary>
''' Three range choices, numbered 0 to 2 by default: none, hours-old, or date range.
''' </summary>
Public Enum FormMapRangeType
    None
    HoursOld
    DateRange
End Enum
