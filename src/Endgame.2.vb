Imports System.Numerics

''' <summary>
''' Endgame knowledge: special handling for positions with little material,
''' where the general evaluation is misleading.
''' </summary>
Public Module Endgame
    Public KnownWinBonus As Integer = 800  ' known win (KPK win, mating material against a bare king)
    Public MopUpEdgeBonus As Integer = 25  ' bare king: push it toward the edge
    Public MopUpKingProximity As Integer = 20
    Public MopUpKbnkCornerBonus As Integer = 12   ' KBNK: drive the defending king into the bishop's corner

    ''' <summary>
    ''' Endgame correction of the White-POV score. Returns the corrected score.
    ''' Draw cases return 0; known wins add a bonus for the strong side.
    ''' </summary>
    Public Function Scale(pos As Position, score As Integer) As Integer
        ' Types 1 to 4 of both colours; pawns (0) and kings (5) are left out, so zero means
        ' only kings and pawns remain.
        Dim nonPawn = pos.PieceBB(0, 1) Or pos.PieceBB(0, 2) Or pos.PieceBB(0, 3) Or pos.PieceBB(0, 4) _
                    Or pos.PieceBB(1, 1) Or pos.PieceBB(1, 2) Or pos.PieceBB(1, 3) Or pos.PieceBB(1, 4)

        ' == KPK ==
        If nonPawn = 0UL Then
            Dim wp = pos.PieceBB(0, 0), bp = pos.PieceBB(1, 0)
            ' The bitbase is probed only with exactly one pawn on the board. Any result other
            ' than Draw or Win falls through to the checks below.
            If Bitboard.PopCount(wp) + Bitboard.PopCount(bp) = 1 Then
                Dim res = KpkBitbase.Probe(pos)
                If res = KpkValue.Draw Then Return 0
                If res = KpkValue.Win Then
                    Dim strong = If(wp <> 0UL, 0, 1)
                    Dim bonus = KnownWinBonus + KpkProgress(pos, strong)
                    ' The score is from White's side, so Black's bonus is subtracted.
                    Return If(strong = 0, score + bonus, score - bonus)
                End If
                ' A loss for the side with the pawn cannot happen in legal positions.
            End If
        End If

        ' == Bishop + rook pawn of the wrong colour: a draw when the defending
        '    king holds the promotion corner, so return the draw directly. ==
        If IsWrongCornerBishop(pos, 0) OrElse IsWrongCornerBishop(pos, 1) Then Return 0

        Return LoneKingCorrection(pos, score)
    End Function

    ' Promotion progress of the strong side's only pawn, plus king support.
    Private Function KpkProgress(pos As Position, strong As Integer) As Integer
        ' Assumes the strong side has exactly one pawn, as the KPK branch ensures.
        Dim pawn = BitOperations.TrailingZeroCount(pos.PieceBB(strong, 0))
        Dim k = pos(strong)
        ' Counts steps from the starting rank: a white pawn on rank index 1 gives 0 and on
        ' index 6 gives 5; black counts down from index 6.
        Dim fwd = If(strong = 0, Bitboard.RankOf(pawn) - 1, 6 - Bitboard.RankOf(pawn))
        Dim kd = Math.Max(Math.Abs(Bitboard.FileOf(pawn) - Bitboard.FileOf(k)), Math.Abs(Bitboard.RankOf(pawn) - Bitboard.RankOf(k)))
        ' Example: a white pawn on e6 (fwd 4) with the king two squares away gives 32 + 10 =
        ' 42, so the total bonus is 842.
        Return fwd * 8 + (7 - kd) * 2
    End Function

    ' One side has a bare king: the other side gets the mop-up bonus.
    Private Function LoneKingCorrection(pos As Position, score As Integer) As Integer
        Dim w = IsLoneKing(pos, 0), b = IsLoneKing(pos, 1)
        ' Also covers two bare kings, where neither side gets a bonus.
        If w = b Then Return score ' Neither or both sides are bare: no change

        ' If White is bare, Black is the strong side.
        Dim strong = If(w, 1, 0)
        Dim bonus = MopUp(pos, strong)

        ' Can the strong side force mate?
        If IsKnownWinMaterial(pos, strong) Then bonus += KnownWinBonus
        Return If(strong = 0, score + bonus, score - bonus)
    End Function

    Private Function IsLoneKing(pos As Position, color As Integer) As Boolean
        ' Pawns count as material here, so a side with king and pawns is not bare.
        Return ((pos.PiecesBB(color) And Not pos.PieceBB(color, 5))) = 0UL
    End Function

    ' Does `strong` have enough material to force mate?
    ' A rook or queen, two bishops on opposite-coloured squares, or bishop + knight qualifies.
    Private Function IsKnownWinMaterial(pos As Position, strong As Integer) As Boolean
        Dim bishops = pos.PieceBB(strong, 2)
        ' Pawns of the strong side are not checked, so the win bonus applies with or without
        ' them.
        If Bitboard.PopCount(pos.PieceBB(strong, 4)) >= 1 Then Return True ' major piece
        If Bitboard.PopCount(pos.PieceBB(strong, 3)) >= 1 Then Return True ' major piece
        ' Two bishops on opposite-coloured squares
        If Bitboard.PopCount(bishops) = 2 Then
            Dim tmp = bishops
            Dim s1 = Bitboard.PopLsb(tmp), s2 = Bitboard.PopLsb(tmp)
            ' Square colour is (rank + file) And 1: a1 gives 0 and b1 gives 1.
            Dim c1 = ((s1 >> 3) + (s1 And 7)) And 1, c2 = ((s2 >> 3) + (s2 And 7)) And 1
            ' Two bishops on the same colour do not qualify.
            If c1 <> c2 Then Return True
        End If
        If Bitboard.PopCount(bishops) = 1 AndAlso Bitboard.PopCount(pos.PieceBB(strong, 1)) >= 1 Then Return True ' B+N
        Return False
    End Function

    Private Function IsBishopKnightEndgame(pos As Position, strong As Integer) As Boolean
        ' Unlike IsKnownWinMaterial, any pawn of the strong side rules this out.
        If Bitboard.PopCount(pos.PieceBB(strong, 0)) <> 0 Then Return False
        If Bitboard.PopCount(pos.PieceBB(strong, 3)) <> 0 Then Return False ' no major pieces
        If Bitboard.PopCount(pos.PieceBB(strong, 4)) <> 0 Then Return False
        ' Exactly one bishop and at least one knight.
        If Bitboard.PopCount(pos.PieceBB(strong, 2)) <> 1 Then Return False
        Return Bitboard.PopCount(pos.PieceBB(strong, 1)) >= 1
    End Function

    ' --- KBNK: bonus for the defending king's closeness to a bishop-coloured corner ---
    Private Function KbnkCornerBonus(pos As Position, strong As Integer, weakKing As Integer) As Integer
        ' IsBishopKnightEndgame guarantees exactly one bishop, so the lowest bit is that
        ' bishop.
        Dim bsq = BitOperations.TrailingZeroCount(pos.PieceBB(strong, 2))
        Dim bishopColor = ((bsq >> 3) + (bsq And 7)) And 1         ' 0=dark, 1=light

        ' Starts at 7, the largest king distance on the board.
        Dim distToBishopCorner = 7
        Dim corners As Integer() = {0, 7, 56, 63}                  ' a1, h1, a8, h8
        Dim c As Integer
        For Each c In corners
            ' Only the two corners of the bishop's colour count: a1 and h8 are dark (0), and
            ' h1 and a8 are light (1).
            If (((c >> 3) + (c And 7)) And 1) = bishopColor Then
                Dim d = Math.Max(Math.Abs((c >> 3) - Bitboard.RankOf(weakKing)),
                                 Math.Abs((c And 7) - Bitboard.FileOf(weakKing)))
                If d < distToBishopCorner Then distToBishopCorner = d
            End If
        Next
        ' Example: a defender on b2 against a dark bishop is 1 from a1, giving (7 - 1) * 12 =
        ' 72.
        Return (7 - distToBishopCorner) * MopUpKbnkCornerBonus
    End Function

    ''' <summary>
    ''' Mop-up bonus for the strong side against a bare king: push the defending
    ''' king toward the edge and bring the strong king closer. In KBNK, also drive
    ''' the defending king into the bishop's corner.
    ''' </summary>
    Private Function MopUp(pos As Position, strong As Integer) As Integer
        Dim weak = strong Xor 1
        Dim wk = pos(weak), sk = pos(strong)
        If wk < 0 OrElse sk < 0 Then Return 0 ' sanity check, should not happen

        ' Push the defending king toward an edge
        Dim toEdge = Math.Min(Math.Min(Bitboard.FileOf(wk), 7 - Bitboard.FileOf(wk)),
                              Math.Min(Bitboard.RankOf(wk), 7 - Bitboard.RankOf(wk)))
        ' Bring the strong king closer
        Dim kingDist = Math.Max(Math.Abs(Bitboard.FileOf(sk) - Bitboard.FileOf(wk)), Math.Abs(Bitboard.RankOf(sk) - Bitboard.RankOf(wk)))
        ' toEdge is 0 on an edge and 3 on the four centre squares. Example: a defender on a1
        ' with the kings two apart gives 3 * 25 + 5 * 20 = 175.
        Dim bonus = (3 - toEdge) * MopUpEdgeBonus + (7 - kingDist) * MopUpKingProximity

        ' KBNK: steer the defender into the bishop's corner
        If IsBishopKnightEndgame(pos, strong) Then
            bonus += KbnkCornerBonus(pos, strong, wk)
        End If

        Return bonus
    End Function

    ' Strong side has exactly one bishop and one rook pawn, and nothing else.
    ' The defender has a bare king. The bishop does not cover the promotion
    ' square, and the defending king is on or next to it: a fortress draw.
    Private Function IsWrongCornerBishop(pos As Position, strong As Integer) As Boolean
        Dim weak = strong Xor 1
        If Bitboard.PopCount(pos.PieceBB(strong, 2)) <> 1 Then Return False ' exactly one bishop
        If Bitboard.PopCount(pos.PieceBB(strong, 1)) <> 0 Then Return False ' no knights
        If Bitboard.PopCount(pos.PieceBB(strong, 3)) <> 0 Then Return False ' no major pieces
        If Bitboard.PopCount(pos.PieceBB(strong, 4)) <> 0 Then Return False
        If Bitboard.PopCount(pos.PieceBB(strong, 0)) <> 1 Then Return False ' exactly one pawn
        If Bitboard.PopCount(pos.PieceBB(weak, 1)) <> 0 Then Return False ' defender: bare king only
        If Bitboard.PopCount(pos.PieceBB(weak, 2)) <> 0 Then Return False
        If Bitboard.PopCount(pos.PieceBB(weak, 3)) <> 0 Then Return False
        If Bitboard.PopCount(pos.PieceBB(weak, 4)) <> 0 Then Return False
        If Bitboard.PopCount(pos.PieceBB(weak, 0)) <> 0 Then Return False

        Dim pawnFile = Bitboard.FileOf(BitOperations.TrailingZeroCount(pos.PieceBB(strong, 0)))
        If pawnFile <> 0 AndAlso pawnFile <> 7 Then Return False ' rook pawns only (a- or h-file)

        Dim b = BitOperations.TrailingZeroCount(pos.PieceBB(strong, 2))
        Dim bishopColor = ((b >> 3) + (b And 7)) And 1
        ' White promotes on rank index 7 and black on 0. Example: a white h-pawn promotes on
        ' h8, where (7 + 7) And 1 = 0, so a light bishop does not cover it.
        Dim promoColor = If(strong = 0, (pawnFile + 7) And 1, pawnFile And 1)  ' colour of the promotion square
        If bishopColor = promoColor Then Return False ' bishop covers the corner -> winnable

        Dim promoSq = If(strong = 0, pawnFile + 56, pawnFile)      ' white:a8/h8, black:a1/h1
        Dim k = pos(weak)
        ' The defender must stand on the promotion square or on a square next to it.
        If ((Bitboard.KingAttacks(promoSq) Or Bitboard.Bit(promoSq)) And Bitboard.Bit(k)) = 0UL Then Return False ' defender too far away
        Return True ' fortress: bishop + rook pawn against a king in the wrong corner = draw
    End Function

End Module
