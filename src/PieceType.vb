''' <summary>
''' Pawn..King as 0-5 index the piece dimension of the bitboard and Zobrist arrays. None is the
''' type of an empty square, as PieceCodes.PieceTypeOf gives it for code 0.
''' </summary>
Public Enum PieceType
    None = -1
    Pawn = 0
    Knight = 1
    Bishop = 2
    Rook = 3
    Queen = 4
    King = 5
End Enum
