''' <summary>
''' Move lists live in caller-supplied arrays of Move. Each generator writes from index 0 and
''' returns how many entries it filled. ScoreMove and OrderMoves then rank those entries in place.
''' IsPseudoLegal rechecks a single remembered move against the current board. Perft and PerftDivide
''' drive full generation recursively, and they discard moves that leave the mover's king attacked.
''' </summary>
Public Module MoveGen

    ''' <summary>
    ''' This is the capacity that callers allocate for a move list, as Perft does with
    ''' moves(MaxMoves - 1). The generators never compare count with the array length, so every
    ''' array passed to them must hold this many entries.
    ''' </summary>
    Public Const MaxMoves As Integer = 256

    ''' <summary>
    ''' This produces pseudo-legal moves only: a move may still leave the mover's own king attacked,
    ''' and the caller filters that out afterwards. With capturesOnly True the list holds captures,
    ''' en passant and every promotion. With capturesOnly False it also adds quiet pushes, double
    ''' pushes, quiet piece moves and castling. The moves array is filled from index 0, and the
    ''' return value is how many entries were written.
    ''' </summary>
    Public Function GenerateMoves(pos As Position, ByRef moves() As Move, capturesOnly As Boolean) As Integer
        ' count is both the number of moves produced so far and the index where the next move is
        ' written, so each store is followed by count += 1.
        Dim count = 0
        Dim us = pos.SideToMove
        ' Colors are combined with Xor 1, which relies on the two sides being the values 0 and 1.
        Dim them = us Xor 1
        Dim enemyPieces = pos.PiecesBB(them)
        Dim ownPieces = pos.PiecesBB(us)
        Dim allPieces = pos.AllPieces
        ' Squares with no piece of either color are the only legal targets for pawn pushes.
        Dim emptySquares = Not allPieces

        ' Pawns
        Dim pawns = pos.PieceBB(us, PieceCodes.Pawn)
        If pawns <> 0 Then
            ' push is the square offset of one step forward. Subtracting it from a target recovers
            ' the origin: a white pawn pushed to square 20 came from 12, and a black pawn pushed
            ' to 20 came from 28.
            Dim push = If(us = Color.White, 8, -8)
            ' White promotes on rank index 7 and black on rank index 0, each counted from the
            ' white side. The pawn start ranks mirror this as 1 and 6.
            Dim promoRank = If(us = Color.White, Bitboard.RankMask(7), Bitboard.RankMask(0))
            Dim startRank = If(us = Color.White, Bitboard.RankMask(1), Bitboard.RankMask(6))

            ' Single push
            Dim singlePush As ULong
            If us = Color.White Then
                singlePush = Bitboard.ShiftNorth(pawns) And emptySquares
            Else
                singlePush = Bitboard.ShiftSouth(pawns) And emptySquares
            End If

            ' Single pushes are split so that a push onto the last rank is never emitted as a
            ' plain Quiet move. It is only emitted as the four promotion moves below.
            Dim promoPush = singlePush And promoRank
            Dim normalPush = singlePush And Not promoRank

            ' For quiescence: skip quiet pushes unless they are promotions
            If Not capturesOnly Then
                Dim bb = normalPush
                While bb <> 0
                    Dim sq = Bitboard.PopLsb(bb)
                    ' The origin is derived rather than tracked, because each target bit came from
                    ' shifting exactly one pawn forward by one step.
                    moves(count) = New Move(sq - push, sq, MoveFlags.Quiet)
                    count += 1
                End While
            End If

            ' Promotion pushes (always generated - relevant for both modes)
            Dim pb = promoPush
            ' Each promotion square yields four moves in the order queen, knight, rook, bishop.
            ' One pawn reaching the last rank therefore adds four entries to count.
            While pb <> 0
                Dim sq = Bitboard.PopLsb(pb)
                moves(count) = New Move(sq - push, sq, MoveFlags.PromoQueen)
                count += 1
                moves(count) = New Move(sq - push, sq, MoveFlags.PromoKnight)
                count += 1
                moves(count) = New Move(sq - push, sq, MoveFlags.PromoRook)
                count += 1
                moves(count) = New Move(sq - push, sq, MoveFlags.PromoBishop)
                count += 1
            End While

            ' Double push (only from start rank)
            If Not capturesOnly Then
                ' Only pawns still on their start rank may double-push. Shifting just these pawns
                ' means both the intermediate square (step1) and the target (step2) must be empty.
                ' A pawn blocked on the first step never reaches step2.
                Dim onStartRank = pawns And startRank
                If onStartRank <> 0 Then
                    Dim step1 As ULong
                    If us = Color.White Then
                        step1 = Bitboard.ShiftNorth(onStartRank) And emptySquares
                    Else
                        step1 = Bitboard.ShiftSouth(onStartRank) And emptySquares
                    End If
                    Dim step2 As ULong
                    If us = Color.White Then
                        step2 = Bitboard.ShiftNorth(step1) And emptySquares
                    Else
                        step2 = Bitboard.ShiftSouth(step1) And emptySquares
                    End If
                    Dim bb = step2
                    While bb <> 0
                        Dim sq = Bitboard.PopLsb(bb)
                        ' The origin is two steps back: a white pawn landing on 28 started on 28 -
                        ' 16 = 12.
                        moves(count) = New Move(sq - push * 2, sq, MoveFlags.DoublePawn)
                        count += 1
                    End While
                End If
            End If

            ' Pawn captures
            Dim bb2 = pawns
            While bb2 <> 0
                Dim from = Bitboard.PopLsb(bb2)
                ' Captures are generated in both modes. PawnAttacks gives the diagonal squares for
                ' this pawn's color, and masking with enemyPieces keeps only the occupied enemy
                ' squares.
                Dim attacks = Bitboard.PawnAttacks(us, from) And enemyPieces
                While attacks <> 0
                    Dim [to] = Bitboard.PopLsb(attacks)
                    ' A capture that lands on the promotion rank becomes four promotion-capture
                    ' moves instead of one plain Capture.
                    If (Bitboard.Bit([to]) And promoRank) <> 0 Then
                        moves(count) = New Move(from, [to], MoveFlags.PromoCaptureQueen) : count += 1
                        moves(count) = New Move(from, [to], MoveFlags.PromoCaptureKnight) : count += 1
                        moves(count) = New Move(from, [to], MoveFlags.PromoCaptureRook) : count += 1
                        moves(count) = New Move(from, [to], MoveFlags.PromoCaptureBishop) : count += 1
                    Else
                        moves(count) = New Move(from, [to], MoveFlags.Capture) : count += 1
                    End If
                End While
            End While

            ' En passant
            If pos.EnPassantSquare >= 0 Then
                Dim epSq = pos.EnPassantSquare
                ' A pawn of our color can capture onto epSq exactly from the squares that an
                ' opposing pawn standing on epSq would attack. Looking up the attacks of the other
                ' color from epSq and masking with our pawns finds every capturer, up to two, in
                ' one step.
                Dim epAttackers = Bitboard.PawnAttacks(us Xor 1, epSq) And pawns
                While epAttackers <> 0
                    Dim from = Bitboard.PopLsb(epAttackers)
                    moves(count) = New Move(from, epSq, MoveFlags.EnPassant) : count += 1
                End While
            End If
        End If

        ' Knights
        Dim knights = pos.PieceBB(us, PieceCodes.Knight)
        While knights <> 0
            Dim from = Bitboard.PopLsb(knights)
            ' Removing our own pieces leaves empty squares and enemy squares. The capture-or-quiet
            ' flag below is then decided by testing the target against enemyPieces.
            Dim attacks = Bitboard.KnightAttacks(from) And Not ownPieces
            While attacks <> 0
                Dim [to] = Bitboard.PopLsb(attacks)
                ' In captures-only mode, targets that are empty are simply skipped, so no quiet
                ' move is emitted.
                If capturesOnly Then
                    If (Bitboard.Bit([to]) And enemyPieces) <> 0 Then
                        moves(count) = New Move(from, [to], MoveFlags.Capture) : count += 1
                    End If
                Else
                    Dim flag As MoveFlags = If((Bitboard.Bit([to]) And enemyPieces) <> 0, MoveFlags.Capture, MoveFlags.Quiet)
                    moves(count) = New Move(from, [to], flag) : count += 1
                End If
            End While
        End While

        ' King
        Dim kingSq = pos(us)
        ' The value read from pos(us) is used as the king's square. A negative value means there
        ' is no king, and king moves are skipped entirely.
        If kingSq >= 0 Then
            Dim attacks = Bitboard.KingAttacks(kingSq) And Not ownPieces
            While attacks <> 0
                Dim [to] = Bitboard.PopLsb(attacks)
                If capturesOnly Then
                    If (Bitboard.Bit([to]) And enemyPieces) <> 0 Then
                        moves(count) = New Move(kingSq, [to], MoveFlags.Capture) : count += 1
                    End If
                Else
                    Dim flag As MoveFlags = If((Bitboard.Bit([to]) And enemyPieces) <> 0, MoveFlags.Capture, MoveFlags.Quiet)
                    moves(count) = New Move(kingSq, [to], flag) : count += 1
                End If
            End While
        End If

        ' Bishop/Rook/Queen moves via magic bitboards
        Dim bishops = pos.PieceBB(us, PieceCodes.Bishop)
        Dim rooks = pos.PieceBB(us, PieceCodes.Rook)
        Dim queens = pos.PieceBB(us, PieceCodes.Queen)

        ' Queens are included in both the diagonal and the orthogonal pass. Their move set is the
        ' union of the two, and no target is produced twice because diagonal and straight rays
        ' never share a square.
        Dim diagSliders = bishops Or queens
        While diagSliders <> 0
            Dim from = Bitboard.PopLsb(diagSliders)
            ' The magic lookup uses full occupancy, so each ray stops at, and includes, the first
            ' piece hit. Masking out our own pieces then drops a blocker that belongs to us, while
            ' an enemy blocker stays as a capture target.
            Dim attacks = Magic.GetBishopAttacks(from, allPieces) And Not ownPieces
            While attacks <> 0
                Dim [to] = Bitboard.PopLsb(attacks)
                If capturesOnly Then
                    If (Bitboard.Bit([to]) And enemyPieces) <> 0 Then
                        moves(count) = New Move(from, [to], MoveFlags.Capture) : count += 1
                    End If
                Else
                    Dim flag As MoveFlags = If((Bitboard.Bit([to]) And enemyPieces) <> 0, MoveFlags.Capture, MoveFlags.Quiet)
                    moves(count) = New Move(from, [to], flag) : count += 1
                End If
            End While
        End While

        Dim orthSliders = rooks Or queens
        While orthSliders <> 0
            Dim from = Bitboard.PopLsb(orthSliders)
            Dim attacks = Magic.GetRookAttacks(from, allPieces) And Not ownPieces
            While attacks <> 0
                Dim [to] = Bitboard.PopLsb(attacks)
                If capturesOnly Then
                    If (Bitboard.Bit([to]) And enemyPieces) <> 0 Then
                        moves(count) = New Move(from, [to], MoveFlags.Capture) : count += 1
                    End If
                Else
                    Dim flag As MoveFlags = If((Bitboard.Bit([to]) And enemyPieces) <> 0, MoveFlags.Capture, MoveFlags.Quiet)
                    moves(count) = New Move(from, [to], flag) : count += 1
                End If
            End While
        End While

        ' Castling: only in quiet generation
        If Not capturesOnly Then
            ' Castling requires four things together: the right is still held, a rook of ours is
            ' on the corner, the squares between king and rook are empty, and the king's square
            ' plus the squares it passes and lands on are not attacked by the opponent.
            Dim rights = pos.CastlingRights
            Dim rooksBB = pos.PieceBB(us, PieceCodes.Rook)

            ' On the queen side, B1 (or B8) must be empty but is not tested for attack, because
            ' the king only travels from E through D to C.
            If us = Color.White Then
                ' White King Side: need H1 rook, F1 G1 empty, E1 F1 G1 not attacked
                If (rights And CastlingRight.WK) <> 0 AndAlso
                   (rooksBB And Bitboard.Bit(Square.H1)) <> 0 AndAlso
                   (allPieces And (Bitboard.Bit(Square.F1) Or Bitboard.Bit(Square.G1))) = 0 AndAlso
                   Not pos.IsSquareAttacked(Square.E1, Color.Black) AndAlso
                   Not pos.IsSquareAttacked(Square.F1, Color.Black) AndAlso
                   Not pos.IsSquareAttacked(Square.G1, Color.Black) Then
                    ' A castle is encoded as the king's move alone, E1 to G1, with the KingCastle
                    ' flag marking it as a castle.
                    moves(count) = New Move(Square.E1, Square.G1, MoveFlags.KingCastle) : count += 1
                End If
                ' White Queen Side: A1 rook, B1 C1 D1 empty, not attacked
                If (rights And CastlingRight.WQ) <> 0 AndAlso
                   (rooksBB And Bitboard.Bit(Square.A1)) <> 0 AndAlso
                   (allPieces And (Bitboard.Bit(Square.B1) Or Bitboard.Bit(Square.C1) Or Bitboard.Bit(Square.D1))) = 0 AndAlso
                   Not pos.IsSquareAttacked(Square.E1, Color.Black) AndAlso
                   Not pos.IsSquareAttacked(Square.D1, Color.Black) AndAlso
                   Not pos.IsSquareAttacked(Square.C1, Color.Black) Then
                    moves(count) = New Move(Square.E1, Square.C1, MoveFlags.QueenCastle) : count += 1
                End If
            Else
                ' Black King Side: H8 rook, F8 G8 empty, E8 F8 G8 not attacked
                If (rights And CastlingRight.BK) <> 0 AndAlso
                   (rooksBB And Bitboard.Bit(Square.H8)) <> 0 AndAlso
                   (allPieces And (Bitboard.Bit(Square.F8) Or Bitboard.Bit(Square.G8))) = 0 AndAlso
                   Not pos.IsSquareAttacked(Square.E8, Color.White) AndAlso
                   Not pos.IsSquareAttacked(Square.F8, Color.White) AndAlso
                   Not pos.IsSquareAttacked(Square.G8, Color.White) Then
                    moves(count) = New Move(Square.E8, Square.G8, MoveFlags.KingCastle) : count += 1
                End If
                If (rights And CastlingRight.BQ) <> 0 AndAlso
                   (rooksBB And Bitboard.Bit(Square.A8)) <> 0 AndAlso
                   (allPieces And (Bitboard.Bit(Square.B8) Or Bitboard.Bit(Square.C8) Or Bitboard.Bit(Square.D8))) = 0 AndAlso
                   Not pos.IsSquareAttacked(Square.E8, Color.White) AndAlso
                   Not pos.IsSquareAttacked(Square.D8, Color.White) AndAlso
                   Not pos.IsSquareAttacked(Square.C8, Color.White) Then
                    moves(count) = New Move(Square.E8, Square.C8, MoveFlags.QueenCastle) : count += 1
                End If
            End If
        End If

        ' The returned count tells the caller how many leading array entries are valid. Entries
        ' beyond it keep whatever they held before.
        Return count
    End Function

    ''' <summary>
    ''' Generate only quiet (non-capture, non-promotion) pseudo-legal moves.
    ''' Includes castling.
    ''' </summary>
    Public Function GenerateQuietMoves(pos As Position, ByRef moves() As Move) As Integer
        ' Its output complements GenerateMoves with capturesOnly True. That call supplies
        ' captures, en passant and all promotions, and this one supplies everything else, so
        ' together they give the same set as GenerateMoves with capturesOnly False.
        Dim count = 0
        Dim us = pos.SideToMove
        Dim allPieces = pos.AllPieces
        Dim emptySquares = Not allPieces

        ' Pawns: pushes only (no captures, no promotions)
        Dim pawns = pos.PieceBB(us, PieceCodes.Pawn)
        If pawns <> 0 Then
            Dim push = If(us = Color.White, 8, -8)
            Dim promoRank = If(us = Color.White, Bitboard.RankMask(7), Bitboard.RankMask(0))
            Dim startRank = If(us = Color.White, Bitboard.RankMask(1), Bitboard.RankMask(6))

            ' Single push (non-promo)
            Dim singlePush As ULong
            ' Shifting by one rank toward the opponent and masking with empty squares leaves one
            ' target bit per pushable pawn.
            If us = Color.White Then singlePush = Bitboard.ShiftNorth(pawns) And emptySquares Else singlePush = Bitboard.ShiftSouth(pawns) And emptySquares
            ' Pushes onto the last rank are left out here because they are promotions, which
            ' belong to the capture generator.
            Dim normalPush = singlePush And Not promoRank
            While normalPush <> 0
                Dim sq = Bitboard.PopLsb(normalPush)
                moves(count) = New Move(sq - push, sq, MoveFlags.Quiet) : count += 1
            End While

            ' Double push
            Dim onStartRank = pawns And startRank
            If onStartRank <> 0 Then
                Dim s1 As ULong
                ' As in GenerateMoves, the second step is shifted from the first. Both squares
                ' must therefore be empty before a double push is produced.
                If us = Color.White Then s1 = Bitboard.ShiftNorth(onStartRank) And emptySquares Else s1 = Bitboard.ShiftSouth(onStartRank) And emptySquares
                Dim s2 As ULong
                If us = Color.White Then s2 = Bitboard.ShiftNorth(s1) And emptySquares Else s2 = Bitboard.ShiftSouth(s1) And emptySquares
                While s2 <> 0
                    Dim sq = Bitboard.PopLsb(s2)
                    moves(count) = New Move(sq - push * 2, sq, MoveFlags.DoublePawn) : count += 1
                End While
            End If
        End If

        ' Knights: non-captures only
        Dim knights = pos.PieceBB(us, PieceCodes.Knight)
        While knights <> 0
            Dim from = Bitboard.PopLsb(knights)
            ' Masking with emptySquares instead of Not ownPieces drops enemy-occupied targets, so
            ' every move from this point on is flagged Quiet without a per-target test.
            Dim att = Bitboard.KnightAttacks(from) And emptySquares
            While att <> 0
                moves(count) = New Move(from, Bitboard.PopLsb(att), MoveFlags.Quiet) : count += 1
            End While
        End While

        ' King: non-captures only
        Dim kSq = pos(us)
        ' A negative king square skips king moves here as well.
        If kSq >= 0 Then
            Dim att = Bitboard.KingAttacks(kSq) And emptySquares
            While att <> 0
                moves(count) = New Move(kSq, Bitboard.PopLsb(att), MoveFlags.Quiet) : count += 1
            End While
        End If

        ' Sliders: non-captures only
        Dim diag = pos.PieceBB(us, PieceCodes.Bishop) Or pos.PieceBB(us, PieceCodes.Queen)
        While diag <> 0
            Dim from = Bitboard.PopLsb(diag)
            ' Blocked squares are excluded by the occupancy-aware lookup, and the empty-square
            ' mask removes the blocker itself whichever side it belongs to.
            Dim att = Magic.GetBishopAttacks(from, allPieces) And emptySquares
            While att <> 0
                moves(count) = New Move(from, Bitboard.PopLsb(att), MoveFlags.Quiet) : count += 1
            End While
        End While

        Dim orth = pos.PieceBB(us, PieceCodes.Rook) Or pos.PieceBB(us, PieceCodes.Queen)
        While orth <> 0
            Dim from = Bitboard.PopLsb(orth)
            Dim att = Magic.GetRookAttacks(from, allPieces) And emptySquares
            While att <> 0
                moves(count) = New Move(from, Bitboard.PopLsb(att), MoveFlags.Quiet) : count += 1
            End While
        End While

        ' Castling
        Dim rights = pos.CastlingRights
        Dim rooksBB = pos.PieceBB(us, PieceCodes.Rook)
        ' These castling tests repeat those in GenerateMoves, so a change to one set of conditions
        ' needs the same change in the other.
        If us = Color.White Then
            If (rights And CastlingRight.WK) <> 0 AndAlso (rooksBB And Bitboard.Bit(Square.H1)) <> 0 AndAlso
               (allPieces And (Bitboard.Bit(Square.F1) Or Bitboard.Bit(Square.G1))) = 0 AndAlso
               Not pos.IsSquareAttacked(Square.E1, Color.Black) AndAlso
               Not pos.IsSquareAttacked(Square.F1, Color.Black) AndAlso
               Not pos.IsSquareAttacked(Square.G1, Color.Black) Then
                moves(count) = New Move(Square.E1, Square.G1, MoveFlags.KingCastle) : count += 1
            End If
            If (rights And CastlingRight.WQ) <> 0 AndAlso (rooksBB And Bitboard.Bit(Square.A1)) <> 0 AndAlso
               (allPieces And (Bitboard.Bit(Square.B1) Or Bitboard.Bit(Square.C1) Or Bitboard.Bit(Square.D1))) = 0 AndAlso
               Not pos.IsSquareAttacked(Square.E1, Color.Black) AndAlso
               Not pos.IsSquareAttacked(Square.D1, Color.Black) AndAlso
               Not pos.IsSquareAttacked(Square.C1, Color.Black) Then
                moves(count) = New Move(Square.E1, Square.C1, MoveFlags.QueenCastle) : count += 1
            End If
        Else
            If (rights And CastlingRight.BK) <> 0 AndAlso (rooksBB And Bitboard.Bit(Square.H8)) <> 0 AndAlso
               (allPieces And (Bitboard.Bit(Square.F8) Or Bitboard.Bit(Square.G8))) = 0 AndAlso
               Not pos.IsSquareAttacked(Square.E8, Color.White) AndAlso
               Not pos.IsSquareAttacked(Square.F8, Color.White) AndAlso
               Not pos.IsSquareAttacked(Square.G8, Color.White) Then
                moves(count) = New Move(Square.E8, Square.G8, MoveFlags.KingCastle) : count += 1
            End If
            If (rights And CastlingRight.BQ) <> 0 AndAlso (rooksBB And Bitboard.Bit(Square.A8)) <> 0 AndAlso
               (allPieces And (Bitboard.Bit(Square.B8) Or Bitboard.Bit(Square.C8) Or Bitboard.Bit(Square.D8))) = 0 AndAlso
               Not pos.IsSquareAttacked(Square.E8, Color.White) AndAlso
               Not pos.IsSquareAttacked(Square.D8, Color.White) AndAlso
               Not pos.IsSquareAttacked(Square.C8, Color.White) Then
                moves(count) = New Move(Square.E8, Square.C8, MoveFlags.QueenCastle) : count += 1
            End If
        End If

        ' The result is the number of quiet moves written from index 0.
        Return count
    End Function

    ''' <summary>Assign a score to each move for ordering.</summary>
    Public Function ScoreMove(pos As Position, m As Move, ttMove As UShort,
                              killer1 As UShort, killer2 As UShort,
                              ByRef history As Integer(,,),
                              counterMove As UShort,
                              ByRef continuation As Integer(,,,,),
                              prevMove As UShort,
                              ByRef followUp As Integer(,,,,),
                              prevMove2 As UShort,
                              prevMove2Piece As Integer,
                              ByRef captureHistory As Integer(,,)) As Integer
        ' TT move gets highest priority
        If m.Value = ttMove Then Return 3000000

        ' Scores form tiers, and each tier must stay above the one below it. The TT move scores
        ' 3,000,000. Captures and promotion captures score about 1,000,000 plus terms. Quiet
        ' promotions score 950,000 plus the promoted piece's value. The two killers score 920,000
        ' and 910,000, the counter move 800,000, and all other quiet moves get their summed
        ' history. Quiet moves fall below the counter-move tier only while their history sums stay
        ' under 800,000.
        Select Case m.Flag
            ' Flags at or above PromoBishop are all handled as promotions here. m.IsCapture then
            ' separates promotion captures from quiet promotions.
            Case Is >= MoveFlags.PromoBishop
                ' Promotion captures: treat like MVV-LVA capture + promotion bonus
                If m.IsCapture Then
                    Dim capType = PieceCodes.PieceTypeOf(pos.Mailbox(m.ToSq))
                    ' A promotion capture is scored as if a pawn captured the victim, and the
                    ' promoted piece's value is added. With illustrative values of pawn 100, rook
                    ' 500 and queen 900, capturing a rook and promoting to a queen scores
                    ' 1,000,000 + 8,000 - 100 + 900 = 1,008,800.
                    Return 1000000 + PieceValues.Value(capType) * 16 - PieceValues.Value(PieceType.Pawn) + PieceValues.Value(m.PromotionType)
                Else
                    ' 950,000 places quiet promotions below every capture yet above the killers,
                    ' and the promoted piece's value puts a queen promotion ahead of an
                    ' underpromotion.
                    Return 950000 + PieceValues.Value(m.PromotionType)
                End If

            Case MoveFlags.Capture, MoveFlags.EnPassant
                Dim victimType As PieceType
                ' In an en passant capture the target square is empty, so the victim cannot be
                ' read from the mailbox and is fixed as a pawn.
                If m.Flag = MoveFlags.EnPassant Then
                    victimType = PieceType.Pawn
                Else
                    victimType = PieceCodes.PieceTypeOf(pos.Mailbox(m.ToSq))
                End If
                Dim attackerType = PieceCodes.PieceTypeOf(pos.Mailbox(m.FromSq))
                ' The capture-history term is clamped by CaptureHistoryScore. This keeps it small
                ' compared with the 16-times victim weight, so it mostly reorders captures of the
                ' same victim.
                Dim chScore = CaptureHistoryScore(captureHistory, CInt(victimType), m.ToSq, CInt(attackerType))
                ' MVV-LVA: Most Valuable Victim, Least Valuable Attacker
                ' For King captures (shouldn't normally happen, but guard against it)
                Dim lvaForKing As Integer = If(attackerType = PieceType.King, 0, PieceValues.Value(attackerType))
                ' Multiplying the victim value by 16 lets the victim dominate and the attacker
                ' only break ties. With illustrative values 100 and 300, a pawn taking a knight
                ' scores 1,000,000 + 4,800 - 100 = 1,004,700, and a knight taking a pawn scores
                ' 1,000,000 + 1,600 - 300 = 1,001,300.
                Return 1000000 + PieceValues.Value(victimType) * 16 + chScore - lvaForKing

            Case Else
                ' Killer moves (non-capture)
                If m.Value = killer1 Then Return 920000
                If m.Value = killer2 Then Return 910000
                ' Counter-move heuristic
                If m.Value = counterMove Then Return 800000
                ' History heuristic for quiet moves, including continuation history
                Dim pt = PieceCodes.PieceTypeOf(pos.Mailbox(m.FromSq))
                Dim pieceColor = PieceCodes.ColorOf(pos.Mailbox(m.FromSq))
                Dim hist = history(pieceColor, CInt(pt), m.ToSq)
                ' Add continuation history from previous move (if available)
                If prevMove <> 0 Then
                    ' A prevMove of zero means there is no previous move to link to, and the
                    ' continuation term is skipped.
                    Dim prevMoveObj = New Move(prevMove)
                    ' The previous move has already been played, so the piece it moved now stands
                    ' on its to-square. The continuation table is indexed by the opponent's color
                    ' because the opponent made that move.
                    Dim prevPT = PieceCodes.PieceTypeOf(pos.Mailbox(prevMoveObj.ToSq))
                    hist += continuation(pos.SideToMove Xor 1, CInt(prevPT), prevMoveObj.ToSq, CInt(pt), m.ToSq)
                End If
                ' Add follow-up history from two plies ago (if available and enabled)
                If prevMove2 <> 0 AndAlso SearchParams.FollowUpHistoryEnabled Then
                    ' The move two plies back was made by the side to move now, so follow-up
                    ' history is indexed by pos.SideToMove. The last move may have replaced the
                    ' piece on that move's to-square, which is why the piece is supplied
                    ' separately.
                    Dim prevMoveObj = New Move(prevMove2)
                    ' Use the piece from the stored Position.Mailbox (BEFORE MakeMove)
                    Dim prevPiece = prevMove2Piece
                    hist += followUp(pos.SideToMove, prevPiece, prevMoveObj.ToSq, CInt(pt), m.ToSq)
                End If
                ' A plain quiet move scores only its history sum, and that sum can be negative.
                ' Such moves then sort below every tiered move.
                Return hist
        End Select
    End Function

    ''' <summary>Compute clamped capture history contribution for move ordering.</summary>
    Public Function CaptureHistoryScore(ByRef captureHistory As Integer(,,),
                                        victimType As Integer, toSq As Integer,
                                        attackerType As Integer) As Integer
        ' Zero is returned when the feature is disabled or no table was given, so callers can pass
        ' Nothing safely in either case.
        If Not SearchParams.CaptureHistEnabled OrElse captureHistory Is Nothing Then Return 0
        ' Indices outside piece types 0 to 5 or squares 0 to 63 return zero instead of reading
        ' outside the table.
        If victimType < 0 OrElse victimType > 5 OrElse attackerType < 0 OrElse attackerType > 5 Then Return 0
        If toSq < 0 OrElse toSq > 63 Then Return 0
        ' The raw entry is scaled by the weight, then clipped to plus or minus the clamp. For
        ' instance, an entry of 50 with weight 2 and clamp 80 gives 100, which is returned as 80.
        Dim raw = captureHistory(victimType, toSq, attackerType) * SearchParams.CaptureHistWeight
        If raw > SearchParams.CaptureHistClamp Then Return SearchParams.CaptureHistClamp
        If raw < -SearchParams.CaptureHistClamp Then Return -SearchParams.CaptureHistClamp
        Return raw
    End Function

    ''' <summary>Score and sort moves in-place using insertion sort.</summary>
    Public Sub OrderMoves(pos As Position, ByRef moves() As Move, moveCount As Integer,
                          ByRef scores() As Integer,
                          ttMove As UShort, killer1 As UShort, killer2 As UShort,
                          ByRef history As Integer(,,),
                          counterMove As UShort,
                          ByRef continuation As Integer(,,,,),
                          prevMove As UShort,
                          ByRef followUp As Integer(,,,,),
                          prevMove2 As UShort,
                          prevMove2Piece As Integer,
                          ByRef captureHistory As Integer(,,))
        ' Score all moves
        For idx = 0 To moveCount - 1
            ' Each score lands at the same index as its move, and the sort below swaps both arrays
            ' together so the pairs stay aligned. scores must hold at least moveCount entries.
            scores(idx) = ScoreMove(pos, moves(idx), ttMove, killer1, killer2, history, counterMove, continuation, prevMove, followUp, prevMove2, prevMove2Piece, captureHistory)
        Next
        ' Insertion sort (small N, good cache locality)
        For i = 1 To moveCount - 1
            ' This is an insertion sort in descending order. The strict greater-than means equal
            ' scores never swap, so ties keep their generation order. For example, scores 5, 9, 7
            ' become 9, 5, 7 and then 9, 7, 5.
            Dim j = i
            While j > 0 AndAlso scores(j) > scores(j - 1)
                ' Swap scores and moves
                Dim s = scores(j)
                scores(j) = scores(j - 1)
                scores(j - 1) = s
                Dim mv = moves(j)
                moves(j) = moves(j - 1)
                moves(j - 1) = mv
                j -= 1
            End While
        Next
    End Sub

    ''' <summary>
    ''' Validate whether a TT move is pseudo-legal in the given position.
    ''' </summary>
    Public Function IsPseudoLegal(pos As Position, m As Move) As Boolean
        ' This checks whether a remembered move could be played on the current board without
        ' generating the full list. Like the generators, it ignores whether the mover's own king
        ' would be left attacked.
        Dim from = m.FromSq
        Dim toSq = m.ToSq
        ' The mailbox value zero means an empty square. Any other value must be a piece of the
        ' side to move for the move to be considered.
        Dim pc = pos.Mailbox(from)

        ' There must be a piece on the from-square
        If pc = 0 Then Return False

        Dim pieceColor = PieceCodes.ColorOf(pc)
        If pieceColor <> pos.SideToMove Then Return False

        Dim pt = CInt(PieceCodes.PieceTypeOf(pc))
        Dim them = pieceColor Xor 1

        Select Case m.Flag
            ' Quiet and double-push moves share the rule that the target must be empty, and that
            ' is checked once before the piece-specific tests.
            Case MoveFlags.Quiet, MoveFlags.DoublePawn
                ' Destination must be empty
                If pos.Mailbox(toSq) <> 0 Then Return False
                If pt = CInt(PieceType.Pawn) Then
                    Dim push = If(pieceColor = CInt(Color.White), 8, -8)
                    Dim promoRank = If(pieceColor = CInt(Color.White), 7, 0)
                    If m.Flag = MoveFlags.Quiet Then
                        ' Single push
                        If toSq <> from + push Then Return False
                        ' A single push onto the last rank is rejected under the Quiet flag,
                        ' because the generators only emit such pushes as promotions.
                        Return Bitboard.RankOf(toSq) <> promoRank
                    Else
                        ' Double push
                        Dim startRank = If(pieceColor = CInt(Color.White), 1, 6)
                        ' A double push must start on the pawn's start rank and land exactly two
                        ' steps forward. The target's emptiness was checked above, and the square
                        ' in between is checked next.
                        If Bitboard.RankOf(from) <> startRank Then Return False
                        If toSq <> from + 2 * push Then Return False
                        ' Both squares must be empty
                        Return pos.Mailbox(from + push) = 0
                    End If
                Else
                    ' Non-pawn quiet: check piece attacks that square (empty or path check)
                    Return AttacksSquare(pos, pt, from, toSq)
                End If

            ' A capture needs an enemy piece on the target. A pawn must also attack that square
            ' diagonally, and other pieces must reach it with their own attack pattern.
            Case MoveFlags.Capture
                Dim occupant = pos.Mailbox(toSq)
                If occupant = 0 Then Return False
                If PieceCodes.ColorOf(occupant) <> them Then Return False
                If pt = CInt(PieceType.Pawn) Then
                    Return (Bitboard.PawnAttacks(pieceColor, from) And Bitboard.Bit(toSq)) <> 0
                Else
                    Return AttacksSquare(pos, pt, from, toSq)
                End If

            ' En passant is valid only onto the current en passant square, which must be empty and
            ' diagonally attacked by this pawn.
            Case MoveFlags.EnPassant
                If pt <> CInt(PieceType.Pawn) Then Return False
                If toSq <> pos.EnPassantSquare Then Return False
                If pos.Mailbox(toSq) <> 0 Then Return False
                Return (Bitboard.PawnAttacks(pieceColor, from) And Bitboard.Bit(toSq)) <> 0

            Case MoveFlags.KingCastle, MoveFlags.QueenCastle
                ' King must be on source square (already confirmed), and must actually be a king
                If pt <> CInt(PieceType.King) Then Return False

                ' Castling checks mirror the generator's: the right is held, the from and to
                ' squares are the fixed king squares, the path is empty, and the king's start,
                ' crossing and landing squares are not attacked.
                If pieceColor = CInt(Color.White) Then
                    If m.Flag = MoveFlags.KingCastle Then
                        If (pos.CastlingRights And CastlingRight.WK) = 0 Then Return False
                        If from <> CInt(Square.E1) OrElse toSq <> CInt(Square.G1) Then Return False
                        If (pos.AllPieces And (Bitboard.Bit(Square.F1) Or Bitboard.Bit(Square.G1))) <> 0 Then Return False
                        If pos.IsSquareAttacked(CInt(Square.E1), CInt(Color.Black)) Then Return False
                        If pos.IsSquareAttacked(CInt(Square.F1), CInt(Color.Black)) Then Return False
                        If pos.IsSquareAttacked(CInt(Square.G1), CInt(Color.Black)) Then Return False
                        Return True
                    Else
                        If (pos.CastlingRights And CastlingRight.WQ) = 0 Then Return False
                        If from <> CInt(Square.E1) OrElse toSq <> CInt(Square.C1) Then Return False
                        If (pos.AllPieces And (Bitboard.Bit(Square.B1) Or Bitboard.Bit(Square.C1) Or Bitboard.Bit(Square.D1))) <> 0 Then Return False
                        If pos.IsSquareAttacked(CInt(Square.E1), CInt(Color.Black)) Then Return False
                        If pos.IsSquareAttacked(CInt(Square.D1), CInt(Color.Black)) Then Return False
                        If pos.IsSquareAttacked(CInt(Square.C1), CInt(Color.Black)) Then Return False
                        Return True
                    End If
                Else
                    If m.Flag = MoveFlags.KingCastle Then
                        If (pos.CastlingRights And CastlingRight.BK) = 0 Then Return False
                        If from <> CInt(Square.E8) OrElse toSq <> CInt(Square.G8) Then Return False
                        If (pos.AllPieces And (Bitboard.Bit(Square.F8) Or Bitboard.Bit(Square.G8))) <> 0 Then Return False
                        If pos.IsSquareAttacked(CInt(Square.E8), CInt(Color.White)) Then Return False
                        If pos.IsSquareAttacked(CInt(Square.F8), CInt(Color.White)) Then Return False
                        If pos.IsSquareAttacked(CInt(Square.G8), CInt(Color.White)) Then Return False
                        Return True
                    Else
                        If (pos.CastlingRights And CastlingRight.BQ) = 0 Then Return False
                        If from <> CInt(Square.E8) OrElse toSq <> CInt(Square.C8) Then Return False
                        If (pos.AllPieces And (Bitboard.Bit(Square.B8) Or Bitboard.Bit(Square.C8) Or Bitboard.Bit(Square.D8))) <> 0 Then Return False
                        If pos.IsSquareAttacked(CInt(Square.E8), CInt(Color.White)) Then Return False
                        If pos.IsSquareAttacked(CInt(Square.D8), CInt(Color.White)) Then Return False
                        If pos.IsSquareAttacked(CInt(Square.C8), CInt(Color.White)) Then Return False
                        Return True
                    End If
                End If

            ' All remaining flags are promotions. Each needs a pawn landing on the last rank.
            ' Flags at or above PromoCaptureBishop are treated as captures needing an enemy on a
            ' diagonal, and the rest as a one-step push onto an empty square.
            Case Else
                If pt <> CInt(PieceType.Pawn) Then Return False
                Dim promoRank = If(pieceColor = CInt(Color.White), 7, 0)
                If Bitboard.RankOf(toSq) <> promoRank Then Return False
                Dim push = If(pieceColor = CInt(Color.White), 8, -8)
                If m.Flag >= MoveFlags.PromoCaptureBishop Then
                    Dim occupant = pos.Mailbox(toSq)
                    If occupant = 0 Then Return False
                    If PieceCodes.ColorOf(occupant) <> them Then Return False
                    Return (Bitboard.PawnAttacks(pieceColor, from) And Bitboard.Bit(toSq)) <> 0
                Else
                    If toSq <> from + push Then Return False
                    Return pos.Mailbox(toSq) = 0
                End If
        End Select
    End Function

    ''' <summary>
    ''' This says whether a non-pawn piece on from reaches toSq on the current board. Sliders use
    ''' the current occupancy, so a path blocked before toSq gives False. Pawns and unknown types
    ''' fall through to False.
    ''' </summary>
    Private Function AttacksSquare(pos As Position, pt As Integer, from As Integer, toSq As Integer) As Boolean
        Select Case pt
            Case CInt(PieceType.Knight)
                Return (Bitboard.KnightAttacks(from) And Bitboard.Bit(toSq)) <> 0
            Case CInt(PieceType.Bishop)
                Return (Magic.GetBishopAttacks(from, pos.AllPieces) And Bitboard.Bit(toSq)) <> 0
            Case CInt(PieceType.Rook)
                Return (Magic.GetRookAttacks(from, pos.AllPieces) And Bitboard.Bit(toSq)) <> 0
            Case CInt(PieceType.Queen)
                Return ((Magic.GetBishopAttacks(from, pos.AllPieces) Or Magic.GetRookAttacks(from, pos.AllPieces)) And Bitboard.Bit(toSq)) <> 0
            Case CInt(PieceType.King)
                Return (Bitboard.KingAttacks(from) And Bitboard.Bit(toSq)) <> 0
        End Select
        Return False
    End Function

    ''' <summary>Performs perft to count leaf nodes (for validation testing).</summary>
    Public Function Perft(pos As Position, depth As Integer) As ULong
        ' A depth of zero counts the current position as one leaf, so depth 1 returns the number
        ' of legal moves. From the standard starting position that is 20.
        If depth = 0 Then Return 1

        ' Each call allocates its own list, because the recursive call below would otherwise
        ' overwrite the moves this loop is still iterating.
        Dim moves(MaxMoves - 1) As Move
        Dim count = GenerateMoves(pos, moves, False)
        Dim total As ULong = 0

        For i = 0 To count - 1
            Dim m = moves(i)
            ' Moves that would capture a king are skipped before being made.
            If pos.CapturesKing(m) Then Continue For

            pos.MakeMove(m)
            ' After MakeMove the side that just moved is SideToMove Xor 1. If its king is
            ' attacked, the pseudo-legal move was illegal and its subtree is not counted.
            If Not pos.InCheck(pos.SideToMove Xor 1) Then
                total += Perft(pos, depth - 1)
            End If
            ' UnmakeMove runs for every made move, including illegal ones, so the position is
            ' restored before the next move in the list.
            pos.UnmakeMove(m)
        Next

        ' The total is the number of legal move sequences of exactly the requested depth.
        Return total
    End Function

    ''' <summary>Performs perft with node breakdown at root level.</summary>
    Public Sub PerftDivide(pos As Position, depth As Integer)
        ' This uses the same legality filter as Perft, but prints each root move's subtree count.
        ' Perft returns 1 only at exactly zero, so depth is expected to be at least 1.
        Dim moves(MaxMoves - 1) As Move
        Dim count = GenerateMoves(pos, moves, False)
        Dim total As ULong = 0

        For i = 0 To count - 1
            Dim m = moves(i)
            If pos.CapturesKing(m) Then Continue For

            pos.MakeMove(m)
            If Not pos.InCheck(pos.SideToMove Xor 1) Then
                Dim nodes = Perft(pos, depth - 1)
                ' Each line shows a root move in UCI notation with its leaf count, which allows
                ' per-move comparison against another move counter.
                Console.WriteLine($"{Uci.MoveToUci(m)}: {nodes}")
                total += nodes
            End If
            pos.UnmakeMove(m)
        Next

        ' The printed total equals what Perft returns for the same position and depth.
        Console.WriteLine($"Total: {total}")
    End Sub

End Module
