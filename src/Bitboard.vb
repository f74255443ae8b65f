Option Strict On
Option Explicit On
Option Infer Off

Imports System.Numerics
Imports System.Runtime.CompilerServices

''' <summary>
''' Squares are numbered sq = rank * 8 + file, with rank and file from 0 to 7, so bit 0 is a1
''' and bit 63 is h8. The arrays stay all zero until Init has run, so Init must be called before
''' any lookup.
''' </summary>
Public Module Bitboard

    ''' <summary>
    ''' FileA sets bit 0 of every byte, which is squares 0, 8, …, 56. Shifting it left by 7
    ''' gives the h-file, and Rank8 is the top byte.
    ''' </summary>
    Public Const FileA As ULong = &H101010101010101UL
    Public Const FileH As ULong = FileA << 7
    Public Const Rank1 As ULong = 255
    Public Const Rank8 As ULong = Rank1 << 56

    Public FileMask(7) As ULong
    Public RankMask(7) As ULong
    ''' <summary>
    ''' AdjacentFiles holds only the neighbouring files and never the file itself. The a-file
    ''' and h-file each get a single neighbour.
    ''' </summary>
    Public AdjacentFiles(7) As ULong

    Public KnightAttacks(63) As ULong
    Public KingAttacks(63) As ULong

    ''' <summary>
    ''' Pawn tables hold 128 entries, with the colour in bit 6 of the index: colour 0 uses 0–63
    ''' and colour 1 uses 64–127. c &lt;&lt; 6 Or sq equals c * 64 + sq only when c is 0 or 1
    ''' and sq is 0–63.
    ''' </summary>
    Private PawnAttacksData(127) As ULong
    Private PassedPawnMaskData(127) As ULong

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function PawnAttacks(ByVal c As Integer, ByVal sq As Integer) As ULong
        Return PawnAttacksData(c << 6 Or sq)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function PassedPawnMask(ByVal c As Integer, ByVal sq As Integer) As ULong
        Return PassedPawnMaskData(c << 6 Or sq)
    End Function

    Public Sub Init()
        Dim file As Integer, rank As Integer, sq As Integer
        Dim att As ULong, m As ULong, pa As ULong

        For file = 0 To 7
            FileMask(file) = FileA << file
            ' The loop variable serves here as a rank index, and file << 3 is the rank's first
            ' square. For example, rank 2 starts at square 16.
            RankMask(file) = Rank1 << (file << 3)
        Next

        For file = 0 To 7
            AdjacentFiles(file) = 0UL
            If file > 0 Then AdjacentFiles(file) = AdjacentFiles(file) Or FileMask(file - 1)
            If file < 7 Then AdjacentFiles(file) = AdjacentFiles(file) Or FileMask(file + 1)
        Next

        For sq = 0 To 63
            rank = RankOf(sq)
            file = FileOf(sq)
            att = 0UL
            ' Each knight jump is added only if both the rank and the file stay on the board,
            ' so a shift can never wrap onto the other side. For example, g1 (square 6) gets
            ' +17 (h3), +15 (f3) and +6 (e2), but not +10, because file 6 + 2 is off the
            ' board.
            If rank + 2 <= 7 AndAlso file + 1 <= 7 Then att = att Or (1UL << (sq + 17))
            If rank + 2 <= 7 AndAlso file - 1 >= 0 Then att = att Or (1UL << (sq + 15))
            If rank - 2 >= 0 AndAlso file + 1 <= 7 Then att = att Or (1UL << (sq - 15))
            If rank - 2 >= 0 AndAlso file - 1 >= 0 Then att = att Or (1UL << (sq - 17))
            If rank + 1 <= 7 AndAlso file + 2 <= 7 Then att = att Or (1UL << (sq + 10))
            If rank + 1 <= 7 AndAlso file - 2 >= 0 Then att = att Or (1UL << (sq + 6))
            If rank - 1 >= 0 AndAlso file + 2 <= 7 Then att = att Or (1UL << (sq - 6))
            If rank - 1 >= 0 AndAlso file - 2 >= 0 Then att = att Or (1UL << (sq - 10))
            KnightAttacks(sq) = att

            m = 0UL
            If file > 0 Then m = m Or (1UL << (sq - 1))
            If file < 7 Then m = m Or (1UL << (sq + 1))
            If rank > 0 Then
                m = m Or (1UL << (sq - 8))
                If file > 0 Then m = m Or (1UL << (sq - 9))
                If file < 7 Then m = m Or (1UL << (sq - 7))
            End If
            If rank < 7 Then
                m = m Or (1UL << (sq + 8))
                If file > 0 Then m = m Or (1UL << (sq + 7))
                If file < 7 Then m = m Or (1UL << (sq + 9))
            End If
            KingAttacks(sq) = m

            ' Colour 0 captures one rank up, at sq+7 (file−1) and sq+9 (file+1). Colour 1
            ' captures one rank down, at sq−9 and sq−7. A pawn on its colour's far rank gets
            ' an empty set.
            pa = 0UL : m = 0UL
            If rank < 7 Then
                If file > 0 Then pa = pa Or (1UL << (sq + 7))
                If file < 7 Then pa = pa Or (1UL << (sq + 9))
            End If
            PawnAttacksData(0 Or sq) = pa
            If rank > 0 Then
                If file > 0 Then m = m Or (1UL << (sq - 9))
                If file < 7 Then m = m Or (1UL << (sq - 7))
            End If
            PawnAttacksData(64 Or sq) = m

            ' The passed-pawn mask is every square strictly ahead on the pawn's own file and
            ' the adjacent files. For example, colour 0 on e4 (square 28, rank 3) gets ranks
            ' 4–7 on the d, e and f files. On the last rank the loop runs zero times and the
            ' mask is empty.
            att = FileMask(file)
            pa = 0UL
            For r As Integer = rank + 1 To 7
                pa = pa Or RankMask(r)
            Next
            PassedPawnMaskData(0 Or sq) = pa And (att Or AdjacentFiles(file))
            pa = 0UL
            ' For colour 1, "ahead" means the ranks below, so this loop walks down from rank−1
            ' to 0.
            For r As Integer = rank - 1 To 0 Step -1
                pa = pa Or RankMask(r)
            Next
            PassedPawnMaskData(64 Or sq) = pa And (att Or AdjacentFiles(file))
        Next
    End Sub

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Bit(ByVal sq As Integer) As ULong
        Return 1UL << sq
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function RankOf(ByVal sq As Integer) As Integer
        Return sq >> 3
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function FileOf(ByVal sq As Integer) As Integer
        Return sq And 7
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function RanksAbove(ByVal r As Integer) As ULong
        ' RanksAbove returns the squares on ranks strictly above r. For r = 3 the shift is 32,
        ' which leaves the upper four ranks. The guard returns 0 for r >= 7, since nothing
        ' lies above the top rank.
        If r >= 7 Then Return 0UL
        Return ULong.MaxValue << ((r + 1) << 3)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function RanksBelow(ByVal r As Integer) As ULong
        If r <= 0 Then Return 0UL
        ' RanksBelow returns the squares on ranks strictly below r. For r = 3 this is (1 <<
        ' 24) − 1, which is ranks 0–2. The guard returns 0 for r <= 0.
        Return (1UL << (r << 3)) - 1UL
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function Mirror(ByVal sq As Integer) As Integer
        ' XOR with 56 flips only the three rank bits, so rank becomes 7 − rank while the file
        ' is kept. For example, e2 (12) becomes e7 (52).
        Return sq Xor 56
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function PopCount(ByVal bb As ULong) As Integer
        Return BitOperations.PopCount(bb)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function LsbIndex(ByVal bb As ULong) As Integer
        ' BitOperations.TrailingZeroCount returns 64 for an empty board, so callers must not
        ' use the result as a square when bb is 0.
        Return BitOperations.TrailingZeroCount(bb)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function PopLsb(ByRef bb As ULong) As Integer
        ' Returns the lowest set square and clears it in the caller's variable: bb And (bb −
        ' 1) drops only the lowest 1 bit. For example, 0b1100 returns 2 and leaves 0b1000.
        PopLsb = BitOperations.TrailingZeroCount(bb)
        bb = bb And (bb - 1UL)
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function ShiftNorth(ByVal bb As ULong) As ULong
        ' Vertical shifts need no mask, because bits pushed past rank 8 or below rank 1 simply
        ' fall off the ends of the 64-bit word.
        Return bb << 8
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function ShiftSouth(ByVal bb As ULong) As ULong
        Return bb >> 8
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function ShiftEast(ByVal bb As ULong) As ULong
        ' The h-file is masked off before shifting east, so an h-file bit cannot wrap onto the
        ' a-file of the next rank. The west shifts mask the a-file for the same reason.
        Return (bb And Not FileH) << 1
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function ShiftWest(ByVal bb As ULong) As ULong
        Return (bb And Not FileA) >> 1
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function ShiftNorthEast(ByVal bb As ULong) As ULong
        ' Each diagonal shift masks the file it would leave from: +9 and −7 move one file
        ' right, so they drop the h-file; +7 and −9 move one file left, so they drop the
        ' a-file.
        Return (bb And Not FileH) << 9
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function ShiftNorthWest(ByVal bb As ULong) As ULong
        Return (bb And Not FileA) << 7
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function ShiftSouthEast(ByVal bb As ULong) As ULong
        Return (bb And Not FileH) >> 7
    End Function

    <MethodImpl(MethodImplOptions.AggressiveInlining)>
    Public Function ShiftSouthWest(ByVal bb As ULong) As ULong
        Return (bb And Not FileA) >> 9
    End Function

End Module
