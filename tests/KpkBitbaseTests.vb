''' <summary>
''' The king+pawn vs king bitbase behind kpk, kpkdump and the evaluation's endgame scaling.
''' </summary>
Public Class KpkBitbaseTests

    Private Shared Function ProbeFen(fen As String) As KpkValue
        Return KpkBitbase.Probe(Play(fen))
    End Function

    <Fact>
    Public Sub ProbeTellsWinsFromDrawsForEitherPawnColour()
        ' King on the sixth rank in front of the pawn wins whoever moves.
        Assert.Equal(KpkValue.Win, ProbeFen("4k3/8/4K3/4P3/8/8/8/8 w - - 0 1"))
        Assert.Equal(KpkValue.Win, ProbeFen("4k3/8/4K3/4P3/8/8/8/8 b - - 0 1"))
        ' The lone king takes the undefended pawn.
        Assert.Equal(KpkValue.Draw, ProbeFen("8/8/8/8/3kP3/8/8/K7 b - - 0 1"))
        ' The rook pawn with the defending king in the corner.
        Assert.Equal(KpkValue.Draw, ProbeFen("k7/8/K7/P7/8/8/8/8 w - - 0 1"))
        ' The side to move decides: only White to move gets the king two ranks ahead in time.
        Assert.Equal(KpkValue.Win, ProbeFen("4k3/8/8/8/8/8/4P3/4K3 w - - 0 1"))
        Assert.Equal(KpkValue.Draw, ProbeFen("4k3/8/8/8/8/8/4P3/4K3 b - - 0 1"))
        ' A black pawn is the mirror of the first position.
        Assert.Equal(KpkValue.Win, ProbeFen("8/8/8/8/4p3/4k3/8/4K3 b - - 0 1"))
        Assert.Equal(KpkValue.Draw, ProbeFen("k7/8/8/3Kp3/8/8/8/8 w - - 0 1"))
        Assert.Equal(KpkValue.Invalid, ProbeFen(EngineConstants.StartFen))
    End Sub

    <Fact>
    Public Sub DescribeNamesTheWinnerOrSaysThePositionIsNotKpk()
        Dim p As Position = Play("8/8/8/8/4p3/4k3/8/4K3 w - - 0 1")
        Assert.Equal("win for Black", KpkBitbase.Describe(p))
        p.SetStartPosition()
        Assert.Contains("not a legal king and pawn vs king position", KpkBitbase.Describe(p))
    End Sub

    <Fact>
    Public Sub DumpWritesOneValueBytePerPosition()
        EnsureInit()
        Dim path As String = IO.Path.GetTempFileName()
        Try
            KpkBitbase.DumpToFile(path)
            Dim data As Byte() = IO.File.ReadAllBytes(path)
            Assert.Equal(2 * 64 * 64 * 64, data.Length)
            ' Index ((stm * 64 + pawn side's king) * 64 + other king) * 64 + pawn: e6, e8, e5.
            Assert.Equal(CByte(KpkValue.Win), data(((0 * 64 + 44) * 64 + 60) * 64 + 36))
            ' Black to move next to the undefended pawn: d4, e4 with the pawn side's king on a1.
            Assert.Equal(CByte(KpkValue.Draw), data(((1 * 64 + 0) * 64 + 27) * 64 + 28))
            ' Kings on neighbouring squares.
            Assert.Equal(CByte(KpkValue.Invalid), data(((0 * 64 + 0) * 64 + 1) * 64 + 12))
        Finally
            IO.File.Delete(path)
        End Try
    End Sub

End Class
