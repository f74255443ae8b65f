''' <summary>
''' Generates chess moves for the side to move from the bitboards of a Position, scores and sorts
''' them for search, checks single moves for pseudo-legality and counts perft nodes. GenerateMoves
''' and GenerateQuietMoves write Move values into a caller-supplied array from index 0 and return
''' the count. Neither tests whether the mover's own king is left in check, so callers filter that
''' after MakeMove, as Perft and PerftDivide do. OrderMoves calls ScoreMove for each move, which
''' uses CaptureHistoryScore, then sorts moves and scores together, highest first. IsPseudoLegal,
''' helped by AttacksSquare, checks one move against the position without building a list. Squares
''' run from 0 to 63 as rank times eight plus file, with a1 as 0, as the castling squares show.
''' </summary>
Public Module MoveGen

    ''' <summary>
    ''' Capacity that callers allocate for a move buffer. The generators write into the array with
    ''' no bound test, so a smaller buffer raises an index error once a position yields more moves
    ''' than it holds. Perft and PerftDivide size their buffers with this constant.
    ''' </summary>
    Public Const MaxMoves As Integer = 256

    ' -------------------------------------------------------------------------
    ' GenerateMoves — all pseudo-legal moves for the side to move
    ' Returns number of moves written into moves[0..n-1]
    ' -------------------------------------------------------------------------

    Public Function GenerateMoves(pos As Position, ByRef moves As Move(), capturesOnly As Boolean) As Integer
        ' n is both the count so far and the next free slot. Every add writes moves(n) and then
        ' increments it, so the return value is the number of filled entries starting at 0.
        Dim n As Integer = 0
        Dim side As Integer = pos.SideToMove
        ' The opponent index comes from Xor 1, the same flip used later in ScoreMove and Perft.
        Dim opp As Integer = side Xor 1
        Dim enemies As ULong = pos.PiecesBB(opp)
        Dim friendlies As ULong = pos.PiecesBB(side)
        Dim occupied As ULong = pos.AllPieces
        ' Squares with no piece of either color. Pushes and both squares of a double push must
        ' land here.
        Dim empty As ULong = Not occupied

        ' ---- Pawns ----------------------------------------------------
        Dim pawns As ULong = pos.PieceBB(side, PieceType.Pawn)

        If pawns <> 0UL Then
            ' Offset of one step forward for this side. A push to dst came from dst - forward, so
            ' a white pawn pushed to 20 came from 12.
            Dim forward As Integer = If(side = Color.White, 8, -8)
            Dim promRank As ULong = If(side = Color.White,
                                       Bitboard.RankMask(7),
                                       Bitboard.RankMask(0))
            ' Only pawns still on their starting rank, rank index 1 for White and 6 for Black, may
            ' double push.
            Dim dblRank As ULong = If(side = Color.White,
                                      Bitboard.RankMask(1),
                                      Bitboard.RankMask(6))

            ' Single push
            Dim singlePushes As ULong
            ' All pawns are pushed at once by shifting the whole set one rank toward the enemy and
            ' keeping only the empty landing squares. Blocked pawns simply drop out.
            If side = Color.White Then
                singlePushes = Bitboard.ShiftNorth(pawns) And empty
            Else
                singlePushes = Bitboard.ShiftSouth(pawns) And empty
            End If

            ' Splitting the pushes lets promotions be emitted even in captures-only mode, while
            ' plain pushes are skipped there.
            Dim promoTargets As ULong = singlePushes And promRank
            Dim normalTargets As ULong = singlePushes And Not promRank

            If Not capturesOnly Then
                Dim bb As ULong = normalTargets
                Do While bb <> 0UL
                    Dim dst As Integer = Bitboard.PopLsb(bb)
                    moves(n) = New Move(dst - forward, dst, MoveFlags.Quiet) : n += 1
                Loop
            End If

            ' Each promoting push yields four moves, one per promotion piece, queen first. They
            ' are generated whether or not capturesOnly is set.
            Dim bbProm As ULong = promoTargets
            Do While bbProm <> 0UL
                Dim dst As Integer = Bitboard.PopLsb(bbProm)
                moves(n) = New Move(dst - forward, dst, MoveFlags.QueenPromo) : n += 1
                moves(n) = New Move(dst - forward, dst, MoveFlags.RookPromo) : n += 1
                moves(n) = New Move(dst - forward, dst, MoveFlags.BishopPromo) : n += 1
                moves(n) = New Move(dst - forward, dst, MoveFlags.KnightPromo) : n += 1
            Loop

            ' Double push
            If Not capturesOnly Then
                Dim dblPushed As ULong = pawns And dblRank
                If dblPushed <> 0UL Then
                    Dim dblStepped As ULong
                    Dim dblTargets As ULong
                    ' Double pushes are shifted in two steps, so both the crossed square and the
                    ' landing square must be empty. A white pawn on 12 needs 20 free after the
                    ' first shift and 28 free after the second, which gives a move from 28 - 16 =
                    ' 12 to 28.
                    If side = Color.White Then
                        dblStepped = Bitboard.ShiftNorth(dblPushed) And empty
                        dblTargets = Bitboard.ShiftNorth(dblStepped) And empty
                    Else
                        dblStepped = Bitboard.ShiftSouth(dblPushed) And empty
                        dblTargets = Bitboard.ShiftSouth(dblStepped) And empty
                    End If
                    Dim bb As ULong = dblTargets
                    Do While bb <> 0UL
                        Dim dst As Integer = Bitboard.PopLsb(bb)
                        moves(n) = New Move(dst - forward * 2, dst, MoveFlags.DoublePawnPush) : n += 1
                    Loop
                End If
            End If

            ' Pawn captures
            Dim bbCap As ULong = pawns
            ' Captures are found per pawn from the attack table, masked by enemy pieces, so an
            ' empty diagonal gives nothing. En passant is handled separately because its target
            ' square is empty.
            Do While bbCap <> 0UL
                Dim src As Integer = Bitboard.PopLsb(bbCap)
                Dim attacks As ULong = (Bitboard.PawnAttacks(side, src)) And enemies
                Do While attacks <> 0UL
                    Dim dst As Integer = Bitboard.PopLsb(attacks)
                    ' A capture onto the last rank also promotes, so it expands to four
                    ' capture-promotion moves instead of one plain capture.
                    If (Bitboard.Bit(dst) And promRank) <> 0UL Then
                        moves(n) = New Move(src, dst, MoveFlags.QueenPromoCapture) : n += 1
                        moves(n) = New Move(src, dst, MoveFlags.RookPromoCapture) : n += 1
                        moves(n) = New Move(src, dst, MoveFlags.BishopPromoCapture) : n += 1
                        moves(n) = New Move(src, dst, MoveFlags.KnightPromoCapture) : n += 1
                    Else
                        moves(n) = New Move(src, dst, MoveFlags.Capture) : n += 1
                    End If
                Loop
            Loop

            ' En passant
            If pos.EnPassantSquare >= 0 Then
                ' A negative EnPassantSquare means no en passant capture is available. Pawn
                ' attacks are mirror images: the squares a pawn of the other color on epSq would
                ' attack are the squares from which one of our pawns attacks epSq. Intersecting
                ' them with our pawns gives at most the two adjacent attackers.
                Dim epSq As Integer = pos.EnPassantSquare
                ' Pawns that can capture to epSq (use opposite pawn attack table)
                Dim epAttackers As ULong = Bitboard.PawnAttacks(side Xor 1, epSq) And pawns
                Do While epAttackers <> 0UL
                    Dim src As Integer = Bitboard.PopLsb(epAttackers)
                    moves(n) = New Move(src, epSq, MoveFlags.EnPassant) : n += 1
                Loop
            End If
        End If

        ' ---- Knights --------------------------------------------------
        Dim knights As ULong = pos.PieceBB(side, PieceType.Knight)
        ' Each knight is popped from a local copy of its set. Its target set excludes own pieces,
        ' so every target is either an enemy piece to capture or an empty square.
        Do While knights <> 0UL
            Dim src As Integer = Bitboard.PopLsb(knights)
            Dim attacks As ULong = Bitboard.KnightAttacks(src) And Not friendlies
            Do While attacks <> 0UL
                Dim dst As Integer = Bitboard.PopLsb(attacks)
                ' In captures-only mode, targets without an enemy piece are dropped one by one
                ' rather than masked out in advance.
                If capturesOnly Then
                    If (Bitboard.Bit(dst) And enemies) <> 0UL Then moves(n) = New Move(src, dst, MoveFlags.Capture) : n += 1
                Else
                    Dim flag As MoveFlags = If((Bitboard.Bit(dst) And enemies) <> 0UL, MoveFlags.Capture, MoveFlags.Quiet)
                    moves(n) = New Move(src, dst, flag) : n += 1
                End If
            Loop
        Loop

        ' ---- King (non-castling) --------------------------------------
        Dim kingSq As Integer = pos(side)
        ' The square from pos(side) is used as the king's origin. A negative value skips king
        ' moves while the other pieces are still generated. Castling below does not use this
        ' value.
        If kingSq >= 0 Then
            Dim kingMoves As ULong = (Bitboard.KingAttacks(kingSq)) And Not friendlies
            Do While kingMoves <> 0UL
                Dim dst As Integer = Bitboard.PopLsb(kingMoves)
                If capturesOnly Then
                    If (Bitboard.Bit(dst) And enemies) <> 0UL Then moves(n) = New Move(kingSq, dst, MoveFlags.Capture) : n += 1
                Else
                    Dim flag As MoveFlags = If((Bitboard.Bit(dst) And enemies) <> 0UL, MoveFlags.Capture, MoveFlags.Quiet)
                    moves(n) = New Move(kingSq, dst, flag) : n += 1
                End If
            Loop
        End If

        ' ---- Bishops (and queens on diagonals) ------------------------
        Dim bishops As ULong = pos.PieceBB(side, PieceType.Bishop)
        ' Queens are merged into both slider loops. Here they get diagonal moves from the bishop
        ' lookup and below orthogonal moves from the rook lookup, so each queen is visited twice
        ' but the two target sets never overlap.
        Dim queens As ULong = pos.PieceBB(side, PieceType.Queen)
        Dim bishopsQueens As ULong = bishops Or queens
        Do While bishopsQueens <> 0UL
            Dim src As Integer = Bitboard.PopLsb(bishopsQueens)
            ' The slider lookup takes the full occupancy, so each ray stops at the first piece of
            ' either color. Masking out friendlies then keeps that blocker as a target only when
            ' it is an enemy.
            Dim attacks As ULong = (Magic.GetBishopAttacks(src, occupied)) And Not friendlies
            Do While attacks <> 0UL
                Dim dst As Integer = Bitboard.PopLsb(attacks)
                If capturesOnly Then
                    If (Bitboard.Bit(dst) And enemies) <> 0UL Then moves(n) = New Move(src, dst, MoveFlags.Capture) : n += 1
                Else
                    Dim flag As MoveFlags = If((Bitboard.Bit(dst) And enemies) <> 0UL, MoveFlags.Capture, MoveFlags.Quiet)
                    moves(n) = New Move(src, dst, flag) : n += 1
                End If
            Loop
        Loop

        ' ---- Rooks (and queens on files/ranks) ------------------------
        Dim rooks As ULong = pos.PieceBB(side, PieceType.Rook)
        Dim rooksQueens As ULong = rooks Or queens
        Do While rooksQueens <> 0UL
            Dim src As Integer = Bitboard.PopLsb(rooksQueens)
            Dim attacks As ULong = (Magic.GetRookAttacks(src, occupied)) And Not friendlies
            Do While attacks <> 0UL
                Dim dst As Integer = Bitboard.PopLsb(attacks)
                If capturesOnly Then
                    If (Bitboard.Bit(dst) And enemies) <> 0UL Then moves(n) = New Move(src, dst, MoveFlags.Capture) : n += 1
                Else
                    Dim flag As MoveFlags = If((Bitboard.Bit(dst) And enemies) <> 0UL, MoveFlags.Capture, MoveFlags.Quiet)
                    moves(n) = New Move(src, dst, flag) : n += 1
                End If
            Loop
        Loop

        ' ---- Castling -------------------------------------------------
        If Not capturesOnly Then
            ' Castling is never a capture, so it is skipped in captures-only mode.
            Dim cr As Integer = pos.CastlingRights
            ' Besides the right bit, the rook must still stand on its corner before castling on
            ' that wing is offered.
            Dim rooksOwn As ULong = pos.PieceBB(side, PieceType.Rook)

            If side = Color.White Then
                ' White kingside: squares f1(5) and g1(6) must be empty; e1/f1/g1 unsafe
                If (cr And Castling.WhiteKing) <> 0 AndAlso (rooksOwn And Bitboard.Bit(7)) <> 0UL AndAlso (occupied And (Bitboard.Bit(5) Or Bitboard.Bit(6))) = 0UL AndAlso
                   Not pos.IsSquareAttacked(4, Color.Black) AndAlso Not pos.IsSquareAttacked(5, Color.Black) AndAlso Not pos.IsSquareAttacked(6, Color.Black) Then
                    moves(n) = New Move(4, 6, MoveFlags.KingCastle) : n += 1
                End If
                ' Queenside needs b1, c1 and d1 empty but tests attacks only on e1, d1 and c1,
                ' because the king never crosses b1. Only the rook passes over that square.
                If (cr And Castling.WhiteQueen) <> 0 AndAlso (rooksOwn And Bitboard.Bit(0)) <> 0UL AndAlso (occupied And (Bitboard.Bit(1) Or Bitboard.Bit(2) Or Bitboard.Bit(3))) = 0UL AndAlso
                   Not pos.IsSquareAttacked(4, Color.Black) AndAlso Not pos.IsSquareAttacked(3, Color.Black) AndAlso Not pos.IsSquareAttacked(2, Color.Black) Then
                    moves(n) = New Move(4, 2, MoveFlags.QueenCastle) : n += 1
                End If
            Else
                ' Black mirrors White on the eighth rank: king from 60 to 62 or 58, rooks on 63
                ' and 56. The attack tests look for White attackers where White's look for Black
                ' ones.
                If (cr And Castling.BlackKing) <> 0 AndAlso (rooksOwn And Bitboard.Bit(63)) <> 0UL AndAlso (occupied And (Bitboard.Bit(61) Or Bitboard.Bit(62))) = 0UL AndAlso
                   Not pos.IsSquareAttacked(60, Color.White) AndAlso Not pos.IsSquareAttacked(61, Color.White) AndAlso Not pos.IsSquareAttacked(62, Color.White) Then
                    moves(n) = New Move(60, 62, MoveFlags.KingCastle) : n += 1
                End If
                ' As on White's side, square 57 only has to be empty, not unattacked.
                If (cr And Castling.BlackQueen) <> 0 AndAlso (rooksOwn And Bitboard.Bit(56)) <> 0UL AndAlso (occupied And (Bitboard.Bit(57) Or Bitboard.Bit(58) Or Bitboard.Bit(59))) = 0UL AndAlso
                   Not pos.IsSquareAttacked(60, Color.White) AndAlso Not pos.IsSquareAttacked(59, Color.White) AndAlso Not pos.IsSquareAttacked(58, Color.White) Then
                    moves(n) = New Move(60, 58, MoveFlags.QueenCastle) : n += 1
                End If
            End If
        End If

        ' Entries at index n and beyond keep whatever the caller's array held before.
        Return n
    End Function

    ' -------------------------------------------------------------------------
    ' GenerateQuietMoves — non-capture, non-promotion moves only
    ' -------------------------------------------------------------------------

    Public Function GenerateQuietMoves(pos As Position, ByRef moves As Move()) As Integer
        ' Mirrors the non-capture half of GenerateMoves. Every target set is masked by empty
        ' rather than by Not friendlies, so no capture can appear. Pushes onto the last rank are
        ' dropped instead of turned into promotions. Castling is always considered, with the same
        ' rights, rook, emptiness and attack tests as GenerateMoves.
        Dim n As Integer = 0
        Dim side As Integer = pos.SideToMove
        Dim occupied As ULong = pos.AllPieces
        Dim empty As ULong = Not occupied

        ' Pawn quiet pushes
        Dim pawnBB As ULong = pos.PieceBB(side, PieceType.Pawn)
        If pawnBB <> 0UL Then
            Dim forward As Integer = If(side = Color.White, 8, -8)
            Dim promRank As ULong = If(side = Color.White,
                                       Bitboard.RankMask(7),
                                       Bitboard.RankMask(0))
            Dim dblRank As ULong = If(side = Color.White,
                                      Bitboard.RankMask(1),
                                      Bitboard.RankMask(6))
            Dim singlePushes As ULong
            If side = Color.White Then
                singlePushes = Bitboard.ShiftNorth(pawnBB) And empty
            Else
                singlePushes = Bitboard.ShiftSouth(pawnBB) And empty
            End If
            ' Pushes onto the promotion rank are removed here and are not produced anywhere else
            ' in this function.
            Dim quiet As ULong = singlePushes And Not promRank
            Do While quiet <> 0UL
                Dim dst As Integer = Bitboard.PopLsb(quiet)
                moves(n) = New Move(dst - forward, dst, MoveFlags.Quiet) : n += 1
            Loop
            Dim dblPushed As ULong = pawnBB And dblRank
            If dblPushed <> 0UL Then
                Dim dblStepped As ULong
                Dim dblTargets As ULong
                If side = Color.White Then
                    dblStepped = Bitboard.ShiftNorth(dblPushed) And empty
                    dblTargets = Bitboard.ShiftNorth(dblStepped) And empty
                Else
                    dblStepped = Bitboard.ShiftSouth(dblPushed) And empty
                    dblTargets = Bitboard.ShiftSouth(dblStepped) And empty
                End If
                Do While dblTargets <> 0UL
                    Dim dst As Integer = Bitboard.PopLsb(dblTargets)
                    moves(n) = New Move(dst - forward * 2, dst, MoveFlags.DoublePawnPush) : n += 1
                Loop
            End If
        End If

        ' Knight
        Dim knightBB As ULong = pos.PieceBB(side, PieceType.Knight)
        Do While knightBB <> 0UL
            Dim src As Integer = Bitboard.PopLsb(knightBB)
            ' Masking with empty rather than excluding only own pieces leaves out knight captures.
            Dim attacks As ULong = Bitboard.KnightAttacks(src) And empty
            Do While attacks <> 0UL
                moves(n) = New Move(src, Bitboard.PopLsb(attacks), MoveFlags.Quiet) : n += 1
            Loop
        Loop

        ' King
        Dim ksq As Integer = pos(side)
        ' A negative king square skips king moves, as in GenerateMoves.
        If ksq >= 0 Then
            Dim attacks As ULong = Bitboard.KingAttacks(ksq) And empty
            Do While attacks <> 0UL
                moves(n) = New Move(ksq, Bitboard.PopLsb(attacks), MoveFlags.Quiet) : n += 1
            Loop
        End If

        ' Bishops / Queens
        Dim bqBB As ULong = pos.PieceBB(side, PieceType.Bishop) Or pos.PieceBB(side, PieceType.Queen)
        ' Queens are again in both slider sets, getting diagonal targets here and orthogonal
        ' targets in the next loop.
        Do While bqBB <> 0UL
            Dim src As Integer = Bitboard.PopLsb(bqBB)
            Dim attacks As ULong = Magic.GetBishopAttacks(src, occupied) And empty
            Do While attacks <> 0UL
                moves(n) = New Move(src, Bitboard.PopLsb(attacks), MoveFlags.Quiet) : n += 1
            Loop
        Loop

        ' Rooks / Queens
        Dim rqBB As ULong = pos.PieceBB(side, PieceType.Rook) Or pos.PieceBB(side, PieceType.Queen)
        Do While rqBB <> 0UL
            Dim src As Integer = Bitboard.PopLsb(rqBB)
            Dim attacks As ULong = Magic.GetRookAttacks(src, occupied) And empty
            Do While attacks <> 0UL
                moves(n) = New Move(src, Bitboard.PopLsb(attacks), MoveFlags.Quiet) : n += 1
            Loop
        Loop

        ' Castling
        Dim cr As Integer = pos.CastlingRights
        Dim rooksOwn As ULong = pos.PieceBB(side, PieceType.Rook)
        ' This function has no captures-only switch, so castling is always tested.
        If side = Color.White Then
            If (cr And Castling.WhiteKing) <> 0 AndAlso (rooksOwn And Bitboard.Bit(7)) <> 0UL AndAlso (occupied And (Bitboard.Bit(5) Or Bitboard.Bit(6))) = 0UL AndAlso
               Not pos.IsSquareAttacked(4, Color.Black) AndAlso Not pos.IsSquareAttacked(5, Color.Black) AndAlso Not pos.IsSquareAttacked(6, Color.Black) Then
                moves(n) = New Move(4, 6, MoveFlags.KingCastle) : n += 1
            End If
            If (cr And Castling.WhiteQueen) <> 0 AndAlso (rooksOwn And Bitboard.Bit(0)) <> 0UL AndAlso (occupied And (Bitboard.Bit(1) Or Bitboard.Bit(2) Or Bitboard.Bit(3))) = 0UL AndAlso
               Not pos.IsSquareAttacked(4, Color.Black) AndAlso Not pos.IsSquareAttacked(3, Color.Black) AndAlso Not pos.IsSquareAttacked(2, Color.Black) Then
                moves(n) = New Move(4, 2, MoveFlags.QueenCastle) : n += 1
            End If
        Else
            If (cr And Castling.BlackKing) <> 0 AndAlso (rooksOwn And Bitboard.Bit(63)) <> 0UL AndAlso (occupied And (Bitboard.Bit(61) Or Bitboard.Bit(62))) = 0UL AndAlso
               Not pos.IsSquareAttacked(60, Color.White) AndAlso Not pos.IsSquareAttacked(61, Color.White) AndAlso Not pos.IsSquareAttacked(62, Color.White) Then
                moves(n) = New Move(60, 62, MoveFlags.KingCastle) : n += 1
            End If
            If (cr And Castling.BlackQueen) <> 0 AndAlso (rooksOwn And Bitboard.Bit(56)) <> 0UL AndAlso (occupied And (Bitboard.Bit(57) Or Bitboard.Bit(58) Or Bitboard.Bit(59))) = 0UL AndAlso
               Not pos.IsSquareAttacked(60, Color.White) AndAlso Not pos.IsSquareAttacked(59, Color.White) AndAlso Not pos.IsSquareAttacked(58, Color.White) Then
                moves(n) = New Move(60, 58, MoveFlags.QueenCastle) : n += 1
            End If
        End If

        Return n
    End Function

    ' -------------------------------------------------------------------------
    ' Move Ordering
    ' -------------------------------------------------------------------------

    Public Function ScoreMove(
            pos As Position, m As Move,
            ttMove As UShort, killer1 As UShort, killer2 As UShort,
            ByRef history As System.Int32(,,), counterMove As UShort,
            ByRef continuation As System.Int32(,,,,),
            prevMove As UShort,
            ByRef followUp As Int32(,,,,),
            prevMove2 As UShort, prevMove2Piece As Integer,
            ByRef captureHistory As Int32(,,)) As Integer

        ' Returns a sort key where larger means searched earlier, in bands. The table move scores
        ' 3,000,000, captures and capture-promotions about 1,000,000 upward, and quiet promotions
        ' 950,000 plus the piece value. Killers score 920,000 and 910,000, the counter-move
        ' 800,000, and every other move its summed history values. The table move is matched on
        ' the packed Value first, so it wins even when it is also a capture.
        If m.Value = ttMove Then Return 3000000

        ' The checks below compare the flag as an integer and rely on the order of MoveFlags:
        ' every value at or above KnightPromo is treated as a promotion.
        Dim flag As Integer = m.Flag

        ' Promotions
        If flag >= MoveFlags.KnightPromo Then
            ' The promotion piece's value separates the four variants of one promotion, so a queen
            ' promotion sorts above a knight promotion of the same pawn.
            Dim promoVal As Integer = PieceValues.Value(m.PromotionType)
            If m.IsCapture Then
                Dim victimType As PieceType = PieceCodes.PieceTypeOf(pos.Mailbox(m.ToSq))
                ' A capture-promotion uses the capture formula with a pawn as the attacker, plus
                ' the promotion piece's value. Scaling the victim's value by 16 gives it much more
                ' weight than the other terms.
                Return 1000000 + PieceValues.Value(victimType) * 16 - PieceValues.Value(PieceType.Pawn) + promoVal
            Else
                Return 950000 + promoVal
            End If
        End If

        ' Captures (MVV-LVA)
        If flag = MoveFlags.Capture OrElse flag = MoveFlags.EnPassant Then
            ' For en passant the destination square is empty in the mailbox, so the victim is
            ' fixed as a pawn instead of being read from ToSq.
            Dim victimType As PieceType = If(flag = MoveFlags.EnPassant, PieceType.Pawn, PieceCodes.PieceTypeOf(pos.Mailbox(m.ToSq)))
            ' The move has not been played yet, so the attacker is still on FromSq.
            Dim attackerType As PieceType = PieceCodes.PieceTypeOf(pos.Mailbox(m.FromSq))
            Dim capHist As Integer = CaptureHistoryScore(
                captureHistory,
                victimType,
                m.ToSq,
                attackerType)
            ' A capturing king subtracts nothing, whatever value the table holds for a king.
            Dim attackerVal As Integer = If(attackerType = PieceType.King, 0, PieceValues.Value(attackerType))
            ' Most valuable victim first, then least valuable attacker. With a pawn worth P and a
            ' queen worth Q, pawn takes queen scores 1000000 + 16Q - P + capHist, and queen takes
            ' pawn scores 1000000 + 16P - Q + capHist. The first ranks higher whenever Q exceeds P
            ' and the clamp is small compared with the gap.
            Return 1000000 + PieceValues.Value(victimType) * 16 + capHist - attackerVal
        End If

        ' Killers
        If m.Value = killer1 Then Return 920000
        ' Moves matching the first or second killer get fixed bands just below quiet promotions.
        ' Captures and promotions have already returned, so a killer equal to a capture keeps its
        ' capture score.
        If m.Value = killer2 Then Return 910000

        ' Counter-move
        If m.Value = counterMove Then Return 800000

        ' History heuristic + continuation history
        Dim pt As PieceType = PieceCodes.PieceTypeOf(pos.Mailbox(m.FromSq))
        ' Piece type and color are read from the origin square of the unplayed move. History is
        ' indexed by color, piece type and destination.
        Dim col As Integer = PieceCodes.ColorOf(pos.Mailbox(m.FromSq))
        Dim h As Integer = history(col, pt, m.ToSq)

        ' +continuation history: follow-up bonus for moving same piece to same square after prevMove
        If prevMove <> 0US Then
            ' A zero prevMove means none and skips this term. The destination of prevMove now
            ' holds the piece that made it, so its type is read there. The table is indexed by the
            ' side that played prevMove, which is the opponent of the side to move, then that
            ' piece and square, then this move's piece and destination.
            Dim pm As New Move(prevMove)
            Dim prevPt As PieceType = PieceCodes.PieceTypeOf(pos.Mailbox(pm.ToSq))
            h += continuation(pos.SideToMove Xor 1, prevPt, pm.ToSq, pt, m.ToSq)
        End If

        ' Follow-up history (prevMove2): bonus for historically good follow-ups after two plies
        If prevMove2 <> 0US AndAlso SearchParams.FollowUpHistoryEnabled Then
            ' prevMove2 was played two plies earlier by the side now to move, so this table uses
            ' SideToMove directly. The moving piece comes from prevMove2Piece rather than from the
            ' board.
            Dim pm2 As New Move(prevMove2)
            h += followUp(pos.SideToMove, prevMove2Piece, pm2.ToSq, pt, m.ToSq)
        End If

        ' For ordinary quiet moves the result is the unbounded sum of the history terms. It can be
        ' negative, and it then sorts below every fixed band.
        Return h
    End Function

    ''' <summary>
    ''' Returns the capture-history term for ScoreMove, or 0 when the feature is off, the table is
    ''' missing or any index is out of range, so bad piece types or squares never index the array.
    ''' The stored value is multiplied by CaptureHistWeight and clamped to plus or minus
    ''' CaptureHistClamp. With a clamp of 500, products of 900 and -900 return 500 and -500, while
    ''' 300 returns 300.
    ''' </summary>
    Public Function CaptureHistoryScore(
            ByRef captureHistory As Int32(,,),
            victimType As Integer,
            toSq As Integer,
            attackerType As Integer) As Integer
        If Not SearchParams.CaptureHistEnabled OrElse captureHistory Is Nothing Then Return 0
        If victimType < 0 OrElse victimType > 5 Then Return 0
        If attackerType < 0 OrElse attackerType > 5 Then Return 0
        If toSq < 0 OrElse toSq > 63 Then Return 0

        ' The multiplication happens before clamping, so the clamp bounds the weighted value
        ' rather than the table entry.
        Dim raw As Integer = captureHistory(victimType, toSq, attackerType) * SearchParams.CaptureHistWeight
        If raw > SearchParams.CaptureHistClamp Then Return SearchParams.CaptureHistClamp
        If raw < -SearchParams.CaptureHistClamp Then Return -SearchParams.CaptureHistClamp
        Return raw
    End Function

    ''' <summary>
    ''' Fills scores(0 to moveCount-1) with ScoreMove keys, then sorts moves and scores together in
    ''' descending order. The scores array must hold at least moveCount entries, and afterwards
    ''' scores(i) still belongs to moves(i).
    ''' </summary>
    Public Sub OrderMoves(
            pos As Position,
            ByRef moves As Move(),
            moveCount As Integer,
            ByRef scores As System.Int32(),
            ttMove As UShort, killer1 As UShort, killer2 As UShort,
            ByRef history As System.Int32(,,),
            counterMove As UShort,
            ByRef continuation As System.Int32(,,,,),
            prevMove As UShort,
            ByRef followUp As Int32(,,,,),
            prevMove2 As UShort, prevMove2Piece As Integer,
            ByRef captureHistory As Int32(,,))

        For i As Integer = 0 To moveCount - 1
            scores(i) = ScoreMove(pos, moves(i), ttMove, killer1, killer2, history, counterMove, continuation, prevMove, followUp, prevMove2, prevMove2Piece, captureHistory)
        Next

        ' Insertion sort that shifts each entry left while it beats its neighbour. For scores 5,
        ' 9, 7, the pass at i = 1 gives 9, 5, 7 and the pass at i = 2 gives 9, 7, 5. The strict
        ' greater-than keeps equal scores in generation order, and with fewer than two moves this
        ' loop does not run.
        For i As Integer = 1 To moveCount - 1
            Dim j As Integer = i
            Do While j > 0 AndAlso scores(j) > scores(j - 1)
                ' Both arrays are swapped in step so each score stays paired with its move.
                Dim ts As Integer = scores(j) : scores(j) = scores(j - 1) : scores(j - 1) = ts
                Dim tm As Move = moves(j) : moves(j) = moves(j - 1) : moves(j - 1) = tm
                j -= 1
            Loop
        Next
    End Sub

    ' -------------------------------------------------------------------------
    ' IsPseudoLegal
    ' -------------------------------------------------------------------------

    Public Function IsPseudoLegal(pos As Position, m As Move) As Boolean
        ' Checks a move against the board alone. The piece on FromSq must belong to the side to
        ' move, and the remaining tests depend on the flag. King safety after the move is not
        ' tested, except that castling needs unattacked king squares.
        Dim from As Integer = m.FromSq
        Dim [to] As Integer = m.ToSq
        Dim fromPiece As Integer = pos.Mailbox(from)
        ' An empty origin fails at once, so the later color and type lookups always see a real
        ' piece.
        If fromPiece = PieceCodes.Empty Then Return False
        Dim col As Integer = PieceCodes.ColorOf(fromPiece)
        If col <> pos.SideToMove Then Return False
        Dim pt As Integer = PieceCodes.PieceTypeOf(fromPiece)
        Dim opp As Integer = col Xor 1

        Select Case m.Flag
            ' Quiet moves and double pushes both need an empty destination. Pawns are then checked
            ' by geometry, and other pieces by their attack pattern.
            Case MoveFlags.Quiet, MoveFlags.DoublePawnPush
                If pos.Mailbox([to]) <> PieceCodes.Empty Then Return False
                If pt = PieceType.Pawn Then
                    Dim fwd As Integer = If(col = Color.White, 8, -8)
                    Dim prom As Integer = If(col = Color.White, 7, 0)
                    If m.Flag = MoveFlags.Quiet Then
                        If [to] <> from + fwd Then Return False
                        ' A single push onto the last rank must carry a promotion flag, so a
                        ' Quiet-flagged one is rejected.
                        Return Bitboard.RankOf([to]) <> prom
                    Else
                        Dim dblRank As Integer = If(col = Color.White, 1, 6)
                        ' For White, a double push from 12 on rank 1 must land on 28 and needs 20
                        ' empty. The destination was already checked above.
                        If Bitboard.RankOf(from) <> dblRank Then Return False
                        If [to] <> from + 2 * fwd Then Return False
                        Return pos.Mailbox(from + fwd) = PieceCodes.Empty
                    End If
                Else
                    ' A non-pawn quiet move is accepted when the piece attacks the empty target.
                    ' For sliders, AttacksSquare applies the blocker test through the occupancy.
                    Return AttacksSquare(pos, pt, from, [to])
                End If

            Case MoveFlags.Capture
                Dim target As Integer = pos.Mailbox([to])
                If target = PieceCodes.Empty Then Return False
                ' The target must hold an enemy piece; own pieces and empty squares fail.
                If PieceCodes.ColorOf(target) <> opp Then Return False
                If pt = PieceType.Pawn Then
                    ' Pawn captures use the attack table for the mover's color, so only forward
                    ' diagonal targets pass.
                    Return (Bitboard.PawnAttacks(col, from) And Bitboard.Bit([to])) <> 0UL
                Else
                    Return AttacksSquare(pos, pt, from, [to])
                End If

            Case MoveFlags.EnPassant
                If pt <> PieceType.Pawn Then Return False
                ' The destination must equal the stored en passant square and be empty. A negative
                ' stored square never matches a destination in 0 to 63.
                If [to] <> pos.EnPassantSquare Then Return False
                If pos.Mailbox([to]) <> PieceCodes.Empty Then Return False
                Return (Bitboard.PawnAttacks(col, from) And Bitboard.Bit([to])) <> 0UL

            Case MoveFlags.KingCastle, MoveFlags.QueenCastle
                ' Castling is accepted only for the fixed king squares with the matching right,
                ' empty squares between king and rook, and an unattacked king start, transit and
                ' landing square.
                If pt <> PieceType.King Then Return False
                If col = Color.White Then
                    If m.Flag = MoveFlags.KingCastle Then
                        If (pos.CastlingRights And Castling.WhiteKing) = 0 Then Return False
                        If from <> 4 OrElse [to] <> 6 Then Return False
                        If (pos.AllPieces And (Bitboard.Bit(5) Or Bitboard.Bit(6))) <> 0UL Then Return False
                        If pos.IsSquareAttacked(4, Color.Black) Then Return False
                        If pos.IsSquareAttacked(5, Color.Black) Then Return False
                        If pos.IsSquareAttacked(6, Color.Black) Then Return False
                    Else
                        If (pos.CastlingRights And Castling.WhiteQueen) = 0 Then Return False
                        If from <> 4 OrElse [to] <> 2 Then Return False
                        If (pos.AllPieces And (Bitboard.Bit(1) Or Bitboard.Bit(2) Or Bitboard.Bit(3))) <> 0UL Then Return False
                        If pos.IsSquareAttacked(4, Color.Black) Then Return False
                        If pos.IsSquareAttacked(3, Color.Black) Then Return False
                        If pos.IsSquareAttacked(2, Color.Black) Then Return False
                    End If
                Else
                    If m.Flag = MoveFlags.KingCastle Then
                        If (pos.CastlingRights And Castling.BlackKing) = 0 Then Return False
                        If from <> 60 OrElse [to] <> 62 Then Return False
                        If (pos.AllPieces And (Bitboard.Bit(61) Or Bitboard.Bit(62))) <> 0UL Then Return False
                        If pos.IsSquareAttacked(60, Color.White) Then Return False
                        If pos.IsSquareAttacked(61, Color.White) Then Return False
                        If pos.IsSquareAttacked(62, Color.White) Then Return False
                    Else
                        If (pos.CastlingRights And Castling.BlackQueen) = 0 Then Return False
                        If from <> 60 OrElse [to] <> 58 Then Return False
                        If (pos.AllPieces And (Bitboard.Bit(57) Or Bitboard.Bit(58) Or Bitboard.Bit(59))) <> 0UL Then Return False
                        If pos.IsSquareAttacked(60, Color.White) Then Return False
                        If pos.IsSquareAttacked(59, Color.White) Then Return False
                        If pos.IsSquareAttacked(58, Color.White) Then Return False
                    End If
                End If
                Return True

            Case Else
                ' Every remaining flag is a promotion, so only a pawn landing on the last rank
                ' qualifies.
                If pt <> PieceType.Pawn Then Return False
                Dim promRank As Integer = If(col = Color.White, 7, 0)
                If Bitboard.RankOf([to]) <> promRank Then Return False
                Dim fwd As Integer = If(col = Color.White, 8, -8)
                ' Flags at or above KnightPromoCapture are treated as capture-promotions,
                ' those below as quiet promotions.
                If m.Flag >= MoveFlags.KnightPromoCapture Then
                    ' A capture-promotion needs an enemy on the target and a diagonal pawn attack
                    ' onto it.
                    Dim target As Integer = pos.Mailbox([to])
                    If target = PieceCodes.Empty Then Return False
                    If PieceCodes.ColorOf(target) <> opp Then Return False
                    Return (Bitboard.PawnAttacks(col, from) And Bitboard.Bit([to])) <> 0UL
                Else
                    ' A quiet promotion must be a single forward step onto an empty square.
                    If [to] <> from + fwd Then Return False
                    Return pos.Mailbox([to]) = PieceCodes.Empty
                End If
        End Select
    End Function

    ''' <summary>
    ''' Tells whether a piece of type pt on from reaches toSq. Sliders use the current occupancy, so
    ''' a piece in between blocks the path, and a queen combines both slider lookups. Pawns and any
    ''' other type return False; IsPseudoLegal checks pawns itself.
    ''' </summary>
    Private Function AttacksSquare(pos As Position, pt As Integer, from As Integer, toSq As Integer) As Boolean
        Select Case pt
            Case PieceType.Knight
                Return (Bitboard.KnightAttacks(from) And Bitboard.Bit(toSq)) <> 0UL
            Case PieceType.Bishop
                Return (Magic.GetBishopAttacks(from, pos.AllPieces) And Bitboard.Bit(toSq)) <> 0UL
            Case PieceType.Rook
                Return (Magic.GetRookAttacks(from, pos.AllPieces) And Bitboard.Bit(toSq)) <> 0UL
            Case PieceType.Queen
                Return ((Magic.GetBishopAttacks(from, pos.AllPieces) Or Magic.GetRookAttacks(from, pos.AllPieces)) And Bitboard.Bit(toSq)) <> 0UL
            Case PieceType.King
                Return (Bitboard.KingAttacks(from) And Bitboard.Bit(toSq)) <> 0UL
            Case Else
                Return False
        End Select
    End Function

    ' -------------------------------------------------------------------------
    ' Perft utilities
    ' -------------------------------------------------------------------------

    Public Function Perft(pos As Position, depth As Integer) As ULong
        ' Counts leaf positions of legal move sequences down to the given depth. Depth 0 counts
        ' the current position as one node.
        If depth = 0 Then Return 1UL
        ' Each call allocates its own buffer, so recursive calls do not overwrite the list the
        ' caller is still looping over.
        Dim moves(MaxMoves - 1) As Move
        Dim n As Integer = GenerateMoves(pos, moves, False)
        Dim nodes As ULong = 0UL
        For i As Integer = 0 To n - 1
            Dim m As Move = moves(i)
            ' Moves that would capture a king are skipped before being made.
            If pos.CapturesKing(m) Then Continue For
            pos.MakeMove(m)
            ' After MakeMove the side to move has flipped, so SideToMove Xor 1 is the side that
            ' just moved. If its king is in check the move was illegal and adds nothing.
            ' UnmakeMove runs either way, restoring the position for the next move.
            If Not pos.InCheck(pos.SideToMove Xor 1) Then
                nodes += Perft(pos, depth - 1)
            End If
            pos.UnmakeMove(m)
        Next
        Return nodes
    End Function

    ''' <summary>
    ''' Prints each legal root move in UCI notation with its leaf count from Perft at depth - 1,
    ''' then the total. It uses Perft's legality filtering, so for depth 1 or more the total equals
    ''' Perft at the same depth.
    ''' </summary>
    Public Sub PerftDivide(pos As Position, depth As Integer)
        Dim moves(MaxMoves - 1) As Move
        Dim n As Integer = GenerateMoves(pos, moves, False)
        Dim total As ULong = 0UL
        For i As Integer = 0 To n - 1
            Dim m As Move = moves(i)
            If pos.CapturesKing(m) Then Continue For
            pos.MakeMove(m)
            If Not pos.InCheck(pos.SideToMove Xor 1) Then
                Dim cnt As ULong = Perft(pos, depth - 1)
                Console.WriteLine(Uci.MoveToUci(m) & ": " & cnt.ToString())
                total += cnt
            End If
            pos.UnmakeMove(m)
        Next
        Console.WriteLine("Total: " & total.ToString())
    End Sub

End Module
