Option Strict On
Option Explicit On
Option Infer Off

Imports System.Numerics

''' <summary>
''' The checks here use colour 0 for white and 1 for black, and piece indices 0 pawn, 1 knight,
''' 2 bishop, 3 rook, 4 queen and 5 king. Scores favour white when positive.
''' </summary>
Public Module Endgame

    ' Score caps for the heuristic pushes.
    Public KnownWinBonus As Integer = 800
    ''' <summary>
    ''' These are Public fields rather than constants, so other code can change them at run
    ''' time.
    ''' </summary>
    Public MopUpEdgeBonus As Integer = 25
    Public MopUpKingProximity As Integer = 20
    Public MopUpKbnkCornerBonus As Integer = 12

    ''' <summary>
    ''' Three adjustments are tried in order. A one-pawn ending decided by the bitbase returns
    ''' at once; a wrong-corner bishop draw returns 0; otherwise the lone-king correction
    ''' decides the final score.
    ''' </summary>
    Public Function Scale(ByVal pos As Position, ByVal score As Integer) As Integer
        '  Score comes in white-POV; all dispatchers below use strong
        '  color as the "our" side, so negate at the strong==black return.

        '  KPK heuristic endgame detector
        Dim nonPawnPieces As ULong = pos.PieceBB(0, 1) Or pos.PieceBB(0, 2) _
                         Or pos.PieceBB(0, 3) Or pos.PieceBB(0, 4) _
                         Or pos.PieceBB(1, 1) Or pos.PieceBB(1, 2) _
                         Or pos.PieceBB(1, 3) Or pos.PieceBB(1, 4)
        ' This is the union of all knights, bishops, rooks and queens of both sides. Zero
        ' means only kings and pawns remain on the board.
        If nonPawnPieces = 0UL Then
            Dim whitePawns As ULong = pos.PieceBB(0, 0)
            Dim blackPawns As ULong = pos.PieceBB(1, 0)

            ' The bitbase is consulted only with exactly one pawn on the whole board.
            If PopCount(whitePawns) + PopCount(blackPawns) = 1 Then
                ' A probe result other than Draw or Win falls through to the later checks
                ' unchanged.
                Select Case KpkBitbase.Probe(pos)
                Case KpkValue.Draw
                    Return 0
                Case KpkValue.Win
                    ' The strong side is whoever owns the single pawn. The bonus is added for
                    ' white and subtracted for black.
                    Dim strong As Integer = If(whitePawns <> 0UL, 0, 1)
                    Dim bonus As Integer = KnownWinBonus + KpkProgress(pos, strong)
                    Return If(strong = 0, score + bonus, score - bonus)
                End Select
            End If
        End If

        '  wrong corner bishop detector — the strong side has a single
        '  bishop that does not control its rook pawn's promotion corner,
        '  and the bare weak king stands on or next to that corner.
        If IsWrongCornerBishop(pos, 0) OrElse IsWrongCornerBishop(pos, 1) Then Return 0

        '  lone-king scaling factor correction
        Return LoneKingCorrection(pos, score)
    End Function

    '  - For KPK outcomes; caller's Win dispatch gives +KnownWinBonus on top.
    Private Function KpkProgress(ByVal pos As Position, ByVal strong As Integer) As Integer
        ' pawnSq is the strong side's lowest pawn square, which is its only pawn in this case.
        Dim pawnSq As Integer = BitOperations.TrailingZeroCount(pos.PieceBB(strong, 0))
        Dim strongKing As Integer = pos.KingSquare(strong)

        ' ourRank counts how far the pawn has advanced from its start rank: 0 on its second
        ' rank and 5 on its seventh. For example, a white pawn on e6 (rank index 5) gives 4.
        Dim ourRank As Integer = If(strong = 0, Bitboard.RankOf(pawnSq) - 1, 6 - Bitboard.RankOf(pawnSq))

        ' kingDist is the Chebyshev distance from the pawn to the strong side's king.
        Dim kingDist As Integer = Math.Max( _
            CInt(Math.Abs(Bitboard.FileOf(pawnSq) - Bitboard.FileOf(strongKing))), _
            CInt(Math.Abs(Bitboard.RankOf(pawnSq) - Bitboard.RankOf(strongKing))))

        ' For example, a white pawn on e6 with that king two squares away gives 4 * 8 + (7 −
        ' 2) * 2 = 42.
        Return ourRank * 8 + (7 - kingDist) * 2
    End Function

    '  Rule: apply the mop-up push (plus KnownWinBonus for known-winning
    '  material) only when exactly one side is a lone king.
    Private Function LoneKingCorrection(ByVal pos As Position, ByVal score As Integer) As Integer
        Dim whiteLone As Boolean = IsLoneKing(pos, 0)
        Dim blackLone As Boolean = IsLoneKing(pos, 1)

        ' Bare kings on both sides, or material on both sides, leave the score untouched.
        If whiteLone = blackLone Then Return score

        ' The strong side is the one that is not a lone king.
        Dim strong As Integer = If(whiteLone, 1, 0)
        Dim bonus As Integer = MopUp(pos, strong)
        If IsKnownWinMaterial(pos, strong) Then bonus += KnownWinBonus

        Return If(strong = 0, score + bonus, score - bonus)
    End Function

    Private Function IsLoneKing(ByVal pos As Position, ByVal color As Integer) As Boolean
        ' A side is lone when every piece it owns other than the king bitboard is empty; pawns
        ' count, so a king with pawns is not lone.
        Return (pos.PiecesBB(color) And Not pos.PieceBB(color, 5)) = 0UL
    End Function

    Private Function IsKnownWinMaterial(ByVal pos As Position, ByVal strong As Integer) As Boolean
        Dim bishops As ULong = pos.PieceBB(strong, 2)

        ' A single queen or a single rook is enough to count as a known win.
        If PopCount(pos.PieceBB(strong, 4)) >= 1 Then Return True
        If PopCount(pos.PieceBB(strong, 3)) >= 1 Then Return True

        If PopCount(bishops) = 2 Then
            Dim tmp As ULong = bishops
            Dim sq1 As Integer = PopLsb(tmp)
            Dim sq2 As Integer = PopLsb(tmp)
            ' Two bishops count as a win only when they stand on opposite square colours,
            ' which shows up as an odd total of rank + file over both squares. For example, c1
            ' (square 2) and f1 (square 5) give 2 + 5 = 7, which is odd.
            If (((sq1 >> 3) + (sq1 And 7) + (sq2 >> 3) + (sq2 And 7)) And 1) = 1 Then Return True
        End If

        If PopCount(bishops) = 1 AndAlso PopCount(pos.PieceBB(strong, 1)) >= 1 Then Return True

        Return False
    End Function

    '  KBN vs K (single bishop + single knight, no pawns, no heavy pieces).
    Private Function IsBishopKnightEndgame(ByVal pos As Position, ByVal strong As Integer) As Boolean
        ' This needs exactly one bishop, at least one knight, and no pawns, rooks or queens.
        ' It is called only from MopUp, after the other side has already been found to be a
        ' lone king.
        If PopCount(pos.PieceBB(strong, 0)) <> 0 Then Return False
        If PopCount(pos.PieceBB(strong, 3)) <> 0 Then Return False
        If PopCount(pos.PieceBB(strong, 4)) <> 0 Then Return False
        If PopCount(pos.PieceBB(strong, 2)) <> 1 Then Return False
        Return PopCount(pos.PieceBB(strong, 1)) >= 1
    End Function

    '  KBN corner bonus scaled by the weak king's distance from the nearest
    '  corner of the bishop's colour; drives it into the right corner.
    Private Function KbnkCornerBonus(ByVal pos As Position, ByVal strong As Integer, ByVal weakKing As Integer) As Integer
        Dim bSq As Integer = BitOperations.TrailingZeroCount(pos.PieceBB(strong, 2))
        ' targetColor is the parity of the bishop's square. Only corners of the same parity
        ' are considered: a1 and h8 have parity 0, while h1 and a8 have parity 1.
        Dim targetColor As Integer = ((bSq >> 3) + (bSq And 7)) And 1
        Dim corners As Integer() = {0, 7, 56, 63}
        Dim minDist As Integer = 7
        For Each c As Integer In corners
            If (((c >> 3) + (c And 7)) And 1) = targetColor Then
                Dim d As Integer = Math.Max( _
                    CInt(Math.Abs((c >> 3) - Bitboard.RankOf(weakKing))), _
                    CInt(Math.Abs((c And 7) - Bitboard.FileOf(weakKing))))
                If d < minDist Then minDist = d
            End If
        Next
        ' minDist is the Chebyshev distance to the nearest matching corner. The bonus runs
        ' from 0 up to 7 * 12 = 84 when the weak king stands in that corner.
        Return (7 - minDist) * MopUpKbnkCornerBonus
    End Function

    '  Mop-up: push the weak king to the edge and bring the strong king close.
    Private Function MopUp(ByVal pos As Position, ByVal strong As Integer) As Integer
        Dim weakKing As Integer = pos.KingSquare(strong Xor 1)
        Dim strongKing As Integer = pos.KingSquare(strong)
        ' A negative king square yields no bonus.
        If weakKing < 0 OrElse strongKing < 0 Then Return 0

        ' edgeDist holds the weak king's distance to the nearest edge, from 0 to 3, so
        ' (3 − edgeDist) grows toward the rim.
        Dim edgeDist As Integer = Math.Min( _
            Math.Min(Bitboard.FileOf(weakKing), 7 - Bitboard.FileOf(weakKing)), _
            Math.Min(Bitboard.RankOf(weakKing), 7 - Bitboard.RankOf(weakKing)))

        Dim kingDist As Integer = Math.Max( _
            CInt(Math.Abs(Bitboard.FileOf(strongKing) - Bitboard.FileOf(weakKing))), _
            CInt(Math.Abs(Bitboard.RankOf(strongKing) - Bitboard.RankOf(weakKing))))

        ' For example, a weak king on a1 (edge distance 0) with the strong king on c3
        ' (distance 2) gives 3 * 25 + 5 * 20 = 175.
        Dim bonus As Integer = (3 - edgeDist) * MopUpEdgeBonus + (7 - kingDist) * MopUpKingProximity

        '  KBN: also drive the weak king toward a corner of the bishop's colour.
        If IsBishopKnightEndgame(pos, strong) Then bonus += KbnkCornerBonus(pos, strong, weakKing)
        Return bonus
    End Function

    '  The strong side must have exactly one bishop and one rook-file pawn
    '  and nothing else; the weak side must be a bare king.  Drawn when the
    '  bishop does not control the promotion corner and the weak king is
    '  on or next to it.
    Private Function IsWrongCornerBishop(ByVal pos As Position, ByVal strong As Integer) As Boolean
        Dim weak As Integer = strong Xor 1

        ' The strong side must have exactly one bishop and one pawn and nothing else. The
        ' checks that follow require the weak side to have no pieces and no pawns.
        If PopCount(pos.PieceBB(strong, 2)) <> 1 Then Return False
        If PopCount(pos.PieceBB(strong, 1)) <> 0 Then Return False
        If PopCount(pos.PieceBB(strong, 3)) <> 0 Then Return False
        If PopCount(pos.PieceBB(strong, 4)) <> 0 Then Return False
        If PopCount(pos.PieceBB(strong, 0)) <> 1 Then Return False

        If PopCount(pos.PieceBB(weak, 1)) <> 0 Then Return False
        If PopCount(pos.PieceBB(weak, 2)) <> 0 Then Return False
        If PopCount(pos.PieceBB(weak, 3)) <> 0 Then Return False
        If PopCount(pos.PieceBB(weak, 4)) <> 0 Then Return False
        If PopCount(pos.PieceBB(weak, 0)) <> 0 Then Return False

        Dim file As Integer = Bitboard.FileOf(BitOperations.TrailingZeroCount(pos.PieceBB(strong, 0)))
        ' Only an a-file or h-file pawn qualifies.
        If file <> 0 AndAlso file <> 7 Then Return False

        Dim bSq As Integer = BitOperations.TrailingZeroCount(pos.PieceBB(strong, 2))
        Dim bColor As Integer = ((bSq >> 3) + (bSq And 7)) And 1
        ' reachableColor is the parity of the promotion square: rank 7 for colour 0 gives (7 +
        ' file) And 1, and rank 0 for colour 1 gives file And 1. A bishop of that parity
        ' covers the corner, so the position is not treated as drawn.
        Dim reachableColor As Integer = If(strong = 0, (file + 7) And 1, file And 1)
        If bColor = reachableColor Then Return False

        Dim unreachable As Integer = If(strong = 0, file + 56, file)
        Dim weakKing As Integer = pos.KingSquare(weak)
        ' Drawn only if the weak king is on the promotion square or one of its king-move
        ' neighbours. For example, a white a-pawn with a bishop on c1 against a king on b7
        ' returns True.
        If ((Bitboard.KingAttacks(unreachable) Or Bitboard.Bit(unreachable)) And Bitboard.Bit(weakKing)) = 0UL Then Return False

        Return True
    End Function

End Module
