''' <summary>
''' Converts square indices (rank*8 + file, a1 = 0) to and from names such as e4, and moves to and
''' from UCI text. Parsing a move does not build it from the text; it matches the text against the
''' position's generated moves, so flags such as capture or castling come from the generator.
''' </summary>
Public Module Uci

    Public Function SquareToName(sq As Integer) As String
        ' sq And 7 is the file and sq >> 3 the rank, so square 12 gives "e2".
        Return Chr(AscW("a"c) + (sq And 7)) & ((sq >> 3) + 1).ToString()
    End Function

    ''' <summary>Parses a square name; returns -1 on failure.</summary>
    Public Function SquareFromName(s As String) As Integer
        If s.Length < 2 Then Return -1
        ' Only the first two characters are read; uppercase letters fall outside 0-7 and give -1.
        Dim file As Integer = Asc(s(0)) - Asc("a"c)
        Dim rank As Integer = Asc(s(1)) - Asc("1"c)
        If file < 0 OrElse file > 7 OrElse rank < 0 OrElse rank > 7 Then Return -1
        Return rank * 8 + file
    End Function

    Public Function MoveToUci(m As Move) As String
        Dim text As String = SquareToName(m.FromSq) & SquareToName(m.ToSq)

        If m.IsPromotion Then
            Select Case m.PromotionType
                Case PieceType.Knight : text &= "n"
                Case PieceType.Bishop : text &= "b"
                Case PieceType.Rook : text &= "r"
                Case Else : text &= "q"
            End Select
        End If

        Return text
    End Function

    ''' <summary>
    ''' Resolves a UCI move string against the current position by
    ''' matching it against the generated moves. Returns a null move
    ''' (0,0,0) if the string does not denote a generated move here.
    ''' </summary>
    Public Function MoveFromUci(pos As Position, s As String) As Move
        If s.Length < 4 Then Return New Move(0, 0, 0)

        Dim fromSq As Integer = SquareFromName(s.Substring(0, 2))
        Dim toSq As Integer = SquareFromName(s.Substring(2, 2))
        Dim wanted As PieceType = PieceType.None
        If s.Length >= 5 Then
            Select Case s(4)
                Case "n"c : wanted = PieceType.Knight
                Case "b"c : wanted = PieceType.Bishop
                Case "r"c : wanted = PieceType.Rook
                ' Any fifth character other than n, b or r selects a queen.
                Case Else : wanted = PieceType.Queen
            End Select
        End If

        Dim moves(255) As Move
        Dim n As Integer = MoveGen.GenerateMoves(pos, moves, False)
        Dim result As New Move(0, 0, 0)
        Dim found As Boolean = False
        For i As Integer = 0 To n - 1
            Dim m As Move = moves(i)
            ' A failed square parse gives -1, which matches no generated move, so the null move is
            ' returned.
            If m.FromSq <> fromSq OrElse m.ToSq <> toSq Then Continue For
            ' Without a promotion letter, the first matching from/to move is taken.
            If wanted <> PieceType.None AndAlso (Not m.IsPromotion OrElse m.PromotionType <> wanted) Then Continue For
            result = m
            found = True
            Exit For
        Next

        If Not found Then Return New Move(0, 0, 0)
        Return result
    End Function

End Module
