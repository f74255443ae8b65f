Public Module OpeningBooklet

    ' ── Opening Booklet ───────────────────────────────────────────────────────
    ' A small built-in book. Lines are space-separated UCI moves from the
    ' standard initial position. TryGetMove collects the next move of every
    ' line that still matches the game so far and plays one of them at random,
    ' as long as the game has not gone past MaxHalfMoves half-moves.

    Public Const MaxHalfMoves As Integer = 8

    Public Enabled As Boolean = True

    ' Space-separated UCI move strings from the standard starting position.
    Private ReadOnly Lines As String() = {
        "e2e4 e7e5 g1f3 b8c6 f1b5 g8f6 e1g1 f6e4", ' Ruy Lopez, Berlin Defence
        "e2e4 e7e5 b1c3 g8f6 g1f3 b8c6 d2d4 e5d4", ' Four Knights
        "e2e4 c7c5 g1f3 d7d6 d2d4 c5d4 f3d4 g8f6", ' Open Sicilian
        "e2e4 c7c5 b1c3 b8c6 g1f3 e7e5 f1c4 f8e7", ' Sicilian, 2.Nc3
        "e2e4 e7e6 d2d4 d7d5 b1c3 d5e4 c3e4 b8d7", ' French, Rubinstein
        "e2e4 e7e6 b1c3 d7d5 d2d4 d5e4 c3e4 b8d7", ' French, Rubinstein by transposition
        "e2e4 c7c6 d2d4 d7d5 e4e5 c6c5 g1f3 c5d4", ' Caro-Kann, Advance Variation
        "e2e4 c7c6 b1c3 d7d5 d2d4 d5e4 c3e4 g8f6", ' Caro-Kann
        "d2d4 d7d5 c2c4 e7e6 b1c3 g8f6 c4d5 e6d5", ' Queen's Gambit Declined, Exchange Variation
        "d2d4 d7d5 g1f3 e7e6 c2c4 g8f6 g2g3 f8b4", ' Catalan
        "d2d4 g8f6 c2c4 e7e6 g1f3 d7d5 b1c3 f8b4", ' Queen's Gambit Declined, Ragozin
        "d2d4 g7g6 e2e4 f8g7 g1f3 d7d6 b1c3 g8f6", ' Modern / Pirc
        "c2c4 e7e5 g2g3 g8f6 f1g2 d7d5 c4d5 f6d5", ' English Opening
        "c2c4 g8f6 g1f3 e7e6 g2g3 d7d5 d2d4 f8b4", ' English into Catalan
        "g1f3 d7d5 d2d4 g8f6 c2c4 e7e6 g2g3 f8b4", ' Reti into Catalan
        "g1f3 g8f6 d2d4 d7d5 c2c4 e7e6 g2g3 f8b4"  ' Reti into Catalan
    }

    ''' <summary>
    ''' Returns False with uciMove Nothing when the book is disabled, history is Nothing, the game
    ''' is past MaxHalfMoves, or no line matches.
    ''' </summary>
    Public Function TryGetMove(history As System.Collections.Generic.List(Of String), ByRef uciMove As String) As Boolean

        ' history holds the game's UCI moves from the starting position.
        uciMove = Nothing

        If Not Enabled OrElse history Is Nothing OrElse history.Count > MaxHalfMoves Then
            Return False
        End If

        ' The next move of every line that still matches the game so far,
        ' each move listed once.
        Dim candidates As New System.Collections.Generic.List(Of String)()

        For Each line As String In Lines
            ' RemoveEmptyEntries makes repeated spaces in a line harmless.
            Dim parts = line.Split(New Char() {" "c}, System.StringSplitOptions.RemoveEmptyEntries)
            ' A line offers a move only if it is longer than the history. Every line here holds
            ' eight moves, so none matches at eight half-moves.
            If history.Count < parts.Length Then

                Dim prefixMatches = True
                For i As Integer = 0 To history.Count - 1
                    If parts(i) <> history(i) Then
                        prefixMatches = False
                        Exit For
                    End If
                Next

                ' Listing each move once makes every distinct next move equally likely. From the
                ' start, the sixteen lines give four candidates: e2e4, d2d4, c2c4 and g1f3. Each
                ' is chosen one time in four, though eight lines start with e2e4.
                If prefixMatches AndAlso Not candidates.Contains(parts(history.Count)) Then candidates.Add(parts(history.Count))

            End If
        Next

        If candidates.Count = 0 Then Return False

        uciMove = candidates(Random.Shared.Next(candidates.Count))
        Return True

    End Function

    ' True when a FEN describes the standard starting position — the only
    ' position the booklet knows. Board, side to move, castling rights and
    ' en passant square must match; the move counters are ignored.
    Public Function IsStartposFen(fen As String) As Boolean

        If fen Is Nothing Then Return False

        Dim parts = fen.Split(New Char() {" "c}, System.StringSplitOptions.RemoveEmptyEntries)
        ' Fewer than four fields cannot give side, castling and en passant, so such input fails.
        If parts.Length < 4 Then Return False

        Return parts(0) & " " & parts(1) & " " & parts(2) & " " & parts(3) = "rnbqkbnr/pppppppp/8/8/8/8/PPPPPPPP/RNBQKBNR w KQkq -"

    End Function

End Module
