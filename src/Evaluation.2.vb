''' <summary>
''' Computes a static chess score from White's point of view, blending middlegame and endgame totals
''' by the non-pawn material left on the board. Evaluate takes pawn-structure terms from a pawn hash
''' or from EvalPawnSide, then ComputeAttackData fills module-level attack, count and mobility
''' buffers that EvalSide, ThreatScore and GamePhase read, so it must run first on every call. Each
''' side's terms are summed separately, subtracted, tapered by phase, scaled for opposite-coloured
''' bishops and by Endgame.Scale, then shifted by a tempo bonus toward the side to move.
''' EvaluateLazy gives a material-and-table estimate without the attack pass, EvaluateCached wraps
''' Evaluate in a direct-mapped table, and Init must run first to fill the flat tables.
''' </summary>
Public Module Evaluation

    ' Piece type indices
    Private Const MgPawn As Integer = 0
    ''' <summary>
    ''' These indices are used both as the second index of pos.PieceBB and as the first index of
    ''' MgPst/EgPst and MaterialMg/MaterialEg, so the order pawn..king must match the Position
    ''' layout.
    ''' </summary>
    Private Const MgKnight As Integer = 1
    Private Const MgBishop As Integer = 2
    Private Const MgRook As Integer = 3
    Private Const MgQueen As Integer = 4
    Private Const MgKing As Integer = 5

    ' ---------------------------------------------------------------------------
    ' Evaluation cache (opt-in)
    ' ---------------------------------------------------------------------------
    Private Const EvalCacheSize As Integer = 262144
    ''' <summary>
    ''' The size is a power of two (2^18), so masking a key with size minus one gives an index from
    ''' 0 to 262143 without a modulo.
    ''' </summary>
    Private Const EvalCacheMask As ULong = CULng(EvalCacheSize - 1)

    ' Flat arrays indexed by [pieceIdx, sq] for performance (no rank flip needed)
    Private MgPst(5, 63) As Integer
    ''' <summary>
    ''' Both flat tables are filled only by Init; before Init runs every entry is zero and both
    ''' evaluators would score pieces by material alone.
    ''' </summary>
    Private EgPst(5, 63) As Integer

    ' Squares from which a pawn of the given colour could still defend a square
    Public PawnDefendable(1, 63) As ULong

    ' Tuned parameters
    Private ReadOnly PawnMgPst As Integer(,) = TunedValues.PawnMgPst
    ''' <summary>
    ''' Each scalar below is copied from TunedValues once, when this module is first initialised, so
    ''' later changes to a TunedValues scalar are not seen here; the array fields hold whatever
    ''' array TunedValues references at that moment.
    ''' </summary>
    Private ReadOnly PawnEgPst As Integer(,) = TunedValues.PawnEgPst
    Private ReadOnly KnightMgPst As Integer(,) = TunedValues.KnightMgPst
    Private ReadOnly KnightEgPst As Integer(,) = TunedValues.KnightEgPst
    Private ReadOnly BishopMgPst As Integer(,) = TunedValues.BishopMgPst
    Private ReadOnly BishopEgPst As Integer(,) = TunedValues.BishopEgPst
    Private ReadOnly RookMgPst As Integer(,) = TunedValues.RookMgPst
    Private ReadOnly RookEgPst As Integer(,) = TunedValues.RookEgPst
    Private ReadOnly QueenMgPst As Integer(,) = TunedValues.QueenMgPst
    Private ReadOnly QueenEgPst As Integer(,) = TunedValues.QueenEgPst
    Private ReadOnly KingMgPst As Integer(,) = TunedValues.KingMgPst
    Private ReadOnly KingEgPst As Integer(,) = TunedValues.KingEgPst
    Private ReadOnly KnightMobMg As Integer() = TunedValues.KnightMobMg
    Private ReadOnly KnightMobEg As Integer() = TunedValues.KnightMobEg
    Private ReadOnly BishopMobMg As Integer() = TunedValues.BishopMobMg
    Private ReadOnly BishopMobEg As Integer() = TunedValues.BishopMobEg
    Private ReadOnly RookMobMg As Integer() = TunedValues.RookMobMg
    Private ReadOnly RookMobEg As Integer() = TunedValues.RookMobEg
    Private ReadOnly QueenMobMg As Integer() = TunedValues.QueenMobMg
    Private ReadOnly QueenMobEg As Integer() = TunedValues.QueenMobEg
    Private ReadOnly KingSafetyTable As Integer() = TunedValues.KingSafetyTable
    Private ReadOnly PassedMg As Integer() = TunedValues.PassedMg
    Private ReadOnly PassedEg As Integer() = TunedValues.PassedEg
    Private ReadOnly ProtectedPassedMg As Integer = TunedValues.ProtectedPassedMg
    Private ReadOnly ProtectedPassedEg As Integer = TunedValues.ProtectedPassedEg
    Private ReadOnly RookBehindOwnPassedMg As Integer = TunedValues.RookBehindOwnPassedMg
    Private ReadOnly RookBehindOwnPassedEg As Integer = TunedValues.RookBehindOwnPassedEg
    Private ReadOnly RookInFrontOfEnemyPassedMg As Integer = TunedValues.RookInFrontOfEnemyPassedMg
    Private ReadOnly RookInFrontOfEnemyPassedEg As Integer = TunedValues.RookInFrontOfEnemyPassedEg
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
    ''' A percentage applied by Evaluate in pure opposite-coloured bishop endings; unlike the tuned
    ''' terms it is public and writable at run time.
    ''' </summary>
    Public OppositeBishopScale As Integer = 75
    Private ReadOnly StormMg As Integer(,) = TunedValues.StormMg
    Private ReadOnly BlockedStormMg As Integer(,) = TunedValues.BlockedStormMg
    Private ReadOnly WeakSquareBonus As Integer = TunedValues.WeakSquareMg

    ''' <summary>
    ''' Parallel arrays forming a direct-mapped, always-replace cache: a slot holds one full
    ''' position key and the score Evaluate returned for it.
    ''' </summary>
    Private EvalCacheKeys(EvalCacheSize - 1) As ULong
    Private EvalCacheValues(EvalCacheSize - 1) As Integer

    ' Reusable per-eval buffers (avoid allocations)
    Private PawnAtkBB(1) As ULong
    ''' <summary>
    ''' Union of all attacks per colour (index 0 White, 1 Black), rebuilt by ComputeAttackData
    ''' before each full evaluation.
    ''' </summary>
    Private KnightAtkBB(1) As ULong
    Private BishopAtkBB(1) As ULong
    Private RookAtkBB(1) As ULong
    Private QueenAtkBB(1) As ULong
    ''' <summary>
    ''' Per-piece attack sets, filled in the low-bit-first order in which PopLsb visits the piece
    ''' bitboard; second index 0 to 9 allows at most ten pieces of one type per side.
    ''' </summary>
    Private KnightPieceAtk(1, 9) As ULong
    Private BishopPieceAtk(1, 9) As ULong
    Private RookPieceAtk(1, 9) As ULong
    Private QueenPieceAtk(1, 9) As ULong
    ''' <summary>
    ''' Piece counts from the last ComputeAttackData call; GamePhase and EvalSide read these rather
    ''' than recounting bitboards.
    ''' </summary>
    Private KnightCount(1) As Integer
    Private BishopCount(1) As Integer
    Private RookCount(1) As Integer
    Private QueenCount(1) As Integer
    Private PawnCount(1) As Integer
    ''' <summary>
    ''' Mobility per piece in the same order as the matching PieceAtk arrays: the number of attacked
    ''' squares not holding our own piece and not attacked by an enemy pawn.
    ''' </summary>
    Private KnightMob(1, 9) As Integer
    Private BishopMob(1, 9) As Integer
    Private RookMob(1, 9) As Integer
    Private QueenMob(1, 9) As Integer

    ' Called after TunedValues is populated (post-optimizer).
    ' Converts 8x8 PST arrays to flat 6x64 arrays using the old rank-flip convention:
    '   MgPst[p, r*8+f] corresponds to PieceMgPst[7-r, f]
    Public Sub Init()
        ' Each table is copied so its first row lands on squares 56 to 63 and its last row on
        ' squares 0 to 7, letting White index by square directly and Black by mirrored square.
        ConvertPst(PawnMgPst, MgPst, MgPawn)
        ConvertPst(KnightMgPst, MgPst, MgKnight)
        ConvertPst(BishopMgPst, MgPst, MgBishop)
        ConvertPst(RookMgPst, MgPst, MgRook)
        ConvertPst(QueenMgPst, MgPst, MgQueen)
        ConvertPst(KingMgPst, MgPst, MgKing)
        ConvertPst(PawnEgPst, EgPst, MgPawn)
        ConvertPst(KnightEgPst, EgPst, MgKnight)
        ConvertPst(BishopEgPst, EgPst, MgBishop)
        ConvertPst(RookEgPst, EgPst, MgRook)
        ConvertPst(QueenEgPst, EgPst, MgQueen)
        ConvertPst(KingEgPst, EgPst, MgKing)

        ' Precompute PawnDefendable tables
        For sq As Integer = 0 To 63
            ' PawnDefendable(c, sq) holds the squares where a pawn of colour c would have to
            ' stand, on a file next to sq and on a rank it has not yet passed, to be able to cover
            ' sq after advancing.
            Dim f As Integer = Bitboard.FileOf(sq)
            Dim r As Integer = Bitboard.RankOf(sq)
            Dim adjFiles As ULong = Bitboard.AdjacentFiles(f)
            ' White (c=0): adjacent files on the ranks behind
            Dim behindMask As ULong = 0UL
            ' For a square on rank 0 this loop does not run, so White's mask is empty; for rank 3,
            ' file 4 the result is files 3 and 5 on ranks 0 to 2.
            For rk As Integer = 0 To r - 1
                behindMask = behindMask Or Bitboard.RankMask(rk)
            Next
            ' The weak-square test in EvalSide reads this with the opponent's colour: a square
            ' counts as weak only when no enemy pawn stands inside this mask.
            PawnDefendable(0, sq) = adjFiles And behindMask
            ' Black (c=1): adjacent files on the ranks ahead
            Dim ahead As ULong = 0UL
            ' Mirror of the White case: for rank 7 the loop is empty, and for rank 4 it covers
            ' ranks 5 to 7 on the neighbouring files.
            For rk As Integer = r + 1 To 7
                ahead = ahead Or Bitboard.RankMask(rk)
            Next
            PawnDefendable(1, sq) = adjFiles And ahead
        Next
    End Sub

    ''' <summary>
    ''' Writes row Rank of the source into square indices (7 - Rank) * 8 to (7 - Rank) * 8 + 7; for
    ''' example source row 2, file 5 goes to square 45.
    ''' </summary>
    Private Sub ConvertPst(rows(,) As Integer, ByRef target(,) As Integer, pieceIdx As Integer)
        For Rank As Integer = 0 To 7
            Dim sq As Integer = (7 - Rank) * 8
            For File As Integer = 0 To 7
                target(pieceIdx, sq + File) = rows(Rank, File)
            Next
        Next
    End Sub

    ' Game phase: 0 = endgame, 24 = full middlegame
    Private Function GamePhase(pos As Position) As Int32
        ' Reads counts left by ComputeAttackData, so this is valid only after that call. Knights
        ' and bishops weigh 1, rooks 2, queens 4; the starting set gives 8 + 8 + 8 = 24.
        Dim phase As Integer = KnightCount(0) + KnightCount(1) +
                          BishopCount(0) + BishopCount(1) +
                          (RookCount(0) + RookCount(1)) * 2 +
                          (QueenCount(0) + QueenCount(1)) * 4
        ' Extra material after promotion can push the sum above 24; the clamp keeps the middlegame
        ' weight from exceeding 24/24 and the endgame weight from going negative.
        If phase > 24 Then phase = 24
        Return phase
    End Function

    ' Opt-in cached evaluation
    Public Function EvaluateCached(pos As Position) As Integer
        ' The low 18 bits of the Zobrist-style key pick the slot; two positions sharing those bits
        ' evict each other.
        Dim idx As Integer = CInt(pos.Key And EvalCacheMask)
        ' A hit requires the whole stored key to match, so a slot collision never returns the
        ' other position's score.
        If EvalCacheKeys(idx) = pos.Key Then
            Return EvalCacheValues(idx)
        End If
        ' On a miss the full evaluation runs and overwrites whatever position previously held this
        ' slot.
        Dim score As Integer = Evaluate(pos)
        EvalCacheKeys(idx) = pos.Key
        EvalCacheValues(idx) = score
        Return score
    End Function

    ' Lazy evaluation: material and piece-square tables only.
    ' Returns a fast score without full attack computation.
    Public Function EvaluateLazy(pos As Position) As Integer
        ' With either king missing the position is not scored at all; a neutral 0 is returned
        ' before any table is read.
        If pos.PieceBB(0, MgKing) = 0 OrElse pos.PieceBB(1, MgKing) = 0 Then Return 0

        Dim wMg As Integer, wEg As Integer, bMg As Integer, bEg As Integer
        ' Phase is counted here from the bitboards because this path skips ComputeAttackData, so
        ' the count buffers GamePhase reads may belong to a different position.
        Dim phase As Integer = 0

        For c As Integer = 0 To 1
            For pt As Integer = 0 To 5
                Dim bb As ULong = pos.PieceBB(c, pt)

                While bb <> 0
                    Dim sq As Integer = Bitboard.PopLsb(bb)

                    ' Black squares are mirrored so both colours read the same White-oriented
                    ' table row.
                    Dim sideRow As Integer = If(c = 0, sq, Bitboard.Mirror(sq))
                    Dim mg As Integer = MgPst(pt, sideRow)
                    Dim eg As Integer = EgPst(pt, sideRow)

                    ' Kings (index 5) add only their table value: no material and no phase weight.
                    If pt < 5 Then
                        mg += MaterialMg(pt)
                        eg += MaterialEg(pt)
                        Select Case pt
                            Case MgKnight, MgBishop : phase += 1
                            Case MgRook : phase += 2
                            Case MgQueen : phase += 4
                        End Select
                    End If

                    If c = 0 Then
                        wMg += mg : wEg += eg
                    Else
                        bMg += mg : bEg += eg
                    End If
                End While
            Next
        Next

        If phase > 24 Then phase = 24
        ' Same tapering as Evaluate. Example: phase 12, mg difference 100, eg difference 40 gives
        ' (1200 + 480) \ 24 = 70; integer division truncates.
        Dim score As Integer = ((wMg - bMg) * phase + (wEg - bEg) * (24 - phase)) \ 24
        ' Endgame scaling is applied before the tempo bonus, so the bonus is never scaled.
        score = Endgame.Scale(pos, score)
        ' The result stays White-positive; the tempo bonus is added when White is to move and
        ' subtracted when Black is to move.
        If pos.SideToMove = 0 Then
            Return score + TempoBonus
        Else
            Return score - TempoBonus
        End If
    End Function

    ' Main static evaluation.  Positive = White is better.
    Public Function Evaluate(pos As Position) As Int32
        ' Same missing-king guard as EvaluateLazy, taken before any shared buffer is touched.
        If pos.PieceBB(0, MgKing) = 0 OrElse pos.PieceBB(1, MgKing) = 0 Then Return 0

        Dim wMg As Integer, wEg As Integer, bMg As Integer, bEg As Integer

        ' Pawn-only terms, named legacy here, are kept apart from EvalSide so they can be cached
        ' by pawn key alone.
        Dim wPawnLegacyMg As Integer = 0, wPawnLegacyEg As Integer = 0
        Dim bPawnLegacyMg As Integer = 0, bPawnLegacyEg As Integer = 0

        ' A pawn-hash hit fills all four values; on a miss both sides are computed and stored.
        ' EvalPawnSide reads only pawn bitboards, which keeps the pawn-key cache consistent; a
        ' non-pawn term added there would be served stale.
        If Not PawnHash.Probe(pos.PawnKey, wPawnLegacyMg, wPawnLegacyEg, bPawnLegacyMg, bPawnLegacyEg) Then
            EvalPawnSide(pos, 0, wPawnLegacyMg, wPawnLegacyEg)
            EvalPawnSide(pos, 1, bPawnLegacyMg, bPawnLegacyEg)
            PawnHash.Store(pos.PawnKey, wPawnLegacyMg, wPawnLegacyEg, bPawnLegacyMg, bPawnLegacyEg)
        End If

        ' Pre-compute attack bitboards for both sides once.
        ComputeAttackData(pos)

        ' EvalSide adds into wMg and wEg, which start at zero, so the side totals hold only this
        ' call's terms.
        EvalSide(pos, 0, wMg, wEg)
        wMg += wPawnLegacyMg
        wEg += wPawnLegacyEg

        EvalSide(pos, 1, bMg, bEg)
        bMg += bPawnLegacyMg
        bEg += bPawnLegacyEg

        ' Must follow ComputeAttackData because GamePhase reads the count buffers it fills.
        Dim phase As Integer = GamePhase(pos)
        Dim mg As Integer = wMg - bMg
        Dim eg As Integer = wEg - bEg
        ' mg and eg are White minus Black before blending, so a negative score means Black is
        ' better.
        Dim score As Integer = (mg * phase + eg * (24 - phase)) \ 24

        ' Opposite-coloured bishop draw reduction
        Dim wB As ULong = pos.PieceBB(0, MgBishop)
        ' The reduction applies only when no knights, rooks or queens remain and each side has
        ' exactly one bishop.
        Dim bB As ULong = pos.PieceBB(1, MgBishop)
        If Bitboard.PopCount(pos.PieceBB(0, MgKnight)) = 0 AndAlso Bitboard.PopCount(pos.PieceBB(1, MgKnight)) = 0 AndAlso
           Bitboard.PopCount(pos.PieceBB(0, MgRook)) = 0 AndAlso Bitboard.PopCount(pos.PieceBB(1, MgRook)) = 0 AndAlso
           Bitboard.PopCount(pos.PieceBB(0, MgQueen)) = 0 AndAlso Bitboard.PopCount(pos.PieceBB(1, MgQueen)) = 0 Then
            If Bitboard.PopCount(wB) = 1 AndAlso Bitboard.PopCount(bB) = 1 Then
                Dim wsq As Integer = System.Numerics.BitOperations.TrailingZeroCount(wB)
                Dim bsq As Integer = System.Numerics.BitOperations.TrailingZeroCount(bB)
                ' Square colour is the parity of rank plus file; differing parities mean the
                ' bishops run on opposite colours.
                If ((Bitboard.RankOf(wsq) + Bitboard.FileOf(wsq)) And 1) <> ((Bitboard.RankOf(bsq) + Bitboard.FileOf(bsq)) And 1) Then
                    ' Example with the default of 75: a score of 200 becomes 200 * 75 \ 100 = 150;
                    ' the multiplication happens first, so small scores are not lost to rounding
                    ' before scaling.
                    score = score * OppositeBishopScale \ 100
                End If
            End If
        End If

        ' Endgame.Scale sees the score after the bishop reduction, so both adjustments can
        ' compound.
        score = Endgame.Scale(pos, score)

        ' Tempo is added last and does not depend on phase.
        If pos.SideToMove = 0 Then
            Return score + TempoBonus
        Else
            Return score - TempoBonus
        End If
    End Function

    ' ---------------------------------------------------------------------------
    ' Pre-computation helpers - compute attack bitboards once per side
    ' ---------------------------------------------------------------------------
    Private Sub ComputeAttackData(pos As Position)
        ' Pawn attacks
        For c As Integer = 0 To 1
            ' Pawn attacks are built by shifting the whole bitboard diagonally forward for each
            ' colour: north for White, south for Black.
            Dim pawns As ULong = pos.PieceBB(c, MgPawn)
            If c = 0 Then
                PawnAtkBB(c) = Bitboard.ShiftNorthEast(pawns) Or Bitboard.ShiftNorthWest(pawns)
            Else
                PawnAtkBB(c) = Bitboard.ShiftSouthEast(pawns) Or Bitboard.ShiftSouthWest(pawns)
            End If
            ' Per-colour attack unions are reset here, in the first pass, because the second pass
            ' only ORs into them.
            PawnCount(c) = Bitboard.PopCount(pawns)
            ' The second pass needs both colours' pawn attacks already built, which is why pawns
            ' get a separate loop first.
            KnightAtkBB(c) = 0UL : BishopAtkBB(c) = 0UL : RookAtkBB(c) = 0UL : QueenAtkBB(c) = 0UL
        Next

        Dim allPieces As ULong = pos.AllPieces
        For c As Integer = 0 To 1
            Dim oppC As Integer = 1 - c
            ' Safe squares exclude our own pieces and any square an enemy pawn attacks; squares
            ' holding enemy pieces still count as mobility.
            Dim safeMask As ULong = Not pos.PiecesBB(c) And Not PawnAtkBB(oppC)
            ' idx numbers pieces in PopLsb order; EvalSide's mobility and connected-rook loops
            ' walk the same bitboards in the same order and rely on matching indices.
            Dim idx As Integer = 0
            Dim bb As ULong

            bb = pos.PieceBB(c, MgKnight)
            While bb <> 0
                ' Each knight's attack set is stored three ways: per piece for king-zone counting,
                ' as a safe-square count for mobility, and folded into the colour-wide union.
                Dim atk As ULong = Bitboard.KnightAttacks(Bitboard.PopLsb(bb))
                KnightPieceAtk(c, idx) = atk : KnightMob(c, idx) = Bitboard.PopCount(atk And safeMask)
                KnightAtkBB(c) = KnightAtkBB(c) Or atk : idx += 1
            End While
            ' The final idx is the piece count; more than ten knights of one colour would run past
            ' the second array bound.
            KnightCount(c) = idx

            idx = 0
            bb = pos.PieceBB(c, MgBishop)
            While bb <> 0
                ' Sliding attacks use the full occupancy, so each ray stops on and includes the
                ' first piece it meets of either colour.
                Dim atk As ULong = Magic.GetBishopAttacks(Bitboard.PopLsb(bb), allPieces)
                BishopPieceAtk(c, idx) = atk : BishopMob(c, idx) = Bitboard.PopCount(atk And safeMask)
                BishopAtkBB(c) = BishopAtkBB(c) Or atk : idx += 1
            End While
            BishopCount(c) = idx

            idx = 0
            bb = pos.PieceBB(c, MgRook)
            While bb <> 0
                Dim atk As ULong = Magic.GetRookAttacks(Bitboard.PopLsb(bb), allPieces)
                RookPieceAtk(c, idx) = atk : RookMob(c, idx) = Bitboard.PopCount(atk And safeMask)
                RookAtkBB(c) = RookAtkBB(c) Or atk : idx += 1
            End While
            RookCount(c) = idx

            idx = 0
            bb = pos.PieceBB(c, MgQueen)
            While bb <> 0
                Dim sq As Integer = Bitboard.PopLsb(bb)
                ' A queen's attack set is the union of bishop and rook rays from its square; queen
                ' attacks are not folded into BishopAtkBB or RookAtkBB.
                Dim atk As ULong = (Magic.GetBishopAttacks(sq, allPieces) Or Magic.GetRookAttacks(sq, allPieces))
                QueenPieceAtk(c, idx) = atk : QueenMob(c, idx) = Bitboard.PopCount(atk And safeMask)
                QueenAtkBB(c) = QueenAtkBB(c) Or atk : idx += 1
            End While
            QueenCount(c) = idx
        Next
    End Sub

    ''' <summary>
    ''' Adds one colour's non-pawn terms into mg and eg rather than assigning them, so callers must
    ''' pass zeroed totals; it reads the buffers from ComputeAttackData and ends with ThreatScore.
    ''' </summary>
    Private Sub EvalSide(pos As Position, c As Integer, ByRef mg As Integer, ByRef eg As Integer)
        Dim opp As Integer = 1 - c
        Dim allPieces As ULong = pos.AllPieces
        Dim ourPawns As ULong = pos.PieceBB(c, MgPawn)
        Dim oppPawns As ULong = pos.PieceBB(opp, MgPawn)

        ' --- Piece-square tables ---
        For pt As Integer = 0 To 5
            ' Material is folded into the table loop; kings get only their table value.
            Dim bb As ULong = pos.PieceBB(c, pt)
            While bb <> 0
                Dim sq As Integer = Bitboard.PopLsb(bb)
                ' Both colours index the White-oriented tables, Black through the mirrored square.
                Dim sr As Integer = If(c = 0, sq, Bitboard.Mirror(sq))
                mg += MgPst(pt, sr) : eg += EgPst(pt, sr)
                ' The bishop-pair and rook-pair bonuses that follow use counts from
                ' ComputeAttackData and apply for two or more such pieces, whatever their square
                ' colours.
                If pt < 5 Then mg += MaterialMg(pt) : eg += MaterialEg(pt)
            End While
        Next

        ' --- Bishop pair ---
        If BishopCount(c) >= 2 Then mg += BishopPairMg : eg += BishopPairEg

        ' --- Rook pair ---
        If RookCount(c) >= 2 Then mg += RookPairMg : eg += RookPairEg

        ' --- Piece counts from pre-computed attack data ---
        Dim numKnights As Integer = KnightCount(c)
        ' Counts for both sides are taken because the imbalance terms compare our pieces with the
        ' opponent's.
        Dim numBishops As Integer = BishopCount(c)
        Dim numRooks As Integer = RookCount(c)
        Dim numQueens As Integer = QueenCount(c)
        Dim numPawns As Integer = PawnCount(c)
        Dim numOppKnights As Integer = KnightCount(opp)
        Dim numOppBishops As Integer = BishopCount(opp)
        Dim numOppRooks As Integer = RookCount(opp)
        Dim numOppQueens As Integer = QueenCount(opp)
        Dim numOppPawns As Integer = PawnCount(opp)

        ' === ENDGAME MATERIAL IMBALANCES ===

        ' 2 Minors vs Rook + P
        Dim ourMinors As Integer = numKnights + numBishops
        ' Each imbalance below fires only for exact counts, so for example three minors against
        ' one rook matches none of the two-minor rules.
        Dim oppMinors As Integer = numOppKnights + numOppBishops
        ' Here the opponent is the one holding the rook and at least one pawn; since EvalSide runs
        ' for both colours, the mirror rule is applied from the other side's call.
        If ourMinors = 2 AndAlso numOppRooks = 1 AndAlso numOppPawns >= 1 Then
            mg += TwoMinorsVsRookPawnMg : eg += TwoMinorsVsRookPawnEg
        End If

        ' Rook vs 2 Minors
        If numRooks = 1 AndAlso oppMinors = 2 Then
            ' The rook side gets this term; the two-minor side may also get TwoMinorsVsRookPawn in
            ' its own call when pawns are present.
            mg += RookVsTwoMinorsMg : eg += RookVsTwoMinorsEg
        End If

        ' 2 Rooks vs Queen
        If numRooks = 2 AndAlso numOppQueens = 1 Then
            ' Both rules look only at rook and queen counts; other pieces on the board do not
            ' prevent them.
            mg += TwoRooksVsQueenMg : eg += TwoRooksVsQueenEg
        End If

        ' Queen vs 2 Rooks
        If numQueens = 1 AndAlso numOppRooks = 2 Then
            ' Mirror of the rule above, scored for the queen side.
            mg += QueenVsTwoRooksMg : eg += QueenVsTwoRooksEg
        End If

        ' 3 Minors vs Queen
        If ourMinors = 3 AndAlso numOppQueens = 1 Then
            ' ourMinors counts knights and bishops together, so any mix of three minors qualifies.
            mg += ThreeMinorsVsQueenMg : eg += ThreeMinorsVsQueenEg
        End If

        ' Queen vs 3 Minors
        If numQueens = 1 AndAlso oppMinors = 3 Then
            ' Mirror of the three-minors rule, scored for the queen side.
            mg += QueenVsThreeMinorsMg : eg += QueenVsThreeMinorsEg
        End If

        ' Rook (+P) vs Bishop + Knight
        If numRooks = 1 AndAlso numOppKnights = 1 AndAlso numOppBishops = 1 AndAlso numPawns = 0 Then
            ' Requires that we have no pawns; the next rule requires at least one, so at most one
            ' of the two fires for a given side.
            mg += RookVsBishopKnightMg : eg += RookVsBishopKnightEg
        End If
        ' The opponent's pawn count is not checked in either rook-versus-bishop-and-knight rule.
        If numRooks = 1 AndAlso numPawns >= 1 AndAlso numOppKnights = 1 AndAlso numOppBishops = 1 Then
            mg += RookPawnVsBishopKnightMg : eg += RookPawnVsBishopKnightEg
        End If

        ' Rook + P vs 2 Bishops
        If numRooks = 1 AndAlso numPawns >= 1 AndAlso numOppBishops = 2 AndAlso numOppKnights = 0 Then
            ' Requires exactly two enemy bishops and no enemy knights.
            mg += RookPawnVsTwoBishopsMg : eg += RookPawnVsTwoBishopsEg
        End If

        ' === BAD BISHOP PENALTY ===
        Const LightSquares As ULong = &H55AA55AA55AA55AAUL
        ' The two masks partition the board, so each pawn counts toward exactly one of them.
        Const DarkSquares As ULong = Not LightSquares
        ' Pawns are split once; each bishop then picks one of the two counts.
        Dim ourPawnsLight As ULong = ourPawns And LightSquares
        Dim ourPawnsDark As ULong = ourPawns And DarkSquares
        ' Each bishop is penalised on its own, so two bishops can each collect a penalty from a
        ' different pawn group.
        Dim ourBishops As ULong = pos.PieceBB(c, MgBishop)
        While ourBishops <> 0
            Dim sq As Integer = Bitboard.PopLsb(ourBishops)
            ' VB evaluates the addition before And, so this is the parity of rank plus file; a
            ' nonzero parity is treated as True.
            Dim badPawns As Integer = If((sq >> 3) + (sq And 7) And 1, 1, 0)
            ' Example: a bishop on square 1 (rank 0, file 1) has parity 1 and is charged for every
            ' own pawn inside LightSquares.
            Dim badPawnCount As Integer = If(badPawns = 1, Bitboard.PopCount(ourPawnsLight), Bitboard.PopCount(ourPawnsDark))
            ' The penalty grows linearly: five matching pawns cost five times BadBishopMg.
            mg -= badPawnCount * BadBishopMg : eg -= badPawnCount * BadBishopEg
        End While

        ' --- Trapped bishop ---
        Dim trappedBishops As ULong = pos.PieceBB(c, MgBishop)
        ' A bishop on a corner-side edge square of its seventh rank counts as trapped only when
        ' both diagonal squares leading back out are occupied.
        While trappedBishops <> 0
            Dim sq As Integer = Bitboard.PopLsb(trappedBishops)
            Dim bRank As Integer = Bitboard.RankOf(sq)
            Dim bFile As Integer = Bitboard.FileOf(sq)
            Dim trapped As Boolean = False
            Dim blockSq1 As Integer = -1
            Dim blockSq2 As Integer = -1
            ' For White on square 8 (rank 1, file 0) the two escape squares are 17 (rank 2, file
            ' 1) and 1 (rank 0, file 1); for square 15 they are 22 and 6.
            If c = 0 AndAlso bRank = 1 AndAlso (bFile = 0 OrElse bFile = 7) Then
                trapped = True
                If bFile = 0 Then
                    blockSq1 = sq + 9 : blockSq2 = sq - 7
                Else
                    ' On file 7 the offsets swap to +7 and -9, which keep the escape squares on
                    ' file 6.
                    blockSq1 = sq + 7 : blockSq2 = sq - 9
                End If
            ElseIf c = 1 AndAlso bRank = 6 AndAlso (bFile = 0 OrElse bFile = 7) Then
                trapped = True
                If bFile = 0 Then
                    ' Black mirrors the pattern on rank 6: from square 48 the escape squares are
                    ' 41 and 57.
                    blockSq1 = sq - 7 : blockSq2 = sq + 9
                Else
                    blockSq1 = sq - 9 : blockSq2 = sq + 7
                End If
            End If
            ' Blockers of either colour count. blockSq1 and blockSq2 are read only when trapped is
            ' True, so the -1 defaults are never turned into bits.
            If trapped AndAlso (pos.AllPieces And Bitboard.Bit(blockSq1)) <> 0 AndAlso (pos.AllPieces And Bitboard.Bit(blockSq2)) <> 0 Then
                mg -= TrappedBishopMg : eg -= TrappedBishopEg
            End If
        End While

        ' --- Trapped rook (boxed in by its own king) ---
        Dim trappedRooks As ULong = pos.PieceBB(c, MgRook)
        ' Only back-rank rooks are tested, against our own king.
        While trappedRooks <> 0
            Dim sq As Integer = Bitboard.PopLsb(trappedRooks)
            Dim rr As Integer = Bitboard.RankOf(sq)
            Dim rf As Integer = Bitboard.FileOf(sq)
            Dim backRank As Integer = If(c = 0, 0, 7)
            If rr = backRank Then
                ' pos(c) is read here as the square of side c's king, the same way king squares
                ' are obtained throughout this file.
                Dim ksq As Integer = pos(c)
                Dim kingOnBackRank As Boolean = Bitboard.RankOf(ksq) = backRank
                ' Only a rook on a higher file than the king is considered; a rook on the
                ' lower-file side is never penalised by this rule.
                Dim rookOutside As Boolean = rf > Bitboard.FileOf(ksq)
                ' An own pawn on the rook's file, on the two ranks just ahead of the back rank, is
                ' needed to count the rook as boxed in.
                Dim pawnsInFront As ULong = ourPawns And Bitboard.FileMask(rf) And If(c = 0, Bitboard.RankMask(1) Or Bitboard.RankMask(2), Bitboard.RankMask(5) Or Bitboard.RankMask(6))
                If kingOnBackRank AndAlso rookOutside AndAlso pawnsInFront <> 0 Then
                    mg -= TrappedRookMg : eg -= TrappedRookEg
                End If
            End If
        End While

        ' --- Mobility ---
        Dim mobIdx As Integer = 0
        ' The bitboard walk here only counts pieces in the same order ComputeAttackData used, so
        ' mobIdx lines up with the stored mobility.
        Dim mobBB As ULong = pos.PieceBB(c, MgKnight)
        While mobBB <> 0
            Bitboard.PopLsb(mobBB)
            ' Mobility values index the tables directly: the tables must be long enough for 8
            ' knight, 13 bishop, 14 rook and 27 queen squares.
            mg += KnightMobMg(KnightMob(c, mobIdx)) : eg += KnightMobEg(KnightMob(c, mobIdx))
            mobIdx += 1
        End While
        mobIdx = 0
        mobBB = pos.PieceBB(c, MgBishop)
        While mobBB <> 0
            Bitboard.PopLsb(mobBB)
            mg += BishopMobMg(BishopMob(c, mobIdx)) : eg += BishopMobEg(BishopMob(c, mobIdx))
            mobIdx += 1
        End While
        mobIdx = 0
        mobBB = pos.PieceBB(c, MgRook)
        While mobBB <> 0
            Bitboard.PopLsb(mobBB)
            mg += RookMobMg(RookMob(c, mobIdx)) : eg += RookMobEg(RookMob(c, mobIdx))
            mobIdx += 1
        End While
        mobIdx = 0
        mobBB = pos.PieceBB(c, MgQueen)
        While mobBB <> 0
            Bitboard.PopLsb(mobBB)
            mg += QueenMobMg(QueenMob(c, mobIdx)) : eg += QueenMobEg(QueenMob(c, mobIdx))
            mobIdx += 1
        End While

        ' --- Weak enemy squares controlled by our pieces ---
        Dim enemyZone As ULong
        ' White's target zone is the three ranks from 4 to 6, Black's the three ranks from 1 to 3,
        ' before the file mask below trims it.
        If c = 0 Then
            enemyZone = Bitboard.RankMask(4) Or Bitboard.RankMask(5) Or Bitboard.RankMask(6)
        Else
            enemyZone = Bitboard.RankMask(1) Or Bitboard.RankMask(2) Or Bitboard.RankMask(3)
        End If
        ' The zone is masked by a fixed constant before testing.
        enemyZone = enemyZone And &H7E7E7E7E7E7E7E7EUL
        ' Our king's attacks are not part of this union, so squares only the king covers earn
        ' nothing.
        Dim ourAttacks As ULong = PawnAtkBB(c) Or KnightAtkBB(c) Or BishopAtkBB(c) Or RookAtkBB(c) Or QueenAtkBB(c)
        Dim weakSquares As ULong = 0UL
        Dim zone As ULong = enemyZone
        ' A zone square is weak when no enemy pawn stands where it could still come to cover it,
        ' as defined by PawnDefendable for the enemy colour.
        While zone <> 0
            Dim sq As Integer = Bitboard.PopLsb(zone)
            If (oppPawns And PawnDefendable(opp, sq)) = 0 Then weakSquares = weakSquares Or Bitboard.Bit(sq)
        End While
        ' The bonus is middlegame-only and counts each weak square once, however many of our
        ' pieces attack it.
        mg += Bitboard.PopCount(weakSquares And ourAttacks) * WeakSquareBonus

        ' --- King safety (attack units on the king zone) ---
        Dim ourKingSq As Integer = pos(c)
        ' The king zone is the king's square plus its up to eight neighbours.
        Dim kingZone As ULong = Bitboard.KingAttacks(ourKingSq) Or Bitboard.Bit(ourKingSq)
        ' Attack units index KingSafetyTable; attackerCount counts enemy pieces, not pawns, that
        ' reach the zone.
        Dim attackUnits As Integer = 0
        Dim attackerCount As Integer = 0
        ' If no enemy attack of any kind touches the zone, units stay at zero and the per-piece
        ' loops are skipped.
        If ((PawnAtkBB(opp) Or KnightAtkBB(opp) Or BishopAtkBB(opp) Or RookAtkBB(opp) Or QueenAtkBB(opp)) And kingZone) <> 0 Then
            Dim zoneAttacked As ULong = PawnAtkBB(opp) And kingZone
            ' Pawn attacks on the zone add at most 2 units however many zone squares they hit.
            attackUnits += Math.Min(2, Bitboard.PopCount(zoneAttacked))
            ' Knights and bishops add 2 units each, rooks 3 and queens 5, once per piece that hits
            ' at least one zone square.
            For i As Integer = 0 To KnightCount(opp) - 1
                Dim atk As ULong = KnightPieceAtk(opp, i)
                zoneAttacked = zoneAttacked Or (atk And kingZone)
                If (atk And kingZone) <> 0 Then attackUnits += 2 : attackerCount += 1
            Next
            For i As Integer = 0 To BishopCount(opp) - 1
                Dim atk As ULong = BishopPieceAtk(opp, i)
                zoneAttacked = zoneAttacked Or (atk And kingZone)
                If (atk And kingZone) <> 0 Then attackUnits += 2 : attackerCount += 1
            Next
            For i As Integer = 0 To RookCount(opp) - 1
                Dim atk As ULong = RookPieceAtk(opp, i)
                zoneAttacked = zoneAttacked Or (atk And kingZone)
                If (atk And kingZone) <> 0 Then attackUnits += 3 : attackerCount += 1
            Next
            For i As Integer = 0 To QueenCount(opp) - 1
                Dim atk As ULong = QueenPieceAtk(opp, i)
                zoneAttacked = zoneAttacked Or (atk And kingZone)
                If (atk And kingZone) <> 0 Then attackUnits += 5 : attackerCount += 1
            Next
            ' One more unit per attacked zone square that our pawns do not cover. Example: a queen
            ' and a knight hit the zone (5 + 2) on three squares none of our pawns defend, giving
            ' 10 units.
            attackUnits += Bitboard.PopCount(zoneAttacked And Not PawnAtkBB(c))
        End If
        ' Without an enemy queen, a single attacking piece is ignored and the units are discarded,
        ' including the pawn and square units.
        If QueenCount(opp) = 0 AndAlso attackerCount < 2 Then attackUnits = 0
        ' The clamp keeps the index inside a table of 32 entries.
        If attackUnits > 31 Then attackUnits = 31
        ' King safety is middlegame-only; the endgame total is untouched.
        mg -= KingSafetyTable(attackUnits)

        ' --- Pawn shelter (best of current square and available castling squares) ---
        Dim kFile As Integer = Bitboard.FileOf(ourKingSq)
        ' Castling targets are squares 6 and 2 for White and 62 and 58 for Black, two files either
        ' side of the start squares 4 and 60.
        Dim kRank As Integer = Bitboard.RankOf(ourKingSq)
        Dim kingStartSq As Integer = If(c = 0, 4, 60)
        Dim kingSideRight As Castling = If(c = 0, Castling.WhiteKingSide, Castling.BlackKingSide)
        Dim queenSideRight As Castling = If(c = 0, Castling.WhiteQueenSide, Castling.BlackQueenSide)
        Dim bothRights As Castling = kingSideRight Or queenSideRight
        ' The shelter score is the best of the king's current square and each castling target
        ' still allowed, so an uncastled king is judged by where it can go.
        Dim shelter As Integer = ShelterScore(c, ourPawns, ourKingSq)
        ' CastlingRights is tested as a bit set; each right is checked on its own.
        If (pos.CastlingRights And CInt(kingSideRight)) <> 0 Then
            shelter = Math.Max(shelter, ShelterScore(c, ourPawns, If(c = 0, 6, 62)))
        End If
        If (pos.CastlingRights And CInt(queenSideRight)) <> 0 Then
            shelter = Math.Max(shelter, ShelterScore(c, ourPawns, If(c = 0, 2, 58)))
        End If
        ' Shelter is middlegame-only.
        mg += shelter

        ' --- Open / semi-open file in front of the king ---
        Dim kingFileMask As ULong = Bitboard.FileMask(kFile)
        ' Only pawns strictly ahead of the king on its own file are looked at, upward for White
        ' and downward for Black.
        Dim kingFront As ULong = If(c = 0, Bitboard.RanksAbove(kRank), Bitboard.RanksBelow(kRank))
        ' No own pawn ahead: an enemy pawn on that stretch makes it semi-open, otherwise it is
        ' treated as fully open.
        If (ourPawns And kingFileMask And kingFront) = 0 Then
            If (oppPawns And kingFileMask And kingFront) <> 0 Then
                mg -= KingSemiOpenFileMg
            Else
                mg -= KingOpenFileMg
            End If
        End If

        ' --- Castling rights lost with the king still on its start square ---
        If ourKingSq = kingStartSq AndAlso (pos.CastlingRights And CInt(bothRights)) = 0 Then
            ' Applies only while the king still stands on its start square with both castling
            ' rights gone; a king that has moved is not charged here.
            mg -= CastlingRightsLostMg
        End If

        ' --- Enemy queens and rooks close to our king ---
        Dim oppQueensBB As ULong = pos.PieceBB(opp, MgQueen)
        ' Each enemy queen or rook within Chebyshev distance 3 costs (4 - d) times the weight: 3x
        ' when adjacent, 1x at distance 3.
        While oppQueensBB <> 0
            Dim d As Integer = ChebyshevDistance(Bitboard.PopLsb(oppQueensBB), ourKingSq)
            If d < 4 Then mg -= (4 - d) * QueenProximityMg
        End While
        ' Rook proximity uses its own weight, separate from the enemy-king rook tropism in
        ' ThreatScore.
        Dim oppRooksBB As ULong = pos.PieceBB(opp, MgRook)
        While oppRooksBB <> 0
            Dim d As Integer = ChebyshevDistance(Bitboard.PopLsb(oppRooksBB), ourKingSq)
            If d < 4 Then mg -= (4 - d) * RookTropismToOurKingMg
        End While

        ' --- Pawn storm against a flank king ---
        If kFile <= 2 OrElse kFile >= 5 Then
            ' The storm check runs only for a king on files 0 to 2 or 5 to 7; a king on files 3 or
            ' 4 gets no storm penalty.
            Dim stepBack As Integer = If(c = 0, -8, 8)
            Dim storm As Integer = 0
            For df As Integer = -1 To 1
                Dim f As Integer = kFile + df
                If f >= 0 AndAlso f <= 7 Then
                    Dim stormPawns As ULong = oppPawns And Bitboard.FileMask(f)
                    While stormPawns <> 0
                        Dim psq As Integer = Bitboard.PopLsb(stormPawns)
                        ' dist is how many ranks the enemy pawn stands in front of our king; only
                        ' pawns 2 to 4 ranks ahead are scored.
                        Dim dist As Integer = If(c = 0, Bitboard.RankOf(psq) - kRank, kRank - Bitboard.RankOf(psq))
                        If dist >= 2 AndAlso dist <= 4 Then
                            ' stepBack points from the enemy pawn toward our side, so this checks
                            ' whether the square the pawn would advance onto is occupied.
                            Dim blocked As Boolean = (Bitboard.Bit(psq + stepBack) And pos.AllPieces) <> 0
                            ' Row is the file offset (0 for the king's file, 1 for a neighbour)
                            ' and column is 4 - dist; example: neighbour file, dist 2 gives index
                            ' 5, read as table cell (1, 2).
                            Dim stormIdx As Integer = Math.Abs(df) * 3 + (4 - dist)
                            storm += If(blocked, BlockedStormMg(stormIdx \ 3, stormIdx Mod 3), StormMg(stormIdx \ 3, stormIdx Mod 3))
                        End If
                    End While
                End If
            Next
            ' The opponent's king file is read only when some storm penalty exists.
            If storm <> 0 Then
                ' Opposite-side castling makes storms more dangerous
                Dim oppKingFile As Integer = Bitboard.FileOf(pos(opp))
                ' When the two kings stand on opposite flanks the storm penalty is doubled.
                If (kFile >= 5 AndAlso oppKingFile <= 2) OrElse (kFile <= 2 AndAlso oppKingFile >= 5) Then
                    storm *= 2
                End If
                mg -= storm
            End If
        End If

        ' --- Outposts ---
        Dim outposts As ULong = pos.PieceBB(c, MgKnight)
        ' Knights and bishops use the same outpost test with separate bonuses.
        While outposts <> 0
            Dim sq As Integer = Bitboard.PopLsb(outposts)
            ' IsOutpost checks only current pawn attacks, not whether an enemy pawn could later
            ' advance to attack the square.
            If IsOutpost(pos, c, sq) Then mg += OutpostKnightMg : eg += OutpostKnightEg
        End While
        outposts = pos.PieceBB(c, MgBishop)
        While outposts <> 0
            Dim sq As Integer = Bitboard.PopLsb(outposts)
            If IsOutpost(pos, c, sq) Then mg += OutpostBishopMg : eg += OutpostBishopEg
        End While

        ' --- Knights like closed centres, bishops open ones ---
        Dim centralPawns As Integer = Bitboard.PopCount((pos.PieceBB(0, MgPawn) Or pos.PieceBB(1, MgPawn)) And
                                                        (Bitboard.FileMask(2) Or Bitboard.FileMask(3) Or Bitboard.FileMask(4) Or Bitboard.FileMask(5)))
        ' centralPawns counts pawns of both colours on files 2 to 5, so it can reach 16.
        Dim closedBB As ULong = pos.PieceBB(c, MgKnight)
        While closedBB <> 0
            Bitboard.PopLsb(closedBB)
            mg += centralPawns * KnightClosedMg : eg += centralPawns * KnightClosedEg
        End While
        ' Each bishop's factor is 8 minus the count, which turns negative once more than eight
        ' central pawns remain.
        closedBB = pos.PieceBB(c, MgBishop)
        While closedBB <> 0
            Bitboard.PopLsb(closedBB)
            mg += (8 - centralPawns) * BishopOpenMg : eg += (8 - centralPawns) * BishopOpenEg
        End While

        ' --- Passed pawns of both sides ---
        Dim ourPassed As ULong = 0UL
        ' ourPassed and oppPassed are only read by the rook loop below; EvalPawnSide scores passed
        ' pawns separately.
        Dim scan As ULong = ourPawns
        While scan <> 0
            Dim sq As Integer = Bitboard.PopLsb(scan)
            ' A pawn is passed when no enemy pawn stands in its PassedPawnMask.
            If (oppPawns And Bitboard.PassedPawnMask(c, sq)) = 0 Then ourPassed = ourPassed Or Bitboard.Bit(sq)
        End While
        ' Enemy passed pawns use the opponent's colour for the mask and our pawns as blockers.
        Dim oppPassed As ULong = 0UL
        scan = oppPawns
        While scan <> 0
            Dim sq As Integer = Bitboard.PopLsb(scan)
            If (ourPawns And Bitboard.PassedPawnMask(opp, sq)) = 0 Then oppPassed = oppPassed Or Bitboard.Bit(sq)
        End While

        ' --- Rook on open / semi-open / 7th ---
        Dim pieces As ULong = pos.PieceBB(c, MgRook)
        ' Each rook is scored for file type, passed-pawn placement and seventh rank independently.
        While pieces <> 0
            Dim sq As Integer = Bitboard.PopLsb(pieces)
            Dim f As Integer = Bitboard.FileOf(sq) : Dim r As Integer = Bitboard.RankOf(sq)
            Dim fm As ULong = Bitboard.FileMask(f)
            Dim hasOurPawn As Boolean = (ourPawns And fm) <> 0
            Dim hasOppPawn As Boolean = (oppPawns And fm) <> 0
            ' A file with no pawns at all is open; with only enemy pawns it is semi-open; a file
            ' with our own pawn earns nothing.
            If Not hasOurPawn AndAlso Not hasOppPawn Then
                mg += RookOpenMg : eg += RookOpenEg
            ElseIf Not hasOurPawn Then
                mg += RookSemiMg : eg += RookSemiEg
            End If

            ' At most one behind-own-passed bonus per rook, however many passed pawns share its
            ' file.
            Dim ourPassedOnFile As ULong = ourPassed And fm

            Dim temp As ULong = ourPassedOnFile
            While temp <> 0
                Dim pawnSq As Integer = Bitboard.PopLsb(temp)
                Dim pawnR As Integer = Bitboard.RankOf(pawnSq)
                ' For White a lower rank than our passed pawn means the rook is behind it; for
                ' Black a higher rank.
                If (c = 0 AndAlso r < pawnR) OrElse (c = 1 AndAlso r > pawnR) Then
                    mg += RookBehindOwnPassedMg : eg += RookBehindOwnPassedEg : Exit While
                End If
            End While

            Dim oppPassedOnFile As ULong = oppPassed And fm

            ' The same rank comparison against an enemy passed pawn places the rook on the square
            ' path that pawn must still travel.
            temp = oppPassedOnFile
            While temp <> 0
                Dim pawnSq As Integer = Bitboard.PopLsb(temp)
                Dim pawnR As Integer = Bitboard.RankOf(pawnSq)

                If (c = 0 AndAlso r < pawnR) OrElse (c = 1 AndAlso r > pawnR) Then
                    mg += RookInFrontOfEnemyPassedMg : eg += RookInFrontOfEnemyPassedEg : Exit While
                End If
            End While

            ' The seventh rank is rank 6 for White and rank 1 for Black.
            If c = 0 Then
                If r = 6 Then mg += RookSeventhMg : eg += RookSeventhEg
            Else
                If r = 1 Then mg += RookSeventhMg : eg += RookSeventhEg
            End If
        End While

        ' --- Connected rooks (file or rank, unobstructed) ---
        Dim ourRooks As ULong = pos.PieceBB(c, MgRook)
        ' A rook counts as connected when its stored attack set contains another of our rooks,
        ' which requires no piece between them.
        If ourRooks <> 0 Then
            Dim connected As Integer = 0
            Dim anyOn7th As Boolean = False
            Dim rtemp As ULong = ourRooks
            Dim ri As Integer = 0
            While rtemp <> 0
                Dim sq As Integer = Bitboard.PopLsb(rtemp)
                ' ri follows the same PopLsb order as ComputeAttackData, so RookPieceAtk(c, ri)
                ' belongs to the rook on sq.
                If (RookPieceAtk(c, ri) And ourRooks) <> 0 Then
                    connected += 1
                    Dim rr As Integer = Bitboard.RankOf(sq)
                    If (c = 0 AndAlso rr = 6) OrElse (c = 1 AndAlso rr = 1) Then anyOn7th = True
                End If
                ri += 1
            End While
            ' Two rooks that see each other give connected = 2 and one pair; three in a line give
            ' 3, still one pair after integer division.
            Dim pairs As Integer = connected \ 2
            If pairs > 0 Then
                mg += pairs * ConRookMg : eg += pairs * ConRookEg
                If anyOn7th Then mg += ConRook7Mg : eg += ConRook7Eg
            End If
        End If

        ' --- Blocked pawns ---
        pieces = ourPawns
        ' A pawn is blocked when any piece, of either colour, stands on the square directly ahead
        ' of it.
        While pieces <> 0
            Dim sq As Integer = Bitboard.PopLsb(pieces)
            ' White pawns advance by +8 and Black by -8 on this square numbering.
            Dim front As Integer = If(c = 0, sq + 8, sq - 8)
            If (Bitboard.Bit(front) And allPieces) <> 0 Then mg -= BlockedMg : eg -= BlockedEg
        End While

        ' --- Outside passed pawns ---
        Dim kingSq As Integer = pos(opp)
        ' Outside passed pawns are measured against the enemy king's file only.
        pieces = ourPawns
        While pieces <> 0
            Dim sq As Integer = Bitboard.PopLsb(pieces)
            ' Example: a passed pawn on file 0 with the enemy king on file 4 is 4 files away and
            ' qualifies; file 2 against file 4 does not.
            If (oppPawns And Bitboard.PassedPawnMask(c, sq)) = 0 AndAlso
               Math.Abs(Bitboard.FileOf(sq) - Bitboard.FileOf(kingSq)) >= 3 Then
                mg += OutsidePassedMg : eg += OutsidePassedEg
            End If
        End While

        ' --- Threat ---
        Dim mgThreat As Integer = 0
        Dim egThreat As Integer = 0
        ' ThreatScore writes both phases through its ByRef arguments; its return value is not used
        ' here.
        ThreatScore(pos, c, mgThreat, egThreat)
        mg += mgThreat : eg += egThreat

    End Sub

    ''' <summary>
    ''' Pawn-structure terms for one colour, computed only from the two pawn bitboards so Evaluate
    ''' can cache them by pawn key. Like EvalSide it adds into mg and eg.
    ''' </summary>
    Private Sub EvalPawnSide(pos As Position, c As Integer, ByRef mg As Integer, ByRef eg As Integer)
        Dim opp As Integer = 1 - c
        Dim ourPawns As ULong = pos.PieceBB(c, MgPawn)
        Dim oppPawns As ULong = pos.PieceBB(opp, MgPawn)

        ' --- Pawn island count ---
        Dim ourPawnFiles As Integer = 0
        ' inIsland tracks whether the previous file had one of our pawns, so each run of
        ' consecutive pawn files counts as one island.
        Dim inIsland As Boolean = False
        For f As Integer = 0 To 7
            If (ourPawns And Bitboard.FileMask(f)) <> 0 Then
                ' A new island starts only on a pawn file that follows an empty file or file 0.
                If Not inIsland Then ourPawnFiles += 1 : inIsland = True Else inIsland = True
            Else
                inIsland = False
            End If
        Next
        ' One island is free; example: pawns on files 0, 1, 4, 6 and 7 form three islands and cost
        ' twice the penalty.
        If ourPawnFiles > 1 Then mg -= PawnIslandsMg * (ourPawnFiles - 1) : eg -= PawnIslandsEg * (ourPawnFiles - 1)

        ' --- Pawn structure ---
        Dim pieces As ULong = ourPawns
        ' Every term below is applied per pawn, so shared conditions count once for each pawn
        ' involved.
        While pieces <> 0
            Dim sq As Integer = Bitboard.PopLsb(pieces)
            Dim f As Integer = Bitboard.FileOf(sq) : Dim r As Integer = Bitboard.RankOf(sq)
            Dim ownStep As Integer = If(c = 0, 8, -8)

            ' Every pawn on a file with two or more of ours is penalised, so a doubled pair pays
            ' the penalty twice.
            If Bitboard.PopCount(ourPawns And Bitboard.FileMask(f)) > 1 Then mg -= DoubledMg : eg -= DoubledEg
            ' Isolated means no own pawn anywhere on either neighbouring file.
            If (ourPawns And Bitboard.AdjacentFiles(f)) = 0UL Then mg -= IsolatedMg : eg -= IsolatedEg
            ' The support area is the pawn's own rank plus the rank behind it in its direction of
            ' travel; on an edge rank only the pawn's own rank is used.
            Dim rankAreaInline As ULong = If(c = 0, Bitboard.RankMask(r) Or If(r > 0, Bitboard.RankMask(r - 1), 0UL), Bitboard.RankMask(r) Or If(r < 7, Bitboard.RankMask(r + 1), 0UL))
            ' A neighbour on either of those ranks counts as support, so pawns standing side by
            ' side get both this and the duo bonus.
            Dim hasSupporter As Boolean = (ourPawns And Bitboard.AdjacentFiles(f) And rankAreaInline) <> 0
            If hasSupporter Then mg += ConnectedMg : eg += ConnectedEg
            If (ourPawns And Bitboard.AdjacentFiles(f) And Bitboard.RankMask(r)) <> 0 Then mg += DuoMg : eg += DuoEg

            ' The square ahead must be on the board and not on the last rank before the backward
            ' test runs.
            Dim front As Integer = sq + ownStep
            If front >= 0 AndAlso front < 64 Then
                If Bitboard.RankOf(front) <> If(c = 0, 7, 0) Then
                    ' PawnAttacks(c, front) lists the squares an own pawn on front would attack;
                    ' an enemy pawn on one of them attacks front, so the pawn cannot advance
                    ' safely while it has no support.
                    If (Bitboard.PawnAttacks(c, front) And oppPawns) <> 0 AndAlso Not hasSupporter Then
                        mg -= BackwardMg : eg -= BackwardEg
                        ' An extra penalty is added when this is the only own pawn on its file.
                        If Bitboard.PopCount(ourPawns And Bitboard.FileMask(f)) = 1 Then mg -= BackwardSemiMg : eg -= BackwardSemiEg
                    End If
                End If
            End If

            ' rankPST is the rank counted from the pawn's own side, 0 to 7, so PassedMg and
            ' PassedEg need eight entries.
            Dim rankPST As Integer = If(c = 0, r, 7 - r)
            ' A passed pawn takes the rank bonus and, if an own pawn stands diagonally behind it,
            ' the protected bonus.
            If (oppPawns And Bitboard.PassedPawnMask(c, sq)) = 0 Then
                mg += PassedMg(rankPST) : eg += PassedEg(rankPST)
                ' PawnAttacks(opp, sq) lists the squares from which an own pawn would defend sq.
                If (Bitboard.PawnAttacks(opp, sq) And ourPawns) <> 0 Then mg += ProtectedPassedMg : eg += ProtectedPassedEg
            ElseIf (oppPawns And Bitboard.FileMask(f) And Bitboard.PassedPawnMask(c, sq)) = 0 Then
                mg += CandidatePassedMg : eg += CandidatePassedEg
            End If

            ' opp Xor 1 equals c and c Xor 1 equals opp: the first test finds an enemy pawn
            ' attacking this pawn, the second finds an own pawn defending it; attacked and
            ' undefended costs the hanging penalty.
            If (Bitboard.PawnAttacks(opp Xor 1, sq) And oppPawns) <> 0 AndAlso (Bitboard.PawnAttacks(c Xor 1, sq) And ourPawns) = 0 Then
                mg -= HangingMg : eg -= HangingEg
            End If
        End While
    End Sub

    ''' <summary>
    ''' A square is an outpost for colour c when it lies on the allowed ranks, an own pawn defends
    ''' it and no enemy pawn attacks it at present.
    ''' </summary>
    Private Function IsOutpost(pos As Position, c As Integer, sq As Integer) As Boolean
        Dim r As Integer = Bitboard.RankOf(sq)
        If c = 0 Then
            ' White outposts are ranks 3 to 5.
            If r < 3 OrElse r > 5 Then Return False
            ' PawnAttacks(1, sq) gives the diagonally lower squares, where a White pawn would
            ' stand to defend sq.
            If (Bitboard.PawnAttacks(1, sq) And pos.PieceBB(c, MgPawn)) = 0 Then Return False
            ' PawnAttacks(0, sq) gives the diagonally upper squares, where a Black pawn would
            ' stand to attack sq.
            If (Bitboard.PawnAttacks(0, sq) And pos.PieceBB(c Xor 1, MgPawn)) <> 0 Then Return False
        Else
            ' Black outposts are ranks 2 to 4; the pawn tests swap colours accordingly.
            If r > 4 OrElse r < 2 Then Return False
            If (Bitboard.PawnAttacks(0, sq) And pos.PieceBB(c, MgPawn)) = 0 Then Return False
            If (Bitboard.PawnAttacks(1, sq) And pos.PieceBB(c Xor 1, MgPawn)) <> 0 Then Return False
        End If
        Return True
    End Function

    ' --- Threats, hanging pieces, safe checks and tropism for side c ---
    Private Function ThreatScore(pos As Position, c As Integer, ByRef mgScore As Integer, ByRef egScore As Integer) As Integer
        ' Scores threats against side c's pieces, c's safe checks and tropism against the enemy
        ' king. Results go out through mgScore and egScore; the return value repeats the
        ' middlegame part.
        Dim opp As Integer = 1 - c
        Dim allPieces As ULong = pos.AllPieces
        Dim oppPawns As ULong = pos.PieceBB(opp, MgPawn)

        Dim oppKingSq As Integer = pos(opp)
        Dim mgScore1 As Integer = 0
        Dim egScore1 As Integer = 0

        Dim ourKnights As ULong = pos.PieceBB(c, MgKnight)
        Dim ourBishops As ULong = pos.PieceBB(c, MgBishop)
        Dim ourRooks As ULong = pos.PieceBB(c, MgRook)
        Dim ourQueens As ULong = pos.PieceBB(c, MgQueen)

        Dim ourMinors As ULong = ourKnights Or ourBishops
        Dim ourNonPawns As ULong = ourMinors Or ourRooks Or ourQueens

        ' With no knights, bishops, rooks or queens every term below would be zero, so zeros are
        ' returned at once.
        If ourNonPawns = 0 Then
            mgScore = 0
            egScore = 0
            Return 0
        End If

        ' Use pre-computed attacks from ComputeAttackData
        Dim oppPawnAtk As ULong = PawnAtkBB(opp)
        ' Attack unions are read from ComputeAttackData, so this function is valid only inside
        ' Evaluate after that call.
        Dim oppKnightAtk As ULong = KnightAtkBB(opp)
        Dim oppBishopAtk As ULong = BishopAtkBB(opp)
        Dim oppRookAtk As ULong = RookAtkBB(opp)
        Dim oppQueenAtk As ULong = QueenAtkBB(opp)
        ' The enemy king's own attacks are included, so a piece that only the king attacks still
        ' counts for the hanging test.
        Dim oppKingAtk As ULong = Bitboard.KingAttacks(oppKingSq)
        Dim oppAllAtk As ULong = oppPawnAtk Or oppKnightAtk Or oppBishopAtk Or
                                 oppRookAtk Or oppQueenAtk Or oppKingAtk

        ' Early exit: skip all threat-score logic when nothing relevant is attacked.
        If (ourNonPawns And oppAllAtk) = 0 Then
            ' The early exit is taken only when none of our pieces is attacked, none of our
            ' attacks reach a checking square, and none of our pieces is within distance 3 of the
            ' enemy king; every later term would then be zero, so the shortcut returns the same
            ' zeros as the full path.
            Dim ourKAtk2 As ULong = KnightAtkBB(c)
            Dim ourBAtk2 As ULong = BishopAtkBB(c)
            Dim ourRAtk2 As ULong = RookAtkBB(c)
            Dim ourQAtk2 As ULong = QueenAtkBB(c)
            Dim myBishopAtk2 As ULong = Magic.GetBishopAttacks(oppKingSq, allPieces)
            Dim myRookAtk2 As ULong = Magic.GetRookAttacks(oppKingSq, allPieces)
            ' These are the same intersections the safe-check loops below use.
            If (ourKAtk2 And Bitboard.KnightAttacks(oppKingSq)) = 0 AndAlso
               (ourBAtk2 And myBishopAtk2) = 0 AndAlso
               (ourRAtk2 And myRookAtk2) = 0 AndAlso
               (ourQAtk2 And (myBishopAtk2 Or myRookAtk2)) = 0 Then
                ' No near-king safe-check squares either. Check if any of our minor
                ' pieces, rooks or queens are within king tropism distance - if not, skip everything.
                Dim nearPieces As ULong = ourNonPawns
                ' The loop stops at the first piece found within range.
                Dim anyNearKT As Boolean = False
                While nearPieces <> 0 AndAlso Not anyNearKT
                    If ChebyshevDistance(Bitboard.PopLsb(nearPieces), oppKingSq) < 4 Then
                        anyNearKT = True
                    End If
                End While
                If Not anyNearKT Then
                    mgScore = 0 : egScore = 0 : Return 0
                End If
            End If
        End If

        ' --- Our pieces attacked by weaker pieces ---
        mgScore1 -= Bitboard.PopCount(ourMinors And oppPawnAtk) * ThreatByPawnMinorMg
        ' Each term counts our pieces of a type standing on squares the weaker enemy attackers
        ' cover; a piece attacked by several such attackers is still counted once per term.
        egScore1 -= Bitboard.PopCount(ourMinors And oppPawnAtk) * ThreatByPawnMinorEg
        mgScore1 -= Bitboard.PopCount(ourRooks And oppPawnAtk) * ThreatByPawnRookMg
        egScore1 -= Bitboard.PopCount(ourRooks And oppPawnAtk) * ThreatByPawnRookEg
        mgScore1 -= Bitboard.PopCount(ourQueens And oppPawnAtk) * ThreatByPawnQueenMg
        egScore1 -= Bitboard.PopCount(ourQueens And oppPawnAtk) * ThreatByPawnQueenEg

        ' Knight and bishop attacks are merged, so a rook hit by both counts once.
        Dim oppMinorsAttack As ULong = oppKnightAtk Or oppBishopAtk
        mgScore1 -= Bitboard.PopCount(ourRooks And oppMinorsAttack) * ThreatByMinorRookMg
        egScore1 -= Bitboard.PopCount(ourRooks And oppMinorsAttack) * ThreatByMinorRookEg
        mgScore1 -= Bitboard.PopCount(ourQueens And oppMinorsAttack) * ThreatByMinorQueenMg
        egScore1 -= Bitboard.PopCount(ourQueens And oppMinorsAttack) * ThreatByMinorQueenEg
        ' Only rook attacks on our queens are charged here; an enemy queen attacking our queen
        ' adds no term.
        mgScore1 -= Bitboard.PopCount(ourQueens And oppRookAtk) * ThreatByRookQueenMg
        egScore1 -= Bitboard.PopCount(ourQueens And oppRookAtk) * ThreatByRookQueenEg

        ' --- Hanging pieces (attacked and completely undefended) ---
        Dim safeTargets As ULong = oppAllAtk
        ' Candidates are our non-pawn, non-king pieces on any square the enemy attacks.
        Dim hanging As ULong = pos.PiecesBB(c) And Not pos.PieceBB(c, MgPawn) _
                           And Not pos.PieceBB(c, MgKing) And safeTargets
        While hanging <> 0
            Dim sq As Integer = Bitboard.PopLsb(hanging)
            ' A candidate is hanging only when AttacksTo reports no attacker from side c on its
            ' square, that is, no defender at all.
            If pos.AttacksTo(sq, allPieces, c) = 0 Then
                ' Type codes 1 and 2 are knight and bishop, 3 rook, 4 queen, matching the piece
                ' index constants.
                Select Case PieceCodes.PieceTypeOf(pos.Mailbox(sq))
                    Case 1, 2
                        mgScore1 -= HangingMinorMg : egScore1 -= HangingMinorEg
                    Case 3
                        mgScore1 -= HangingRookMg : egScore1 -= HangingRookEg
                    Case 4
                        mgScore1 -= HangingQueenMg : egScore1 -= HangingQueenEg
                End Select
            End If
        End While

        ' --- Safe checks ---
        Dim kingBishopRays As ULong = Magic.GetBishopAttacks(oppKingSq, allPieces)
        ' Rays cast from the enemy king's square give the squares from which a bishop, rook or
        ' queen would give check.
        Dim kingRookRays As ULong = Magic.GetRookAttacks(oppKingSq, allPieces)

        ' Our attack sets
        Dim ourKAtk As ULong = KnightAtkBB(c)
        ' Each checking square is counted once per piece type, not once per piece able to reach
        ' it.
        Dim ourBAtk As ULong = BishopAtkBB(c)
        Dim ourRAtk As ULong = RookAtkBB(c)
        Dim ourQAtk As ULong = QueenAtkBB(c)

        ' Knights
        Dim kChecks As ULong = ourKAtk And Bitboard.KnightAttacks(oppKingSq)
        ' A checking square is safe when no enemy pawn attacks it; other enemy defenders are not
        ' considered.
        While kChecks <> 0
            Dim sq As Integer = Bitboard.PopLsb(kChecks)
            ' PawnAttacks(c, sq) And oppPawns finds enemy pawns that attack sq, using the same
            ' reversed lookup as EvalPawnSide.
            If (Bitboard.PawnAttacks(c, sq) And oppPawns) = 0 Then mgScore1 += SafeCheckNMg : egScore1 += SafeCheckNEg
        End While
        ' Bishops
        kChecks = ourBAtk And kingBishopRays
        ' Bishop checks need our bishop attacks to meet the diagonal rays from the enemy king.
        While kChecks <> 0
            Dim sq As Integer = Bitboard.PopLsb(kChecks)
            If (Bitboard.PawnAttacks(c, sq) And oppPawns) = 0 Then mgScore1 += SafeCheckBMg : egScore1 += SafeCheckBEg
        End While
        ' Rooks
        kChecks = ourRAtk And kingRookRays
        While kChecks <> 0
            Dim sq As Integer = Bitboard.PopLsb(kChecks)
            If (Bitboard.PawnAttacks(c, sq) And oppPawns) = 0 Then mgScore1 += SafeCheckRMg : egScore1 += SafeCheckREg
        End While
        ' Queens
        kChecks = ourQAtk And (kingBishopRays Or kingRookRays)
        ' Queen checks use both ray sets, so the queen can score on squares the bishop and rook
        ' loops also counted.
        While kChecks <> 0
            Dim sq As Integer = Bitboard.PopLsb(kChecks)
            If (Bitboard.PawnAttacks(c, sq) And oppPawns) = 0 Then mgScore1 += SafeCheckQMg : egScore1 += SafeCheckQEg
        End While

        ' --- King tropism (minor pieces) ---
        Dim nearKT As ULong = ourMinors
        ' Tropism adds (4 - d) times the weight for each minor within distance 3 of the enemy
        ' king: 3x adjacent, 1x at distance 3.
        While nearKT <> 0
            Dim sq As Integer = Bitboard.PopLsb(nearKT)
            Dim d As Integer = ChebyshevDistance(sq, oppKingSq)
            If d < 4 Then mgScore1 += (4 - d) * KingTropismMg
        End While

        ' --- Piece tropism to enemy king ---
        Dim queenScan As ULong = pos.PieceBB(c, MgQueen)
        ' Queen and rook tropism to the enemy king use the same distance rule with their own
        ' weights, middlegame only.
        While queenScan <> 0
            Dim sq As Integer = Bitboard.PopLsb(queenScan)
            Dim d As Integer = ChebyshevDistance(sq, oppKingSq)
            If d < 4 Then
                mgScore1 += (4 - d) * QueenTropismToEnemyKingMg
            End If
        End While

        ' Rook
        Dim rookScan As ULong = pos.PieceBB(c, MgRook)
        ' This is the attacking counterpart of the RookTropismToOurKingMg penalty in EvalSide.
        While rookScan <> 0
            Dim sq As Integer = Bitboard.PopLsb(rookScan)
            Dim d As Integer = ChebyshevDistance(sq, oppKingSq)
            If d < 4 Then
                mgScore1 += (4 - d) * RookTropismToEnemyKingMg
            End If
        End While

        ' Endgame output gets only the threat, hanging and safe-check terms; all tropism is
        ' middlegame-only.
        mgScore = mgScore1
        egScore = egScore1
        Return mgScore1
    End Function

    ' Pawn shelter score for a king standing on ksq.
    Private Function ShelterScore(c As Integer, pawns As ULong, ksq As Integer) As Integer
        ' Scores the nearest own pawn in front of a king on ksq, on its file and each neighbouring
        ' file, by how many ranks ahead it stands.
        Dim fIdx As Integer = Bitboard.FileOf(ksq)
        Dim krIdx As Integer = Bitboard.RankOf(ksq)
        Dim score As Integer = 0

        ' Looks at the king's file and both neighbouring files.
        For df As Integer = -1 To 1
            ' Edge kings check only two files, so their best reachable score is lower.
            Dim f As Integer = fIdx + df
            ' Files off the board are skipped rather than wrapped.
            If f < 0 OrElse f > 7 Then Continue For
            Dim fp As ULong = pawns And Bitboard.FileMask(f)
            Dim pr As Integer = -1
            If c = 0 Then
                ' For White the lowest remaining pawn on the file is the one nearest the king; pr
                ' is its rank distance.
                Dim above As ULong = fp And Not Bitboard.RanksBelow(krIdx)
                ' LsbIndex picks the lowest set square, which is the lowest rank on a single file.
                If above <> 0 Then pr = Bitboard.RankOf(Bitboard.LsbIndex(above)) - krIdx
            Else
                Dim below As ULong = fp And Not Bitboard.RanksAbove(krIdx)
                ' For Black the highest set bit, found as 63 minus the leading-zero count, is the
                ' nearest pawn below the king.
                If below <> 0 Then pr = krIdx - Bitboard.RankOf(63 - System.Numerics.BitOperations.LeadingZeroCount(below))
            End If
            ' Only pawns 0 to 2 ranks ahead score; pr stays -1 when none is found. Example: pawns
            ' one rank ahead on the king's file and one neighbour and two ahead on the other add
            ' ShelterMg(0,1) + ShelterMg(1,1) + ShelterMg(1,2).
            If pr >= 0 AndAlso pr <= 2 Then score += ShelterMg(Math.Abs(df), pr)
        Next
        Return score
    End Function

    ''' <summary>
    ''' Chebyshev distance is the number of king moves between two squares, taking rank as index
    ''' &gt;&gt; 3 and file as index And 7.
    ''' </summary>
    Private Function ChebyshevDistance(a As Integer, b As Integer) As Integer
        ' Example: squares 0 and 17 differ by 2 ranks and 1 file, so the distance is 2.
        Dim rDist = Math.Abs((a >> 3) - (b >> 3))
        Dim fDist = Math.Abs((a And 7) - (b And 7))
        ' The larger of the two differences is returned; equal squares give 0.
        Return If(rDist > fDist, rDist, fDist)
    End Function

End Module
