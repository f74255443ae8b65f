' Zobrist hashing keys - XorShift64 PRNG with a hardcoded seed so the
' generated sequence is the same on every run.
Public Module Zobrist

    ' Piece keys: PieceKeys(color, piece_index, square)
    Public PieceKeys(1, 5, 63) As ULong

    ' En passant keys by file (0-7)
    Public EnPassantKeys(7) As ULong

    ' Castling rights keys (0-15)
    Public CastlingKeys(15) As ULong

    ' Side to move key (XOR when black to move)
    Public SideKey As ULong

    ' Pawn structure keys: PawnKeys(color, square)
    Public PawnKeys(1, 63) As ULong

    ''' <summary>
    ''' A XorShift state of zero would stay zero forever, so the seed must be nonzero.
    ''' </summary>
    Private rngState As ULong = 18014398509481941UL  ' Hardcoded seed

    ''' <summary>
    ''' The keys depend on the fill order below, so reordering the loops changes every key. The
    ''' state is never reset, so calling this again gives new keys.
    ''' </summary>
    Public Sub Init()
        ' Initialize piece keys for all pieces on all squares
        For c As Integer = 0 To 1
            For p As Integer = 0 To 5
                For sq As Integer = 0 To 63
                    PieceKeys(c, p, sq) = NextRandom()
                Next
            Next
        Next

        ' Initialize en passant keys (for each file)
        For f As Integer = 0 To 7
            EnPassantKeys(f) = NextRandom()
        Next

        ' Initialize castling keys (4 bits = 16 combinations)
        For i As Integer = 0 To 15
            ' The index is the Castling bitmask, so four flags give 16 keys.
            CastlingKeys(i) = NextRandom()
        Next

        ' Initialize side key
        SideKey = NextRandom()

        ' Initialize pawn keys for all squares
        For c As Integer = 0 To 1
            For sq As Integer = 0 To 63
                PawnKeys(c, sq) = NextRandom()
            Next
        Next
    End Sub

    ' Simple XorShift64 PRNG
    Private Function NextRandom() As ULong
        ' The shift amounts 13, 7 and 17 are the standard XorShift64 triple.
        rngState = rngState Xor (rngState << 13)
        rngState = rngState Xor (rngState >> 7)
        rngState = rngState Xor (rngState << 17)
        Return rngState
    End Function

End Module
