''' <summary>
''' Precomputes sliding-piece attack tables so that rook and bishop attacks for any board occupancy
''' can be found with one mask, one multiply and one shift. Init first checks the fixed magic values
''' from MagicTables through BuildFromMagics. Only if a set is rejected does it search for new
''' values with Generate, TryMagic and a xorshift generator. Both paths fill the shared public
''' arrays with masks, shifts, magics and attack entries, computed by the slow ray-walking reference
''' functions. GetRookAttacks and GetBishopAttacks only read those arrays, so Init must run before
''' either is called.
''' </summary>
Public Module Magic
    ''' <summary>
    ''' The second index is the magic index. 4096 covers the 12-bit mask of a rook on a corner, the
    ''' largest rook mask.
    ''' </summary>
    Public RookAttacks(63, 4095) As ULong
    ''' <summary>
    ''' 512 covers the 9-bit mask of a bishop on a central square, the largest bishop mask.
    ''' </summary>
    Public BishopAttacks(63, 511) As ULong
    Public RookMagics(63), BishopMagics(63) As ULong
    Public RookShifts(63), BishopShifts(63) As Integer
    Public RookMasks(63), BishopMasks(63) As ULong

    ''' <summary>
    ''' A fixed nonzero seed means a search finds the same magics on every run. A zero state would
    ''' stay zero forever.
    ''' </summary>
    Private rngState As ULong = 88172645463325252UL

    Public Sub Init()
        ' The rook and bishop sets are checked separately, so a rejected rook set triggers a
        ' search for rooks only.
        If Not BuildFromMagics(RookAttacks, RookMagics, RookShifts, RookMasks, AddressOf RookAttacksRef, AddressOf RookMaskFor, 4096, MagicTables.RookMagicValues) Then
            Console.Error.WriteLine("info string magic: rook values rejected, searching")
            Generate(RookAttacks, RookMagics, RookShifts, RookMasks, AddressOf RookAttacksRef, AddressOf RookMaskFor, 4096)
        End If
        If Not BuildFromMagics(BishopAttacks, BishopMagics, BishopShifts, BishopMasks, AddressOf BishopAttacksRef, AddressOf BishopMaskFor, 512, MagicTables.BishopMagicValues) Then
            Console.Error.WriteLine("info string magic: bishop values rejected, searching")
            Generate(BishopAttacks, BishopMagics, BishopShifts, BishopMasks, AddressOf BishopAttacksRef, AddressOf BishopMaskFor, 512)
        End If
    End Sub

    Private Function BuildFromMagics(ByRef table(,) As ULong, ByRef magics() As ULong, ByRef shifts() As Integer,
                                     ByRef masks() As ULong,
                                     refFn As Func(Of Integer, ULong, ULong),
                                     maskFn As Func(Of Integer, ULong),
                                     maxSize As Integer,
                                     magicValues() As ULong) As Boolean
        ' The supplied set is checked by rebuilding every entry and failing on the first
        ' conflicting collision. If it fails partway, Generate later overwrites all 64 squares.
        If magicValues Is Nothing OrElse magicValues.Length <> 64 Then Return False
        Dim occVars(maxSize - 1) As ULong
        Dim used(maxSize - 1) As Integer
        Dim stored(maxSize - 1) As ULong
        For sq As Integer = 0 To 63
            Dim mask As ULong = maskFn(sq)
            Dim bits As Integer = Bitboard.PopCount(mask)
            ' The shift keeps only the top bits of the product, one per mask bit. For example, a
            ' rook on a corner has 12 mask bits, so the shift is 52 and indexes run from 0 to
            ' 4095.
            Dim shift As Integer = 64 - bits
            Dim magic As ULong = magicValues(sq)
            Dim count As Integer = 0
            Dim occ As ULong = 0UL
            Do
                occVars(count) = occ
                count += 1
                ' This Carry-Rippler step visits every subset of mask, starting and ending at
                ' zero. So count ends at 2^bits, for example 1024 for a rook with 10 mask bits.
                occ = (occ - mask) And mask
            Loop While occ <> 0UL
            If count > maxSize Then Return False
            ' The array is reset for each square, and -1 marks an index not yet filled for this
            ' square.
            Array.Fill(used, -1)
            For i As Integer = 0 To count - 1
                Dim idx As Integer = CInt((occVars(i) * magic) >> shift)
                If idx < 0 OrElse idx >= maxSize Then Return False
                Dim ref As ULong = refFn(sq, occVars(i))
                ' Two occupancies may share an index only when they give the same attack set. Any
                ' other collision makes the magic unusable.
                If used(idx) >= 0 Then
                    If stored(idx) <> ref Then Return False
                    Continue For
                End If
                used(idx) = i
                stored(idx) = ref
                table(sq, idx) = ref
            Next
            ' These values are stored only after every occupancy of this square has passed.
            masks(sq) = mask
            shifts(sq) = shift
            magics(sq) = magic
        Next
        Return True
    End Function

    Private Sub Generate(ByRef table(,) As ULong, ByRef magics() As ULong, ByRef shifts() As Integer,
                         ByRef masks() As ULong,
                         refFn As Func(Of Integer, ULong, ULong),
                         maskFn As Func(Of Integer, ULong),
                         maxSize As Integer)
        Dim occVars(maxSize - 1) As ULong
        Dim refAtt(maxSize - 1) As ULong
        Dim used(maxSize - 1) As Integer
        Dim stored(maxSize - 1) As ULong
        For sq As Integer = 0 To 63
            Dim mask As ULong = maskFn(sq)
            masks(sq) = mask
            Dim bits As Integer = Bitboard.PopCount(mask)
            Dim shift As Integer = 64 - bits
            shifts(sq) = shift
            Dim count As Integer = 0
            Dim occ As ULong = 0UL
            Do
                occVars(count) = occ
                refAtt(count) = refFn(sq, occ)
                count += 1
                occ = (occ - mask) And mask
            Loop While occ <> 0UL
            ' Random candidates are drawn until one maps all occupancies with no conflicting
            ' collision.
            Dim magic As ULong = 0UL
            Do
                magic = RandomSparse()
            Loop While Not TryMagic(magic, shift, occVars, refAtt, count, used, stored, table, sq)
            magics(sq) = magic
        Next
    End Sub

    Private Function TryMagic(magic As ULong, shift As Integer, occVars() As ULong, refAtt() As ULong,
                              count As Integer, used() As Integer, stored() As ULong,
                              ByRef table(,) As ULong, sq As Integer) As Boolean
        ' Entries are written as the check goes, so a rejected candidate leaves entries behind.
        ' The accepted candidate overwrites every index it produces, and lookups never produce any
        ' other index.
        Array.Fill(used, -1)
        For i As Integer = 0 To count - 1
            Dim idx As Integer = CInt((occVars(i) * magic) >> shift)
            If used(idx) >= 0 Then
                If stored(idx) <> refAtt(i) Then Return False
                Continue For
            End If
            used(idx) = i
            stored(idx) = refAtt(i)
            table(sq, idx) = refAtt(i)
        Next
        Return True
    End Function

    Private Function RandomSparse() As ULong
        ' ANDing three values leaves each bit set with a probability of about one in eight, which
        ' gives sparse candidates.
        Return NextRandom() And NextRandom() And NextRandom()
    End Function

    Private Function NextRandom() As ULong
        ' This is a xorshift step with shifts 13, 7 and 17, and a nonzero state never becomes
        ' zero.
        rngState = rngState Xor (rngState << 13)
        rngState = rngState Xor (rngState >> 7)
        rngState = rngState Xor (rngState << 17)
        Return rngState
    End Function

    ''' <summary>
    ''' Squares along the rays are included except the board edge, because a piece on the last
    ''' square never changes which squares are reached. For example, rank 3 file 3 gives 3+2+3+2 =
    ''' 10 bits.
    ''' </summary>
    Public Function RookMaskFor(sq As Integer) As ULong
        Dim m As ULong = 0UL
        Dim r As Integer = Bitboard.RankOf(sq)
        Dim f As Integer = Bitboard.FileOf(sq)
        For i As Integer = r + 1 To 6 : m = m Or Bitboard.Bit(i * 8 + f) : Next
        For i As Integer = r - 1 To 1 Step -1 : m = m Or Bitboard.Bit(i * 8 + f) : Next
        For i As Integer = f + 1 To 6 : m = m Or Bitboard.Bit(r * 8 + i) : Next
        For i As Integer = f - 1 To 1 Step -1 : m = m Or Bitboard.Bit(r * 8 + i) : Next
        Return m
    End Function

    ''' <summary>
    ''' Edge ranks and files are dropped here too. Rank 3 file 3 gives 3+2+2+2 = 9 bits, the largest
    ''' bishop mask, which is why the table uses 512.
    ''' </summary>
    Public Function BishopMaskFor(sq As Integer) As ULong
        Dim m As ULong = 0UL
        Dim r As Integer = Bitboard.RankOf(sq)
        Dim f As Integer = Bitboard.FileOf(sq)
        For i As Integer = 1 To 7
            If r + i <= 6 AndAlso f + i <= 6 Then m = m Or Bitboard.Bit((r + i) * 8 + f + i)
            If r + i <= 6 AndAlso f - i >= 1 Then m = m Or Bitboard.Bit((r + i) * 8 + f - i)
            If r - i >= 1 AndAlso f + i <= 6 Then m = m Or Bitboard.Bit((r - i) * 8 + f + i)
            If r - i >= 1 AndAlso f - i >= 1 Then m = m Or Bitboard.Bit((r - i) * 8 + f - i)
        Next
        Return m
    End Function

    ''' <summary>
    ''' Each ray is walked outward and includes the first occupied square, so a capture target is
    ''' counted, then the walk stops there. This is used only while the tables are being built.
    ''' </summary>
    Private Function RookAttacksRef(sq As Integer, occ As ULong) As ULong
        Dim atk As ULong = 0UL
        Dim r As Integer = Bitboard.RankOf(sq)
        Dim f As Integer = Bitboard.FileOf(sq)
        For i As Integer = r + 1 To 7
            Dim s As Integer = i * 8 + f
            atk = atk Or Bitboard.Bit(s)
            If (occ And Bitboard.Bit(s)) <> 0UL Then Exit For
        Next
        For i As Integer = r - 1 To 0 Step -1
            Dim s As Integer = i * 8 + f
            atk = atk Or Bitboard.Bit(s)
            If (occ And Bitboard.Bit(s)) <> 0UL Then Exit For
        Next
        For i As Integer = f + 1 To 7
            Dim s As Integer = r * 8 + i
            atk = atk Or Bitboard.Bit(s)
            If (occ And Bitboard.Bit(s)) <> 0UL Then Exit For
        Next
        For i As Integer = f - 1 To 0 Step -1
            Dim s As Integer = r * 8 + i
            atk = atk Or Bitboard.Bit(s)
            If (occ And Bitboard.Bit(s)) <> 0UL Then Exit For
        Next
        Return atk
    End Function

    Private Function BishopAttacksRef(sq As Integer, occ As ULong) As ULong
        Dim atk As ULong = 0UL
        Dim r As Integer = Bitboard.RankOf(sq)
        Dim f As Integer = Bitboard.FileOf(sq)
        For i As Integer = 1 To 7
            Dim rr As Integer = r + i, ff As Integer = f + i
            ' The ray ends at the board edge before any square off the board is added.
            If rr > 7 OrElse ff > 7 Then Exit For
            Dim s As Integer = rr * 8 + ff
            atk = atk Or Bitboard.Bit(s)
            If (occ And Bitboard.Bit(s)) <> 0UL Then Exit For
        Next
        For i As Integer = 1 To 7
            Dim rr As Integer = r + i, ff As Integer = f - i
            If rr > 7 OrElse ff < 0 Then Exit For
            Dim s As Integer = rr * 8 + ff
            atk = atk Or Bitboard.Bit(s)
            If (occ And Bitboard.Bit(s)) <> 0UL Then Exit For
        Next
        For i As Integer = 1 To 7
            Dim rr As Integer = r - i, ff As Integer = f + i
            If rr < 0 OrElse ff > 7 Then Exit For
            Dim s As Integer = rr * 8 + ff
            atk = atk Or Bitboard.Bit(s)
            If (occ And Bitboard.Bit(s)) <> 0UL Then Exit For
        Next
        For i As Integer = 1 To 7
            Dim rr As Integer = r - i, ff As Integer = f - i
            If rr < 0 OrElse ff < 0 Then Exit For
            Dim s As Integer = rr * 8 + ff
            atk = atk Or Bitboard.Bit(s)
            If (occ And Bitboard.Bit(s)) <> 0UL Then Exit For
        Next
        Return atk
    End Function

    Public Function GetRookAttacks(sq As Integer, occ As ULong) As ULong
        ' Bits outside the mask are dropped, so the product matches one of the occupancies
        ' enumerated when the table was built.
        Dim idx As Integer = CInt(((occ And RookMasks(sq)) * RookMagics(sq)) >> RookShifts(sq))
        Return RookAttacks(sq, idx)
    End Function

    Public Function GetBishopAttacks(sq As Integer, occ As ULong) As ULong
        Dim idx As Integer = CInt(((occ And BishopMasks(sq)) * BishopMagics(sq)) >> BishopShifts(sq))
        Return BishopAttacks(sq, idx)
    End Function
End Module
