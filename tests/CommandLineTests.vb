''' <summary>
''' The one-shot commands, started through Program.Main with the arguments a shell would pass.
''' </summary>
Public Class CommandLineTests

    <Fact>
    Public Sub PerftJoinsTheFenArgumentsAndCountsCastlingEnPassantAndPromotions()
        Dim args As String() = ("perft 3 r3k2r/Pppp1ppp/1b3nbN/nP6/BBP1P3/q4N2/Pp1P2PP/R2Q1RK1 w kq - 0 1").Split(" "c)
        Dim output As String = Capture(Sub() Program.Main(args))
        Assert.Contains("Total: 9467", output)
    End Sub

    <Fact>
    Public Sub MoveTestPassesEveryCheck()
        Dim failures As Integer = -1
        Dim output As String = Capture(Sub() failures = MoveOrderTest.Run())
        Assert.Equal(0, failures)
        Assert.Contains("all passed", output)
    End Sub

End Class
