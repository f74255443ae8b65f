''' <summary>
''' A piece code is 0 for an empty square, otherwise a nonzero value so
''' that a code can never collide with the empty marker. Codes 1-6 are the
''' white pieces (pawn..king), 7-12 the black pieces, in the order of
''' <see cref="PieceType"/>.
''' </summary>
Public Module PieceCodes

    Public Const Empty As Integer = 0

    Public Function Make(color As Integer, pt As PieceType) As Integer
        ' Example: black (1) knight (1) gives 1*6 + 1 + 1 = 8.
        Return color * 6 + CInt(pt) + 1
    End Function

    Public Function ColorOf(code As Integer) As Integer
        ' Code 0 is not a piece and gives no usable colour or type, so test for empty first.
        Return (code - 1) \ 6
    End Function

    Public Function PieceTypeOf(code As Integer) As PieceType
        Return CType((code - 1) Mod 6, PieceType)
    End Function

End Module
