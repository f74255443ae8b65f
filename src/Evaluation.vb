Imports System.Numerics

''' <summary>
''' Evaluates chess positions from White's perspective,
''' returning centipawns (positive = better for White), including
''' material balance, piece-square tables, mobility,
''' king safety, pawn structure, rook placement, minor piece bonuses,
''' threats, and endgame-specific heuristics.
''' </summary>
Public Module Evaluation
    ''' <summary>
    ''' The cache size is a power of two (1 &lt;&lt; 18 = 262144 slots), so a position key maps
    ''' to a slot by masking its low bits instead of dividing.
    ''' </summary>
    Private Const EvalCacheSize As Integer = 1 << 18
    ''' <summary>
    ''' Keeps the low 18 bits of a key. For example, key &amp;H40005 And &amp;H3FFFF gives slot
    ''' 5, so any two keys with equal low 18 bits compete for one slot.
    ''' </summary>
    Private Const EvalCacheMask As ULong = CULng(EvalCacheSize - 1)
    ''' <summary>
    ''' These two arrays run in parallel by slot. The full key is stored beside the score so
    ''' that a probe can tell a real hit from another position that shares the slot.
    ''' </summary>
    Private EvalCacheKeys(EvalCacheSize - 1) As ULong
    ''' <summary>
    ''' Holds the complete Evaluate result for the slot's key, with opposite-bishop scaling,
    ''' Endgame.Scale and the side-to-move tempo already applied.
    ''' </summary>
    Private EvalCacheValues(EvalCacheSize - 1) As Integer

    ''' <summary>
    ''' Counts the pawns of both colours on files c to f (file masks 2 to 5). EvalAll sets it
    ''' before it calls EvalPieces, which reads it for the knight and bishop adjustments, so
    ''' that order must hold.
    ''' </summary>
    Private ClosedPawns As Integer

    ''' <summary>
    ''' Indexed as (piece &lt;&lt; 6) Or square, where pieces 0 to 5 are White pawn to king and
    ''' 6 to 11 are the Black ones. Each entry is the PST value plus the material value, and
    ''' Init fills the table. It is public so code outside this module can read it.
    ''' </summary>
    Public PieceBaseMg(12 * 64 - 1) As Integer
    Public PieceBaseEg(12 * 64 - 1) As Integer
    ''' <summary>
    ''' Indexed as (color &lt;&lt; 6) Or square. Each entry holds the squares on the adjacent
    ''' files that lie behind the square from that colour's view, where a pawn of that colour
    ''' could stand and later advance to guard the square.
    ''' </summary>
    Public PawnDefendable(2 * 64 - 1) As ULong

    ''' <summary>
    ''' Mobility tables are indexed directly by the number of safe attacked squares, so each
    ''' must be long enough for the most squares that piece can reach.
    ''' </summary>
    Private ReadOnly KnightMobMg As Integer() = TunedValues.KnightMobMg
    Private ReadOnly KnightMobEg As Integer() = TunedValues.KnightMobEg
    Private ReadOnly BishopMobMg As Integer() = TunedValues.BishopMobMg
    Private ReadOnly BishopMobEg As Integer() = TunedValues.BishopMobEg
    Private ReadOnly RookMobMg As Integer() = TunedValues.RookMobMg
    Private ReadOnly RookMobEg As Integer() = TunedValues.RookMobEg
    Private ReadOnly QueenMobMg As Integer() = TunedValues.QueenMobMg
    Private ReadOnly QueenMobEg As Integer() = TunedValues.QueenMobEg
    ''' <summary>
    ''' Indexed by attackUnitWeight after it is capped at 31, so the table needs 32 entries.
    ''' </summary>
    Private ReadOnly KingSafetyTable As Integer() = TunedValues.KingSafetyTable
    ''' <summary>
    ''' Passed pawn bonuses are indexed by relative rank, 0 to 7, counted from the owner's side
    ''' of the board.
    ''' </summary>
    Private ReadOnly PassedMg As Integer() = TunedValues.PassedMg
    Private ReadOnly PassedEg As Integer() = TunedValues.PassedEg
    Private ReadOnly ProtectedPassedMg As Integer = TunedValues.ProtectedPassedMg
    Private ReadOnly ProtectedPassedEg As Integer = TunedValues.ProtectedPassedEg
    Private ReadOnly RookBehindOwnPassedMg As Integer = TunedValues.RookBehindOwnPassedMg
    Private ReadOnly RookBehindOwnPassedEg As Integer = TunedValues.RookBehindOwnPassedEg
    Private ReadOnly RookInFrontOfEnemyPassedMg As Integer = TunedValues.RookInFrontOfEnemyPassedMg
    Private ReadOnly RookInFrontOfEnemyPassedEg As Integer = TunedValues.RookInFrontOfEnemyPassedEg
    ''' <summary>
    ''' Indexed by piece type 0 to 4 (pawn to queen). Init reads these tables only to fold
    ''' material into PieceBaseMg and PieceBaseEg; kings get no material.
    ''' </summary>
    Private ReadOnly MaterialMg As Integer() = TunedValues.MaterialMg
    Private ReadOnly MaterialEg As Integer() = TunedValues.MaterialEg
    Private ReadOnly BishopPairMg As Integer = TunedValues.BishopPairMg
    Private ReadOnly BishopPairEg As Integer = TunedValues.BishopPairEg
    Private ReadOnly RookPairMg As Integer = TunedValues.RookPairMg
    Private ReadOnly RookPairEg As Integer = TunedValues.RookPairEg
    Private ReadOnly KnightClosedMg As Integer = TunedValues.KnightClosedMg
    Private ReadOnly KnightClosedEg As Integer = TunedValues.KnightClosedEg
    Private ReadOnly BishopOpenMg As Integer = TunedValues.BishopOpenMg
    Private ReadOnly BishopOpenEg As Integer = TunedValues.BishopOpenEg
    ''' <summary>
    ''' Evaluate and EvaluateLazy add this for White to move and subtract it for Black, after
    ''' all blending and scaling.
    ''' </summary>
    Private ReadOnly TempoBonus As Integer = TunedValues.TempoBonus
    Private ReadOnly DoubledMg As Integer = TunedValues.DoubledMg
    Private ReadOnly DoubledEg As Integer = TunedValues.DoubledEg
    Private ReadOnly IsolatedMg As Integer = TunedValues.IsolatedMg
    Private ReadOnly IsolatedEg As Integer = TunedValues.IsolatedEg
    Private ReadOnly ConnectedMg As Integer = TunedValues.ConnectedMg
    Private ReadOnly ConnectedEg As Integer = TunedValues.ConnectedEg
    Private ReadOnly DuoMg As Integer = TunedValues.DuoMg
    Private ReadOnly DuoEg As Integer = TunedValues.DuoEg
    Private ReadOnly OutsidePassedMg As Integer = TunedValues.OutsidePassedMg
    Private ReadOnly OutsidePassedEg As Integer = TunedValues.OutsidePassedEg
    Private ReadOnly BackwardMg As Integer = TunedValues.BackwardMg
    Private ReadOnly BackwardEg As Integer = TunedValues.BackwardEg
    Private ReadOnly BackwardSemiMg As Integer = TunedValues.BackwardSemiMg
    Private ReadOnly BackwardSemiEg As Integer = TunedValues.BackwardSemiEg
    Private ReadOnly HangingMg As Integer = TunedValues.HangingMg
    Private ReadOnly HangingEg As Integer = TunedValues.HangingEg
    Private ReadOnly RookOpenMg As Integer = TunedValues.RookOpenMg
    Private ReadOnly RookOpenEg As Integer = TunedValues.RookOpenEg
    Private ReadOnly RookSemiMg As Integer = TunedValues.RookSemiMg
    Private ReadOnly RookSemiEg As Integer = TunedValues.RookSemiEg
    Private ReadOnly RookSeventhMg As Integer = TunedValues.RookSeventhMg
    Private ReadOnly RookSeventhEg As Integer = TunedValues.RookSeventhEg
    Private ReadOnly TrappedBishopMg As Integer = TunedValues.TrappedBishopMg
    Private ReadOnly TrappedBishopEg As Integer = TunedValues.TrappedBishopEg
    Private ReadOnly TrappedRookMg As Integer = TunedValues.TrappedRookMg
    Private ReadOnly TrappedRookEg As Integer = TunedValues.TrappedRookEg
    ''' <summary>
    ''' Indexed as (file distance from the king, 0 or 1; rank distance to the shelter pawn, 0 to
    ''' 2) by ShelterScore.
    ''' </summary>
    Private ReadOnly ShelterMg As Integer(,) = TunedValues.ShelterMg
    Private ReadOnly KingSemiOpenFileMg As Integer = TunedValues.KingSemiOpenFileMg
    Private ReadOnly KingOpenFileMg As Integer = TunedValues.KingOpenFileMg
    Private ReadOnly CastlingRightsLostMg As Integer = TunedValues.CastlingRightsLostMg
    Private ReadOnly QueenProximityMg As Integer = TunedValues.QueenProximityMg
    Private ReadOnly OutpostKnightMg As Integer = TunedValues.OutpostKnightMg
    Private ReadOnly OutpostKnightEg As Integer = TunedValues.OutpostKnightEg
    Private ReadOnly OutpostBishopMg As Integer = TunedValues.OutpostBishopMg
    Private ReadOnly OutpostBishopEg As Integer = TunedValues.OutpostBishopEg
    Private ReadOnly ConRookMg As Integer = TunedValues.ConRookMg
    Private ReadOnly ConRookEg As Integer = TunedValues.ConRookEg
    Private ReadOnly ConRook7Mg As Integer = TunedValues.ConRook7Mg
    Private ReadOnly ConRook7Eg As Integer = TunedValues.ConRook7Eg
    Private ReadOnly BlockedMg As Integer = TunedValues.BlockedMg
    Private ReadOnly BlockedEg As Integer = TunedValues.BlockedEg
    Private ReadOnly ThreatByPawnMinorMg As Integer = TunedValues.ThreatByPawnMinorMg
    Private ReadOnly ThreatByPawnRookMg As Integer = TunedValues.ThreatByPawnRookMg
    Private ReadOnly ThreatByPawnQueenMg As Integer = TunedValues.ThreatByPawnQueenMg
    Private ReadOnly ThreatByMinorRookMg As Integer = TunedValues.ThreatByMinorRookMg
    Private ReadOnly ThreatByMinorQueenMg As Integer = TunedValues.ThreatByMinorQueenMg
    Private ReadOnly ThreatByRookQueenMg As Integer = TunedValues.ThreatByRookQueenMg
    Private ReadOnly HangingMinorMg As Integer = TunedValues.HangingMinorMg
    Private ReadOnly HangingRookMg As Integer = TunedValues.HangingRookMg
    Private ReadOnly HangingQueenMg As Integer = TunedValues.HangingQueenMg
    Private ReadOnly SafeCheckNMg As Integer = TunedValues.SafeCheckNMg
    Private ReadOnly SafeCheckBMg As Integer = TunedValues.SafeCheckBMg
    Private ReadOnly SafeCheckRMg As Integer = TunedValues.SafeCheckRMg
    Private ReadOnly SafeCheckQMg As Integer = TunedValues.SafeCheckQMg
    Private ReadOnly KingTropismMg As Integer = TunedValues.KingTropismMg
    Private ReadOnly QueenTropismToEnemyKingMg As Integer = TunedValues.QueenTropismToEnemyKingMg
    Private ReadOnly RookTropismToEnemyKingMg As Integer = TunedValues.RookTropismToEnemyKingMg
    Private ReadOnly RookTropismToOurKingMg As Integer = TunedValues.RookTropismToOurKingMg
    Private ReadOnly ThreatByPawnMinorEg As Integer = TunedValues.ThreatByPawnMinorEg
    Private ReadOnly ThreatByPawnRookEg As Integer = TunedValues.ThreatByPawnRookEg
    Private ReadOnly ThreatByPawnQueenEg As Integer = TunedValues.ThreatByPawnQueenEg
    Private ReadOnly ThreatByMinorRookEg As Integer = TunedValues.ThreatByMinorRookEg
    Private ReadOnly ThreatByMinorQueenEg As Integer = TunedValues.ThreatByMinorQueenEg
    Private ReadOnly ThreatByRookQueenEg As Integer = TunedValues.ThreatByRookQueenEg
    Private ReadOnly HangingMinorEg As Integer = TunedValues.HangingMinorEg
    Private ReadOnly HangingRookEg As Integer = TunedValues.HangingRookEg
    Private ReadOnly HangingQueenEg As Integer = TunedValues.HangingQueenEg
    Private ReadOnly SafeCheckNEg As Integer = TunedValues.SafeCheckNEg
    Private ReadOnly SafeCheckBEg As Integer = TunedValues.SafeCheckBEg
    Private ReadOnly SafeCheckREg As Integer = TunedValues.SafeCheckREg
    Private ReadOnly SafeCheckQEg As Integer = TunedValues.SafeCheckQEg
    Private ReadOnly TwoMinorsVsRookPawnMg As Integer = TunedValues.TwoMinorsVsRookPawnMg
    Private ReadOnly TwoMinorsVsRookPawnEg As Integer = TunedValues.TwoMinorsVsRookPawnEg
    Private ReadOnly RookVsTwoMinorsMg As Integer = TunedValues.RookVsTwoMinorsMg
    Private ReadOnly RookVsTwoMinorsEg As Integer = TunedValues.RookVsTwoMinorsEg
    Private ReadOnly TwoRooksVsQueenMg As Integer = TunedValues.TwoRooksVsQueenMg
    Private ReadOnly TwoRooksVsQueenEg As Integer = TunedValues.TwoRooksVsQueenEg
    Private ReadOnly QueenVsTwoRooksMg As Integer = TunedValues.QueenVsTwoRooksMg
    Private ReadOnly QueenVsTwoRooksEg As Integer = TunedValues.QueenVsTwoRooksEg
    Private ReadOnly ThreeMinorsVsQueenMg As Integer = TunedValues.ThreeMinorsVsQueenMg
    Private ReadOnly ThreeMinorsVsQueenEg As Integer = TunedValues.ThreeMinorsVsQueenEg
    Private ReadOnly QueenVsThreeMinorsMg As Integer = TunedValues.QueenVsThreeMinorsMg
    Private ReadOnly QueenVsThreeMinorsEg As Integer = TunedValues.QueenVsThreeMinorsEg
    Private ReadOnly RookPawnVsBishopKnightMg As Integer = TunedValues.RookPawnVsBishopKnightMg
    Private ReadOnly RookPawnVsBishopKnightEg As Integer = TunedValues.RookPawnVsBishopKnightEg
    Private ReadOnly RookVsBishopKnightMg As Integer = TunedValues.RookVsBishopKnightMg
    Private ReadOnly RookVsBishopKnightEg As Integer = TunedValues.RookVsBishopKnightEg
    Private ReadOnly RookPawnVsTwoBishopsMg As Integer = TunedValues.RookPawnVsTwoBishopsMg
    Private ReadOnly RookPawnVsTwoBishopsEg As Integer = TunedValues.RookPawnVsTwoBishopsEg
    Private ReadOnly BadBishopMg As Integer = TunedValues.BadBishopMg
    Private ReadOnly BadBishopEg As Integer = TunedValues.BadBishopEg
    Private ReadOnly PawnIslandsMg As Integer = TunedValues.PawnIslandsMg
    Private ReadOnly PawnIslandsEg As Integer = TunedValues.PawnIslandsEg
    Private ReadOnly CandidatePassedMg As Integer = TunedValues.CandidatePassedMg
    Private ReadOnly CandidatePassedEg As Integer = TunedValues.CandidatePassedEg
    ''' <summary>
    ''' A percentage, and public and writable, unlike the tuned terms. At 75, a blended score of
    ''' 200 becomes 200 * 75 \ 100 = 150 in an opposite-coloured bishop ending.
    ''' </summary>
    Public OppositeBishopScale As Integer = 75
    ''' <summary>
    ''' Both storm tables are indexed as (|file offset|, 4 - distance), so rows are 0 to 1 and
    ''' columns 0 to 2 for storm pawns 2 to 4 ranks away.
    ''' </summary>
    Private ReadOnly StormMg As Integer(,) = TunedValues.StormMg
    Private ReadOnly BlockedStormMg As Integer(,) = TunedValues.BlockedStormMg
    ''' <summary>
    ''' A midgame-only bonus, added once for each weak square in the enemy half that this side
    ''' attacks.
    ''' </summary>
    Private ReadOnly WeakSquareBonus As Integer = TunedValues.WeakSquareMg


    ' Piece attack bitboards for both sides (indexed by color)
    Private PawnAtkBB(1) As ULong    ' Pawn attacks
    ''' <summary>
    ''' All these attack unions are reset to zero per colour in EvalAll and then ORed together
    ''' piece by piece in EvalPieces. EvalPositional and ThreatScore read both colours' values
    ''' afterwards.
    ''' </summary>
    Private KnightAtkBB(1) As ULong  ' Knight attacks
    Private BishopAtkBB(1) As ULong  ' Bishop attacks
    Private RookAtkBB(1) As ULong    ' Rook attacks
    Private QueenAtkBB(1) As ULong   ' Queen attacks

    ''' <summary>
    ''' Built in EvalAll as the pawns with no enemy pawn in their PassedPawnMask. EvalPieces
    ''' reads it for the rook and passed-pawn file terms.
    ''' </summary>
    Private PassedBB(1) As ULong ' Passed pawns

    ' Attack squares of each single piece (up to 10 per side and piece type)
    Private PieceAtk(79) As ULong
    ' Piece counts for each side and type
    Private KnightCount(1) As Integer
    Private BishopCount(1) As Integer
    Private RookCount(1) As Integer
    Private QueenCount(1) As Integer
    ''' <summary>
    ''' These counts are set in EvalAll. They drive the imbalance terms and serve as the loop
    ''' bounds for reading PieceAtk slots in the king-safety code.
    ''' </summary>
    Private PawnCount(1) As Integer

    ' Offsets into PieceAtk per piece type
    Private Const AtkKnight As Integer = 0
    ''' <summary>
    ''' PieceAtk slot = type offset + color * 10 + piece index. For example, Black's second rook
    ''' is stored at 40 + 10 + 1 = 51.
    ''' </summary>
    Private Const AtkBishop As Integer = 20
    Private Const AtkRook As Integer = 40
    Private Const AtkQueen As Integer = 60


    ''' <summary>
    ''' Initializes the piece-square tables for all piece types and colors.
    ''' The tables are mirrored for black. Each entry combines the tuned
    ''' material value of the piece with the positional bonus from the PST.
    ''' </summary>
    Public Sub Init()
        ' Loop over each piece type (0=Pawn, 1=Knight, ..., 5=King)
        For pt As Integer = 0 To 5
            ' The king (pt = 5) keeps both bases at zero, so its entries are pure PST values.
            Dim mgBase As Integer = 0
            Dim egBase As Integer = 0
            ' Only pawns through queens have material values
            If pt < 5 Then
                mgBase = MaterialMg(pt)
                egBase = MaterialEg(pt)
            End If
            ' Loop over all 64 board squares
            For sq As Integer = 0 To 63
                Dim row As Integer = Bitboard.RankOf(sq) ' 0=rank 1, ..., 7=rank 8
                Dim f As Integer = Bitboard.FileOf(sq)   ' 0=file a, ..., 7=file h
                '  from White's perspective: PieceBaseMg[White][pt][sq]
                PieceBaseMg(pt << 6 Or sq) = PstRowMg(pt, 7 - row, f) + mgBase
                PieceBaseEg(pt << 6 Or sq) = PstRowEg(pt, 7 - row, f) + egBase
                '  from Black's perspective: PieceBaseMg[Black][pt][sq]
                '  (Flip rank for black: use row directly)
                PieceBaseMg((6 + pt) << 6 Or sq) = PstRowMg(pt, row, f) + mgBase
                PieceBaseEg((6 + pt) << 6 Or sq) = PstRowEg(pt, row, f) + egBase
            Next
        Next

        ' The second pass builds PawnDefendable from file and rank masks; it does not depend
        ' on the tables filled above.
        For i As Integer = 0 To 63
            Dim fIdx As Integer = Bitboard.FileOf(i)
            Dim rIdx As Integer = Bitboard.RankOf(i)

            Dim adjFiles As ULong = Bitboard.AdjacentFiles(fIdx)

            Dim whiteBelow As ULong = 0UL
            ' For a square on the first rank (rIdx = 0) this loop never runs, so White has no
            ' defendable squares there.
            For r As Integer = 0 To rIdx - 1
                whiteBelow = whiteBelow Or Bitboard.RankMask(r)
            Next
            ' For example, d4 (file 3, rank index 3) gets the adjacent files c and e limited
            ' to ranks 1 to 3: c1, c2, c3, e1, e2 and e3.
            PawnDefendable((WHITE << 6) Or i) = (adjFiles) And (whiteBelow)

            Dim blackAbove As ULong = 0UL
            For r As Integer = rIdx + 1 To 7
                blackAbove = blackAbove Or Bitboard.RankMask(r)
            Next
            ' This mirrors the White entry using the ranks above the square. On the eighth
            ' rank (rIdx = 7) the loop is empty and the mask is zero.
            PawnDefendable((BLACK << 6) Or i) = (adjFiles) And (blackAbove)
        Next
    End Sub

    ''' <summary>
    ''' Returns the midgame PST value for a piece type, given row/file for White perspective.
    ''' </summary>
    Private Function PstRowMg(pt As Integer, row As Integer, f As Integer) As Integer
        ' Any pt of 5 or more, not only 5, falls through to the king table.
        Select Case pt
            Case 0 : Return TunedValues.PawnMgPst(row, f)
            Case 1 : Return TunedValues.KnightMgPst(row, f)
            Case 2 : Return TunedValues.BishopMgPst(row, f)
            Case 3 : Return TunedValues.RookMgPst(row, f)
            Case 4 : Return TunedValues.QueenMgPst(row, f)
            Case Else : Return TunedValues.KingMgPst(row, f)
        End Select
    End Function

    ''' <summary>
    ''' Returns the endgame PST value for a piece type, given row/file for White perspective.
    ''' </summary>
    Private Function PstRowEg(pt As Integer, row As Integer, f As Integer) As Integer
        Select Case pt
            Case 0 : Return TunedValues.PawnEgPst(row, f)
            Case 1 : Return TunedValues.KnightEgPst(row, f)
            Case 2 : Return TunedValues.BishopEgPst(row, f)
            Case 3 : Return TunedValues.RookEgPst(row, f)
            Case 4 : Return TunedValues.QueenEgPst(row, f)
            Case Else : Return TunedValues.KingEgPst(row, f)
        End Select
    End Function

    ''' <summary>
    ''' Returns the game phase used to interpolate between midgame
    ''' and endgame scores, capped at 24.
    ''' </summary>
    Private Function GamePhase(pos As Position) As Integer
        ' Capping at 24 keeps the endgame weight 24 - phase from going below zero in the blend
        ' formula.
        Dim phase As Integer = pos.Phase
        If phase > 24 Then phase = 24
        Return phase
    End Function

    ''' <summary>
    ''' Returns the evaluation of the position, cached by position key.
    ''' Positive value = good for White.
    ''' </summary>
    Public Function EvaluateCached(pos As Position) As Integer
        ' The slot index is the key's low 18 bits. Converting to Integer is safe because the
        ' mask keeps the value below 262144.
        Dim idx As Integer = CInt(pos.Key And EvalCacheMask)
        ' A hit needs the stored key to equal the full position key. Two positions with the
        ' same key would share a score without notice.
        If EvalCacheKeys(idx) = pos.Key Then
            Return EvalCacheValues(idx)
        End If

        ' On a miss the slot is always overwritten, whatever position it held before.
        Dim score As Integer = Evaluate(pos)

        EvalCacheKeys(idx) = pos.Key
        EvalCacheValues(idx) = score
        Return score
    End Function

    ''' <summary>
    ''' A cheaper score built only from the incrementally kept material and PST sums in
    ''' Position. It skips the pawn hash, EvalAll and opposite-bishop scaling, and it does not
    ''' touch the eval cache, yet it shares the king guard, phase blend, Endgame.Scale and tempo
    ''' with Evaluate.
    ''' </summary>
    Public Function EvaluateLazy(pos As Position) As Integer
        If pos.PieceBB(WHITE, KING) = 0 OrElse pos.PieceBB(BLACK, KING) = 0 Then Return 0
        Dim phase As Integer = pos.Phase
        If phase > 24 Then phase = 24
        ' Example: an mg difference of 100, an eg difference of 40 and phase 12 give (1200 +
        ' 480) \ 24 = 70. The \ operator truncates toward zero.
        Dim score As Integer = ((pos.EvalBaseMg(WHITE) - pos.EvalBaseMg(BLACK)) * phase + (pos.EvalBaseEg(WHITE) - pos.EvalBaseEg(BLACK)) * (24 - phase)) \ 24
        score = Endgame.Scale(pos, score)
        If pos.SideToMove = WHITE Then score += TempoBonus Else score -= TempoBonus
        Return score
    End Function

    ''' <summary>
    ''' Order of work: pawn terms from the pawn hash (or computed and stored), plus the base
    ''' sums, plus EvalAll's piece and positional terms, then the phase blend, opposite-bishop
    ''' scaling, Endgame.Scale and tempo.
    ''' </summary>
    Public Function Evaluate(pos As Position) As Integer
        ' Guard against king capture in QS search lines
        If pos.PieceBB(WHITE, KING) = 0 OrElse pos.PieceBB(BLACK, KING) = 0 Then Return 0

        Dim pawnMgW As Integer = 0, pawnEgW As Integer = 0
        Dim pawnMgB As Integer = 0, pawnEgB As Integer = 0

        ' Pawn terms read only the pawn bitboards, so they are keyed by PawnKey. A hit fills
        ' all four values through ByRef; a miss computes both sides and stores them.
        If Not PawnHash.Probe(pos.PawnKey, pawnMgW, pawnEgW, pawnMgB, pawnEgB) Then
            EvalPawnSide(pos, WHITE, pawnMgW, pawnEgW)
            EvalPawnSide(pos, BLACK, pawnMgB, pawnEgB)
            PawnHash.Store(pos.PawnKey, pawnMgW, pawnEgW, pawnMgB, pawnEgB)
        End If

        ' Per-side accumulators indexed by colour. They start from the base plus pawn values,
        ' and EvalAll adds further terms into their elements.
        Dim sideMg(1) As Integer, sideEg(1) As Integer
        sideMg(WHITE) = pos.EvalBaseMg(WHITE) + pawnMgW
        sideEg(WHITE) = pos.EvalBaseEg(WHITE) + pawnEgW
        sideMg(BLACK) = pos.EvalBaseMg(BLACK) + pawnMgB
        sideEg(BLACK) = pos.EvalBaseEg(BLACK) + pawnEgB

        ' EvalAll writes into the elements of these arrays, so its additions are visible here
        ' afterwards.
        EvalAll(pos, sideMg, sideEg)

        Dim phase As Integer = GamePhase(pos)
        Dim scoreMg As Integer = sideMg(WHITE) - sideMg(BLACK)
        Dim scoreEg As Integer = sideEg(WHITE) - sideEg(BLACK)
        ' Example: scoreMg = 50, scoreEg = -30 and phase 6 give (300 - 720) \ 24 = -420 \ 24 =
        ' -17, truncated toward zero from -17.5.
        Dim finalScore As Integer = (scoreMg * phase + scoreEg * (24 - phase)) \ 24

        ' Check for possible opposite-colored bishop endgame
        If Bitboard.PopCount(pos.PieceBB(WHITE, KNIGHT)) = 0 AndAlso
           Bitboard.PopCount(pos.PieceBB(BLACK, KNIGHT)) = 0 AndAlso
           Bitboard.PopCount(pos.PieceBB(WHITE, ROOK)) = 0 AndAlso
           Bitboard.PopCount(pos.PieceBB(BLACK, ROOK)) = 0 AndAlso
           Bitboard.PopCount(pos.PieceBB(WHITE, QUEEN)) = 0 AndAlso
           Bitboard.PopCount(pos.PieceBB(BLACK, QUEEN)) = 0 Then

            ' This point is reached only when neither side has knights, rooks or queens; pawns
            ' and bishops may remain.
            Dim whiteBishopBB As ULong = pos.PieceBB(WHITE, BISHOP)
            Dim blackBishopBB As ULong = pos.PieceBB(BLACK, BISHOP)

            ' Only if each side has exactly one bishop
            If Bitboard.PopCount(whiteBishopBB) = 1 AndAlso Bitboard.PopCount(blackBishopBB) = 1 Then
                ' With exactly one bishop per side, the trailing zero count gives that
                ' bishop's square index.
                Dim whiteSq As Integer = System.Numerics.BitOperations.TrailingZeroCount(whiteBishopBB)
                Dim blackSq As Integer = System.Numerics.BitOperations.TrailingZeroCount(blackBishopBB)
                ' Compare bishop square colors
                If ((Bitboard.RankOf(whiteSq) + Bitboard.FileOf(whiteSq)) And 1) <> ((Bitboard.RankOf(blackSq) + Bitboard.FileOf(blackSq)) And 1) Then
                    ' Square colour is the parity of rank + file, and differing parities mean
                    ' opposite-coloured bishops. The scaling comes before Endgame.Scale and
                    ' tempo, so tempo is never scaled.
                    finalScore = finalScore * OppositeBishopScale \ 100
                End If
            End If
        End If

        ' Endgame.Scale receives the already blended and possibly bishop-scaled score.
        finalScore = Endgame.Scale(pos, finalScore)

        ' Add tempo bonus for the side to move
        If pos.SideToMove = WHITE Then
            ' Tempo is added after all scaling, so it always has its full size.
            finalScore += TempoBonus
        Else
            finalScore -= TempoBonus
        End If
        Return finalScore
    End Function

    ''' <summary>
    ''' Evaluates positional, piece-related and threat-related terms for both sides.
    ''' This includes mobility, king safety, open files, rook activity, minor bonuses,
    ''' pawn storms, outposts, coordination, and threat analysis.
    ''' </summary>
    Private Sub EvalAll(pos As Position, ByRef mg As Integer(), ByRef eg As Integer())
        ' Prepare basic masks and attack bitboards for both sides
        For color As Integer = 0 To 1
            ' The first pass fills shared per-colour state: pawn attacks, piece counts and
            ' passed pawns, and it resets the attack unions. It must finish for both colours
            ' before any piece evaluation, because each side's terms read the opponent's data.
            Dim pawns As ULong = pos.PieceBB(color, PAWN)
            Dim oppPawns As ULong = pos.PieceBB(color Xor 1, PAWN)

            ' Pawn attacks
            If color = WHITE Then
                ' White pawns attack diagonally toward higher ranks and Black pawns toward
                ' lower ranks; the union covers every square any pawn of that colour attacks.
                PawnAtkBB(color) = Bitboard.ShiftNorthEast(pawns) Or Bitboard.ShiftNorthWest(pawns)
            Else
                PawnAtkBB(color) = Bitboard.ShiftSouthEast(pawns) Or Bitboard.ShiftSouthWest(pawns)
            End If

            PawnCount(color) = Bitboard.PopCount(pawns)
            KnightCount(color) = Bitboard.PopCount(pos.PieceBB(color, KNIGHT))
            BishopCount(color) = Bitboard.PopCount(pos.PieceBB(color, BISHOP))
            RookCount(color) = Bitboard.PopCount(pos.PieceBB(color, ROOK))
            QueenCount(color) = Bitboard.PopCount(pos.PieceBB(color, QUEEN))

            Dim passed As ULong = 0UL
            Dim tmp As ULong = pawns
            While tmp <> 0UL
                Dim sq As Integer = Bitboard.PopLsb(tmp)
                ' A pawn is passed when no opposing pawn lies in its PassedPawnMask.
                If (oppPawns And Bitboard.PassedPawnMask(color, sq)) = 0UL Then
                    passed = passed Or Bitboard.Bit(sq)
                End If
            End While
            PassedBB(color) = passed

            ' These unions must start at zero because EvalPieces only ORs attacks into them.
            KnightAtkBB(color) = 0
            BishopAtkBB(color) = 0
            RookAtkBB(color) = 0
            QueenAtkBB(color) = 0
        Next

        ' Detect closedness
        ClosedPawns = Bitboard.PopCount((pos.PieceBB(WHITE, PAWN) Or pos.PieceBB(BLACK, PAWN)) And (Bitboard.FileMask(2) Or Bitboard.FileMask(3) Or Bitboard.FileMask(4) Or Bitboard.FileMask(5)))

        ' EvalPiece terms for both sides
        For color As Integer = 0 To 1
            ' Both sides' EvalPieces calls must run before either EvalPositional call, because
            ' EvalPositional for one side reads the other side's PieceAtk slots and attack
            ' unions, and ThreatScore reads both.
            EvalPieces(pos, color, mg(color), eg(color))
        Next

        For color As Integer = 0 To 1
            EvalPositional(pos, color, mg(color), eg(color))
        Next
    End Sub

    ''' <summary>
    ''' Evaluates all piece-specific terms for one side:
    ''' material imbalances, mobility, outposts, rook and bishop features, and minor piece activity.
    ''' </summary>
    Private Sub EvalPieces(pos As Position, c As Integer, ByRef mg As Integer, ByRef eg As Integer)
        ' o is the opponent's colour. It relies on colours being 0 and 1.
        Dim o As Integer = c Xor 1
        Dim occAll As ULong = pos.AllPieces
        ' Mobility counts only squares not held by our own pieces and not attacked by enemy
        ' pawns; squares with enemy pieces still count.
        Dim safeSquares As ULong = Not pos.PiecesBB(c) And Not PawnAtkBB(o)
        Dim myPawns As ULong = pos.PieceBB(c, PAWN)
        Dim oppPawns As ULong = pos.PieceBB(o, PAWN)
        Dim myRooks As ULong = pos.PieceBB(c, ROOK)
        Dim passedMine As ULong = PassedBB(c)
        Dim passedOpp As ULong = PassedBB(o)
        ' This side's base offset inside each 20-slot PieceAtk block: 0 for White, 10 for
        ' Black.
        Dim a As Integer = c * 10

        ' --- Bishop pair ---
        If BishopCount(c) >= 2 Then
            ' The bonus needs only two or more bishops; their square colours are not checked.
            mg += BishopPairMg
            eg += BishopPairEg
        End If

        ' --- Rook pair ---
        If RookCount(c) >= 2 Then
            mg += RookPairMg
            eg += RookPairEg
        End If

        ' --- Material imbalances ---
        Dim ourKnights As Integer = KnightCount(c)
        Dim ourBishops As Integer = BishopCount(c)
        Dim ourRooks As Integer = RookCount(c)
        Dim ourQueens As Integer = QueenCount(c)
        Dim ourPawns As Integer = PawnCount(c)
        Dim theirKnights As Integer = KnightCount(o)
        Dim theirBishops As Integer = BishopCount(o)
        Dim theirRooks As Integer = RookCount(o)
        Dim theirQueens As Integer = QueenCount(o)
        Dim theirPawns As Integer = PawnCount(o)

        ' Derived terms
        Dim ourMinors As Integer = ourKnights + ourBishops
        Dim theirMinors As Integer = theirKnights + theirBishops
        ' Each side scores only its own view of an imbalance, so the opponent's matching term,
        ' such as RookVsTwoMinors, is added to the opponent's accumulator on its own call.
        If ourMinors = 2 AndAlso theirRooks = 1 AndAlso theirPawns >= 1 Then
            mg += TwoMinorsVsRookPawnMg
            eg += TwoMinorsVsRookPawnEg
        End If
        If ourRooks = 1 AndAlso theirMinors = 2 Then
            mg += RookVsTwoMinorsMg
            eg += RookVsTwoMinorsEg
        End If
        If ourRooks = 2 AndAlso theirQueens = 1 Then
            mg += TwoRooksVsQueenMg
            eg += TwoRooksVsQueenEg
        End If
        If ourQueens = 1 AndAlso theirRooks = 2 Then
            mg += QueenVsTwoRooksMg
            eg += QueenVsTwoRooksEg
        End If
        If ourMinors = 3 AndAlso theirQueens = 1 Then
            mg += ThreeMinorsVsQueenMg
            eg += ThreeMinorsVsQueenEg
        End If
        If ourQueens = 1 AndAlso theirMinors = 3 Then
            mg += QueenVsThreeMinorsMg
            eg += QueenVsThreeMinorsEg
        End If
        ' This test requires ourPawns = 0 and the next requires ourPawns >= 1, so at most one
        ' of the two rook-versus-knight-and-bishop terms applies.
        If ourRooks = 1 AndAlso theirKnights = 1 AndAlso theirBishops = 1 AndAlso ourPawns = 0 Then
            mg += RookVsBishopKnightMg
            eg += RookVsBishopKnightEg
        End If
        If ourRooks = 1 AndAlso ourPawns >= 1 AndAlso theirKnights = 1 AndAlso theirBishops = 1 Then
            mg += RookPawnVsBishopKnightMg
            eg += RookPawnVsBishopKnightEg
        End If
        If ourRooks = 1 AndAlso ourPawns >= 1 AndAlso theirBishops = 2 AndAlso theirKnights = 0 Then
            mg += RookPawnVsTwoBishopsMg
            eg += RookPawnVsTwoBishopsEg
        End If

        ' --- Knights ---
        Dim idx As Integer = 0
        ' idx counts pieces of the current type. It gives each piece its own PieceAtk slot,
        ' and after the loop it equals that type's count, which is the bound the king-safety
        ' loops use.
        Dim knightsBB As ULong = pos.PieceBB(c, KNIGHT)
        While knightsBB <> 0UL
            Dim sq As Integer = Bitboard.PopLsb(knightsBB)
            Dim attacks As ULong = Bitboard.KnightAttacks(sq)
            ' The full attack set, own pieces included, is stored for the king-zone test in
            ' EvalPositional; mobility uses only the safe part.
            PieceAtk(AtkKnight + a + idx) = attacks
            ' This count, at most 8 for a knight, indexes the mobility tables directly.
            Dim count As Integer = Bitboard.PopCount(attacks And safeSquares)
            mg += KnightMobMg(count)
            eg += KnightMobEg(count)
            KnightAtkBB(c) = KnightAtkBB(c) Or attacks

            ' A knight on an outpost gets this bonus on top of its mobility score.
            If IsOutpost(pos, c, sq) Then
                mg += OutpostKnightMg
                eg += OutpostKnightEg
            End If

            ' The next knight of this colour goes in the next PieceAtk slot.
            idx += 1
        End While

        ' --- Bishops ---
        Dim lightSquares As ULong = &H55AA55AA55AA55AAUL
        ' Our own pawns are split into two sets by square colour. The bishop penalty below
        ' picks one set by the bishop's square parity.
        Dim pawnsOnLight As ULong = myPawns And lightSquares
        Dim pawnsOnDark As ULong = myPawns And Not lightSquares

        idx = 0
        Dim bishopsBB As ULong = pos.PieceBB(c, BISHOP)
        While bishopsBB <> 0UL
            Dim sq As Integer = Bitboard.PopLsb(bishopsBB)
            Dim attacks As ULong = Magic.GetBishopAttacks(sq, occAll)
            PieceAtk(AtkBishop + a + idx) = attacks
            Dim count As Integer = Bitboard.PopCount(attacks And safeSquares)
            mg += BishopMobMg(count)
            eg += BishopMobEg(count)
            BishopAtkBB(c) = BishopAtkBB(c) Or attacks

            If IsOutpost(pos, c, sq) Then
                mg += OutpostBishopMg
                eg += OutpostBishopEg
            End If

            ' When the bishop's parity ((rank + file) And 1) is 1, this counts our pawns in
            ' pawnsOnLight, otherwise those in pawnsOnDark. The penalty is per pawn, so 3 such
            ' pawns cost 3 * BadBishopMg.
            Dim ownPawnsSameColor As Integer = If((((sq >> 3) + (sq And 7)) And 1) = 1, Bitboard.PopCount(pawnsOnLight), Bitboard.PopCount(pawnsOnDark))
            mg -= ownPawnsSameColor * BadBishopMg
            eg -= ownPawnsSameColor * BadBishopEg


            ' --- Trapped Bishop on a2/h2/a7/h7 ---
            Dim sqRank As Integer = Bitboard.RankOf(sq)
            Dim sqFile As Integer = Bitboard.FileOf(sq)
            Dim trapped As Boolean = False
            Dim forwardSq As Integer = -1
            Dim outletSq As Integer = -1

            If c = WHITE AndAlso sqRank = 1 Then
                If sqFile = 0 Then
                    ' a2
                    trapped = True
                    ' For a2 (square 8) the forward square is 17 (b3) and the outlet is 1
                    ' (b1).
                    forwardSq = sq + 9
                    outletSq = sq - 7
                ElseIf sqFile = 7 Then
                    ' h2
                    trapped = True
                    ' For h2 (square 15) the forward square is 22 (g3) and the outlet is 6
                    ' (g1).
                    forwardSq = sq + 7
                    outletSq = sq - 9
                End If
            ElseIf c = BLACK AndAlso sqRank = 6 Then
                If sqFile = 0 Then
                    ' a7
                    trapped = True
                    ' For a7 (square 48) the forward square is 41 (b6) and the outlet is 57
                    ' (b8).
                    forwardSq = sq - 7
                    outletSq = sq + 9
                ElseIf sqFile = 7 Then
                    ' h7
                    trapped = True
                    ' For h7 (square 55) the forward square is 46 (g6) and the outlet is 62
                    ' (g8).
                    forwardSq = sq - 9
                    outletSq = sq + 7
                End If
            End If

            ' Occupation by a piece of either colour counts. Because of the short-circuit, the
            ' two squares are only looked at when a trapped corner was matched, so -1 is never
            ' used.
            If trapped AndAlso (occAll And Bitboard.Bit(forwardSq)) <> 0UL AndAlso (occAll And Bitboard.Bit(outletSq)) <> 0UL Then
                ' Only penalize if both outlet and forward square are occupied
                mg -= TrappedBishopMg
                eg -= TrappedBishopEg
            End If

            idx += 1
        End While

        ' --- Rooks ---
        Dim ourKing As Integer = pos(c)
        Dim kingBackRank As Integer = If(c = WHITE, 0, 7)
        Dim isOnBackRank As Boolean = Bitboard.RankOf(ourKing) = kingBackRank
        Dim kingFile As Integer = Bitboard.FileOf(ourKing)
        ' Ranks 2 and 3 for White, ranks 6 and 7 for Black. This limits the trapped-rook pawn
        ' test to pawns near home.
        Dim homeRanks As ULong = If(c = WHITE, Bitboard.RankMask(1) Or Bitboard.RankMask(2), Bitboard.RankMask(5) Or Bitboard.RankMask(6))
        Dim linkedRooks As Integer = 0
        Dim rooks7 As Boolean = False

        idx = 0
        Dim rooksBB As ULong = myRooks
        While rooksBB <> 0UL
            Dim sq As Integer = Bitboard.PopLsb(rooksBB)
            Dim attacks As ULong = Magic.GetRookAttacks(sq, occAll)
            PieceAtk(AtkRook + a + idx) = attacks
            Dim count As Integer = Bitboard.PopCount(attacks And safeSquares)
            mg += RookMobMg(count)
            eg += RookMobEg(count)
            RookAtkBB(c) = RookAtkBB(c) Or attacks

            Dim rf As Integer = Bitboard.FileOf(sq)
            Dim rr As Integer = Bitboard.RankOf(sq)
            ' These are our pawns on the rook's file that sit on those two home ranks.
            Dim myPawnsOnFile As ULong = myPawns And Bitboard.FileMask(rf) And homeRanks

            ' Trapped Rook on the king's back rank
            If rr = kingBackRank Then
                ' Example: White Kf1 and Rh1 with a pawn on h2 or h3 are penalized. A rook on
                ' the queen side of the king (rf < kingFile) never is.
                If isOnBackRank AndAlso rf > kingFile AndAlso myPawnsOnFile <> 0UL Then
                    mg -= TrappedRookMg
                    eg -= TrappedRookEg
                End If
            End If

            ' Rook on open/semi-open file
            Dim fileMask As ULong = Bitboard.FileMask(rf)
            Dim fileHasMyPawn As Boolean = (myPawns And fileMask) <> 0UL
            Dim fileHasOppPawn As Boolean = (oppPawns And fileMask) <> 0UL
            ' An open file has no pawns at all; a semi-open file has an enemy pawn but none of
            ' ours. A file with our own pawn gets neither bonus.
            If Not fileHasMyPawn AndAlso Not fileHasOppPawn Then
                mg += RookOpenMg
                eg += RookOpenEg
            ElseIf Not fileHasMyPawn Then
                mg += RookSemiMg
                eg += RookSemiEg
            End If

            ' Rook behind own passed pawn
            Dim tmp As ULong = passedMine And fileMask
            ' At most one bonus per rook because of Exit While. For White, "behind" means a
            ' lower rank than our passer.
            While tmp <> 0UL
                Dim passedRank As Integer = Bitboard.RankOf(Bitboard.PopLsb(tmp))
                If (c = WHITE AndAlso rr < passedRank) OrElse (c = BLACK AndAlso rr > passedRank) Then
                    mg += RookBehindOwnPassedMg
                    eg += RookBehindOwnPassedEg
                    Exit While
                End If
            End While

            ' Rook in front of enemy passed pawn
            tmp = passedOpp And fileMask
            ' The same rank test is used for enemy passers. For example, a White rook on d1
            ' facing a Black passer on d3 gets the bonus.
            While tmp <> 0UL
                Dim passedRank As Integer = Bitboard.RankOf(Bitboard.PopLsb(tmp))
                If (c = WHITE AndAlso rr < passedRank) OrElse (c = BLACK AndAlso rr > passedRank) Then
                    mg += RookInFrontOfEnemyPassedMg
                    eg += RookInFrontOfEnemyPassedEg
                    Exit While
                End If
            End While

            ' Seventh rank bonus
            If (c = WHITE AndAlso rr = 6) OrElse (c = BLACK AndAlso rr = 1) Then
                ' Rank index 6 is the seventh rank for White, and index 1 is the seventh for
                ' Black.
                mg += RookSeventhMg
                eg += RookSeventhEg
            End If

            ' A rook counts as linked when its attack ray reaches another of our rooks with
            ' nothing between them, so both rooks of a pair count themselves.
            If (attacks And myRooks) <> 0UL Then
                linkedRooks += 1
                If (c = WHITE AndAlso rr = 6) OrElse (c = BLACK AndAlso rr = 1) Then rooks7 = True
            End If

            idx += 1
        End While
        ' Two rooks that see each other give linkedRooks = 2 and connected = 1. Rooks on a1,
        ' d1 and h1 give 1 + 2 + 1 seen rooks, but each rook adds only 1, so linkedRooks = 3
        ' and connected = 1.
        Dim connected As Integer = linkedRooks \ 2
        If connected > 0 Then
            mg += connected * ConRookMg
            eg += connected * ConRookEg
            ' The seventh-rank extra is added once, however many linked rooks stand there.
            If rooks7 Then
                mg += ConRook7Mg
                eg += ConRook7Eg
            End If
        End If

        ' --- Queens ---
        idx = 0
        Dim queensBB As ULong = pos.PieceBB(c, QUEEN)
        While queensBB <> 0UL
            Dim sq As Integer = Bitboard.PopLsb(queensBB)
            ' Queen attacks are the union of bishop and rook rays from the same square with
            ' the same occupancy.
            Dim attacks As ULong = Magic.GetBishopAttacks(sq, occAll) Or Magic.GetRookAttacks(sq, occAll)
            PieceAtk(AtkQueen + a + idx) = attacks
            Dim count As Integer = Bitboard.PopCount(attacks And safeSquares)
            mg += QueenMobMg(count)
            eg += QueenMobEg(count)
            QueenAtkBB(c) = QueenAtkBB(c) Or attacks
            idx += 1
        End While

        ' --- Closed pawn adjustment ---
        mg += KnightCount(c) * ClosedPawns * KnightClosedMg
        eg += KnightCount(c) * ClosedPawns * KnightClosedEg
        ' Bishops scale with 8 - ClosedPawns. For example, 6 central pawns and one bishop give
        ' 2 * BishopOpenMg, and 10 such pawns give -2 per bishop.
        mg += BishopCount(c) * (8 - ClosedPawns) * BishopOpenMg
        eg += BishopCount(c) * (8 - ClosedPawns) * BishopOpenEg
    End Sub

    ''' <summary>
    ''' Evaluates positional features for one side not covered by EvalPieces:
    ''' weak squares, king safety, shelter, king file, enemy proximity, storms,
    ''' blocked pawns, outside passed pawns and threats.
    ''' </summary>
    Private Sub EvalPositional(pos As Position, c As Integer, ByRef mg As Integer, ByRef eg As Integer)
        ' Every term here is for side c. Several of them read the opponent's attack data left
        ' by EvalPieces.
        Dim o As Integer = c Xor 1
        Dim occAll As ULong = pos.AllPieces
        Dim myPawns As ULong = pos.PieceBB(c, PAWN)
        Dim oppPawns As ULong = pos.PieceBB(o, PAWN)
        ' The square from pos(o) is used as the enemy king square for storm comparisons and
        ' outside-passer distances.
        Dim enemyKsq As Integer = pos(o)

        ' Enemy half of the board without the edge files
        Dim enemyHalf As ULong =
            If(c = WHITE,
               Bitboard.RankMask(4) Or Bitboard.RankMask(5) Or Bitboard.RankMask(6),
               Bitboard.RankMask(1) Or Bitboard.RankMask(2) Or Bitboard.RankMask(3)) And Not (Bitboard.FileA Or Bitboard.FileH)

        ' Weak squares
        Dim covered As ULong = PawnAtkBB(c) Or KnightAtkBB(c) Or BishopAtkBB(c) Or RookAtkBB(c) Or QueenAtkBB(c)
        ' A square in the zone is weak when no enemy pawn stands on its PawnDefendable
        ' squares, so no enemy pawn can ever advance to guard it.
        Dim weak As ULong = 0UL
        Dim tmpHalf As ULong = enemyHalf
        While tmpHalf <> 0UL
            Dim s As Integer = Bitboard.PopLsb(tmpHalf)
            ' Example for White: e5 (square 36) looks up Black's entry, which holds the d and
            ' f files on ranks 6 to 8. If no Black pawn is there, e5 is weak.
            If (oppPawns And PawnDefendable((o << 6) Or s)) = 0UL Then
                weak = weak Or Bitboard.Bit(s)
            End If
        End While
        ' Only weak squares that this side already attacks with a pawn or piece count, and the
        ' bonus is midgame only.
        mg += Bitboard.PopCount(weak And covered) * WeakSquareBonus

        ' King safety: squares surrounding the king plus the king square itself
        Dim ksq As Integer = pos(c)
        Dim kingZone As ULong
        kingZone = Bitboard.KingAttacks(ksq) Or Bitboard.Bit(ksq)
        ' attackUnitWeight adds up pawn, piece and zone-square units. attackersCount counts
        ' only enemy knights, bishops, rooks and queens that touch the zone.
        Dim attackUnitWeight As Integer = 0
        Dim attackersCount As Integer = 0

        ' If any enemy piece attacks the king zone
        If ((PawnAtkBB(o) Or KnightAtkBB(o) Or BishopAtkBB(o) Or RookAtkBB(o) Or QueenAtkBB(o)) And kingZone) <> 0UL Then
            ' Enemy pawn attacks on the zone add at most 2 units, however many zone squares
            ' they hit.
            Dim zoneAttacks As ULong = PawnAtkBB(o) And kingZone
            attackUnitWeight += Math.Min(2, Bitboard.PopCount(zoneAttacks))

            ' Each attacking piece adds its weight and its attacked zone squares
            For i As Integer = 0 To KnightCount(o) - 1
                ' These slots were written by EvalPieces for colour o during this call. Each
                ' loop runs up to that type's count, matching how many slots were filled.
                Dim atk As ULong = PieceAtk(AtkKnight + o * 10 + i)
                zoneAttacks = zoneAttacks Or (atk And kingZone)
                If (atk And kingZone) <> 0UL Then
                    ' Weights per attacking piece are 2 for a knight or bishop, 3 for a rook
                    ' and 5 for a queen.
                    attackUnitWeight += 2
                    attackersCount += 1
                End If
            Next
            For i As Integer = 0 To BishopCount(o) - 1
                Dim atk As ULong = PieceAtk(AtkBishop + o * 10 + i)
                zoneAttacks = zoneAttacks Or (atk And kingZone)
                If (atk And kingZone) <> 0UL Then
                    attackUnitWeight += 2
                    attackersCount += 1
                End If
            Next
            For i As Integer = 0 To RookCount(o) - 1
                Dim atk As ULong = PieceAtk(AtkRook + o * 10 + i)
                zoneAttacks = zoneAttacks Or (atk And kingZone)
                If (atk And kingZone) <> 0UL Then
                    attackUnitWeight += 3
                    attackersCount += 1
                End If
            Next
            For i As Integer = 0 To QueenCount(o) - 1
                Dim atk As ULong = PieceAtk(AtkQueen + o * 10 + i)
                zoneAttacks = zoneAttacks Or (atk And kingZone)
                If (atk And kingZone) <> 0UL Then
                    attackUnitWeight += 5
                    attackersCount += 1
                End If
            Next

            ' Attacked zone squares not covered by our pawns
            attackUnitWeight += Bitboard.PopCount(zoneAttacks And Not PawnAtkBB(c))

        End If
        ' Without an enemy queen, fewer than two attacking pieces cancel the whole weight. For
        ' example, a lone knight hitting the zone scores 0.
        If QueenCount(o) = 0 AndAlso attackersCount < 2 Then
            attackUnitWeight = 0
        End If
        ' attacking weight score cap
        If attackUnitWeight > 31 Then attackUnitWeight = 31
        ' Example: a queen (5) and a rook (3) hitting the zone, plus 3 attacked zone squares
        ' our pawns don't cover, give 11, so the penalty is KingSafetyTable(11).
        mg -= KingSafetyTable(attackUnitWeight)

        ' Pawn shelter, also for the castled positions still available
        Dim kingFile As Integer = Bitboard.FileOf(ksq)
        Dim kingRank As Integer = Bitboard.RankOf(ksq)
        Dim kingStartSq As Integer = If(c = WHITE, 4, 60)
        Dim kingSide As Castling = If(c = WHITE, Castling.WhiteKing, Castling.BlackKing)
        Dim queenSide As Castling = If(c = WHITE, Castling.WhiteQueen, Castling.BlackQueen)
        Dim bothSides As Castling = kingSide Or queenSide
        ' Shelter is scored at the king's square and also at each castling destination still
        ' allowed (g1 or c1, g8 or c8); the best of these is kept.
        Dim shelter As Integer = ShelterScore(c, myPawns, ksq)
        If (pos.CastlingRights And kingSide) <> 0 Then
            shelter = Math.Max(shelter, ShelterScore(c, myPawns, If(c = WHITE, 6, 62)))
        End If
        If (pos.CastlingRights And queenSide) <> 0 Then
            shelter = Math.Max(shelter, ShelterScore(c, myPawns, If(c = WHITE, 2, 58)))
        End If
        mg += shelter

        ' King on a file without own pawns in front of it
        Dim kingFileMask As ULong = Bitboard.FileMask(kingFile)
        ' aheadMask holds the ranks in front of the king from its own side: higher ranks for
        ' White, lower for Black.
        Dim aheadMask As ULong = If(c = WHITE, Bitboard.RanksAbove(kingRank), Bitboard.RanksBelow(kingRank))
        ' With no own pawn ahead on the king's file, the penalty is the semi-open one if an
        ' enemy pawn is there, otherwise the open-file one.
        If (myPawns And kingFileMask And aheadMask) = 0UL Then
            If (oppPawns And kingFileMask And aheadMask) <> 0UL Then
                mg -= KingSemiOpenFileMg
            Else
                mg -= KingOpenFileMg
            End If
        End If

        ' King still on its start square but without castling rights
        If ksq = kingStartSq AndAlso (pos.CastlingRights And bothSides) = 0 Then
            ' This applies only while the king stands on e1 (4) or e8 (60) with both castling
            ' rights gone.
            mg -= CastlingRightsLostMg
        End If

        ' Enemy queen proximity
        Dim queensBB As ULong = pos.PieceBB(o, QUEEN)
        ' Each enemy queen within Chebyshev distance 3 costs (4 - dist) units. For example,
        ' distance 1 gives 3 * QueenProximityMg.
        While queensBB <> 0UL
            Dim dist As Integer = ChebyshevDistance(Bitboard.PopLsb(queensBB), ksq)
            If dist < 4 Then
                mg -= (4 - dist) * QueenProximityMg
            End If
        End While

        ' Enemy rook proximity
        Dim rooksBB As ULong = pos.PieceBB(o, ROOK)
        ' The same scale is used for enemy rooks. For example, a rook at distance 2 costs 2 *
        ' RookTropismToOurKingMg.
        While rooksBB <> 0UL
            Dim dist As Integer = ChebyshevDistance(Bitboard.PopLsb(rooksBB), ksq)
            If dist < 4 Then
                mg -= (4 - dist) * RookTropismToOurKingMg
            End If
        End While

        ' Pawn storm against a king on a wing
        If kingFile <= 2 OrElse kingFile >= 5 Then
            ' pushDir is one step in the storming enemy pawn's direction of travel, toward our
            ' king.
            Dim pushDir As Integer = If(c = WHITE, -8, 8)
            Dim storm As Integer = 0
            ' Storm pawns are looked for on the king's file and on the files next to it,
            ' skipping files off the board.
            For df As Integer = -1 To 1
                Dim f As Integer = kingFile + df
                If f >= 0 AndAlso f <= 7 Then
                    Dim stormPawns As ULong = oppPawns And Bitboard.FileMask(f)
                    While stormPawns <> 0UL
                        Dim sq As Integer = Bitboard.PopLsb(stormPawns)
                        ' dist is the rank gap from our king to the enemy pawn, measured
                        ' toward the enemy side. Only pawns 2 to 4 ranks away count.
                        Dim dist As Integer = If(c = WHITE, Bitboard.RankOf(sq) - kingRank, kingRank - Bitboard.RankOf(sq))
                        If dist >= 2 AndAlso dist <= 4 Then
                            ' The pawn counts as blocked when any piece stands on its next
                            ' square.
                            Dim blocked As Boolean = (Bitboard.Bit(sq + pushDir) And pos.AllPieces) <> 0UL
                            ' Example: a pawn on an adjacent file two ranks away gives
                            ' stormIdx = 3 + 2 = 5, which selects table entry (1, 2). A pawn
                            ' on the king's file four ranks away gives entry (0, 0).
                            Dim stormIdx As Integer = Math.Abs(df) * 3 + (4 - dist)
                            storm += If(blocked, BlockedStormMg(stormIdx \ 3, stormIdx Mod 3), StormMg(stormIdx \ 3, stormIdx Mod 3))
                        End If
                    End While
                End If
            Next
            If storm <> 0 Then
                Dim enemyKingFile As Integer = Bitboard.FileOf(enemyKsq)
                ' Opposite-side castling doubles the storm
                If (kingFile >= 5 AndAlso enemyKingFile <= 2) OrElse (kingFile <= 2 AndAlso enemyKingFile >= 5) Then
                    ' The storm total is doubled when the two kings are on opposite wings, one
                    ' on files a to c and the other on files f to h.
                    storm *= 2
                End If
                mg -= storm
            End If
        End If

        ' Blocked pawn advance
        Dim pawns As ULong = myPawns
        Dim blockedAdvance As Integer = If(c = WHITE, 8, -8)
        While pawns <> 0UL
            Dim sq As Integer = Bitboard.PopLsb(pawns)
            ' An own pawn whose next square holds any piece is penalized once.
            If (occAll And Bitboard.Bit(sq + blockedAdvance)) <> 0UL Then
                mg -= BlockedMg
                eg -= BlockedEg
            End If
        End While

        ' Outside passed pawns
        Dim passed As ULong = myPawns
        ' Passed status is recomputed here with PassedPawnMask. A passer scores when its file
        ' is at least 3 away from the enemy king's file; for example, an a-pawn against a king
        ' on e is 4 files away.
        While passed <> 0UL
            Dim s As Integer = Bitboard.PopLsb(passed)
            If (oppPawns And Bitboard.PassedPawnMask(c, s)) = 0UL AndAlso Math.Abs(Bitboard.FileOf(s) - Bitboard.FileOf(enemyKsq)) >= 3 Then
                mg += OutsidePassedMg
                eg += OutsidePassedEg
            End If
        End While

        ' Threats
        Dim threatsMg As Integer = 0
        Dim threatsEg As Integer = 0
        ' ThreatScore returns its midgame and endgame sums through the two ByRef arguments.
        ThreatScore(pos, c, threatsMg, threatsEg)
        mg += threatsMg
        eg += threatsEg

    End Sub

    ''' <summary>
    ''' Evaluates pawn structure terms for one side: islands, doubled, isolated, connected,
    ''' duo, backward, passed, candidate and hanging pawns.
    ''' </summary>
    Private Sub EvalPawnSide(pos As Position, c As Integer, ByRef mg As Integer, ByRef eg As Integer)
        ' Every term here depends only on the two pawn bitboards, which is why Evaluate can
        ' cache the result by PawnKey.
        Dim o As Integer = c Xor 1
        Dim myPawns As ULong = pos.PieceBB(c, PAWN)
        Dim oppPawns As ULong = pos.PieceBB(o, PAWN)

        ' Islands are runs of adjacent files that hold our pawns. For example, pawns on a, b,
        ' d, e and h form 3 islands, which cost 2 * PawnIslandsMg.
        Dim islands As Integer = 0
        Dim inIsland As Boolean = False
        For f As Integer = 0 To 7
            Dim hasPawn As Boolean = (myPawns And Bitboard.FileMask(f)) <> 0UL
            If hasPawn AndAlso Not inIsland Then islands += 1
            inIsland = hasPawn
        Next
        If islands > 1 Then
            mg -= PawnIslandsMg * (islands - 1)
            eg -= PawnIslandsEg * (islands - 1)
        End If

        ' The offset of the square directly in front of our pawn: +8 for White, -8 for Black.
        Dim forward As Integer = If(c = WHITE, 8, -8)
        Dim tmp As ULong = myPawns
        While tmp <> 0UL
            Dim sq As Integer = Bitboard.PopLsb(tmp)
            Dim file As Integer = Bitboard.FileOf(sq)
            Dim rank As Integer = Bitboard.RankOf(sq)
            Dim advanceSq As Integer = sq + forward

            ' Doubled pawn
            If Bitboard.PopCount(myPawns And Bitboard.FileMask(file)) > 1 Then
                ' Every pawn on a doubled file is penalized, so two pawns on one file cost
                ' twice the term and three cost three times.
                mg -= DoubledMg
                eg -= DoubledEg
            End If

            ' Isolated pawn
            If (myPawns And Bitboard.AdjacentFiles(file)) = 0UL Then
                ' A pawn is isolated when there is no own pawn on either adjacent file, at any
                ' rank.
                mg -= IsolatedMg
                eg -= IsolatedEg
            End If

            ' Connected pawn
            Dim connected As Boolean
            ' A neighbour counts on an adjacent file on the same rank or one rank behind
            ' (lower for White, higher for Black).
            Dim neighboursMask As ULong
            If c = WHITE Then
                neighboursMask = Bitboard.RankMask(rank) Or If(rank > 0, Bitboard.RankMask(rank - 1), 0UL)
            Else
                neighboursMask = Bitboard.RankMask(rank) Or If(rank < 7, Bitboard.RankMask(rank + 1), 0UL)
            End If
            ' The connected result is also used by the backward test below, where connected
            ' pawns are never called backward.
            connected = (myPawns And Bitboard.AdjacentFiles(file) And neighboursMask) <> 0UL
            If connected Then
                mg += ConnectedMg
                eg += ConnectedEg
            End If

            ' Duo pawns
            If (myPawns And Bitboard.AdjacentFiles(file) And Bitboard.RankMask(rank)) <> 0UL Then
                ' A side-by-side pair is also connected, so duo pawns get both bonuses.
                mg += DuoMg
                eg += DuoEg
            End If

            ' Backward pawn
            If advanceSq >= 0 AndAlso advanceSq < 64 Then
                ' A pawn is backward when its next square is not on the last rank, an enemy
                ' pawn guards that next square (PawnAttacks(c, advanceSq) meets an enemy
                ' pawn), and the pawn is not connected.
                If Bitboard.RankOf(advanceSq) <> If(c = WHITE, 7, 0) AndAlso
                (Bitboard.PawnAttacks(c, advanceSq) And oppPawns) <> 0UL AndAlso Not connected Then
                    mg -= BackwardMg
                    eg -= BackwardEg
                    ' A further penalty applies when the backward pawn is the only own pawn on
                    ' its file.
                    If Bitboard.PopCount(myPawns And Bitboard.FileMask(file)) = 1 Then
                        mg -= BackwardSemiMg
                        eg -= BackwardSemiEg
                    End If
                End If
            End If

            ' Passed pawn
            If (oppPawns And Bitboard.PassedPawnMask(c, sq)) = 0UL Then
                ' relRank counts from the owner's side. For example, a Black pawn on rank
                ' index 2 has relRank 5.
                Dim relRank As Integer = If(c = WHITE, rank, 7 - rank)
                mg += PassedMg(relRank)
                eg += PassedEg(relRank)
                ' PawnAttacks(o, sq) gives the squares from which our pawns would defend sq,
                ' so any own pawn there makes the passer protected.
                If (Bitboard.PawnAttacks(o, sq) And myPawns) <> 0UL Then
                    mg += ProtectedPassedMg
                    eg += ProtectedPassedEg
                End If
            ElseIf (oppPawns And Bitboard.FileMask(file) And Bitboard.PassedPawnMask(c, sq)) = 0UL Then
                ' A pawn is a candidate when it is not passed but no enemy pawn stands ahead
                ' of it on its own file, only on adjacent files.
                mg += CandidatePassedMg
                eg += CandidatePassedEg
            End If

            ' Hanging pawn
            If (Bitboard.PawnAttacks(o Xor 1, sq) And oppPawns) <> 0UL AndAlso (Bitboard.PawnAttacks(c Xor 1, sq) And myPawns) = 0UL Then
                ' o Xor 1 is c and c Xor 1 is o. The test therefore means: an enemy pawn
                ' attacks this pawn and no own pawn defends it.
                mg -= HangingMg
                eg -= HangingEg
            End If
        End While


    End Sub

    ''' <summary>
    ''' Returns true if the piece on 'sq' is a strong, well-defended outpost.
    ''' </summary>
    Private Function IsOutpost(pos As Position, c As Integer, sq As Integer) As Boolean
        ' A White outpost must be on rank index 3 to 5 and a Black one on 2 to 4, which is
        ' ranks 4 to 6 counted from each side.
        Dim r As Integer = Bitboard.RankOf(sq)
        If c = WHITE Then
            If r < 3 OrElse r > 5 Then Return False
            ' The square must be defended by one of our pawns, found through the Black pawn
            ' pattern from sq.
            If (Bitboard.PawnAttacks(WHITE Xor 1, sq) And pos.PieceBB(c, PAWN)) = 0UL Then Return False
            ' The square must not be attacked by any enemy pawn right now; future pawn
            ' advances are not looked at.
            If (Bitboard.PawnAttacks(c, sq) And pos.PieceBB(c Xor 1, PAWN)) <> 0UL Then Return False
        Else
            ' This is Black's mirror of the same three tests, with the rank range flipped.
            If r > 4 OrElse r < 2 Then Return False
            If (Bitboard.PawnAttacks(c Xor 1, sq) And pos.PieceBB(c, PAWN)) = 0UL Then Return False
            If (Bitboard.PawnAttacks(c, sq) And pos.PieceBB(c Xor 1, PAWN)) <> 0UL Then Return False
        End If
        ' True only when all three tests pass for the piece's colour.
        Return True
    End Function

    ''' <summary>
    ''' Scores side c's pieces under attack, hanging pieces, safe checking squares and closeness
    ''' to the enemy king. It writes midgame and endgame sums through ByRef and also returns the
    ''' midgame sum. It relies on the attack unions EvalPieces built for both colours.
    ''' </summary>
    Private Function ThreatScore(
        pos As Position,
        c As Integer,
        ByRef mgScore As Integer,
        ByRef egScore As Integer
        ) As Integer
        Dim o As Integer = c Xor 1
        Dim occAll As ULong = pos.AllPieces
        Dim oppPawns As ULong = pos.PieceBB(o, PAWN)
        Dim enemySq As Integer = pos(o)
        Dim totalMg As Integer = 0
        Dim totalEg As Integer = 0

        Dim minors As ULong = pos.PieceBB(c, KNIGHT) Or pos.PieceBB(c, BISHOP)
        Dim ourRooks As ULong = pos.PieceBB(c, ROOK)
        Dim queens As ULong = pos.PieceBB(c, QUEEN)
        ' With no knights, bishops, rooks or queens of our own, every threat term is zero.
        Dim ourPieces As ULong = minors Or ourRooks Or queens
        If ourPieces = 0UL Then
            mgScore = 0
            egScore = 0
            Return 0
        End If

        Dim enemyPawnAtks As ULong = PawnAtkBB(o)
        ' enemyAtks is every square the opponent attacks, the enemy king's neighbours included.
        Dim enemyAtks As ULong = enemyPawnAtks Or KnightAtkBB(o) Or BishopAtkBB(o) Or RookAtkBB(o) Or QueenAtkBB(o) Or Bitboard.KingAttacks(enemySq)

        ' Quick exit threat evaluation: only if there are potential threats
        If (ourPieces And enemyAtks) = 0UL Then
            ' The early exit needs all of these to hold: none of our pieces is attacked, none
            ' of our piece attacks reaches a checking square of the enemy king, and no minor,
            ' rook or queen of ours is within distance 3 of it. In that case every term below
            ' is zero.
            Dim bishopRays As ULong = Magic.GetBishopAttacks(enemySq, occAll)
            Dim rookRays As ULong = Magic.GetRookAttacks(enemySq, occAll)
            ' The ray sets from the enemy king give the checking squares for each piece type;
            ' an empty overlap means no checking square is reachable.
            If (KnightAtkBB(c) And Bitboard.KnightAttacks(enemySq)) = 0UL AndAlso
               (BishopAtkBB(c) And bishopRays) = 0UL AndAlso
               (RookAtkBB(c) And rookRays) = 0UL AndAlso
               (QueenAtkBB(c) And (bishopRays Or rookRays)) = 0UL Then

                ' Only proceed if a minor, rook or queen is near the enemy king
                Dim foundCandidate As Boolean = False
                Dim candidatePieces As ULong = ourPieces
                While candidatePieces <> 0UL
                    Dim sq As Integer = Bitboard.PopLsb(candidatePieces)
                    ' One such piece within Chebyshev distance 3 of the enemy king is enough to run
                    ' the full evaluation.
                    If ChebyshevDistance(sq, enemySq) < 4 Then
                        foundCandidate = True
                        Exit While
                    End If
                End While

                If Not foundCandidate Then
                    mgScore = 0
                    egScore = 0
                    Return 0
                End If
            End If
        End If

        ' Pieces attacked by enemy pawns
        totalMg -= Bitboard.PopCount(minors And enemyPawnAtks) * ThreatByPawnMinorMg
        totalEg -= Bitboard.PopCount(minors And enemyPawnAtks) * ThreatByPawnMinorEg
        totalMg -= Bitboard.PopCount(ourRooks And enemyPawnAtks) * ThreatByPawnRookMg
        totalEg -= Bitboard.PopCount(ourRooks And enemyPawnAtks) * ThreatByPawnRookEg
        totalMg -= Bitboard.PopCount(queens And enemyPawnAtks) * ThreatByPawnQueenMg
        totalEg -= Bitboard.PopCount(queens And enemyPawnAtks) * ThreatByPawnQueenEg

        ' ThreatByMinor/Rook
        Dim enemyMinorAtks As ULong = KnightAtkBB(o) Or BishopAtkBB(o)
        Dim enemyRookAtks As ULong = RookAtkBB(o)
        ' Attacks by enemy minors count against our rooks and queens, and attacks by enemy
        ' rooks count only against our queens.
        totalMg -= Bitboard.PopCount(ourRooks And enemyMinorAtks) * ThreatByMinorRookMg
        totalEg -= Bitboard.PopCount(ourRooks And enemyMinorAtks) * ThreatByMinorRookEg
        totalMg -= Bitboard.PopCount(queens And enemyMinorAtks) * ThreatByMinorQueenMg
        totalEg -= Bitboard.PopCount(queens And enemyMinorAtks) * ThreatByMinorQueenEg
        totalMg -= Bitboard.PopCount(queens And enemyRookAtks) * ThreatByRookQueenMg
        totalEg -= Bitboard.PopCount(queens And enemyRookAtks) * ThreatByRookQueenEg

        ' Hanging pieces: attacked and not defended
        Dim attackedPieces As ULong = pos.PiecesBB(c) And Not pos.PieceBB(c, PAWN) And Not pos.PieceBB(c, KING) And enemyAtks

        ' Candidates are our non-pawn, non-king pieces standing on any square the opponent
        ' attacks.
        While attackedPieces <> 0UL
            Dim sq As Integer = Bitboard.PopLsb(attackedPieces)

            ' A piece counts as hanging when pos.AttacksTo(sq, occAll, c) is empty, and it is
            ' then penalized by its type from the mailbox.
            If pos.AttacksTo(sq, occAll, c) = 0UL Then
                Select Case PieceCodes.PieceTypeOf(pos.Mailbox(sq))
                    Case PieceType.Knight, PieceType.Bishop
                        totalMg -= HangingMinorMg
                        totalEg -= HangingMinorEg
                    Case PieceType.Rook
                        totalMg -= HangingRookMg
                        totalEg -= HangingRookEg
                    Case PieceType.Queen
                        totalMg -= HangingQueenMg
                        totalEg -= HangingQueenEg
                    Case Else
                        ' ignore pawns and kings
                End Select
            End If
        End While

        ' SafeCheck by piece
        Dim bishopAtks As ULong = Magic.GetBishopAttacks(enemySq, occAll)
        ' Bishop and rook rays from the enemy king are the squares where a slider of that kind
        ' would give check.
        Dim rookAtks As ULong = Magic.GetRookAttacks(enemySq, occAll)

        ' knight
        Dim safeNChecks As ULong = KnightAtkBB(c) And Bitboard.KnightAttacks(enemySq)
        ' A checking square counts as safe when no enemy pawn attacks it. Unions are used, so
        ' each square scores once per piece type, however many of our pieces reach it.
        While safeNChecks <> 0UL
            Dim sq As Integer = Bitboard.PopLsb(safeNChecks)
            ' PawnAttacks(c, sq) meeting an enemy pawn means an enemy pawn guards sq, by the
            ' symmetry of pawn attacks.
            If (Bitboard.PawnAttacks(c, sq) And pos.PieceBB(o, PAWN)) = 0UL Then
                totalMg += SafeCheckNMg
                totalEg += SafeCheckNEg
            End If
        End While

        ' bishop
        Dim safeBChecks As ULong = BishopAtkBB(c) And bishopAtks
        ' This uses the same safe-square test with bishop rays.
        While safeBChecks <> 0UL
            Dim sq As Integer = Bitboard.PopLsb(safeBChecks)
            If (Bitboard.PawnAttacks(c, sq) And pos.PieceBB(o, PAWN)) = 0UL Then
                totalMg += SafeCheckBMg
                totalEg += SafeCheckBEg
            End If
        End While

        ' rook
        Dim safeRChecks As ULong = RookAtkBB(c) And rookAtks
        While safeRChecks <> 0UL
            Dim sq As Integer = Bitboard.PopLsb(safeRChecks)
            If (Bitboard.PawnAttacks(c, sq) And pos.PieceBB(o, PAWN)) = 0UL Then
                totalMg += SafeCheckRMg
                totalEg += SafeCheckREg
            End If
        End While

        ' queen
        Dim safeQChecks As ULong = QueenAtkBB(c) And (bishopAtks Or rookAtks)
        ' A queen checking square can be on either ray set, and it scores once if it lies on
        ' both.
        While safeQChecks <> 0UL
            Dim sq As Integer = Bitboard.PopLsb(safeQChecks)
            If (Bitboard.PawnAttacks(c, sq) And pos.PieceBB(o, PAWN)) = 0UL Then
                totalMg += SafeCheckQMg
                totalEg += SafeCheckQEg
            End If
        End While

        ' King tropism: minors/queens/rooks near enemy king
        Dim kingTropismPieces As ULong = pos.PieceBB(c, KNIGHT) Or pos.PieceBB(c, BISHOP)
        ' Closeness bonuses are midgame only: (4 - dist) units within Chebyshev distance 3.
        ' For example, a knight at distance 2 earns 2 * KingTropismMg.
        While kingTropismPieces <> 0UL
            Dim sq As Integer = Bitboard.PopLsb(kingTropismPieces)
            Dim dist As Integer = ChebyshevDistance(sq, enemySq)
            If dist < 4 Then totalMg += (4 - dist) * KingTropismMg
        End While
        Dim queenTropismPieces As ULong = pos.PieceBB(c, QUEEN)
        While queenTropismPieces <> 0UL
            Dim sq As Integer = Bitboard.PopLsb(queenTropismPieces)
            Dim dist As Integer = ChebyshevDistance(sq, enemySq)
            If dist < 4 Then totalMg += (4 - dist) * QueenTropismToEnemyKingMg
        End While
        Dim rookTropismPieces As ULong = pos.PieceBB(c, ROOK)
        While rookTropismPieces <> 0UL
            Dim sq As Integer = Bitboard.PopLsb(rookTropismPieces)
            Dim dist As Integer = ChebyshevDistance(sq, enemySq)
            If dist < 4 Then totalMg += (4 - dist) * RookTropismToEnemyKingMg
        End While

        ' The ByRef outputs carry both sums; the return value repeats the midgame sum.
        mgScore = totalMg
        egScore = totalEg
        Return totalMg

    End Function

    ''' <summary>
    ''' Returns the pawn shelter score for a king on 'ksq' for color c,
    ''' based on the given pawns bitboard. Perspective-aware.
    ''' </summary>
    Private Function ShelterScore(c As Integer, pawns As ULong, ksq As Integer) As Integer
        ' Scores only pawns on the king's file and the two files next to it, which works for
        ' real or castled king squares.
        Dim kf As Integer = Bitboard.FileOf(ksq)
        Dim kr As Integer = Bitboard.RankOf(ksq)
        Dim bonus As Integer = 0
        ' Files off the board are skipped, so a king on the a- or h-file is scored on two
        ' files.
        For df As Integer = -1 To 1
            Dim f As Integer = kf + df
            If f < 0 OrElse f > 7 Then Continue For

            Dim filePawns As ULong = pawns And Bitboard.FileMask(f)
            Dim shelterRank As Integer = -1

            If c = WHITE Then
                ' White: nearest pawn not below the king's rank
                Dim notBelowKing As ULong = filePawns And Not Bitboard.RanksBelow(kr)
                ' For White these are the pawns on the king's rank or above it, and the lowest
                ' of them is the nearest.
                If notBelowKing <> 0UL Then
                    ' Example: a king on g1 with pawns on f2, g3 and h2 gives distances 1, 2
                    ' and 1, so the result is ShelterMg(1,1) + ShelterMg(0,2) +
                    ' ShelterMg(1,1).
                    shelterRank = Bitboard.RankOf(Bitboard.LsbIndex(notBelowKing)) - kr
                End If
            Else
                ' Black: nearest pawn not above the king's rank
                Dim notAboveKing As ULong = filePawns And Not Bitboard.RanksAbove(kr)
                If notAboveKing <> 0UL Then
                    ' 63 - LeadingZeroCount gives the highest set bit, which is Black's
                    ' nearest pawn on the king's rank or below it.
                    shelterRank = kr - Bitboard.RankOf(63 - System.Numerics.BitOperations.LeadingZeroCount(notAboveKing))
                End If
            End If

            ' Only pawns 0 to 2 ranks ahead score. A missing pawn (-1) or one farther away
            ' adds nothing.
            If shelterRank >= 0 AndAlso shelterRank <= 2 Then
                bonus += ShelterMg(Math.Abs(df), shelterRank)
            End If
        Next
        Return bonus
    End Function

    ''' <summary>
    ''' Returns the chebyshev distance between two squares.
    ''' </summary>
    Private Function ChebyshevDistance(a As Integer, b As Integer) As Integer
        ' Squares are 0 to 63, with the rank in the high bits and the file in the low three.
        ' For example, a1 (0) and c4 (26) give dr = 3 and df = 2, so the distance is 3.
        Dim dr As Integer = Math.Abs((a >> 3) - (b >> 3))
        Dim df As Integer = Math.Abs((a And 7) - (b And 7))
        Return If(dr > df, dr, df)
    End Function

End Module
