''' <summary>
''' The king+pawn vs king bitbase. The table is built from the pawn side's point of view: the
''' pawn is White's and moves up the board, and a black pawn is probed by mirroring the ranks.
''' One byte a position holds its KpkValue, indexed by Index; 0 marks a position that is still
''' undecided while Init runs.
''' </summary>
Public Module KpkBitbase

    Private Table(2 * 64 * 64 * 64 - 1) As Byte

    ''' <summary>
    ''' stm is 0 when the pawn's side is to move. For example, the pawn side to move with its
    ''' king on e1 (4), the other king on e8 (60) and the pawn on e2 (12) is index 4 * 4096 + 60
    ''' * 64 + 12 = 20236.
    ''' </summary>
    Private Function Index(stm As Integer, strongKing As Integer, weakKing As Integer, pawnSq As Integer) As Integer
        Return ((stm * 64 + strongKing) * 64 + weakKing) * 64 + pawnSq
    End Function

    ''' <summary>
    ''' Retrograde analysis: illegal positions are Invalid and safe promotions Win, then every
    ''' undecided position is resolved from its successors until a pass changes nothing. What is
    ''' still undecided then cannot be forced to a win and is a Draw.
    ''' </summary>
    Public Sub Init()
        For i As Integer = 0 To Table.Length - 1
            Table(i) = InitialValue(i >> 18, (i >> 12) And 63, (i >> 6) And 63, i And 63)
        Next

        Dim changed As Boolean = True
        Do While changed
            changed = False
            For i As Integer = 0 To Table.Length - 1
                If Table(i) <> 0 Then Continue For
                Dim v As Byte = If(i >> 18 = 0,
                    StrongToMove((i >> 12) And 63, (i >> 6) And 63, i And 63),
                    WeakToMove((i >> 12) And 63, (i >> 6) And 63, i And 63))
                If v <> 0 Then Table(i) = v : changed = True
            Next
        Loop

        For i As Integer = 0 To Table.Length - 1
            If Table(i) = 0 Then Table(i) = KpkValue.Draw
        Next
    End Sub

    Private Function InitialValue(stm As Integer, sk As Integer, wk As Integer, psq As Integer) As Byte
        If sk = wk OrElse sk = psq OrElse wk = psq Then Return KpkValue.Invalid
        If Bitboard.RankOf(psq) = 0 OrElse Bitboard.RankOf(psq) = 7 Then Return KpkValue.Invalid
        If (Bitboard.KingAttacks(sk) And Bitboard.Bit(wk)) <> 0UL Then Return KpkValue.Invalid
        ' The weak king cannot stand in the pawn's check while the pawn's side is to move.
        If stm = 0 AndAlso (Bitboard.PawnAttacks(0, psq) And Bitboard.Bit(wk)) <> 0UL Then Return KpkValue.Invalid

        ' A pawn on the seventh rank promotes safely when the square ahead is free and the weak
        ' king cannot take the new queen there.
        If stm = 0 AndAlso Bitboard.RankOf(psq) = 6 Then
            Dim promo As Integer = psq + 8
            If promo <> sk AndAlso promo <> wk AndAlso
               ((Bitboard.KingAttacks(wk) And Bitboard.Bit(promo)) = 0UL OrElse
                (Bitboard.KingAttacks(sk) And Bitboard.Bit(promo)) <> 0UL) Then Return KpkValue.Win
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Win when one move of the pawn's side reaches a win, Draw when every move (none at all
    ''' being stalemate) reaches a draw, otherwise still undecided (0).
    ''' </summary>
    Private Function StrongToMove(sk As Integer, wk As Integer, psq As Integer) As Byte
        Dim allDraw As Boolean = True
        Dim targets As ULong = Bitboard.KingAttacks(sk) And Not Bitboard.KingAttacks(wk) And Not Bitboard.Bit(psq)
        Do While targets <> 0UL
            If WinsAfter(Index(1, Bitboard.PopLsb(targets), wk, psq), allDraw) Then Return KpkValue.Win
        Loop

        Dim ahead As Integer = psq + 8
        If ahead <> sk AndAlso ahead <> wk Then
            ' A promotion that is not safe loses the new queen, so only pushes below the last
            ' rank are looked up.
            If Bitboard.RankOf(ahead) < 7 AndAlso WinsAfter(Index(1, sk, wk, ahead), allDraw) Then Return KpkValue.Win
            If Bitboard.RankOf(psq) = 1 AndAlso ahead + 8 <> sk AndAlso ahead + 8 <> wk AndAlso
               WinsAfter(Index(1, sk, wk, ahead + 8), allDraw) Then Return KpkValue.Win
        End If
        Return If(allDraw, KpkValue.Draw, CByte(0))
    End Function

    ''' <summary>
    ''' True when the position reached by a move of the pawn's side is a win; allDraw is cleared
    ''' when that position is not a known draw.
    ''' </summary>
    Private Function WinsAfter(successor As Integer, ByRef allDraw As Boolean) As Boolean
        Dim r As Byte = Table(successor)
        If r <> KpkValue.Draw Then allDraw = False
        Return r = KpkValue.Win
    End Function

    ''' <summary>
    ''' Draw when the lone king can take the undefended pawn or reach a draw, Win when every move
    ''' reaches a win or it is mated, otherwise still undecided (0).
    ''' </summary>
    Private Function WeakToMove(sk As Integer, wk As Integer, psq As Integer) As Byte
        Dim allWin As Boolean = True
        Dim targets As ULong = Bitboard.KingAttacks(wk) And Not Bitboard.KingAttacks(sk) And Not Bitboard.PawnAttacks(0, psq)
        If targets = 0UL Then
            Return If((Bitboard.PawnAttacks(0, psq) And Bitboard.Bit(wk)) <> 0UL, KpkValue.Win, KpkValue.Draw)
        End If
        Do While targets <> 0UL
            Dim sq As Integer = Bitboard.PopLsb(targets)
            ' Taking the pawn leaves two bare kings.
            If sq = psq Then Return KpkValue.Draw
            Dim r As Byte = Table(Index(0, sk, sq, psq))
            If r = KpkValue.Draw Then Return KpkValue.Draw
            If r <> KpkValue.Win Then allWin = False
        Loop
        Return If(allWin, KpkValue.Win, CByte(0))
    End Function

    ''' <summary>
    ''' Win means the side that owns the pawn wins with pos.SideToMove to move. Any position
    ''' other than two kings and one pawn gives Invalid.
    ''' </summary>
    Public Function Probe(pos As Position) As KpkValue
        If Bitboard.PopCount(pos.AllPieces) <> 3 Then Return KpkValue.Invalid
        If pos.KingSquare(0) < 0 OrElse pos.KingSquare(1) < 0 Then Return KpkValue.Invalid
        Dim strong As Integer = If(pos.PieceBB(0, PieceType.Pawn) <> 0UL, 0, 1)
        Dim pawns As ULong = pos.PieceBB(strong, PieceType.Pawn)
        If pawns = 0UL Then Return KpkValue.Invalid

        Dim psq As Integer = Bitboard.LsbIndex(pawns)
        Dim sk As Integer = pos.KingSquare(strong)
        Dim wk As Integer = pos.KingSquare(strong Xor 1)
        If strong = 1 Then
            psq = Bitboard.Mirror(psq) : sk = Bitboard.Mirror(sk) : wk = Bitboard.Mirror(wk)
        End If
        Return CType(Table(Index(pos.SideToMove Xor strong, sk, wk, psq)), KpkValue)
    End Function

    ''' <summary>
    ''' One line for the kpk command: who wins, or why the position is not in the bitbase.
    ''' </summary>
    Public Function Describe(pos As Position) As String
        Dim v As KpkValue = Probe(pos)
        If v = KpkValue.Invalid Then Return "not a legal king and pawn vs king position"
        Dim side As String = If(pos.PieceBB(0, PieceType.Pawn) <> 0UL, "White", "Black")
        If v = KpkValue.Win Then Return "win for " & side
        Return "draw (" & side & " has the pawn but cannot win)"
    End Function

    ''' <summary>
    ''' Writes the table as it is held, one KpkValue byte a position in Index order.
    ''' </summary>
    Public Sub DumpToFile(path As String)
        IO.File.WriteAllBytes(path, Table)
    End Sub

End Module
