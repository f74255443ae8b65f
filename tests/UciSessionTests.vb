''' <summary>
''' The UCI session: commands go through Engine.HandleCommand as Engine.Run hands them on, with
''' the console captured until the search thread has reported.
''' </summary>
Public Class UciSessionTests
    Implements IDisposable

    Private ReadOnly engine As Engine
    ''' <summary>
    ''' Collects everything the engine prints during one test; a test that needs only a later part
    ''' clears its StringBuilder first.
    ''' </summary>
    Private ReadOnly output As New IO.StringWriter()
    Private ReadOnly savedOut As IO.TextWriter

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own Engine and buffer;
    ''' output is redirected before the Engine is created so anything it prints is captured too.
    ''' </summary>
    Public Sub New()
        EnsureInit()
        savedOut = Console.Out
        Console.SetOut(output)
        engine = New Engine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' quit reaches the engine while output still goes to the buffer, before the real console
        ' is restored.
        engine.HandleCommand("quit")
        Console.SetOut(savedOut)
        ' Tests switch the book off with setoption; turning it back on here keeps that from
        ' reaching the book test, which needs it on.
        OpeningBooklet.Enabled = True
    End Sub

    ''' <summary>
    ''' Console.SetOut wraps the writer in a synchronized one that locks itself, so reading under
    ''' the same lock never meets a write from the search thread half done.
    ''' </summary>
    Private Function Captured() As String
        SyncLock Console.Out
            Return output.ToString()
        End SyncLock
    End Function

    ''' <summary>
    ''' Commands are handled in order, and the result is the whole buffer so far, not just what
    ''' these commands printed.
    ''' </summary>
    Private Function Send(ParamArray commands As String()) As String
        For Each c As String In commands
            engine.HandleCommand(c)
        Next
        Return Captured()
    End Function

    ''' <summary>
    ''' Polls every 10 ms; on timeout it still returns what was captured, leaving the caller's
    ''' assertions to fail.
    ''' </summary>
    Private Function WaitForBestMove(Optional timeoutMs As Integer = 20000) As String
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do While Not Captured().Contains("bestmove") AndAlso sw.ElapsedMilliseconds < timeoutMs
            Threading.Thread.Sleep(10)
        Loop
        ' A second report would follow straight after the first, so give it a moment to show.
        Threading.Thread.Sleep(50)
        Return Captured()
    End Function

    Private Shared Function BestMoves(text As String) As String()
        ' Splitting on both LF and CR with empty entries removed copes with CRLF; Substring(9)
        ' drops "bestmove " so "bestmove e2e4 ponder e7e5" gives "e2e4 ponder e7e5".
        Return text.Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries).
            Where(Function(l) l.StartsWith("bestmove ")).Select(Function(l) l.Substring(9)).ToArray()
    End Function

    Private Shared Function EvalValue(text As String) As Integer
        ' Takes the last space-separated token of the whole trimmed text as the score, so it needs
        ' the eval output to end with the number.
        Return Integer.Parse(text.Trim().Split(" "c).Last())
    End Function

    <Fact>
    Public Sub UciAndIsReadyAnswerTheHandshake()
        Dim text As String = Send("uci", "isready")
        Assert.StartsWith("id name Musashi", text)
        Assert.Contains("option name Hash type spin default 32 min 1 max 1024", text)
        Assert.Contains("option name Late Move Reduction type check default true", text)
        ' Both answers must be the last lines, uciok before readyok.
        Assert.EndsWith("uciok" & Environment.NewLine & "readyok" & Environment.NewLine, text)
    End Sub

    <Fact>
    Public Sub SetOptionResizesHashAndSetsSwitchesButIgnoresUnknownValues()
        Send("setoption name Hash value 1")
        Assert.Equal(65536, engine.TT.Count)
        Try
            Send("setoption name Follow-up History value false")
            Assert.False(SearchParams.FollowUpHistoryEnabled)
            Send("setoption name Follow-up History value yes")
            ' "yes" is not accepted as a boolean, so the false set just before stands.
            Assert.False(SearchParams.FollowUpHistoryEnabled)
            Send("setoption name Move Overhead value 5000")
            ' 5000 comes back as 1000, the highest value the option keeps.
            Assert.Equal(1000, SearchParams.TmMoveOverhead)
        Finally
            SearchParams.FollowUpHistoryEnabled = True
            SearchParams.TmMoveOverhead = 20
        End Try
    End Sub

    <Fact>
    Public Sub PositionWithMovesIsPrintedByDAndAnInvalidFenIsIgnored()
        ' The second FEN has 9 in a rank, so it is rejected and d prints the earlier position
        ' again; both lines are the FEN after e2e4 e7e5 g1f3, Black to move, halfmove 1, move 2.
        Send("position startpos moves e2e4 e7e5 g1f3", "d",
             "position fen rnbqkbnr/pppppppp/9/8/8/8/PPPPPPPP/RNBQKBNR w KQkq - 0 1", "d")
        Dim fen As String = "rnbqkbnr/pppp1ppp/8/4p3/4P3/5N2/PPPP1PPP/RNBQKB1R b KQkq - 1 2"
        Assert.Equal(fen & Environment.NewLine & fen & Environment.NewLine, Captured())
    End Sub

    <Fact>
    Public Sub GoDepthPrintsInfoAndExactlyOneLegalBestMove()
        Send("setoption name Book value false", "position startpos moves d2d4", "go depth 5")
        Dim text As String = WaitForBestMove()
        Assert.Contains("info depth 5 ", text)
        Dim moves As String() = BestMoves(text)
        Assert.Single(moves)
        ' A nonzero value from MoveFromUci on the session's own position means the reported move
        ' is legal there.
        Assert.NotEqual(0, Uci.MoveFromUci(engine.Pos, moves(0)).Value)
    End Sub

    <Fact>
    Public Sub GoFromTheStartPositionPlaysABookMove()
        ' The book is on, as Dispose leaves it, so the move must come from it and be announced in
        ' an info string line.
        Send("position startpos", "go wtime 60000 btime 60000")
        Dim text As String = WaitForBestMove()
        Dim moves As String() = BestMoves(text)
        Assert.Single(moves)
        Assert.Contains("info string opening book: " & moves(0), text)
        Assert.Contains(moves(0), {"e2e4", "d2d4", "c2c4", "g1f3"})
    End Sub

    ''' <summary>
    ''' The search runs with no bestmove until the release command, then reports exactly once.
    ''' </summary>
    Private Sub AssertBestMoveOnlyAfter(release As String, timeoutMs As Integer)
        ' Waiting 300 ms first shows the search does not report by itself before the release
        ' command.
        Threading.Thread.Sleep(300)
        Assert.Empty(BestMoves(Captured()))
        Send(release)
        Assert.Single(BestMoves(WaitForBestMove(timeoutMs)))
    End Sub

    <Fact>
    Public Sub GoInfiniteRunsUntilStop()
        Send("position startpos", "go infinite")
        AssertBestMoveOnlyAfter("stop", 20000)
    End Sub

    <Fact>
    Public Sub PonderHitTurnsThePonderSearchIntoATimedOne()
        ' After ponderhit the search must end on its own clock, within the 5-second wait.
        Send("position startpos moves e2e4", "go ponder wtime 2000 btime 2000")
        AssertBestMoveOnlyAfter("ponderhit", 5000)
    End Sub

    <Fact>
    Public Sub GoMateFindsTheMateInTwo()
        Send("position fen 6k1/pp4p1/2p5/2bp4/8/P5Pb/1P3rrP/2BRRN1K b - - 0 1", "go mate 2")
        Dim text As String = WaitForBestMove()
        Assert.Contains("score mate 2 ", text)
        Assert.Equal({"g2g1"}, BestMoves(text))
    End Sub

    <Fact>
    Public Sub EvalScalesKingAndPawnEndingsByTheBitbase()
        ' King on d4 next to the undefended e4 pawn with Black to move is a bitbase draw, so the
        ' score must stay near zero.
        Dim drawn As Integer = EvalValue(Send("position fen 8/8/8/8/3kP3/8/8/K7 b - - 0 1", "eval"))
        Assert.InRange(drawn, -30, 30)
        ' Cleared so EvalValue reads only the second position's output.
        output.GetStringBuilder().Clear()
        Dim won As Integer = EvalValue(Send("position fen 8/8/8/8/4p3/4k3/8/4K3 b - - 0 1", "eval"))
        ' The won position has Black's pawn, so its score must be below minus the known-win bonus.
        Assert.True(won < -Endgame.KnownWinBonus, won.ToString())
    End Sub

    <Fact>
    Public Sub ANearlyEmptyClockStillEndsTheSearchByItself()
        Send("setoption name Book value false",
             "position fen r3k2r/p1ppqpb1/bn2pnp1/3PN3/1p2P3/2N2Q1p/PPPBBPPP/R3K2R w KQkq - 0 1",
             "go wtime 15 btime 15")
        ' Only 15 ms on each clock; a bestmove within 2 seconds shows time management stops the
        ' search without a stop command.
        Assert.Single(BestMoves(WaitForBestMove(2000)))
    End Sub

    <Fact>
    Public Sub PerftAndBenchRunInsideTheSession()
        Dim text As String = Send("position startpos", "perft 3", "bench 2")
        Assert.Contains("Total: 8902", text)
        Assert.Contains("info string bench 14/14 ", text)
        Assert.Contains("info string bench total nodes ", text)
    End Sub

    <Fact>
    Public Sub RunEndsAtQuitAndUcinewgameClearsTheTable()
        Dim savedIn As IO.TextReader = Console.In
        ' quit comes before uci in the script, so uciok must never appear if Run stops reading at
        ' quit; isready after go depth 6 still gets readyok.
        Console.SetIn(New IO.StringReader("setoption name Hash value 1" & vbLf & "setoption name Book value false" & vbLf & "go depth 6" & vbLf &
                                          "isready" & vbLf & "quit" & vbLf & "uci" & vbLf))
        Try
            engine.Run()
        Finally
            Console.SetIn(savedIn)
        End Try
        Dim text As String = Captured()
        Assert.Contains("readyok", text)
        Assert.DoesNotContain("uciok", text)
        ' After Run has returned, the same engine still takes commands; the search fills the
        ' table, and ucinewgame must empty it to zero.
        Send("go depth 6")
        WaitForBestMove()
        Assert.True(engine.TT.Hashfull() > 0)
        Send("ucinewgame")
        Assert.Equal(0, engine.TT.Hashfull())
    End Sub

End Class
