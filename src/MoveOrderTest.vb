Imports System.Console

Public Module MoveOrderTest

    ' ── Movetest — Move Ordering ────────────────────────────────────────────
    '
    ' Checks that the engine orders promotion moves correctly. Ordering is
    ' heuristic, so there are no exact counts to verify. What is verified
    ' instead are the relative invariants of the score bands that decide
    ' which move is tried first:
    '
    '   capture band (>= 1,000,000) … quiet promotions (950,000 + piece)
    '     … KillerScore1 (920,000).
    '
    ' Quiet promotions carry the promoted piece's material value on top of
    ' their base, so queening ranks above underpromoting, and every quiet
    ' promotion stays below every capture promotion.

    Const CaptureBase = 1000000
    ''' <summary>
    ''' The band checks below hold every quiet promotion to at least QuietPromoBase and strictly
    ''' between Killer1Score and CaptureBase.
    ''' </summary>
    Const QuietPromoBase = 950000
    Const Killer1Score = 920000

    Dim CheckCount As Integer
    Dim FailureCount As Integer

    ' Run all checks; returns 0 when every check passes, 1 otherwise.
    Public Function Run() As Integer
        ' The tallies live at module level, so Run zeroes them and a repeated run reports only its
        ' own checks.
        CheckCount = 0
        FailureCount = 0

        WriteLine("movetest: promotion move ordering (ScoreMove, OrderMoves, MovePicker)")

        ScoreMoveInvariants()
        ' White pawn b7, black rook/knight a8/c8 to capture.
        PromotionOrder("white", "r1n1k3/1P6/8/8/8/8/8/4K3 w - - 0 1",
            49, 57, {56, 58})
        ' Black pawn b2, white rook/knight a1/c1 to capture.
        PromotionOrder("black", "4k3/8/8/8/8/8/1p6/R1N1K3 b - - 0 1",
            9, 1, {0, 2})

        WriteLine()
        ' This gives 0 only when no Check failed. The INFO lines of ScoreMoveInvariants never
        ' count as failures.
        If FailureCount = 0 Then
            WriteLine("movetest: " & CheckCount.ToString() & " checks, all passed")
            Return 0
        Else
            WriteLine("movetest: " & FailureCount.ToString() & " of " & CheckCount.ToString() & " checks FAILED")
            Return 1
        End If
    End Function

    ' ── The score-band invariants, straight off ScoreMove ───────────────────
    Private Sub ScoreMoveInvariants()
        Dim pos As New Position()
        ' Squares run a1 = 0 to h8 = 63, so b7 = 49, b8 = 57 and a8 = 56. One pawn on b7 faces
        ' black victims of four types on the back rank.
        pos.SetFen("r1nbq2k/1P6/8/8/8/8/8/7K w - - 0 1")
        ' An empty move history, the way a root move list is scored.
        Dim history(1, 5, 63) As Integer
        Dim continuation(1, 5, 63, 5, 63) As Integer
        Dim followUp(1, 5, 63, 5, 63) As Integer
        Dim noCapt(5, 63, 5) As Integer

        ' Both arrays come back sorted by descending value. Index 0 is the most valuable promoted
        ' piece or victim, and every check below relies on that order.
        Dim promoTypes = PromoTypesByValue()
        Dim victims = VictimSquaresByValue(pos,
            {56, 58, 59, 60})         ' a8 (rook), c8 (knight), d8 (bishop), e8 (queen)

        ' b7-b8 quiet: one score per promoted piece, queen > rook > bishop > knight.
        Dim quietScore(promoTypes.Length - 1) As Integer
        For i = 0 To promoTypes.Length - 1
            quietScore(i) = ScoreMoveOf(pos, PromoMove(49, 57, promoTypes(i), False),
                history, continuation, followUp, noCapt)
        Next

        ' b7 captures: every victim x every promoted piece.
        Dim capScore(victims.Length - 1, promoTypes.Length - 1) As Integer
        For i = 0 To victims.Length - 1
            For j = 0 To promoTypes.Length - 1
                ' A b7 pawn can reach only a8 and c8. The d8 and e8 moves are built by hand and
                ' given to ScoreMove only for the victim each square holds.
                capScore(i, j) = ScoreMoveOf(pos, PromoMove(49, victims(i), promoTypes(j), True),
                    history, continuation, followUp, noCapt)
            Next
        Next

        ' (1) every capture promotion ranks above every quiet promotion.
        Dim worstCapt = Integer.MaxValue
        Dim bestQuiet = Integer.MinValue
        For i = 0 To victims.Length - 1
            For j = 0 To promoTypes.Length - 1
                If capScore(i, j) < worstCapt Then worstCapt = capScore(i, j)
            Next
        Next
        For i = 0 To quietScore.Length - 1
            If quietScore(i) > bestQuiet Then bestQuiet = quietScore(i)
        Next
        ' The comparison is strict, so a tie between the lowest capture and the highest quiet
        ' promotion fails.
        Check(worstCapt > bestQuiet,
            "every capture promotion outranks every quiet promotion (worst capture " &
            worstCapt.ToString() & " > best quiet " & bestQuiet.ToString() & ")")

        ' (2) with the same promoted piece, a more valuable victim always wins.
        Dim monotonic = True
        For j = 0 To promoTypes.Length - 1
            For i = 0 To victims.Length - 2
                ' Victims are sorted descending, so each column must fall strictly. Equal scores
                ' for two victims fail too.
                If capScore(i, j) <= capScore(i + 1, j) Then monotonic = False
            Next
        Next
        Check(monotonic,
            "with the same promoted piece a more valuable victim always wins (" &
            VictimList(pos, victims) & ")")

        ' (3) quiet promotions are ordered by the promoted piece, stay between
        '     the first killer and the capture band, and carry their base.
        Dim sorted = True
        For i = 0 To quietScore.Length - 2
            ' The scores must fall strictly; two promoted pieces with equal scores fail.
            If quietScore(i) <= quietScore(i + 1) Then sorted = False
        Next
        Check(sorted,
            "quiet promotions follow the promoted piece value: " &
            ScoreList(quietScore, promoTypes))

        Dim quietInBand = True
        For i = 0 To quietScore.Length - 1
            If quietScore(i) >= CaptureBase OrElse quietScore(i) <= Killer1Score OrElse
                quietScore(i) < QuietPromoBase Then quietInBand = False
        Next
        Check(quietInBand,
            "quiet promotions stay in (" & Killer1Score.ToString() & ", " & CaptureBase.ToString() &
            ") and carry the " & QuietPromoBase.ToString() & " base")

        Dim captInBand = True
        For i = 0 To victims.Length - 1
            For j = 0 To promoTypes.Length - 1
                If capScore(i, j) < CaptureBase Then captInBand = False
            Next
        Next
        Check(captInBand,
            "every capture promotion stays in the capture band (>= " & CaptureBase.ToString() & ")")

        ' (4) the promoted piece is added unscaled, so the spread across
        '     promoted pieces equals their material delta, quiet or capturing,
        '     at every victim square.
        Dim unevenSeparation = False
        For j = 0 To promoTypes.Length - 2
            Dim delta = PieceValues.Value(promoTypes(j)) - PieceValues.Value(promoTypes(j + 1))
            If quietScore(j) - quietScore(j + 1) <> delta Then unevenSeparation = True
            For i = 0 To victims.Length - 1
                If capScore(i, j) - capScore(i, j + 1) <> delta Then unevenSeparation = True
            Next
        Next
        ' Only the first pair's delta is printed, though every adjacent pair is compared.
        Dim expectedDelta = PieceValues.Value(promoTypes(0)) - PieceValues.Value(promoTypes(1))
        Check(Not unevenSeparation,
            "the promoted piece is added unscaled (delta of two promoted pieces = material delta: " &
            expectedDelta.ToString() & ")")

        ' (5) report, without failing, where the weakest promotion capturing a
        '     more valuable victim scores below the strongest promotion
        '     capturing a less valuable one.
        For i = 0 To victims.Length - 1
            For k = i + 1 To victims.Length - 1
                ' Index promoTypes.Length - 1 is the lowest-valued promoted piece and index 0 the
                ' highest.
                Dim worstPricier = capScore(i, promoTypes.Length - 1)
                Dim bestCheaper = capScore(k, 0)
                ' This is written with WriteLine rather than Check, so it changes neither
                ' CheckCount nor FailureCount.
                If worstPricier < bestCheaper Then
                    WriteLine("  INFO  victim key not dominant between " & VictimName(pos, victims(i)) &
                        " and " & VictimName(pos, victims(k)) & ": capturing the " &
                        VictimName(pos, victims(i)) & " with a " & promoTypes(promoTypes.Length - 1).ToString().ToLowerInvariant() &
                        " promotion (" & worstPricier.ToString() & ") scores below capturing the " &
                        VictimName(pos, victims(k)) & " with a " & promoTypes(0).ToString().ToLowerInvariant() &
                        " promotion (" & bestCheaper.ToString() & ")")
                End If
            Next
        Next
    End Sub

    ' ── The picker and the root list put promotions first, well ordered ─────
    Private Sub PromotionOrder(label As String, fen As String, fromSq As Integer,
        quietTo As Integer, victims() As Integer)

        Dim pos As New Position()
        pos.SetFen(fen)

        ' The expected promotion prefix: capture promotions by victim and
        ' promoted piece, then quiet promotions by promoted piece.
        Dim expected As New List(Of UShort)()
        ' The order is victim-major: every promoted piece for the most valuable victim, then the
        ' next victim, then the quiet promotions. Two victims give 2 x 4 + 4 = 12 moves.
        For Each sq In VictimSquaresByValue(pos, victims)
            For Each pt In PromoTypesByValue()
                expected.Add(PromoMove(fromSq, sq, pt, True).Value)
            Next
        Next
        For Each pt In PromoTypesByValue()
            expected.Add(PromoMove(fromSq, quietTo, pt, False).Value)
        Next

        ' ── The root move list: captures first, then everything else ────────
        Dim moves(255) As Move
        Dim scores(255) As Integer
        Dim history(1, 5, 63) As Integer
        Dim continuation(1, 5, 63, 5, 63) As Integer
        Dim followUp(1, 5, 63, 5, 63) As Integer
        Dim captureHistory(5, 63, 5) As Integer

        ' The capture-only list must also hold the four quiet promotions, because the prefix check
        ' expects all twelve in it.
        Dim capts = MoveGen.GenerateMoves(pos, moves, True)
        ' Zeros mean no TT move, killers, counter or previous moves take part in the ordering.
        MoveGen.OrderMoves(pos, moves, capts, scores, 0, 0, 0, history, 0, continuation, 0, followUp, 0, 0, captureHistory)
        CheckPromoPrefix(label & ": captures list", moves, scores, capts, expected)

        Dim total = MoveGen.GenerateMoves(pos, moves, False)
        MoveGen.OrderMoves(pos, moves, total, scores, 0, 0, 0, history, 0, continuation, 0, followUp, 0, 0, captureHistory)
        CheckPromoPrefix(label & ": full list", moves, scores, total, expected)

        ' ── The staged picker: captures, then quiets ────────────────────────
        Dim picker = New MovePicker(pos, moves, scores, history, continuation, followUp, captureHistory)
        ' No hash move, killers or counter move: only the picker's own stages.
        picker.Reset(False, 0, 0, 0, 0, 0, 0, 0)

        Dim seen As New List(Of UShort)()
        Dim m As Move
        While picker.NextMove(m)
            seen.Add(m.Value)
        End While

        ' Yielding fewer moves than expected fails here without indexing past the end of seen.
        Dim promoOrderOk = seen.Count >= expected.Count
        If promoOrderOk Then
            For i = 0 To expected.Count - 1
                If seen(i) <> expected(i) Then promoOrderOk = False
            Next
        End If
        Check(promoOrderOk,
            label & ": the picker yields the " & expected.Count.ToString() &
            " promotions first, in order" &
            If(promoOrderOk, "",
                Environment.NewLine & "        expected " & UciList(expected) &
                Environment.NewLine & "        got      " & UciList(seen)))

        ' Completeness — every move comes back exactly once.
        Dim distinct As New HashSet(Of UShort)()
        ' A duplicate leaves distinct.Count below seen.Count.
        For Each v In seen
            distinct.Add(v)
        Next
        Check(distinct.Count = seen.Count,
            label & ": the picker yields every move exactly once (" &
            seen.Count.ToString() & " moves, " & distinct.Count.ToString() & " distinct)")
    End Sub

    ' The first expected.Count moves of a sorted list are exactly the expected
    ' promotions — and the list is sorted by decreasing score.
    Private Sub CheckPromoPrefix(label As String, ByRef moves() As Move,
        ByRef scores() As Integer, count As Integer, expected As List(Of UShort))

        ' A list shorter than the expected prefix fails before any indexing.
        Dim ok = count >= expected.Count
        If ok Then
            For i = 0 To expected.Count - 1
                If moves(i).Value <> expected(i) Then ok = False
            Next
        End If
        If ok Then
            Check(True, label & ": the " & expected.Count.ToString() &
                " promotions come first, in the expected order")
        Else
            Dim prefix As New List(Of UShort)()
            ' At most 16 moves are shown, matching UciList's default cap.
            For i = 0 To Math.Min(count, 16) - 1
                prefix.Add(moves(i).Value)
            Next
            Check(False, label & ": the " & expected.Count.ToString() &
                " promotions come first, in the expected order" & Environment.NewLine &
                "        expected " & UciList(expected) & Environment.NewLine &
                "        got      " & UciList(prefix))
            ' The sort check is skipped once the prefix is wrong.
            Return
        End If

        Dim sortedOk = True
        For i = 0 To count - 2
            ' The order only has to be non-increasing, so equal neighbouring scores pass.
            If scores(i) < scores(i + 1) Then sortedOk = False
        Next
        Check(sortedOk, label & ": the " & count.ToString() & " moves are ordered by decreasing score")
    End Sub

    Private Function ScoreMoveOf(pos As Position, m As Move, ByRef history(,,) As Integer,
        ByRef continuation(,,,,) As Integer, ByRef followUp(,,,,) As Integer,
        ByRef captureHistory(,,) As Integer) As Integer
        ' Every context argument is zero, so only the move and the zeroed tables feed the score.
        Return MoveGen.ScoreMove(pos, m, 0, 0, 0, history, 0, continuation, 0, followUp, 0, 0, captureHistory)
    End Function

    ' A promotion move's encoding: the knight promotion flag, quiet or
    ' capturing, plus the promoted piece.
    Private Function PromoMove(fromSq As Integer, toSq As Integer, pt As PieceType, isCapture As Boolean) As Move
        Dim flag = If(isCapture, MoveFlags.KnightPromoCapture, MoveFlags.KnightPromo)
        Return New Move(fromSq, toSq, flag + pt - 1)
    End Function

    Private Function PromoTypesByValue() As PieceType()
        ' This is an insertion sort by PieceValues, descending. Equal values keep this listed
        ' order.
        Dim types() As PieceType = {PieceType.Queen, PieceType.Rook, PieceType.Bishop, PieceType.Knight}
        For i = 1 To types.Length - 1
            Dim j = i
            While j > 0 AndAlso PieceValues.Value(types(j)) > PieceValues.Value(types(j - 1))
                Dim t = types(j) : types(j) = types(j - 1) : types(j - 1) = t
                j -= 1
            End While
        Next
        Return types
    End Function

    Private Function VictimSquaresByValue(pos As Position, squares() As Integer) As Integer()
        ' Sorting the clone leaves the caller's array untouched.
        Dim s() As Integer = CType(squares.Clone(), Integer())
        For i = 1 To s.Length - 1
            Dim j = i
            While j > 0 AndAlso VictimValue(pos, s(j)) > VictimValue(pos, s(j - 1))
                Dim t = s(j) : s(j) = s(j - 1) : s(j - 1) = t
                j -= 1
            End While
        Next
        Return s
    End Function

    Private Function VictimValue(pos As Position, sq As Integer) As Integer
        Return PieceValues.Value(PieceCodes.PieceTypeOf(pos.Mailbox(sq)))
    End Function

    Private Function VictimName(pos As Position, sq As Integer) As String
        Return PieceCodes.PieceTypeOf(pos.Mailbox(sq)).ToString().ToLowerInvariant()
    End Function

    Private Function VictimList(pos As Position, squares() As Integer) As String
        Dim items As New List(Of String)()
        For Each sq In squares
            items.Add(VictimName(pos, sq) & " " & VictimValue(pos, sq).ToString())
        Next
        Return String.Join(" > ", items.ToArray())
    End Function

    Private Function ScoreList(scores() As Integer, types() As PieceType) As String
        Dim items As New List(Of String)()
        For i = 0 To scores.Length - 1
            items.Add(types(i).ToString().ToLowerInvariant() & " " & scores(i).ToString())
        Next
        Return String.Join(" > ", items.ToArray())
    End Function

    Private Function UciList(values As List(Of UShort), Optional max As Integer = 16) As String
        Dim items As New List(Of String)()
        ' A truncated list ends in "...".
        For i = 0 To Math.Min(values.Count, max) - 1
            items.Add(Uci.MoveToUci(New Move(values(i))))
        Next
        If values.Count > max Then items.Add("...")
        Return String.Join(" ", items.ToArray())
    End Function

    Private Sub Check(ok As Boolean, label As String)
        CheckCount += 1
        If ok Then
            WriteLine("  ok    " & label)
        Else
            ' A failure is printed and counted but does not stop the later checks.
            FailureCount += 1
            WriteLine("  FAIL  " & label)
        End If
    End Sub

End Module
