''' <summary>
''' Formatting instructions with fixed integer codes, NO_OP being zero.
''' </summary>
Public Enum FormatInstr
    NO_OP = 0
    FRACTION = 1
    ALLCHAR = 2
    BASE64 = 3
End Enum
