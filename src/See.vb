''' <summary>
''' Computes a move's static exchange value on its target square. The shared gainBuf records the
''' running balance as the sides alternately recapture with the first attacker type found, and the
''' list is then folded backwards so either side may stop instead of losing material; gain(0) is the
''' mover's net result.
''' </summary>
Public Module See

    Private gainBuf(39) As Integer

    Public Function Evaluate(ByVal pos As Position, ByVal m As Move) As Integer
        Dim toSq As Integer = m.ToSq
        Dim fromSq As Integer = m.FromSq
        Dim moving As Integer = pos.Mailbox(fromSq)
        If moving = PieceCodes.Empty Then Return 0

        Dim us As Integer = PieceCodes.ColorOf(moving)
        Dim movingType As PieceType = PieceCodes.PieceTypeOf(moving)
        Dim gain As Integer() = gainBuf
        Dim d As Integer = 0

        Dim firstGainType As PieceType
        If m.IsEnPassant Then
            firstGainType = PieceType.Pawn
        ElseIf m.IsCapture Then
            firstGainType = PieceCodes.PieceTypeOf(pos.Mailbox(toSq))
        Else
            firstGainType = PieceType.None
        End If
        gain(0) = If(firstGainType = PieceType.None, 0, PieceValues.Value(firstGainType))

        If m.IsPromotion Then gain(0) += PieceValues.Value(m.PromotionType) - PieceValues.Value(PieceType.Pawn)

        Dim occ As ULong = pos.AllPieces
        If m.IsEnPassant Then
            ' The en-passant victim is not on toSq but one rank behind it (toSq - 8 for
            ' White). It must leave the occupancy so it blocks no ray.
            Dim dir As Integer = If(us = Color.White, 8, -8)
            occ = occ Xor Bitboard.Bit(toSq - dir)
        End If

        Dim pieceOnSq As PieceType = If(m.IsPromotion, m.PromotionType, movingType)
        Dim fromBB As ULong = Bitboard.Bit(fromSq)
        Dim side As Integer

        Do
            d += 1
            gain(d) = PieceValues.Value(pieceOnSq) - gain(d - 1)
            occ = occ Xor fromBB
            ' Alternates the side: d = 1 looks for the opponent's attackers, d = 2 for the
            ' mover's, and so on.
            side = us Xor (d And 1)

            Dim nextFrom As ULong = 0
            Dim nextPiece As PieceType = PieceType.None
            For p As Integer = 0 To 5
                ' The reduced occupancy lets pieces behind an earlier capturer attack through the
                ' vacated line. Types are tried from 0 upward, taking the lowest-numbered attacker
                ' square.
                Dim bb As ULong = pos.AttacksToOfType(toSq, occ, side, CType(p, PieceType)) And pos.PieceBB(side, p) And occ
                If bb <> 0 Then
                    nextFrom = Bitboard.Bit(System.Numerics.BitOperations.TrailingZeroCount(bb))
                    nextPiece = CType(p, PieceType)
                    Exit For
                End If
            Next p

            fromBB = nextFrom
            pieceOnSq = nextPiece
        Loop While fromBB <> 0

        ' The top entry assumes a capture nobody makes, so the fold starts below it. Example: pawn
        ' takes knight, then is recaptured: gain(0)=N, gain(1)=P-N, result min(N, N-P).
        Do While d > 1
            d -= 1
            gain(d - 1) = -Math.Max(-gain(d - 1), gain(d))
        Loop

        Return gain(0)
    End Function

End Module
