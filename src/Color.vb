''' <summary>
''' The two sides to move, numbered 0 for White and 1 for Black.
''' </summary>
Public Enum Color
    White = 0
    Black = 1
End Enum
