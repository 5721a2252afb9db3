''' <summary>
''' Names two bit depths, 8 and 16, numbered 1 and 2.
''' </summary>
Public Enum BitDepths
    Bit8 = 1
    Bit16 = 2
End Enum
