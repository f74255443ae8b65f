''' <summary>
''' Castling rights as bit flags; combined with Or they span 0 through 15.
''' </summary>
Public Enum Castling
    None = 0
    WhiteKing = 1
    WhiteQueen = 2
    BlackKing = 4
    BlackQueen = 8
End Enum
