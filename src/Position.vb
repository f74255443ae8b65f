Imports System.Numerics
Imports System.Runtime.CompilerServices
Imports System.Text

''' <summary>
''' Hybrid layout: flat Mailbox[64] as source of truth for piece-on-square
''' queries (extremely fast, no shift/mask), plus bitboards for attack and
''' piece-set operations that benefit from bit-parallelism.
'''
''' Incremental state: Key (Zobrist), PawnKey, EvalBaseMg/Eg (per-color
''' material + PST), Phase (tapered-eval weight), UndoData.
''' </summary>
Public Class Position

    ' ─── Piece bitboards: indexed [color * 6 + pieceType] for fast access ───
    Private PieceBBData As ULong()
    ''' <summary>
    ''' Per-color occupancy; each bit is also set in the matching entry of PieceBBData. The pair is
    ''' kept in step by the raw add and remove helpers.
    ''' </summary>
    Public PiecesBB As ULong() ' [0]=white total, [1]=black total
    ''' <summary>
    ''' Union of both color sets. The slider attack lookups in the attack queries use it as their
    ''' occupancy.
    ''' </summary>
    Public AllPieces As ULong

    ' ─── Mailbox ────────────────────────────────────────────────────────────
    Public Mailbox As Integer()

    ' ─── Game state ─────────────────────────────────────────────────────────
    Public SideToMove As Integer
    ''' <summary>
    ''' Bitmask of Castling flags. The whole mask indexes a single Zobrist key, so any change
    ''' must hash the old mask out and the new one in.
    ''' </summary>
    Public CastlingRights As Integer
    ''' <summary>
    ''' Target square of a possible en passant capture, or -1. Both SetFen and MakeMove set it only
    ''' when an enemy pawn can actually capture there, so equal positions hash equally whichever
    ''' path built them.
    ''' </summary>
    Public EnPassantSquare As Integer
    Public FiftyMove As Integer
    Public FullMoveNumber As Integer

    ' ─── Incremental keys & eval ────────────────────────────────────────────
    Public Key As ULong
    ''' <summary>
    ''' Hash of pawns alone, updated only when a pawn is added or removed.
    ''' </summary>
    Public PawnKey As ULong
    ''' <summary>
    ''' Running sum of Evaluation.PieceBaseMg over every piece of each color. AddRawPiece and
    ''' RemoveRawPiece add and subtract it per piece.
    ''' </summary>
    Public EvalBaseMg As Integer() ' [color]
    Public EvalBaseEg As Integer() ' [color]
    ''' <summary>
    ''' Sum of PhaseWeight over all pieces on the board. It goes up and down with every raw add and
    ''' remove.
    ''' </summary>
    Public Phase As Integer

    ' ─── Undo stack ─────────────────────────────────────────────────────────
    Public Const MaxUndo As Integer = 4096
    Public UndoCount As Integer = 0
    ''' <summary>
    ''' VB arrays take an upper bound, so this holds MaxUndo + 1 entries. UndoCount is the next free
    ''' slot and the number of moves that can be taken back.
    ''' </summary>
    Public UndoData As UndoInfo() = New UndoInfo(MaxUndo) {}

    ' Scratch buffer for HasLegalMove
    Private hasLegalMoves As Move()
    ''' <summary>
    ''' Weight per piece type index, summed into Phase. An entry of 0 means that type never changes
    ''' the phase.
    ''' </summary>
    Private Shared ReadOnly PhaseWeight As Integer() = {0, 1, 1, 2, 4, 0} ' [PieceType]

    Public Sub New()
        PieceBBData = New ULong(11) {} ' 2 colors * 6 piece types
        PiecesBB = New ULong(1) {}
        Mailbox = New Integer(63) {}
        EvalBaseMg = New Integer(1) {}
        EvalBaseEg = New Integer(1) {}
    End Sub

    ''' <summary>Access piece bitboard by color and piece type.</summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function PieceBB(c As Integer, pt As Integer) As ULong
        ' Flat index color * 6 + type. For example, color 1 with type 3 reads entry 9.
        Return PieceBBData(c * 6 + pt)
    End Function

#Region "State Access"

    ' ─── Reset ──────────────────────────────────────────────────────────────

    Public Sub Reset()
        ' Clears every incremental field so that SetFen can rebuild them from nothing by plain
        ' addition.
        Array.Clear(PieceBBData, 0, PieceBBData.Length)
        Array.Clear(Mailbox, 0, Mailbox.Length)
        PiecesBB(0) = 0UL : PiecesBB(1) = 0UL
        AllPieces = 0UL
        SideToMove = Color.White
        CastlingRights = Castling.None
        EnPassantSquare = -1
        FiftyMove = 0
        FullMoveNumber = 1
        Key = 0UL : PawnKey = 0UL
        EvalBaseMg(0) = 0 : EvalBaseMg(1) = 0
        EvalBaseEg(0) = 0 : EvalBaseEg(1) = 0
        Phase = 0
        UndoCount = 0
    End Sub

    ' ─── King square from bitboard ──────────────────────────────────────────

    Default Public ReadOnly Property KingSquare(color As Integer) As Integer
        Get
            ' Takes the lowest set bit of the king bitboard and returns -1 when no king is
            ' present. This is also the class's default property, so position(color) reads it.
            Dim bb = PieceBB(color, PieceType.King)
            Return If(bb = 0UL, -1, BitOperations.TrailingZeroCount(bb))
        End Get
    End Property

    ' ─── Attack queries ─────────────────────────────────────────────────────

    Public Function InCheck(color As Integer) As Boolean
        Dim ksq = KingSquare(color)
        ' A side with no king is never reported in check.
        Return ksq >= 0 AndAlso IsSquareAttacked(ksq, color Xor 1)
    End Function

    ''' <summary>
    ''' Uses symmetry: a piece of byColor attacks sq exactly when the same piece type placed on sq
    ''' would reach it. The cheap non-slider tests run first, and the slider tests go through the
    ''' current occupancy.
    ''' </summary>
    Public Function IsSquareAttacked(sq As Integer, byColor As Integer) As Boolean
        ' Pawn attacks are asymmetric, so the lookup uses the opposite color. Those are the
        ' squares a byColor pawn must stand on to hit sq.
        If (Bitboard.PawnAttacks(byColor Xor 1, sq) And PieceBB(byColor, PieceType.Pawn)) <> 0UL Then Return True
        If (Bitboard.KnightAttacks(sq) And PieceBB(byColor, PieceType.Knight)) <> 0UL Then Return True
        If (Bitboard.KingAttacks(sq) And PieceBB(byColor, PieceType.King)) <> 0UL Then Return True
        Dim occ = AllPieces
        If (Magic.GetBishopAttacks(sq, occ) And (PieceBB(byColor, PieceType.Bishop) Or PieceBB(byColor, PieceType.Queen))) <> 0UL Then Return True
        If (Magic.GetRookAttacks(sq, occ) And (PieceBB(byColor, PieceType.Rook) Or PieceBB(byColor, PieceType.Queen))) <> 0UL Then Return True
        Return False
    End Function

    ''' <summary>Attackers of <paramref name="sq"/> using a custom occupancy.</summary>
    Public Function AttacksTo(sq As Integer, occ As ULong, byColor As Integer) As ULong
        ' Returns the full set of byColor attackers rather than a yes/no answer. Only the slider
        ' terms use occ, so a caller can pass occupancy with squares cleared and see sliders
        ' standing behind them.
        Return (Bitboard.PawnAttacks(byColor Xor 1, sq) And PieceBB(byColor, PieceType.Pawn)) _
             Or (Bitboard.KnightAttacks(sq) And PieceBB(byColor, PieceType.Knight)) _
             Or (Bitboard.KingAttacks(sq) And PieceBB(byColor, PieceType.King)) _
             Or (Magic.GetBishopAttacks(sq, occ) And (PieceBB(byColor, PieceType.Bishop) Or PieceBB(byColor, PieceType.Queen))) _
             Or (Magic.GetRookAttacks(sq, occ) And (PieceBB(byColor, PieceType.Rook) Or PieceBB(byColor, PieceType.Queen)))
    End Function

    ''' <summary>Attackers of a specific piece type that attack <paramref name="sq"/>.</summary>
    Public Function AttacksToOfType(sq As Integer, occ As ULong, color As Integer, pt As PieceType) As ULong
        ' Returns the attack pattern of type pt from sq without filtering by pieces. color only
        ' affects the pawn case, and any type not listed falls through to king attacks.
        Select Case pt
            Case PieceType.Pawn : Return Bitboard.PawnAttacks(color Xor 1, sq)
            Case PieceType.Knight : Return Bitboard.KnightAttacks(sq)
            Case PieceType.Bishop : Return Magic.GetBishopAttacks(sq, occ)
            Case PieceType.Rook : Return Magic.GetRookAttacks(sq, occ)
            Case PieceType.Queen : Return Magic.GetBishopAttacks(sq, occ) Or Magic.GetRookAttacks(sq, occ)
            Case Else : Return Bitboard.KingAttacks(sq)
        End Select
    End Function

#End Region

#Region "FEN"

    ' ─── Set start position ────────────────────────────────────────────────

    Public Sub SetStartPosition()
        SetFen(StartFen)
    End Sub

    ' ─── Validate FEN ───────────────────────────────────────────────────────

    Public Function IsValidFen(fen As String) As Boolean
        ' Checks only the placement field. Each of the 8 rows must fill exactly 8 files, there
        ' must be one king per side, and no pawn may sit on the first or last row listed.
        If String.IsNullOrEmpty(fen) Then Return False
        Dim v = fen.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If v.Length = 0 Then Return False
        Dim rows = v(0).Split("/"c)
        If rows.Length <> 8 Then Return False
        Dim whiteKings = 0, blackKings = 0, rowIndex = 0
        For Each row In rows
            Dim c As Integer = 0
            For Each ch As Char In row
                If ch >= "1"c AndAlso ch <= "8"c Then
                    ' A digit advances the file count by its value. For example, "3k4" sums to 3 +
                    ' 1 + 4 = 8.
                    c += Asc(ch) - Asc("0"c)
                ElseIf CharToPiece(ch) <> PieceCodes.Empty Then
                    c += 1
                    If ch = "K"c Then whiteKings += 1
                    If ch = "k"c Then blackKings += 1
                    ' rowIndex 0 is the first row in the text and 7 the last. Both are back ranks,
                    ' where a pawn cannot stand.
                    If (ch = "P"c OrElse ch = "p"c) AndAlso (rowIndex = 0 OrElse rowIndex = 7) Then Return False
                Else
                    Return False
                End If
            Next
            If c <> 8 Then Return False
            rowIndex += 1
        Next
        Return whiteKings = 1 AndAlso blackKings = 1
    End Function

    ' ─── SetFen ─────────────────────────────────────────────────────────────

    Public Sub SetFen(fen As String)
        ' Reset first so that pieces, evaluation sums and Phase accumulate from zero. The keys are
        ' built once at the end by RecomputeKeys.
        Reset()
        Dim v = fen.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim rows = v(0).Split("/"c)
        ' FEN lists the top rank first, so r starts at 7 and counts down. For row text "4P3" at r
        ' = 3, the digit moves c to 4 and the pawn lands on 3 * 8 + 4 = 28.
        Dim r As Integer = 7
        For Each row In rows
            Dim c As Integer = 0
            For Each ch As Char In row
                If Char.IsDigit(ch) Then
                    c += Asc(ch) - Asc("0"c)
                Else
                    Dim code = CharToPiece(ch)
                    Dim sq As Integer = r * 8 + c
                    AddRawPiece(sq, code)
                    c += 1
                End If
            Next
            r -= 1
        Next
        If v.Length > 1 Then SideToMove = If(v(1) = "w", Color.White, Color.Black)
        If v.Length > 2 Then CastlingRights = ParseCastling(v(2))
        If v.Length > 3 AndAlso v(3) <> "-" Then
            Dim ep = Uci.SquareFromName(v(3))
            ' The en passant field is accepted only if everything agrees: the square is on the
            ' right rank, it is empty, the just-moved enemy pawn stands behind it, and a pawn of
            ' the side to move attacks it. Otherwise it is dropped.
            Dim required = If(SideToMove = Color.White, 5, 2) ' rank 6 for White, rank 3 for Black
            Dim pawnSquare = If(SideToMove = Color.White, ep - 8, ep + 8)
            ' Example with White to move and ep = 44 (rank index 5): square 36 must hold a Black
            ' pawn. PawnAttacks for the opposite color from 44 gives the squares from which a
            ' White pawn could capture onto 44.
            If ep >= 0 AndAlso Bitboard.RankOf(ep) = required AndAlso Mailbox(ep) = PieceCodes.Empty AndAlso Mailbox(pawnSquare) = PieceCodes.Make(SideToMove Xor 1, PieceType.Pawn) AndAlso (Bitboard.PawnAttacks(SideToMove Xor 1, ep) And PieceBB(SideToMove, PieceType.Pawn)) <> 0UL Then
                EnPassantSquare = ep
            Else
                EnPassantSquare = -1
            End If
        End If
        ' If parsing fails, TryParse leaves FiftyMove at 0.
        If v.Length > 4 Then Integer.TryParse(v(4), FiftyMove)
        ' A missing, non-numeric or below-1 move number becomes 1.
        If v.Length > 5 AndAlso (Not Integer.TryParse(v(5), FullMoveNumber) OrElse FullMoveNumber < 1) Then FullMoveNumber = 1
        ' Must run before RecomputeKeys, because the castling mask is part of the key.
        SanitizeCastlingRights()
        RecomputeKeys()
    End Sub

    ''' <summary>Clear castling bits that do not match the King/Rook material present on the mailbox.</summary>
    Private Sub SanitizeCastlingRights()
        ' Each right survives only if the king is on its home square (4 or 60) and the rook on the
        ' matching corner (7, 0, 63 or 56). The stated rights are ANDed with that mask.
        Dim whiteKingHome = Mailbox(4) = PieceCodes.Make(Color.White, PieceType.King)
        Dim blackKingHome = Mailbox(60) = PieceCodes.Make(Color.Black, PieceType.King)
        Dim whiteRook = PieceCodes.Make(Color.White, PieceType.Rook)
        Dim blackRook = PieceCodes.Make(Color.Black, PieceType.Rook)
        Dim valid = 0
        If whiteKingHome AndAlso Mailbox(7) = whiteRook Then valid = valid Or Castling.WhiteKing
        If whiteKingHome AndAlso Mailbox(0) = whiteRook Then valid = valid Or Castling.WhiteQueen
        If blackKingHome AndAlso Mailbox(63) = blackRook Then valid = valid Or Castling.BlackKing
        If blackKingHome AndAlso Mailbox(56) = blackRook Then valid = valid Or Castling.BlackQueen
        CastlingRights = CastlingRights And valid
    End Sub

    Private Function ParseCastling(s As String) As Integer
        Dim r = 0
        ' Characters other than KQkq are ignored, and repeated letters just set the same bit
        ' again.
        If s = "-" Then Return 0
        For Each c In s
            Select Case c
                Case "K"c : r = r Or Castling.WhiteKing
                Case "Q"c : r = r Or Castling.WhiteQueen
                Case "k"c : r = r Or Castling.BlackKing
                Case "q"c : r = r Or Castling.BlackQueen
            End Select
        Next
        Return r
    End Function

    ''' <summary>
    ''' Any character that is not a piece letter maps to PieceCodes.Empty. IsValidFen relies on this
    ''' to reject such characters.
    ''' </summary>
    Public Function CharToPiece(ch As Char) As Integer
        Select Case ch
            Case "P"c : Return PieceCodes.Make(Color.White, PieceType.Pawn)
            Case "N"c : Return PieceCodes.Make(Color.White, PieceType.Knight)
            Case "B"c : Return PieceCodes.Make(Color.White, PieceType.Bishop)
            Case "R"c : Return PieceCodes.Make(Color.White, PieceType.Rook)
            Case "Q"c : Return PieceCodes.Make(Color.White, PieceType.Queen)
            Case "K"c : Return PieceCodes.Make(Color.White, PieceType.King)
            Case "p"c : Return PieceCodes.Make(Color.Black, PieceType.Pawn)
            Case "n"c : Return PieceCodes.Make(Color.Black, PieceType.Knight)
            Case "b"c : Return PieceCodes.Make(Color.Black, PieceType.Bishop)
            Case "r"c : Return PieceCodes.Make(Color.Black, PieceType.Rook)
            Case "q"c : Return PieceCodes.Make(Color.Black, PieceType.Queen)
            Case "k"c : Return PieceCodes.Make(Color.Black, PieceType.King)
            Case Else : Return PieceCodes.Empty
        End Select
    End Function

#End Region

#Region "Zobrist & Piece Ops"

    ' ─── Recompute Zobrist keys from current state ──────────────────────────

    Private Sub RecomputeKeys()
        ' Rebuilds both keys from scratch: pieces by their bitboards, then castling mask, en
        ' passant file and side. A mask of 0 contributes nothing, matching the way MakeMove hashes
        ' rights.
        Key = 0UL : PawnKey = 0UL
        For c = 0 To 1
            For pt = 0 To 5
                Dim bb = PieceBB(c, pt)
                While bb <> 0UL
                    ' PopLsb works on the local copy bb, so the stored bitboard is left unchanged.
                    Dim sq = Bitboard.PopLsb(bb)
                    Key = Key Xor Zobrist.PieceKeys(c, pt, sq)
                    If pt = PieceType.Pawn Then PawnKey = PawnKey Xor Zobrist.PawnKeys(c, sq)
                End While
            Next
        Next
        If CastlingRights <> 0 Then Key = Key Xor Zobrist.CastlingKeys(CastlingRights)
        If EnPassantSquare >= 0 Then Key = Key Xor Zobrist.EnPassantKeys(Bitboard.FileOf(EnPassantSquare))
        If SideToMove = Color.Black Then Key = Key Xor Zobrist.SideKey
    End Sub

    ' ─── Add piece without key update (for FEN init) ─────────────────────────

    Private Sub AddRawPiece(sq As Integer, code As Integer)
        ' Updates every structure except the two hash keys. Callers that need hashing use
        ' AddPieceKeyed, and the undo path restores the keys from saved values instead.
        Dim col = PieceCodes.ColorOf(code)
        Dim pt = PieceCodes.PieceTypeOf(code)
        Dim ci = col * 6 + pt
        ' Combined index into the evaluation tables, 64 entries per color-and-type slot. For
        ' example, ci = 7 and sq = 12 give 7 * 64 + 12 = 460.
        Dim pi = ci << 6 Or sq
        PieceBBData(ci) = PieceBBData(ci) Or Bitboard.Bit(sq)
        EvalBaseMg(col) += Evaluation.PieceBaseMg(pi)
        EvalBaseEg(col) += Evaluation.PieceBaseEg(pi)
        Phase += PhaseWeight(pt)
        PiecesBB(col) = PiecesBB(col) Or Bitboard.Bit(sq)
        AllPieces = AllPieces Or Bitboard.Bit(sq)
        Mailbox(sq) = code
    End Sub

    ''' <summary>
    ''' The piece is read from Mailbox and its bits are toggled off with Xor. The square must
    ''' therefore hold a piece, or the toggle would set bits instead of clearing them.
    ''' </summary>
    Private Sub RemoveRawPiece(sq As Integer)
        Dim code = Mailbox(sq)
        Dim col = PieceCodes.ColorOf(code)
        Dim pt = PieceCodes.PieceTypeOf(code)
        Dim ci = col * 6 + pt
        Dim pi = ci << 6 Or sq
        PieceBBData(ci) = PieceBBData(ci) Xor Bitboard.Bit(sq)
        EvalBaseMg(col) -= Evaluation.PieceBaseMg(pi)
        EvalBaseEg(col) -= Evaluation.PieceBaseEg(pi)
        Phase -= PhaseWeight(pt)
        PiecesBB(col) = PiecesBB(col) Xor Bitboard.Bit(sq)
        AllPieces = AllPieces Xor Bitboard.Bit(sq)
        Mailbox(sq) = PieceCodes.Empty
    End Sub

    ''' <summary>
    ''' The code is read before removal because RemoveRawPiece empties the Mailbox square.
    ''' </summary>
    Private Sub MoveRawPiece(from As Integer, toSq As Integer)
        Dim code = Mailbox(from)
        RemoveRawPiece(from)
        AddRawPiece(toSq, code)
    End Sub

    ' ─── Add piece WITH key update ─────────────────────────────────────────

    Private Sub AddPieceKeyed(sq As Integer, code As Integer)
        ' XOR with the same key both adds and removes a piece, so the keyed add and remove use
        ' identical key terms.
        AddRawPiece(sq, code)
        Dim col As Integer = PieceCodes.ColorOf(code)
        Dim pt As Integer = PieceCodes.PieceTypeOf(code)
        Key = Key Xor Zobrist.PieceKeys(col, pt, sq)
        If pt = PieceType.Pawn Then PawnKey = PawnKey Xor Zobrist.PawnKeys(col, sq)
    End Sub

    Private Sub RemovePieceKeyed(sq As Integer)
        Dim code As Integer = Mailbox(sq)
        Dim col As Integer = PieceCodes.ColorOf(code)
        Dim pt As Integer = PieceCodes.PieceTypeOf(code)
        RemoveRawPiece(sq)
        Key = Key Xor Zobrist.PieceKeys(col, pt, sq)
        If pt = PieceType.Pawn Then PawnKey = PawnKey Xor Zobrist.PawnKeys(col, sq)
    End Sub

    Private Sub MovePieceKeyed(from As Integer, toSq As Integer)
        Dim code As Integer = Mailbox(from)
        RemovePieceKeyed(from)
        AddPieceKeyed(toSq, code)
    End Sub

    ''' <summary>
    ''' Clears the right tied to a rook corner of color col; any other square changes nothing. It is
    ''' called both when a rook leaves its corner and when an enemy piece captures on it.
    ''' </summary>
    Private Sub UpdateCastlingRookMove(col As Integer, sq As Integer)
        If col = Color.White Then
            If sq = 0 Then CastlingRights = CastlingRights And Not Castling.WhiteQueen
            If sq = 7 Then CastlingRights = CastlingRights And Not Castling.WhiteKing
        Else
            If sq = 56 Then CastlingRights = CastlingRights And Not Castling.BlackQueen
            If sq = 63 Then CastlingRights = CastlingRights And Not Castling.BlackKing
        End If
    End Sub

#End Region

#Region "MakeMove / UnmakeMove"

    Public Sub MakeMove(m As Move)
        ' Reserves the next undo slot. Everything needed to restore the position is saved before
        ' the board changes.
        Dim ui = UndoCount
        UndoCount += 1
        Dim u = UndoData(ui)
        u.CapturedCode = PieceCodes.Empty
        u.EnPassantSquare = EnPassantSquare : u.CastlingRights = CastlingRights : u.FiftyMove = FiftyMove : u.FullMoveNumber = FullMoveNumber
        u.Key = Key : u.PawnKey = PawnKey : u.Flag = m.Flag : u.FromSq = m.FromSq : u.ToSq = m.ToSq
        u.PromoCode = PieceCodes.Empty : u.CastleRookFrom = -1 : u.CastleRookTo = -1 : u.EpCapturedSq = -1

        Dim flag = m.Flag, from = m.FromSq, toSq = m.ToSq
        ' The moving piece must be read before any square is modified.
        Dim code = Mailbox(from), col = PieceCodes.ColorOf(code), pt = PieceCodes.PieceTypeOf(code)
        u.MovedPiece = code

        Dim pawnDir = If(col = Color.White, 8, -8)

        ' Hash out old EP and CR
        If EnPassantSquare >= 0 Then Key = Key Xor Zobrist.EnPassantKeys(Bitboard.FileOf(EnPassantSquare))
        ' Old en passant and castling terms are hashed out here and the new ones hashed in after
        ' the move. This keeps Key equal to what RecomputeKeys would produce.
        If CastlingRights <> 0 Then Key = Key Xor Zobrist.CastlingKeys(CastlingRights)

        Select Case flag
            Case MoveFlags.Quiet, MoveFlags.DoublePawnPush
                MovePieceKeyed(from, toSq)
                If flag = MoveFlags.DoublePawnPush Then
                    Dim mid = from + pawnDir
                    ' The square is set only if an enemy pawn can capture onto it. For example, a
                    ' White pawn 12→28 gives mid 20, and PawnAttacks(White, 20) is {27, 29}. So 20
                    ' is kept only if a Black pawn stands on 27 or 29.
                    EnPassantSquare = If((Bitboard.PawnAttacks(col, mid) And PieceBB(col Xor 1, PieceType.Pawn)) <> 0UL, mid, -1)
                Else : EnPassantSquare = -1
                End If

            Case MoveFlags.Capture
                Dim cc = Mailbox(toSq) : u.CapturedCode = cc
                ' The captured piece is removed first. AddRawPiece ORs bits, so moving onto a
                ' still-occupied square would leave the victim in its bitboards, evaluation sums
                ' and hash.
                RemovePieceKeyed(toSq)
                MovePieceKeyed(from, toSq)
                EnPassantSquare = -1 : UpdateCastlingRookMove(col Xor 1, toSq)

            Case MoveFlags.EnPassant
                ' The captured pawn sits behind the target square. For White moving to 43, that is
                ' 43 - 8 = 35.
                Dim epSq = toSq - pawnDir
                If Mailbox(epSq) <> PieceCodes.Empty Then
                    u.CapturedCode = Mailbox(epSq) : u.EpCapturedSq = epSq
                    RemovePieceKeyed(epSq)
                End If
                MovePieceKeyed(from, toSq) : EnPassantSquare = -1

            Case MoveFlags.KingCastle, MoveFlags.QueenCastle
                Dim rookFrom As Integer, rookTo As Integer
                If col = Color.White Then
                    ' Rook squares for castling: White kingside 7→5, queenside 0→3; Black kingside
                    ' 63→61, queenside 56→59.
                    If flag = MoveFlags.KingCastle Then rookFrom = 7 : rookTo = 5 Else rookFrom = 0 : rookTo = 3
                Else
                    If flag = MoveFlags.KingCastle Then rookFrom = 63 : rookTo = 61 Else rookFrom = 56 : rookTo = 59
                End If
                MovePieceKeyed(from, toSq)
                ' The rook is moved only if it is present. CastleRookFrom stays -1 otherwise, so
                ' UnmakeMove knows whether to move it back.
                If Mailbox(rookFrom) = PieceCodes.Make(col, PieceType.Rook) Then
                    u.CastleRookFrom = rookFrom : u.CastleRookTo = rookTo : MovePieceKeyed(rookFrom, rookTo)
                End If
                EnPassantSquare = -1

            Case MoveFlags.KnightPromo, MoveFlags.BishopPromo, MoveFlags.RookPromo, MoveFlags.QueenPromo,
                 MoveFlags.KnightPromoCapture, MoveFlags.BishopPromoCapture, MoveFlags.RookPromoCapture, MoveFlags.QueenPromoCapture
                Dim promoPt As Integer = m.PromotionType
                u.PromoCode = PieceCodes.Make(col, promoPt)
                ' The pawn leaves first, any captured piece on toSq is removed next, and the
                ' promoted piece is added last. Each square is therefore empty when written.
                RemovePieceKeyed(from)
                ' The capture-promotion flags are treated as the range from KnightPromoCapture upward.
                If flag >= MoveFlags.KnightPromoCapture Then
                    Dim cc = Mailbox(toSq) : u.CapturedCode = cc
                    RemovePieceKeyed(toSq) : UpdateCastlingRookMove(col Xor 1, toSq)
                End If
                AddPieceKeyed(toSq, u.PromoCode) : EnPassantSquare = -1
        End Select

        ' A rook leaving a corner clears that one right, and any king move, castling included,
        ' clears both rights of its color. Promotions are skipped because pt is still the pawn.
        If pt <> PieceType.Pawn Then
            If pt = PieceType.Rook Then
                UpdateCastlingRookMove(col, from)
            ElseIf pt = PieceType.King Then
                CastlingRights = CastlingRights And If(col = Color.White, Not (Castling.WhiteKing Or Castling.WhiteQueen), Not (Castling.BlackKing Or Castling.BlackQueen))
            End If
        End If

        ' Hash in new EP and CR
        If EnPassantSquare >= 0 Then Key = Key Xor Zobrist.EnPassantKeys(Bitboard.FileOf(EnPassantSquare))
        If CastlingRights <> 0 Then Key = Key Xor Zobrist.CastlingKeys(CastlingRights)

        ' A pawn move or any capture, en passant included, resets the counter to 0; every other
        ' move adds 1.
        If pt = PieceType.Pawn OrElse u.CapturedCode <> PieceCodes.Empty Then FiftyMove = 0 Else FiftyMove += 1
        Key = Key Xor Zobrist.SideKey : SideToMove = SideToMove Xor 1
        ' The full-move number grows after Black's move.
        If col = Color.Black Then FullMoveNumber += 1
        ' The filled record is stored back at the slot read above.
        UndoData(ui) = u
    End Sub

    Public Sub UnmakeMove(m As Move)
        ' Pops the last record; the argument m is not read. Only raw piece operations are used
        ' here, because Key and PawnKey are restored from the record at the end.
        UndoCount -= 1 : Dim u = UndoData(UndoCount) : Dim flag = u.Flag, from = u.FromSq, toSq = u.ToSq
        Select Case flag
            ' The saved flag value selects the restore path. The moving piece goes back first, so
            ' toSq is empty before any captured piece is put back on it.
            Case MoveFlags.Quiet, MoveFlags.DoublePawnPush, MoveFlags.Capture
                MoveRawPiece(toSq, from)
                If u.CapturedCode <> PieceCodes.Empty Then AddRawPiece(toSq, u.CapturedCode)
            Case MoveFlags.EnPassant
                MoveRawPiece(toSq, from)
                ' The captured pawn returns to the square saved in EpCapturedSq, not to toSq.
                If u.CapturedCode <> PieceCodes.Empty Then AddRawPiece(u.EpCapturedSq, u.CapturedCode)
            Case MoveFlags.KingCastle, MoveFlags.QueenCastle
                MoveRawPiece(toSq, from)
                If u.CastleRookFrom >= 0 Then MoveRawPiece(u.CastleRookTo, u.CastleRookFrom)
            Case Else
                ' Promotion: the promoted piece is removed and the original pawn saved in
                ' MovedPiece is put back on from.
                RemoveRawPiece(toSq) : AddRawPiece(from, u.MovedPiece)
                If u.CapturedCode <> PieceCodes.Empty Then AddRawPiece(toSq, u.CapturedCode)
        End Select
        SideToMove = SideToMove Xor 1 : EnPassantSquare = u.EnPassantSquare : CastlingRights = u.CastlingRights
        FiftyMove = u.FiftyMove : FullMoveNumber = u.FullMoveNumber : Key = u.Key : PawnKey = u.PawnKey
    End Sub

    ''' <summary>
    ''' Passes the turn. Only the side and en passant change, and the castling rights and full-move
    ''' number stay as they are.
    ''' </summary>
    Public Sub MakeNullMove()
        Dim ui = UndoCount
        UndoCount += 1
        Dim u = UndoData(ui)
        u.CapturedCode = PieceCodes.Empty : u.EnPassantSquare = EnPassantSquare : u.CastlingRights = CastlingRights : u.FiftyMove = FiftyMove : u.FullMoveNumber = FullMoveNumber
        ' Flag -1 marks the record as a null move, and IsRepetition stops scanning when it reaches
        ' one.
        u.Key = Key : u.PawnKey = PawnKey : u.Flag = -1 : u.FromSq = -1 : u.ToSq = -1 : u.MovedPiece = PieceCodes.Empty : u.PromoCode = PieceCodes.Empty : u.CastleRookFrom = -1 : u.CastleRookTo = -1 : u.EpCapturedSq = -1
        If EnPassantSquare >= 0 Then Key = Key Xor Zobrist.EnPassantKeys(Bitboard.FileOf(EnPassantSquare))
        EnPassantSquare = -1 : Key = Key Xor Zobrist.SideKey : SideToMove = SideToMove Xor 1 : FiftyMove += 1 : UndoData(ui) = u
    End Sub

    Public Sub UnmakeNullMove()
        UndoCount -= 1 : Dim u = UndoData(UndoCount)
        SideToMove = SideToMove Xor 1 : EnPassantSquare = u.EnPassantSquare : CastlingRights = u.CastlingRights
        FiftyMove = u.FiftyMove : FullMoveNumber = u.FullMoveNumber : Key = u.Key : PawnKey = u.PawnKey
    End Sub

    Public Function IsRepetition() As Boolean
        ' Fast pre-check: repetition requires at least 4 entries on the undo
        ' stack and the fifty-move counter must be >= the toggles-back step.
        If UndoCount < 4 OrElse FiftyMove < 4 Then Return False
        ' Walks the undo records from newest to oldest. Each record holds the key of the position
        ' before that move, so repCount is the number of plies back. One earlier occurrence is
        ' enough to return True.
        Dim target = Key, repCount = 0 : For i = UndoCount - 1 To 0 Step -1
            If UndoData(i).Flag = -1 Then Return False
            repCount += 1
            ' Looking further back than FiftyMove plies would cross a pawn move or capture, after
            ' which the earlier positions cannot recur. For example, UndoCount 10 with FiftyMove 4
            ' compares entries 8, 7 and 6 only.
            If repCount > FiftyMove Then Return False
            If repCount >= 2 AndAlso UndoData(i).Key = target Then Return True
        Next : Return False
    End Function

#End Region

#Region "Material & Evaluation Helpers"

    Public Function IsInsufficientMaterial() As Boolean
        ' Any pawn means mating material may remain.
        If (PieceBB(0, PieceType.Pawn) Or PieceBB(1, PieceType.Pawn)) <> 0UL Then Return False
        Dim nonPawnNonKing = AllPieces And Not (PieceBB(0, PieceType.King) Or PieceBB(1, PieceType.King))
        Dim knightLike = nonPawnNonKing And (PieceBB(0, PieceType.Bishop) Or PieceBB(1, PieceType.Bishop) Or PieceBB(0, PieceType.Knight) Or PieceBB(1, PieceType.Knight))
        ' True for bare kings, or when exactly one bishop or knight remains besides the kings. Two
        ' minor pieces, even one per side, return False.
        Return nonPawnNonKing = 0UL OrElse (Bitboard.PopCount(nonPawnNonKing) = 1 AndAlso knightLike = nonPawnNonKing)
    End Function

    Public Function HasNonPawnMaterial(color As Integer) As Boolean
        ' True if the color has any piece other than pawns and its king.
        Return (PiecesBB(color) And Not (PieceBB(color, PieceType.Pawn) Or PieceBB(color, PieceType.King))) <> 0UL
    End Function

    Public Function CapturesKing(m As Move) As Boolean
        ' En passant and castling moves never land on a king.
        If m.IsEnPassant OrElse m.IsCastle Then Return False
        Dim targetCode = Mailbox(m.ToSq)
        Return targetCode <> PieceCodes.Empty AndAlso PieceCodes.PieceTypeOf(targetCode) = PieceType.King
    End Function

    Public Function MoveIsLegal(m As Move) As Boolean
        ' King captures are refused before MakeMove, which would otherwise remove a king from the
        ' board.
        If CapturesKing(m) Then Return False
        MakeMove(m)
        ' After MakeMove the mover is SideToMove Xor 1, and the move is legal if that side's king
        ' is not attacked. UnmakeMove then restores the position.
        Dim legal = Not InCheck(SideToMove Xor 1)
        UnmakeMove(m)
        Return legal
    End Function

    Public Function HasLegalMove() As Boolean
        ' A 256-entry scratch array is allocated on first use and reused on later calls.
        If hasLegalMoves Is Nothing Then hasLegalMoves = New Move(255) {}
        Dim cnt = MoveGen.GenerateMoves(Me, hasLegalMoves, False)
        For i = 0 To cnt - 1
            ' Stops at the first pseudo-legal move that passes MoveIsLegal. Each trial is undone,
            ' so the position is unchanged on return.
            If MoveIsLegal(hasLegalMoves(i)) Then Return True
        Next

        Return False
    End Function

    Public Function ToFen() As String
        Dim v As New StringBuilder()
        For r = 7 To 0 Step -1
            Dim c = 0
            For f = 0 To 7
                ' Counts runs of empty squares and writes the count just before the next piece and
                ' at the end of the row. A row with only a White pawn on file 4 becomes "4P3".
                Dim code = Mailbox(r * 8 + f)
                If code = PieceCodes.Empty Then
                    c += 1
                Else
                    If c > 0 Then
                        v.Append(c.ToString()) : c = 0
                    End If
                    v.Append(PieceToChar(code))
                End If
            Next
            If c > 0 Then v.Append(c.ToString())
            If r > 0 Then v.Append("/"c)
        Next
        v.Append(" "c)
        v.Append(If(SideToMove = Color.White, "w", "b"))
        v.Append(" "c)
        Dim cs = ""
        If (CastlingRights And Castling.WhiteKing) <> 0 Then cs = cs & "K"
        If (CastlingRights And Castling.WhiteQueen) <> 0 Then cs = cs & "Q"
        If (CastlingRights And Castling.BlackKing) <> 0 Then cs = cs & "k"
        If (CastlingRights And Castling.BlackQueen) <> 0 Then cs = cs & "q"
        ' No rights set gives "-", matching what ParseCastling accepts.
        If cs = "" Then cs = "-"
        v.Append(cs)
        v.Append(" "c)
        If EnPassantSquare >= 0 Then
            v.Append(Uci.SquareToName(EnPassantSquare))
        Else
            v.Append("-")
        End If
        v.Append(" "c)
        v.Append(FiftyMove.ToString())
        v.Append(" "c)
        v.Append(FullMoveNumber.ToString())
        Return v.ToString()
    End Function

    Public Function PieceToChar(code As Integer) As Char
        Dim pt = PieceCodes.PieceTypeOf(code), v As Char
        Select Case pt
            Case PieceType.Pawn : v = "P"c
            Case PieceType.Knight : v = "N"c
            Case PieceType.Bishop : v = "B"c
            Case PieceType.Rook : v = "R"c
            Case PieceType.Queen : v = "Q"c
            ' Every type not listed earlier, including the king, gives 'K'. Black pieces are then
            ' lower-cased.
            Case Else : v = "K"c
        End Select
        If PieceCodes.ColorOf(code) = Color.Black Then v = Char.ToLower(v)
        Return v
    End Function

#End Region

End Class
