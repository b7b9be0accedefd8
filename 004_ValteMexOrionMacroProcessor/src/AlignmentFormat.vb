''' <summary>
''' Unnumbered members start at 0, so an unset value is Alignment_Left.
''' </summary>
Friend Enum AlignmentFormat
    Alignment_Left      ' grid column or expression ends with a "L"
    Alignment_Center      ' grid column or expression ends with a "C"
    Alignment_Right       ' grid column or expression ends with a "R"
    Alignment_General     ' grid column or expression contains a numeric format string
End Enum
