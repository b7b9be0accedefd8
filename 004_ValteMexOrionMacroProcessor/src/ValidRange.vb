''' <summary>
''' Unnumbered members start at 0, so an unset value allows any number.
''' </summary>
Friend Enum ValidRange
    Range_All           ' numbers can be any value
    Range_ZeroAndAbove  ' numbers must be 0 or more (Positive ends with a "+ or u")
    Range_Positive      ' numbers must be positive (PositiveNoZero ends with a "*")
    Range_Negative      ' numbers can only be negative ( Negative numbers end with a "-" )
End Enum
