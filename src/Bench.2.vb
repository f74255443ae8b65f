Imports System.Numerics

''' <summary>
''' Fixed-depth benchmark.
''' A fixed FEN set is searched to a fixed depth, with the transposition table
''' cleared before each position. The output is fully deterministic: the same
''' code gives the same node counts and the same signature, so it also serves as
''' a regression test for changes to search behaviour.
''' (Timed modes such as movetime / wtime depend on the machine and are noisy.
''' Use this mode to compare optimizations.)
''' </summary>
Public Module Bench

    ''' <summary>Default benchmark depth.</summary>
    Public Const DefaultDepth As Integer = 14

    ''' <summary>
    ''' Kept fixed so results stay comparable between runs. The size is printed in the header,
    ''' and a different table size can change node counts and the signature.
    ''' </summary>
    Private Const BenchHashMb = 16
    ''' <summary>
    ''' Offset basis and prime of 64-bit FNV-1a; changing either one changes every signature.
    ''' </summary>
    Private Const FnvOffset As ULong = 14695981039346656037UL
    Private Const FnvPrime As ULong = 1099511628211UL

    ''' <summary>A mixed set of positions (opening, middlegame, tactical and endgame).</summary>
    Public ReadOnly FenList As String() = {
        "rnbqkbnr/pppppppp/8/8/8/8/PPPPPPPP/RNBQKBNR w KQkq - 0 1",
        "r3k2r/p1ppqpb1/bn2pnp1/3PN3/1p2P3/2N2Q1p/PPPBBPPP/R3K2R w KQkq - 0 1",
        "r3k2r/Pppp1ppp/1b3nbN/nP6/BBP1P3/q4N2/Pp1P2PP/R2Q1RK1 w kq - 0 1",
        "rnbq1k1r/pp1Pbppp/2p5/8/2B5/8/PPP1NnPP/RNBQK2R w KQ - 1 8",
        "r4rk1/1pp1qppp/p1np1n2/2b1p1B1/2B1P1b1/P1NP1N2/1PP1QPPP/R4RK1 w - - 0 10",
        "r1bq1rk1/2p1bppp/p1np1n2/1p2p3/4P3/1BP2N2/PP1P1PPP/RNBQR1K1 w - - 1 1",
        "rn1qkb1r/1p3ppp/p2pbn2/4p3/4P3/1NN1B3/PPP2PPP/R2QKB1R w KQkq - 2 1",
        "rnbq1rk1/p1p1bpp1/1p2pn1p/3p4/2PP3B/2N1PN2/PP3PPP/R2QKB1R w KQ - 0 1",
        "rnbq1rk1/ppp2pbp/3p1np1/3Pp3/2P1P3/2N2N2/PP2BPPP/R1BQK2R b KQ - 0 1",
        "r1bqkb1r/pp1n1ppp/2n1p3/2ppP3/3P1P2/2N2N2/PPP1B1PP/R1BQK2R b KQkq - 3 1",
        "rn1q1rk1/pbppbppp/1p2pn2/8/2PP4/5NP1/PP2PPBP/RNBQ1RK1 w - - 5 1",
        "3k4/2ppp3/8/8/8/8/2PPP3/3K4 w - - 0 1",
        "8/5pk1/6p1/8/8/6P1/5PK1/4R3 w - - 0 1",
        "8/8/8/4k3/8/8/4BN2/4K3 w - - 0 1"}

    ' Reused across runs; built on the first run.
    Private benchPos As Position
    Private benchTt As TranspositionTable
    Private benchSearch As Search

    ''' <summary>Run the benchmark at the given depth.</summary>
    Public Sub Run(depth As Integer)
        ' Depth 0 or less falls back to DefaultDepth, so Run(0) searches to 14; anything above
        ' 128 is clamped.
        If depth <= 0 Then depth = DefaultDepth
        If depth > 128 Then depth = 128      ' depth cap

        ' Objects are created on the first call only and reused by later calls, so the table
        ' is allocated once per process.
        If benchSearch Is Nothing Then
            benchPos = New Position()
            benchTt = New TranspositionTable(BenchHashMb)
            benchSearch = New Search(benchPos, benchTt)
        End If

        Dim totalNodes As Long = 0, totalTime As Long = 0
        Dim sig As ULong = FnvOffset
        ' Depth is folded in first, so runs at different depths give different signatures even
        ' if their node counts happened to match.
        HashAdd(sig, CULng(depth))

        Dim sw = New Stopwatch()
        Console.WriteLine("info string bench " & FenList.Length.ToString() & " positions, depth " &
                          depth.ToString() & ", hash " & BenchHashMb.ToString() & " MB")

        For i As Integer = 0 To FenList.Length - 1
            benchPos.SetFen(FenList(i))
            ' Deterministic state for each position: fresh game history, empty table,
            ' no stop request, and no limit other than the depth.
            benchSearch.ResetGame()
            ' Clearing per position keeps each node count independent of the positions
            ' searched before it.
            benchTt.Clear()
            benchSearch.StopRequested = False
            benchSearch.Infinite = False
            benchSearch.DepthLimit = depth
            benchSearch.NodesLimit = 0
            benchSearch.OptimumTime = 0
            benchSearch.MaximumTime = 0

            sw.Restart()
            Dim saved As System.IO.TextWriter = Console.Out
            ' Search output is discarded during the timed run. The Finally restores the
            ' console even when the search throws; otherwise all later output would be lost.
            Console.SetOut(System.IO.TextWriter.Null)
            Try
                benchSearch.IterativeDeepening()
            Finally
                Console.SetOut(saved)
            End Try
            sw.Stop()

            Dim nodes As Long = benchSearch.Nodes
            Dim ms As Long = sw.ElapsedMilliseconds
            Dim best As UShort = benchSearch.BestMove

            totalNodes += nodes
            totalTime += ms

            HashAdd(sig, CULng(nodes))
            HashAdd(sig, CULng(CLng(benchSearch.LastScore) And &HFFFFFFFFL))
            ' The 16-bit move is widened, so its six upper bytes fold in as zeros.
            HashAdd(sig, best)

            Console.WriteLine("info string bench " & (i + 1).ToString("00") & "/" & FenList.Length.ToString() &
                " nodes " & nodes.ToString() & " nps " & Nps(nodes, ms).ToString() &
                " time " & ms.ToString() & " score " & benchSearch.ScoreToUci(benchSearch.LastScore) &
                " bestmove " & (If(best = 0, "0000", Uci.MoveToUci(New Move(best)))))
        Next

        Console.WriteLine("info string bench total nodes " & totalNodes.ToString() & " time " &
                          totalTime.ToString() & " nps " & Nps(totalNodes, totalTime).ToString() &
                          " signature 0x" & sig.ToString("X16"))
    End Sub

    ''' <summary>
    ''' Reports 0 below one millisecond instead of dividing by zero. Example: 1,500,000 nodes in
    ''' 750 ms gives 2,000,000.
    ''' </summary>
    Private Function Nps(nodes As Long, ms As Long) As Long
        If ms <= 0 Then Return 0
        Return nodes * 1000 \ ms
    End Function

    ' Fold a value into the FNV-1a signature, one byte at a time.
    Private Sub HashAdd(ByRef h As ULong, v As ULong)
        ' Bytes go low to high, each XORed in before the multiply, which is the FNV-1a order.
        For i As Integer = 1 To 8
            h = (h Xor (v And &HFFUL)) * FnvPrime
            v = v >> 8
        Next
    End Sub

End Module
