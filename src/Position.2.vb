' Holds a chess position as per-piece bitboards kept in step with a square-by-square mailbox, and
' changes it in place through MakeMove/UnmakeMove and the null-move pair. SetFen fills the board
' with raw piece adds, trims the castling rights to what the board allows, and then rebuilds both
' Zobrist keys from scratch. MakeMove instead updates the keys incrementally through the keyed
' add/remove helpers and pushes an UndoInfo record onto UndoData. UnmakeMove pops that record,
' moves pieces back with the raw helpers and copies the saved keys, rights and counters back, so
' the unmake calls must come in the reverse order of the make calls. Attack queries combine the
' Bitboard and Magic tables with the current bitboards, MoveIsLegal is a make, check and unmake
' round trip, and IsRepetition scans the saved keys on the undo stack.
Imports System.Text
Imports System.Numerics

''' <summary>
''' Represents a complete board position with incremental updates of piece
''' placement, side to move, castling rights, en passant square, move counters
''' and both hash keys. Board geometry uses little-endian rank-file mapping:
''' A1 = 0 through H8 = 63, so rank is <c>sq &gt;&gt; 3</c> and file is
''' <c>sq And 7</c>. On the board, black is at the top (rank 7) and white at
''' the bottom (rank 0). Contains no search logic of its own.
''' </summary>
Public Class Position
    ''' <summary>Piece bitboards indexed as <c>PieceBB(color, pieceType)</c>.</summary>
    Public PieceBB(1, 5) As ULong

    ''' <summary>All pieces by color: <c>PiecesBB(color)</c>.</summary>
    Public PiecesBB(1) As ULong

    ''' <summary>All occupied squares.</summary>
    Public AllPieces As ULong

    ''' <summary>Piece code per square; 0 for empty.</summary>
    Public Mailbox(63) As Integer

    ''' <summary>Side to move: 0 = white, 1 = black.</summary>
    Public SideToMove As Integer

    ''' <summary>Castling rights bitmask: 1 = K, 2 = Q, 4 = k, 8 = q.</summary>
    Public CastlingRights As Integer

    ''' <summary>En passant target square, or -1 if none.</summary>
    Public EnPassantSquare As Integer

    ''' <summary>Plies since the last irreversible move.</summary>
    Public FiftyMove As Integer

    ''' <summary>Full move number, starting at 1.</summary>
    Public FullMoveNumber As Integer

    ''' <summary>Full position hash.</summary>
    Public Key As ULong

    ''' <summary>Pawn-only hash.</summary>
    Public PawnKey As ULong

    ''' <summary>History stack capacity for undo info.</summary>
    Public Const MaxUndo As Integer = 4096

    ''' <summary>Current undo stack height.</summary>
    Public UndoCount As Integer = 0

    ''' <summary>Undo records for make and unmake state restoration.</summary>
    Public UndoData(MaxUndo) As UndoInfo

    ''' <summary>Clears all state to an empty board.</summary>
    Public Sub Reset()
        ' Array.Clear on the 2-D array uses its total Length of 12, so every colour/type bitboard
        ' is zeroed. UndoData entries are left as they are; resetting UndoCount to 0 is what
        ' discards them.
        Array.Clear(PieceBB, 0, PieceBB.Length)
        Array.Clear(Mailbox, 0, Mailbox.Length)
        PiecesBB(0) = 0UL
        PiecesBB(1) = 0UL
        AllPieces = 0UL
        SideToMove = 0
        CastlingRights = 0
        EnPassantSquare = -1
        FiftyMove = 0
        FullMoveNumber = 1
        Key = 0UL
        PawnKey = 0UL
        UndoCount = 0
    End Sub

    ''' <summary>Gets the king square for <paramref name="color"/>, or -1 if absent.</summary>
    Default Public ReadOnly Property KingSquare(ByVal color As Integer) As Integer
        Get
            ' The default property lets a caller write pos(color) for the king square. If a colour
            ' had more than one king bit, TrailingZeroCount would return the lowest-numbered one.
            Dim kings As ULong = PieceBB(color, CInt(PieceType.King))
            If kings = 0 Then
                Return -1
            End If
            Return BitOperations.TrailingZeroCount(kings)
        End Get
    End Property

    ''' <summary>True if <paramref name="color"/> king is currently in check.</summary>
    Public Function InCheck(ByVal color As Integer) As Boolean
        Dim kingSq As Integer = KingSquare(color)
        ' With no king on the board, the colour is reported as not in check rather than failing on
        ' square -1.
        If kingSq < 0 Then
            Return False
        End If
        Return IsSquareAttacked(kingSq, color Xor 1)
    End Function

    ''' <summary>True if <paramref name="sq"/> is attacked by <paramref name="byColor"/>.</summary>
    Public Function IsSquareAttacked(ByVal sq As Integer, ByVal byColor As Integer) As Boolean
        ' A pawn of byColor attacks sq exactly when it stands on a square that a pawn of the other
        ' colour on sq would attack. For example, with sq = e4 (28) and byColor black, a white
        ' pawn on e4 attacks d5 (35) and f5 (37), and a black pawn on either of those squares hits
        ' e4.
        If (Bitboard.PawnAttacks(byColor Xor 1, sq) And PieceBB(byColor, CInt(PieceType.Pawn))) <> 0UL Then
            Return True
        End If
        If (Bitboard.KnightAttacks(sq) And PieceBB(byColor, CInt(PieceType.Knight))) <> 0UL Then
            Return True
        End If
        If (Bitboard.KingAttacks(sq) And PieceBB(byColor, CInt(PieceType.King))) <> 0UL Then
            Return True
        End If

        ' Sliders are tested last against the live occupancy, and queens are folded into both the
        ' diagonal and the orthogonal test.
        Dim occ As ULong = AllPieces
        If (Magic.GetBishopAttacks(sq, occ) And (PieceBB(byColor, CInt(PieceType.Bishop)) Or PieceBB(byColor, CInt(PieceType.Queen)))) <> 0UL Then
            Return True
        End If
        If (Magic.GetRookAttacks(sq, occ) And (PieceBB(byColor, CInt(PieceType.Rook)) Or PieceBB(byColor, CInt(PieceType.Queen)))) <> 0UL Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>Returns a bitboard of all pieces that attack <paramref name="sq"/> under <paramref name="occ"/> occupancy.</summary>
    Public Function AttacksTo(ByVal sq As Integer, ByVal occ As ULong, ByVal byColor As Integer) As ULong
        ' Unlike IsSquareAttacked, this takes the occupancy as a parameter, so a caller can pass a
        ' board with pieces removed to reveal attackers standing behind them. It returns every
        ' attacker at once instead of stopping at the first.
        Return (Bitboard.PawnAttacks(byColor Xor 1, sq) And PieceBB(byColor, CInt(PieceType.Pawn))) _
            Or (Bitboard.KnightAttacks(sq) And PieceBB(byColor, CInt(PieceType.Knight))) _
            Or (Bitboard.KingAttacks(sq) And PieceBB(byColor, CInt(PieceType.King))) _
            Or (Magic.GetBishopAttacks(sq, occ) And (PieceBB(byColor, CInt(PieceType.Bishop)) Or PieceBB(byColor, CInt(PieceType.Queen)))) _
            Or (Magic.GetRookAttacks(sq, occ) And (PieceBB(byColor, CInt(PieceType.Rook)) Or PieceBB(byColor, CInt(PieceType.Queen))))
    End Function

    ''' <summary>
    ''' Returns the squares from which a <paramref name="color"/> piece of type
    ''' <paramref name="pt"/> would attack <paramref name="sq"/> under
    ''' <paramref name="occ"/> occupancy.
    ''' </summary>
    Public Function AttacksToOfType(ByVal sq As Integer, ByVal occ As ULong, ByVal color As Integer, ByVal pt As PieceType) As ULong
        Select Case pt
            Case PieceType.Pawn
                ' Only attack squares are returned, not pieces; the caller ANDs the result with
                ' the bitboard of the piece it wants. The colour flip here follows the same pawn
                ' reasoning as IsSquareAttacked.
                Return Bitboard.PawnAttacks(color Xor 1, sq)
            Case PieceType.Knight
                Return Bitboard.KnightAttacks(sq)
            Case PieceType.Bishop
                Return Magic.GetBishopAttacks(sq, occ)
            Case PieceType.Rook
                Return Magic.GetRookAttacks(sq, occ)
            Case PieceType.Queen
                Return Magic.GetBishopAttacks(sq, occ) Or Magic.GetRookAttacks(sq, occ)
            Case Else
                ' Case Else handles King and any other value passed in.
                Return Bitboard.KingAttacks(sq)
        End Select
    End Function

    ''' <summary>Loads the standard chess starting position.</summary>
    Public Sub SetStartPosition()
        SetFen("rnbqkbnr/pppppppp/8/8/8/8/PPPPPPPP/RNBQKBNR w KQkq - 0 1")
    End Sub

    ''' <summary>
    ''' Returns true when <paramref name="fen"/> names a Position this class can
    ''' represent: exactly 8 ranks of exactly 8 squares each, with exactly one
    ''' white king and one black king. Pawns on rank 1 or rank 8 are rejected.
    ''' Castling rights, en passant square and counters are not checked;
    ''' <see cref="SetFen"/> sanitizes them.
    ''' </summary>
    Public Function IsValidFen(ByVal fen As String) As Boolean
        If String.IsNullOrEmpty(fen) Then Return False

        Dim fields = fen.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
        If fields.Length = 0 Then Return False

        ' Only the placement field is checked, and an empty placement field splits into a single
        ' rank, which fails the count of 8.
        Dim ranks = fields(0).Split("/"c)
        If ranks.Length <> 8 Then Return False

        Dim whiteKings = 0
        Dim blackKings = 0
        Dim rankIdx = 0
        For Each [rank] In ranks
            Dim squareCount = 0
            For Each c In [rank]
                ' Digits add empty squares. '0' and '9' fall through to the Else branch because
                ' CharToPiece returns 0 for them. Runs are not required to be merged, so "44"
                ' still totals 8.
                If c >= "1"c AndAlso c <= "8"c Then
                    squareCount += Asc(c) - AscW("0"c)
                ElseIf CharToPiece(c) <> 0 Then
                    squareCount += 1
                    If c = "K"c Then whiteKings += 1
                    If c = "k"c Then blackKings += 1
                    ' rankIdx 0 is the first rank listed, which is rank 8, and rankIdx 7 is rank
                    ' 1. So "4P3" as the first rank is rejected.
                    If (c = "P"c OrElse c = "p"c) AndAlso (rankIdx = 0 OrElse rankIdx = 7) Then Return False
                Else
                    Return False
                End If
            Next
            ' An over-full rank is only caught here, after the whole rank has been summed; for
            ' example "rnbqkbnr1" sums to 9.
            If squareCount <> 8 Then Return False
            rankIdx += 1
        Next

        Return whiteKings = 1 AndAlso blackKings = 1
    End Function

    ''' <summary>Parses a FEN string into the position.</summary>
    Public Sub SetFen(ByVal fen As String)
        ' This method does no validation of its own; malformed input is meant to be screened by
        ' IsValidFen first.
        Reset()
        Dim fields = fen.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
        Dim ranks = fields(0).Split("/"c)
        ' FEN lists rank 8 first, so rankIndex counts down from 7, and square = rank * 8 + file,
        ' with file counting up from the a-file.
        Dim rankIndex As Integer = 7
        For Each [rank] In ranks
            Dim file As Integer = 0
            For Each c In [rank]
                If Char.IsDigit(c) Then
                    file += Asc(c) - AscW("0"c)
                Else
                    Dim pc As Integer = CharToPiece(c)
                    Dim sq As Integer = rankIndex * 8 + file
                    AddRawPiece(sq, pc)
                    file += 1
                End If
            Next
            rankIndex -= 1
        Next

        If fields.Length > 1 Then
            ' Any side token other than "w" is taken as black.
            SideToMove = If(fields(1) = "w", 0, 1)
        End If
        If fields.Length > 2 Then
            CastlingRights = ParseCastling(fields(2))
        End If
        If fields.Length > 3 AndAlso fields(3) <> "-" Then
            Dim ep As Integer = Uci.SquareFromName(fields(3))
            ' The target square is kept only if it is on the sixth rank from the mover's view and
            ' empty, the opposing pawn that just pushed stands behind it, and a pawn of the side
            ' to move can capture onto it. Example: white to move with "d6" gives 43 on rank 5; a
            ' black pawn must be on d5 (35), and a white pawn on c5 (34) or e5 (36).
            Dim epRank As Integer = If(SideToMove = CInt(Side.White), 5, 2)
            Dim pushedPawnSq As Integer = If(SideToMove = CInt(Side.White), ep - 8, ep + 8)
            If ep >= 0 AndAlso Bitboard.RankOf(ep) = epRank AndAlso Mailbox(ep) = 0 AndAlso Mailbox(pushedPawnSq) = PieceCodes.Make(SideToMove Xor 1, PieceType.Pawn) AndAlso (Bitboard.PawnAttacks(SideToMove Xor 1, ep) And PieceBB(SideToMove, CInt(PieceType.Pawn))) <> 0UL Then
                EnPassantSquare = ep
            Else
                EnPassantSquare = -1
            End If
        End If
        If fields.Length > 4 Then
            ' Integer.TryParse writes 0 into FiftyMove when the field is not a number.
            Integer.TryParse(fields(4), FiftyMove)
        End If
        ' A missing or non-positive full-move number leaves or forces the value 1 set by Reset.
        If fields.Length > 5 AndAlso (Not Integer.TryParse(fields(5), FullMoveNumber) OrElse FullMoveNumber < 1) Then
            FullMoveNumber = 1
        End If
        ' The castling rights must be trimmed before the keys are built, because the castling key
        ' is indexed by the whole rights mask.
        SanitizeCastlingRights()
        RecomputeKeys()
    End Sub

    Private Sub SanitizeCastlingRights()
        ' Squares 4 and 60 are e1 and e8. A right survives only if its king is on its home square
        ' and the matching rook is on its corner.
        Dim whiteKingHome As Boolean = Mailbox(4) = CInt(PieceCodes.Make(CInt(Side.White), PieceType.King))
        Dim blackKingHome As Boolean = Mailbox(60) = CInt(PieceCodes.Make(CInt(Side.Black), PieceType.King))
        Dim whiteRook As Integer = PieceCodes.Make(CInt(Side.White), PieceType.Rook)
        Dim blackRook As Integer = PieceCodes.Make(CInt(Side.Black), PieceType.Rook)

        Dim allowed As Integer = 0
        If whiteKingHome Then
            If Mailbox(7) = whiteRook Then allowed = allowed Or 1
            If Mailbox(0) = whiteRook Then allowed = allowed Or 2
        End If
        If blackKingHome Then
            If Mailbox(63) = blackRook Then allowed = allowed Or 4
            If Mailbox(56) = blackRook Then allowed = allowed Or 8
        End If

        ' Rights can only be removed, never added. For example, "KQkq" (15) with no white rook on
        ' a1 gives 15 And 13 = 13.
        CastlingRights = CastlingRights And allowed
    End Sub

    Private Function ParseCastling(ByVal s As String) As Integer
        Dim rights As Integer = 0
        ' Characters other than K, Q, k and q are ignored, so "-" would also give 0 without this
        ' early return.
        If s = "-" Then Return 0
        For Each c In s
            Select Case c
                Case "K"c : rights = rights Or 1
                Case "Q"c : rights = rights Or 2
                Case "k"c : rights = rights Or 4
                Case "q"c : rights = rights Or 8
            End Select
        Next
        Return rights
    End Function

    ''' <summary>Converts a FEN piece character to a piece code.</summary>
    Public Function CharToPiece(ByVal ch As Char) As Integer
        Select Case ch
            Case "P"c : Return PieceCodes.Make(CInt(Side.White), PieceType.Pawn)
            Case "N"c : Return PieceCodes.Make(CInt(Side.White), PieceType.Knight)
            Case "B"c : Return PieceCodes.Make(CInt(Side.White), PieceType.Bishop)
            Case "R"c : Return PieceCodes.Make(CInt(Side.White), PieceType.Rook)
            Case "Q"c : Return PieceCodes.Make(CInt(Side.White), PieceType.Queen)
            Case "K"c : Return PieceCodes.Make(CInt(Side.White), PieceType.King)
            Case "p"c : Return PieceCodes.Make(CInt(Side.Black), PieceType.Pawn)
            Case "n"c : Return PieceCodes.Make(CInt(Side.Black), PieceType.Knight)
            Case "b"c : Return PieceCodes.Make(CInt(Side.Black), PieceType.Bishop)
            Case "r"c : Return PieceCodes.Make(CInt(Side.Black), PieceType.Rook)
            Case "q"c : Return PieceCodes.Make(CInt(Side.Black), PieceType.Queen)
            Case "k"c : Return PieceCodes.Make(CInt(Side.Black), PieceType.King)
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>
    ''' This rebuilds both keys from nothing; SetFen uses it, while MakeMove keeps the same sums up
    ''' to date by XORing pieces in and out.
    ''' </summary>
    Private Sub RecomputeKeys()
        Key = 0UL
        PawnKey = 0UL
        For color As Integer = 0 To 1
            For pt As Integer = 0 To 5
                Dim bb As ULong = PieceBB(color, pt)
                While bb <> 0UL
                    Dim sq As Integer = Bitboard.PopLsb(bb)
                    Key = Key Xor Zobrist.PieceKeys(color, pt, sq)
                    ' Piece type 0 is the pawn, so PawnKey hashes only pawn placement per colour.
                    If pt = 0 Then PawnKey = PawnKey Xor Zobrist.PawnKeys(color, sq)
                End While
            Next
        Next
        ' Castling is hashed as one key per whole 4-bit mask, en passant by file only, and the
        ' side key is included only when black is to move. MakeMove follows the same rules.
        If CastlingRights <> 0 Then Key = Key Xor Zobrist.CastlingKeys(CastlingRights)
        If EnPassantSquare >= 0 Then Key = Key Xor Zobrist.EnPassantKeys(Bitboard.FileOf(EnPassantSquare))
        If SideToMove = 1 Then Key = Key Xor Zobrist.SideKey
    End Sub

    ''' <summary>
    ''' These raw helpers touch the bitboards and the mailbox but not the keys. UnmakeMove can use
    ''' them because it restores the keys wholesale from the undo record.
    ''' </summary>
    Private Sub AddRawPiece(ByVal sq As Integer, ByVal code As Integer)
        Dim color As Integer = PieceCodes.ColorOf(code)
        Dim pt As Integer = CInt(PieceCodes.PieceTypeOf(code))
        PieceBB(color, pt) = PieceBB(color, pt) Or Bitboard.Bit(sq)
        PiecesBB(color) = PiecesBB(color) Or Bitboard.Bit(sq)
        AllPieces = AllPieces Or Bitboard.Bit(sq)
        Mailbox(sq) = code
    End Sub

    ''' <summary>
    ''' The piece's identity is read from the mailbox. The square must be occupied: on an empty
    ''' square the XORs would set bits instead of clearing them.
    ''' </summary>
    Private Sub RemoveRawPiece(ByVal sq As Integer)
        Dim code As Integer = Mailbox(sq)
        Dim color As Integer = PieceCodes.ColorOf(code)
        Dim pt As Integer = CInt(PieceCodes.PieceTypeOf(code))
        PieceBB(color, pt) = PieceBB(color, pt) Xor Bitboard.Bit(sq)
        PiecesBB(color) = PiecesBB(color) Xor Bitboard.Bit(sq)
        AllPieces = AllPieces Xor Bitboard.Bit(sq)
        Mailbox(sq) = 0
    End Sub

    Private Sub MoveRawPiece(ByVal from As Integer, ByVal toSq As Integer)
        Dim code As Integer = Mailbox(from)
        RemoveRawPiece(from)
        AddRawPiece(toSq, code)
    End Sub

    ''' <summary>
    ''' This adds the piece and XORs its Zobrist key in; the keyed remove XORs the same key out, so
    ''' adding and then removing the same piece leaves Key unchanged.
    ''' </summary>
    Private Sub AddPieceKeyed(ByVal sq As Integer, ByVal code As Integer)
        AddRawPiece(sq, code)
        Dim color As Integer = PieceCodes.ColorOf(code)
        Dim pt As Integer = CInt(PieceCodes.PieceTypeOf(code))
        Key = Key Xor Zobrist.PieceKeys(color, pt, sq)
        If pt = 0 Then PawnKey = PawnKey Xor Zobrist.PawnKeys(color, sq)
    End Sub

    Private Sub RemovePieceKeyed(ByVal sq As Integer)
        ' The code is captured before RemoveRawPiece clears the mailbox entry, because the key
        ' lookup needs it.
        Dim code As Integer = Mailbox(sq)
        Dim color As Integer = PieceCodes.ColorOf(code)
        Dim pt As Integer = CInt(PieceCodes.PieceTypeOf(code))
        RemoveRawPiece(sq)
        Key = Key Xor Zobrist.PieceKeys(color, pt, sq)
        If pt = 0 Then PawnKey = PawnKey Xor Zobrist.PawnKeys(color, sq)
    End Sub

    Private Sub MovePieceKeyed(ByVal from As Integer, ByVal toSq As Integer)
        Dim code As Integer = Mailbox(from)
        RemovePieceKeyed(from)
        AddPieceKeyed(toSq, code)
    End Sub

    ''' <summary>
    ''' Clears the right tied to a corner square of colour col. It is called both when that colour's
    ''' rook leaves a corner and when an enemy captures onto the corner. For example, a capture on
    ''' h8 (63) clears bit 4 (k).
    ''' </summary>
    Private Sub UpdateCastlingRookMove(ByVal col As Integer, ByVal sq As Integer)
        If col = CInt(Side.White) Then
            If sq = 0 Then CastlingRights = CastlingRights And (Not 2)
            If sq = 7 Then CastlingRights = CastlingRights And (Not 1)
        Else
            If sq = 56 Then CastlingRights = CastlingRights And (Not 8)
            If sq = 63 Then CastlingRights = CastlingRights And (Not 4)
        End If
    End Sub

    ''' <summary>Applies <paramref name="m"/> to the position and updates history.</summary>
    Public Sub MakeMove(ByVal m As Move)
        ' The record keeps everything the unmake needs that cannot be worked out from the board:
        ' the prior keys, rights, counters, en passant square, and what was captured or promoted.
        Dim u As UndoInfo = UndoData(UndoCount)
        UndoCount += 1
        u.CapturedCode = 0
        u.EnPassantSquare = EnPassantSquare
        u.CastlingRights = CastlingRights
        u.FiftyMove = FiftyMove
        u.FullMoveNumber = FullMoveNumber
        u.Key = Key
        u.PawnKey = PawnKey
        u.Flag = m.Flag
        u.FromSq = m.FromSq
        u.ToSq = m.ToSq
        u.PromoCode = 0
        u.CastleRookFrom = -1
        u.CastleRookTo = -1
        ' The -1 and 0 defaults mark that no rook, en passant victim or promotion piece is
        ' involved; UnmakeMove checks those markers before restoring anything.
        u.EpCapturedSq = -1

        Dim flag As Integer = m.Flag
        Dim f As Integer = m.FromSq
        Dim t As Integer = m.ToSq
        Dim movedCode As Integer = Mailbox(f)
        Dim moverSide As Integer = PieceCodes.ColorOf(movedCode)
        Dim pt As Integer = CInt(PieceCodes.PieceTypeOf(movedCode))
        u.MovedPiece = movedCode
        ' push is the square offset of one forward step for the mover: +8 for white and -8 for
        ' black.
        Dim push As Integer = If(moverSide = CInt(Side.White), 8, -8)

        ' The old en passant and castling terms are XORed out here, and the new ones are XORed
        ' back in after the move, so they never need to be compared.
        If EnPassantSquare >= 0 Then Key = Key Xor Zobrist.EnPassantKeys(Bitboard.FileOf(EnPassantSquare))
        If CastlingRights <> 0 Then Key = Key Xor Zobrist.CastlingKeys(CastlingRights)

        Select Case flag
            Case 0, 1
                ' Quiet move or double pawn push
                MovePieceKeyed(f, t)
                If flag = 1 Then
                    Dim ep As Integer = f + push
                    ' The en passant square is recorded only if an enemy pawn could actually
                    ' capture onto it. For example, after white e2-e4 (12 to 28), ep = 20 (e3); a
                    ' white pawn on e3 would attack d4 and f4, so the square is set only if a
                    ' black pawn is on one of them.
                    If (Bitboard.PawnAttacks(moverSide, ep) And PieceBB(moverSide Xor 1, CInt(PieceType.Pawn))) <> 0UL Then
                        EnPassantSquare = ep
                    Else
                        EnPassantSquare = -1
                    End If
                Else
                    EnPassantSquare = -1
                End If
            Case 4
                ' Capture
                Dim captured As Integer = Mailbox(t)
                u.CapturedCode = captured
                RemovePieceKeyed(t)
                MovePieceKeyed(f, t)
                EnPassantSquare = -1
                UpdateCastlingRookMove(moverSide Xor 1, t)
            Case 5
                ' En passant capture
                Dim capSq As Integer = t - push
                If Mailbox(capSq) <> 0 Then
                    u.CapturedCode = Mailbox(capSq)
                    u.EpCapturedSq = capSq
                    RemovePieceKeyed(capSq)
                End If
                MovePieceKeyed(f, t)
                EnPassantSquare = -1
            Case 2, 3
                ' King-side or queen-side castle
                Dim rookFrom As Integer, rookTo As Integer
                If moverSide = CInt(Side.White) Then
                    If flag = 2 Then
                        rookFrom = 7 : rookTo = 5
                    Else
                        rookFrom = 0 : rookTo = 3
                    End If
                Else
                    If flag = 2 Then
                        rookFrom = 63 : rookTo = 61
                    Else
                        rookFrom = 56 : rookTo = 59
                    End If
                End If
                MovePieceKeyed(f, t)
                ' The king always moves. The rook jumps only if a rook of the mover's colour is on
                ' the corner, and the undo record stores its squares only in that case.
                If Mailbox(rookFrom) = CInt(PieceCodes.Make(moverSide, PieceType.Rook)) Then
                    u.CastleRookFrom = rookFrom
                    u.CastleRookTo = rookTo
                    MovePieceKeyed(rookFrom, rookTo)
                End If
                EnPassantSquare = -1
            Case 8 To 15
                ' Promotions; 12 and above also capture
                Dim promotionPt As Integer = CInt(m.PromotionType)
                u.PromoCode = PieceCodes.Make(moverSide, CType(promotionPt, PieceType))
                RemovePieceKeyed(f)
                If flag >= 12 Then
                    Dim captured As Integer = Mailbox(t)
                    u.CapturedCode = captured
                    RemovePieceKeyed(t)
                    UpdateCastlingRookMove(moverSide Xor 1, t)
                End If
                AddPieceKeyed(t, u.PromoCode)
                EnPassantSquare = -1
        End Select

        ' The mover's own rights are trimmed by piece type. A rook leaving a corner drops that one
        ' right, and any king move drops both rights of its colour: Not 3 clears K and Q, and Not
        ' 12 clears k and q.
        If pt = CInt(PieceType.Rook) Then
            UpdateCastlingRookMove(moverSide, f)
        ElseIf pt = CInt(PieceType.King) Then
            CastlingRights = CastlingRights And If(moverSide = CInt(Side.White), Not 3, Not 12)
        End If

        If EnPassantSquare >= 0 Then Key = Key Xor Zobrist.EnPassantKeys(Bitboard.FileOf(EnPassantSquare))
        If CastlingRights <> 0 Then Key = Key Xor Zobrist.CastlingKeys(CastlingRights)
        ' The fifty-move counter restarts on any pawn move or capture, including an en passant
        ' capture, since the captured code was saved for it.
        If pt = CInt(PieceType.Pawn) OrElse u.CapturedCode <> 0 Then
            FiftyMove = 0
        Else
            FiftyMove += 1
        End If
        Key = Key Xor Zobrist.SideKey
        SideToMove = SideToMove Xor 1
        ' The full-move number increases only after black has moved.
        If moverSide = CInt(Side.Black) Then FullMoveNumber += 1
        ' Storing the filled record back into the slot it was read from keeps UndoData current
        ' whether UndoInfo is a structure or a class.
        UndoData(UndoCount - 1) = u
    End Sub

    ''' <summary>Restores the previous position after <paramref name="m"/>.</summary>
    Public Sub UnmakeMove(ByVal m As Move)
        ' The move argument is not read; everything comes from the top undo record, so this must
        ' undo the most recent MakeMove.
        UndoCount -= 1
        Dim u As UndoInfo = UndoData(UndoCount)

        Dim flag As Integer = u.Flag
        Dim f As Integer = u.FromSq
        Dim t As Integer = u.ToSq

        Select Case flag
            Case 0, 1, 4
                ' The mover goes back first, so the square is empty before any captured piece is
                ' put back on t.
                MoveRawPiece(t, f)
                If u.CapturedCode <> 0 Then AddRawPiece(t, u.CapturedCode)
            Case 5
                MoveRawPiece(t, f)
                If u.CapturedCode <> 0 Then AddRawPiece(u.EpCapturedSq, u.CapturedCode)
            Case 2, 3
                MoveRawPiece(t, f)
                ' The rook is returned only if MakeMove actually moved one, which is recorded by
                ' CastleRookFrom being 0 or more.
                If u.CastleRookFrom >= 0 Then MoveRawPiece(u.CastleRookTo, u.CastleRookFrom)
            ' Promotion flags 8 to 15: the promoted piece is removed and the original pawn is
            ' restored from MovedPiece before any captured piece goes back on t.
            Case Else
                RemoveRawPiece(t)
                AddRawPiece(f, u.MovedPiece)
                If u.CapturedCode <> 0 Then AddRawPiece(t, u.CapturedCode)
        End Select

        SideToMove = SideToMove Xor 1
        EnPassantSquare = u.EnPassantSquare
        CastlingRights = u.CastlingRights
        FiftyMove = u.FiftyMove
        FullMoveNumber = u.FullMoveNumber
        ' Copying the saved keys back replaces the incremental XOR updates, which is why the raw
        ' helpers are enough above.
        Key = u.Key
        PawnKey = u.PawnKey
    End Sub

    ''' <summary>Passes the turn without moving a piece.</summary>
    Public Sub MakeNullMove()
        Dim u As UndoInfo = UndoData(UndoCount)
        UndoCount += 1
        u.CapturedCode = 0
        u.EnPassantSquare = EnPassantSquare
        u.CastlingRights = CastlingRights
        u.FiftyMove = FiftyMove
        u.FullMoveNumber = FullMoveNumber
        u.Key = Key
        u.PawnKey = PawnKey
        ' Flag -1 marks a null move, and IsRepetition stops scanning when it reaches this record.
        u.Flag = -1
        u.FromSq = -1
        u.ToSq = -1
        u.MovedPiece = 0
        u.PromoCode = 0
        u.CastleRookFrom = -1
        u.CastleRookTo = -1
        u.EpCapturedSq = -1

        ' Only the en passant term and the side key change. Castling rights and FullMoveNumber
        ' stay as they were, so the castling key is left alone.
        If EnPassantSquare >= 0 Then Key = Key Xor Zobrist.EnPassantKeys(Bitboard.FileOf(EnPassantSquare))
        EnPassantSquare = -1
        Key = Key Xor Zobrist.SideKey
        SideToMove = SideToMove Xor 1
        FiftyMove += 1
        UndoData(UndoCount - 1) = u
    End Sub

    ''' <summary>Reverts the last null move.</summary>
    Public Sub UnmakeNullMove()
        UndoCount -= 1
        Dim u As UndoInfo = UndoData(UndoCount)
        SideToMove = SideToMove Xor 1
        EnPassantSquare = u.EnPassantSquare
        CastlingRights = u.CastlingRights
        FiftyMove = u.FiftyMove
        FullMoveNumber = u.FullMoveNumber
        Key = u.Key
        PawnKey = u.PawnKey
    End Sub

    ''' <summary>
    ''' True if the current position occurred before in history since the last
    ''' irreversible move or null move, meaning a threefold repetition is
    ''' possible with one more occurrence.
    ''' </summary>
    Public Function IsRepetition() As Boolean
        ' A position cannot recur in fewer than 4 plies, and not across a pawn move or capture, so
        ' short histories are skipped.
        If UndoCount < 4 OrElse FiftyMove < 4 Then Return False
        Dim currentKey As ULong = Me.Key
        Dim depth As Integer = 0
        For index As Integer = UndoCount - 1 To 0 Step -1
            ' Positions before a null move are not compared, because the side to move and the hash
            ' are not continuous across it.
            If UndoData(index).Flag = -1 Then Return False

            depth += 1
            ' Records more than FiftyMove plies back come before the last irreversible move, so
            ' they cannot match.
            If depth > FiftyMove Then Return False
            ' Each record's Key is the hash before that move. Depth 1 is the position one ply ago,
            ' with the other side to move, so comparison starts at depth 2. For example, with
            ' UndoCount 10 and FiftyMove 6, indices 9 down to 4 are visited at depths 1 to 6.
            If depth >= 2 AndAlso UndoData(index).Key = currentKey Then Return True
        Next
        Return False
    End Function

    ''' <summary>Approximates the standard insufficient-material draw conditions.</summary>
    Public Function IsInsufficientMaterial() As Boolean
        ' Any pawn rules the position out. Otherwise the result is true for bare kings, or when
        ' the only other piece on the whole board is a single knight or bishop. K+B v K gives
        ' true; K+N v K+N gives a count of 2 and so false.
        If (PieceBB(CInt(Side.White), CInt(PieceType.Pawn)) Or PieceBB(CInt(Side.Black), CInt(PieceType.Pawn))) <> 0UL Then Return False

        Dim minorHeavy As ULong = AllPieces And Not (PieceBB(CInt(Side.White), CInt(PieceType.King)) Or PieceBB(CInt(Side.Black), CInt(PieceType.King)))
        Dim minorOnly As ULong = minorHeavy And (PieceBB(CInt(Side.White), CInt(PieceType.Bishop)) Or PieceBB(CInt(Side.Black), CInt(PieceType.Bishop)) Or PieceBB(CInt(Side.White), CInt(PieceType.Knight)) Or PieceBB(CInt(Side.Black), CInt(PieceType.Knight)))
        Return minorHeavy = 0UL OrElse (Bitboard.PopCount(minorHeavy) = 1 AndAlso minorOnly = minorHeavy)
    End Function

    ''' <summary>True if <paramref name="color"/> has any material other than the king or pawns.</summary>
    Public Function HasNonPawnMaterial(ByVal color As Integer) As Boolean
        ' Kings and pawns are masked out of the colour's pieces, so any remaining bit is a knight,
        ' bishop, rook or queen.
        Return (PiecesBB(color) And Not (PieceBB(color, CInt(PieceType.Pawn)) Or PieceBB(color, CInt(PieceType.King)))) <> 0UL
    End Function

    ' Reused move buffer for HasLegalMove.
    Private hasLegalMoves As Move()

    ''' <summary>True if <paramref name="m"/> captures the enemy king.</summary>
    Public Function CapturesKing(ByVal m As Move) As Boolean
        ' En passant and castling never land on an occupied enemy king square, so only the piece
        ' on the target square is checked for the other moves.
        If m.IsEnPassant OrElse m.IsCastle Then Return False
        Dim victim As Integer = Mailbox(m.ToSq)
        Return victim <> 0 AndAlso PieceCodes.PieceTypeOf(victim) = PieceType.King
    End Function

    ''' <summary>True if <paramref name="m"/> does not leave the mover's own king in check; false if it captures the enemy king.</summary>
    Public Function MoveIsLegal(ByVal m As Move) As Boolean
        If CapturesKing(m) Then Return False
        MakeMove(m)
        ' After MakeMove the side to move has flipped, so SideToMove Xor 1 is the side that just
        ' moved, and its king is the one tested.
        Dim legal As Boolean = Not InCheck(SideToMove Xor 1)
        UnmakeMove(m)
        Return legal
    End Function

    ''' <summary>True if at least one legal move exists.</summary>
    Public Function HasLegalMove() As Boolean
        ' The 256-entry buffer is allocated on the first call and then reused by every later call
        ' on this instance.
        If hasLegalMoves Is Nothing Then hasLegalMoves = New Move(255) {}
        Dim count As Integer = MoveGen.GenerateMoves(Me, hasLegalMoves, False)
        For i As Integer = 0 To count - 1
            ' This returns as soon as one generated move passes the make, check and unmake test,
            ' so the remaining moves are not tried.
            If MoveIsLegal(hasLegalMoves(i)) Then Return True
        Next
        Return False
    End Function

    ''' <summary>Serializes the current position back into a FEN string.</summary>
    Public Function ToFen() As String
        Dim sb As New StringBuilder()
        ' Ranks are written from 8 down to 1, with runs of empty squares collapsed into one digit
        ' before each piece and at the end of each rank.
        For rank As Integer = 7 To 0 Step -1
            Dim empty As Integer = 0
            For file As Integer = 0 To 7
                Dim code As Integer = Mailbox(rank * 8 + file)
                If code = 0 Then
                    empty += 1
                Else
                    If empty > 0 Then
                        sb.Append(empty.ToString())
                        empty = 0
                    End If
                    sb.Append(PieceToChar(code))
                End If
            Next
            If empty > 0 Then sb.Append(empty.ToString())
            If rank > 0 Then sb.Append("/"c)
        Next
        sb.Append(" "c)
        sb.Append(If(SideToMove = CInt(Side.White), "w", "b"))
        sb.Append(" "c)
        Dim castle As String = ""
        If (CastlingRights And 1) <> 0 Then castle &= "K"
        If (CastlingRights And 2) <> 0 Then castle &= "Q"
        If (CastlingRights And 4) <> 0 Then castle &= "k"
        If (CastlingRights And 8) <> 0 Then castle &= "q"
        ' Rights are always written in KQkq order, and "-" stands for no rights at all.
        If castle = "" Then castle = "-"
        sb.Append(castle)
        sb.Append(" "c)
        If EnPassantSquare >= 0 Then
            sb.Append(Uci.SquareToName(EnPassantSquare))
        Else
            sb.Append("-")
        End If
        sb.Append(" "c)
        sb.Append(FiftyMove.ToString())
        sb.Append(" "c)
        sb.Append(FullMoveNumber.ToString())
        Return sb.ToString()
    End Function

    ''' <summary>Converts a piece code to its FEN character.</summary>
    Public Function PieceToChar(ByVal code As Integer) As Char
        Dim pt As PieceType = PieceCodes.PieceTypeOf(code)
        Dim c As Char
        Select Case pt
            Case PieceType.Pawn : c = "P"c
            Case PieceType.Knight : c = "N"c
            Case PieceType.Bishop : c = "B"c
            Case PieceType.Rook : c = "R"c
            Case PieceType.Queen : c = "Q"c
            Case Else : c = "K"c
        End Select
        ' The letter is chosen from the piece type and then lowercased for black; any type not
        ' listed, including the king, falls to "K".
        If PieceCodes.ColorOf(code) = CInt(Side.Black) Then c = Char.ToLower(c)
        Return c
    End Function
End Class
