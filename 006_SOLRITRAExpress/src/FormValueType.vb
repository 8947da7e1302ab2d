''' <summary>
''' Value kinds numbered from 1, so Text is 1 and Real is 4; 0 matches no member.
''' </summary>
Public Enum FormValueType
    Text = 1
    MultiValue
    Number
    Real
End Enum
