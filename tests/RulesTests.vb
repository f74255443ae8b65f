''' <summary>
''' The board rules the jobs rest on: move parsing, incremental keys, repetition and exchanges.
''' </summary>
Public Class RulesTests

    <Fact>
    Public Sub MoveFromUciPicksThePromotionPieceAndRejectsWhatIsNotAMove()
        Dim p As Position = Play("3r3k/4P3/8/8/8/8/8/K7 w - - 0 1")
        Assert.Equal(PieceType.Knight, Uci.MoveFromUci(p, "e7d8n").PromotionType)
        Assert.True(Uci.MoveFromUci(p, "e7d8n").IsCapture)
        Assert.Equal(PieceType.Rook, Uci.MoveFromUci(p, "e7e8r").PromotionType)
        Assert.Equal(0, Uci.MoveFromUci(p, "e7e6").Value)
        Assert.Equal(0, Uci.MoveFromUci(p, "z9e8").Value)
    End Sub

    <Fact>
    Public Sub IncrementalKeysMatchAFreshSetupAndUnmakeRestoresThem()
        Dim fen As String = "r3k2r/1P5p/8/8/3p4/8/4P3/R3K2R w KQkq - 0 1"
        Dim start As Position = Play(fen)
        ' A double push that allows en passant, en passant, castling, and a capturing promotion
        ' that takes a castling right.
        Dim moves As String() = {"e2e4", "d4e3", "e1g1", "h7h6", "b7a8q"}
        Dim p As Position = Play(fen, moves)
        Dim fresh As Position = Play(p.ToFen())
        Assert.Equal(fresh.Key, p.Key)
        Assert.Equal(fresh.PawnKey, p.PawnKey)
        For i As Integer = moves.Length - 1 To 0 Step -1
            p.UnmakeMove(New Move(0US))
        Next
        Assert.Equal(fen, p.ToFen())
        Assert.Equal(start.Key, p.Key)
    End Sub

    <Fact>
    Public Sub KnightsShuffledBackAndForthRepeatThePosition()
        Dim p As Position = Play(EngineConstants.StartFen, "g1f3", "g8f6", "f3g1")
        Assert.False(p.IsRepetition())
        p.MakeMove(Uci.MoveFromUci(p, "f6g8"))
        Assert.True(p.IsRepetition())
    End Sub

    <Fact>
    Public Sub ExchangesCountTheDefenders()
        Dim p As Position = Play("4k3/8/3p4/4p3/8/5N2/8/4K3 w - - 0 1")
        ' The pawn on e5 is defended by d6, so the knight is lost for a pawn.
        Assert.True(See.Evaluate(p, Uci.MoveFromUci(p, "f3e5")) < 0)
        Dim q As Position = Play("4k3/8/8/4p3/8/5N2/8/4K3 w - - 0 1")
        Assert.Equal(PieceValues.Value(PieceType.Pawn), See.Evaluate(q, Uci.MoveFromUci(q, "f3e5")))
    End Sub

End Class
