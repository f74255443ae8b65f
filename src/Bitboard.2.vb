Imports System.Runtime.CompilerServices
Imports System.Numerics

''' <summary>
''' Bitboard primitives and shift / attack tables, shared by the move generator.
''' Square indexing: 0 = a1, 1 = b1, ..., 63 = h8 (A1-first, little-endian rank-file).
''' </summary>
Public Module Bitboard

    ' File masks (bits set on every rank of that file).
    Public Const FileA As ULong = &H101010101010101UL      ' bit 0+8k
    Public Const FileH As ULong = &H8080808080808080UL     ' bit 7+8k

    Public Const Rank1 As ULong = &HFFUL                   ' bits 0..7
    Public Const Rank8 As ULong = &HFF00000000000000UL     ' bits 56..63

    Public FileMask As ULong() = New ULong(7) {}        ' Bitboard of all squares in a given file (a=0 ... h=7)
    Public RankMask As ULong() = New ULong(7) {}        ' Bitboard of all squares in a given rank (1=0 ... 8=7)

    Public AdjacentFiles As ULong() = New ULong(7) {}   ' Bitboard of the files adjacent to a given file (a=0 ... h=7)

    ' Filled in by Init.
    Public KnightAttacks As ULong() = New ULong(63) {}
    Public KingAttacks As ULong() = New ULong(63) {}

    ' Pawn attack tables: [color][square]. White pawns attack north (deltas +7/+9),
    ' black pawns attack south (-7/-9).
    Public PawnAttacks As ULong(,) = New ULong(1, 63) {}
    ' Passed-pawn "front span" by color and square: every square in front of the
    ' pawn on its own file and on both adjacent files, as seen by that color.
    ' [white=0][sq], [black=1][sq]. ANDing this with the enemy pawn bitboard gives
    ' the enemy pawns that can stop a pawn on that square.
    Public PassedPawnMask As ULong(,) = New ULong(1, 63) {}

    ''' <summary>
    ''' Must run before any table here is read; until then every entry is zero. File and rank
    ''' masks are built first because AdjacentFiles and PassedPawnMask read them.
    ''' </summary>
    Public Sub Init()
        ' --- file / rank masks ---
        For f = 0 To 7
            FileMask(f) = FileA << f
            ' The loop index doubles as a rank here: f = 3 gives bits 24..31, the fourth rank.
            RankMask(f) = Rank1 << (f * 8)
        Next
        ' --- adjacent files bitboards ---------
        For file = 0 To 7
            ' The a- and h-files get only one neighbour, e.g. file 0 gives just the b-file.
            AdjacentFiles(file) = 0UL
            If file > 0 Then AdjacentFiles(file) = AdjacentFiles(file) Or FileMask(file - 1)
            If file < 7 Then AdjacentFiles(file) = AdjacentFiles(file) Or FileMask(file + 1)
        Next

        For sq = 0 To 63
            Dim r = RankOf(sq), fl = FileOf(sq)

            ' --- knight --------------------------------------------------------
            Dim nAtt As ULong = 0UL
            ' Each jump is added only after checking that the target rank and file stay on the
            ' board. A raw delta would wrap, e.g. h1 (7) + 10 lands on b3 (17).
            If r + 2 <= 7 AndAlso fl + 1 <= 7 Then nAtt = nAtt Or Bit(sq + 17)
            If r + 2 <= 7 AndAlso fl - 1 >= 0 Then nAtt = nAtt Or Bit(sq + 15)
            If r - 2 >= 0 AndAlso fl + 1 <= 7 Then nAtt = nAtt Or Bit(sq - 15)
            If r - 2 >= 0 AndAlso fl - 1 >= 0 Then nAtt = nAtt Or Bit(sq - 17)
            If r + 1 <= 7 AndAlso fl + 2 <= 7 Then nAtt = nAtt Or Bit(sq + 10)
            If r + 1 <= 7 AndAlso fl - 2 >= 0 Then nAtt = nAtt Or Bit(sq + 6)
            If r - 1 >= 0 AndAlso fl + 2 <= 7 Then nAtt = nAtt Or Bit(sq - 6)
            If r - 1 >= 0 AndAlso fl - 2 >= 0 Then nAtt = nAtt Or Bit(sq - 10)
            KnightAttacks(sq) = nAtt

            ' --- king ----------------------------------------------------------
            Dim kAtt As ULong = 0UL
            If fl > 0 Then kAtt = kAtt Or Bit(sq - 1)
            If fl < 7 Then kAtt = kAtt Or Bit(sq + 1)
            If r > 0 Then kAtt = kAtt Or Bit(sq - 8) Or (If(fl > 0, Bit(sq - 9), 0UL)) Or (If(fl < 7, Bit(sq - 7), 0UL))
            If r < 7 Then kAtt = kAtt Or Bit(sq + 8) Or (If(fl > 0, Bit(sq + 7), 0UL)) Or (If(fl < 7, Bit(sq + 9), 0UL))
            KingAttacks(sq) = kAtt

            ' --- pawn attack tables (white and black attack directions) --------
            ' A white pawn on sq attacks north-west (+7) and north-east (+9). An
            ' h-file pawn has only the west attack, an a-file pawn only the east one.
            Dim wPA As ULong = 0UL
            ' Last-rank squares get an empty mask for white, and first-rank squares get one
            ' for black.
            If r < 7 Then
                If fl > 0 Then wPA = wPA Or Bit(sq + 7)
                If fl < 7 Then wPA = wPA Or Bit(sq + 9)
            End If
            PawnAttacks(0, sq) = wPA

            ' A black pawn on sq attacks south-west (-9) and south-east (-7).
            Dim bPA As ULong = 0UL
            If r > 0 Then
                If fl > 0 Then bPA = bPA Or Bit(sq - 9)
                If fl < 7 Then bPA = bPA Or Bit(sq - 7)
            End If
            PawnAttacks(1, sq) = bPA

            ' --- passed-pawn "front span" ---------------------------------
            ' For each square sq on file f = FileOf(sq), build a mask of every square
            ' in front of it (by color) on the files f-1, f and f+1.
            Dim singleFileMask As ULong = FileMask(fl)
            Dim rankOver As ULong = 0UL
            ' For r = 7 the loop runs zero times, so the mask is empty. Example: a white pawn
            ' on e4 (28, rank 3) covers d5 to f8, 12 squares.
            For rr = r + 1 To 7 : rankOver = rankOver Or RankMask(rr) : Next
            ' The own file is included, so a pawn directly ahead also counts as a stopper.
            PassedPawnMask(0, sq) = rankOver And (singleFileMask Or AdjacentFiles(fl))

            rankOver = 0UL
            ' Black mirror: ranks r-1 down to 0; r = 0 gives an empty mask.
            For rr = r - 1 To 0 Step -1 : rankOver = rankOver Or RankMask(rr) : Next
            PassedPawnMask(1, sq) = rankOver And (singleFileMask Or AdjacentFiles(fl))
        Next
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Bit(sq As Integer) As ULong
        ' sq must be 0..63. A ULong shift count is masked to six bits, so Bit(64) would give
        ' bit 0.
        Return 1UL << sq
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function RankOf(sq As Integer) As Integer
        ' Example: 28 gives rank 3 (the fourth rank) here and file 4 (the e-file) in FileOf.
        Return sq >> 3
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function FileOf(sq As Integer) As Integer
        Return sq And 7
    End Function

    ' Bitboard of every rank strictly above r.
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function RanksAbove(r As Integer) As ULong
        ' Needed because for r = 7 the shift would be 64, which is masked to 0 and would
        ' return the full board.
        If r >= 7 Then Return 0UL
        ' Example: r = 3 shifts by 32, leaving ranks 5 to 8.
        Return &HFFFFFFFFFFFFFFFFUL << ((r + 1) * 8)
    End Function

    ' Bitboard of every rank strictly below r.
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function RanksBelow(r As Integer) As ULong
        ' Example: r = 3 gives (1 << 24) - 1, which is ranks 1 to 3.
        If r <= 0 Then Return 0UL
        Return (1UL << (r * 8)) - 1UL
    End Function

    ' Vertically mirror a square: flips the rank, keeps the file (a1<->a8).
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Mirror(sq As Integer) As Integer
        ' XOR with 56 flips only the three rank bits: 4 (e1) becomes 60 (e8).
        Return sq Xor 56
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function PopCount(bb As ULong) As Integer
        Return BitOperations.PopCount(bb)
    End Function

    ' Index of the lowest set bit (64 when bb is empty).
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function LsbIndex(bb As ULong) As Integer
        Return BitOperations.TrailingZeroCount(bb)
    End Function

    ' Finds the lowest set bit, clears it and returns its index.
    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function PopLsb(ByRef bb As ULong) As Integer
        Dim i = BitOperations.TrailingZeroCount(bb)
        ' bb And (bb - 1) clears only the lowest set bit: 0b1100 becomes 0b1000, and the
        ' function returns 2. IsKnownWinMaterial checks the bit count before calling it.
        bb = bb And (bb - 1UL)
        Return i
    End Function

    ' --- single-step shifts (no file wrap) -----------------------------------
    <MethodImpl(MethodImplOptions.AggressiveInlining)> Public Function ShiftNorth(bb As ULong) As ULong
        ' No mask needed: bits pushed past rank 8 fall off the top of the word.
        Return bb << 8
    End Function
    <MethodImpl(MethodImplOptions.AggressiveInlining)> Public Function ShiftSouth(bb As ULong) As ULong
        ' No mask needed: bits pushed below rank 1 fall off the bottom of the word.
        Return bb >> 8
    End Function
    <MethodImpl(MethodImplOptions.AggressiveInlining)> Public Function ShiftEast(bb As ULong) As ULong
        Return (bb And &H7F7F7F7F7F7F7F7FUL) << 1   ' mask off the h-file so nothing wraps onto the a-file
    End Function
    <MethodImpl(MethodImplOptions.AggressiveInlining)> Public Function ShiftWest(bb As ULong) As ULong
        Return (bb And &HFEFEFEFEFEFEFEFEUL) >> 1   ' mask off the a-file so nothing wraps onto the h-file
    End Function
    <MethodImpl(MethodImplOptions.AggressiveInlining)> Public Function ShiftNorthEast(bb As ULong) As ULong
        ' Eastward diagonals mask the h-file before shifting and westward ones mask the
        ' a-file. Otherwise an edge bit would reappear on the opposite edge one rank away.
        Return (bb And &H7F7F7F7F7F7F7F7FUL) << 9   ' NE: mask h-file, shift 9
    End Function
    <MethodImpl(MethodImplOptions.AggressiveInlining)> Public Function ShiftNorthWest(bb As ULong) As ULong
        Return (bb And &HFEFEFEFEFEFEFEFEUL) << 7   ' NW: mask a-file, shift 7
    End Function
    <MethodImpl(MethodImplOptions.AggressiveInlining)> Public Function ShiftSouthEast(bb As ULong) As ULong
        Return (bb And &H7F7F7F7F7F7F7F7FUL) >> 7   ' SE: mask h-file, shift 7
    End Function
    <MethodImpl(MethodImplOptions.AggressiveInlining)> Public Function ShiftSouthWest(bb As ULong) As ULong
        Return (bb And &HFEFEFEFEFEFEFEFEUL) >> 9   ' SW: mask a-file, shift 9
    End Function

End Module
