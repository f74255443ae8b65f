''' <summary>
''' Four-bit move kinds: value 8 marks promotions, value 4 marks captures, and a promotion's low two
''' bits pick the piece.
''' </summary>
Public Enum MoveFlags
    Quiet = 0
    DoublePawnPush = 1
    KingCastle = 2
    QueenCastle = 3
    Capture = 4
    EnPassant = 5
    KnightPromo = 8
    BishopPromo = 9
    RookPromo = 10
    QueenPromo = 11
    KnightPromoCapture = 12
    BishopPromoCapture = 13
    RookPromoCapture = 14
    QueenPromoCapture = 15
End Enum
