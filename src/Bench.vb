Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' Reproducible performance + regression benchmark for the current
''' toolchain.  A set of fixed positions is searched to a fixed depth in
''' a fresh hash table; the total node count printed at the end is
''' deterministic for a given depth on a given build and serves as a
''' correctness signature (any search bug shows up as a changed node
''' count), while the NPS figure is the speed score.
'''
''' The bench runs on its OWN Position / TranspositionTable / Search
''' instances, never the live console ones, so it cannot disturb a game
''' in flight.  Console output from the iterative-deepening search is
''' suppressed for the duration of each position (per-iteration info
''' lines would otherwise dominate and slow the run); only the
''' per-position and final summary lines are printed.
''' </summary>
Public Module Bench

    ' 14-position bench suite
    Public ReadOnly FenList As String() = {
        StartFen, ' startpos
        "r3k2r/p1ppqpb1/bn2pnp1/3PN3/1p2P3/2N2Q1p/PPPBBPPP/R3K2R w KQkq - 0 1",    ' kiwipete
        "r3k2r/Pppp1ppp/1b3nbN/nP6/BBP1P3/q4N2/Pp1P2PP/R2Q1RK1 w kq - 0 1",        ' promotions/checks
        "rnbq1k1r/pp1Pbppp/2p5/8/2B5/8/PPP1NnPP/RNBQK2R w KQ - 1 8",               ' all-types tactical
        "r4rk1/1pp1qppp/p1np1n2/2b1p1B1/2B1P1b1/P1NP1N2/1PP1QPPP/R4RK1 w - - 0 10",
        "r1bq1rk1/2p1bppp/p1np1n2/1p2p3/4P3/1BP2N2/PP1P1PPP/RNBQR1K1 w - - 1 1",
        "rn1qkb1r/1p3ppp/p2pbn2/4p3/4P3/1NN1B3/PPP2PPP/R2QKB1R w KQkq - 2 1",
        "rnbq1rk1/p1p1bpp1/1p2pn1p/3p4/2PP3B/2N1PN2/PP3PPP/R2QKB1R w KQ - 0 1",
        "rnbq1rk1/ppp2pbp/3p1np1/3Pp3/2P1P3/2N2N2/PP2BPPP/R1BQK2R b KQ - 0 1",
        "r1bqkb1r/pp1n1ppp/2n1p3/2ppP3/3P1P2/2N2N2/PPP1B1PP/R1BQK2R b KQkq - 3 1",
        "rn1q1rk1/pbppbppp/1p2pn2/8/2PP4/5NP1/PP2PPBP/RNBQ1RK1 w - - 5 1",
        "3k4/2ppp3/8/8/8/8/2PPP3/3K4 w - - 0 1", ' pawn endgame
        "8/5pk1/6p1/8/8/6P1/5PK1/4R3 w - - 0 1", ' rook endgame
        "8/8/8/4k3/8/8/4BN2/4K3 w - - 0 1"      ' KBNK
    }

    ' Default depth when "bench" is typed without arguments.
    Public Const DefaultDepth As Integer = 14

    ' Fixed hash size for reproducibility across runs (independent of
    ' the live engine's "Hash" UCI option).
    Private Const BenchHashMb As Integer = 16

    ' Dedicated objects, allocated on first use.
    Private benchPos As Position
    ''' <summary>
    ''' Created together with benchPos and benchSearch the first time Run is called, and reused
    ''' by later calls. It is cleared before every position, so each position's node count does
    ''' not depend on which positions ran before it.
    ''' </summary>
    Private benchTt As TranspositionTable
    Private benchSearch As Search

    ' FNV-1a constants for the rolling signature.
    Private Const FnvOffset As ULong = 14695981039346656037UL
    ''' <summary>
    ''' The signature is built FNV-1a style: each value is fed in one byte at a time through
    ''' HashAdd, so any change in node count, score or best move changes the final hex string.
    ''' </summary>
    Private Const FnvPrime As ULong = 1099511628211UL

    ''' <summary>
    ''' A depth of zero or less means DefaultDepth (14), and anything above 128 is capped at
    ''' 128. Each position is searched to exactly that depth, one after another.
    ''' </summary>
    Public Sub Run(ByVal depth As Integer)
        If depth <= 0 Then depth = DefaultDepth
        If depth > MaxPly Then depth = MaxPly

        ' All three objects are created together, so testing benchSearch alone is enough.
        ' benchSearch is built on benchPos and benchTt, so all three must exist before the
        ' loop runs.
        If benchSearch Is Nothing Then
            benchPos = New Position()
            benchTt = New TranspositionTable(BenchHashMb)
            benchSearch = New Search(benchPos, benchTt)
        End If

        Dim totalNodes As Long = 0
        Dim totalMs As Long = 0
        Dim signature As ULong = FnvOffset
        ' The depth is mixed in first, so the same node counts reached at a different depth
        ' still give a different signature.
        HashAdd(signature, CULng(depth))

        Dim sw As New Stopwatch()

        Console.WriteLine("info string bench " & FenList.Length.ToString() & " positions, depth " & depth.ToString() & ", hash " & BenchHashMb.ToString() & " MB")

        For i As Integer = 0 To FenList.Length - 1
            ' Every position starts from the same reset state. Each limit field is assigned
            ' explicitly so that nothing left over from an earlier bench or position carries
            ' over.
            benchPos.SetFen(FenList(i))
            benchSearch.ResetGame()
            benchTt.Clear()
            benchSearch.StopRequested = False
            benchSearch.Infinite = False
            benchSearch.DepthLimit = depth
            benchSearch.NodesLimit = 0
            benchSearch.OptimumTime = 0
            benchSearch.MaximumTime = 0

            ' The stopwatch covers only the output swap and the search call. The summary
            ' WriteLine that follows is not timed.
            sw.Restart()
            ' Output is redirected to TextWriter.Null for the search alone. The Finally block
            ' restores the saved writer even if IterativeDeepening throws, so the console is
            ' never left silenced.
            Dim savedOut As IO.TextWriter = Console.Out
            Console.SetOut(IO.TextWriter.Null)
            Try
                benchSearch.IterativeDeepening()
            Finally
                Console.SetOut(savedOut)
            End Try
            sw.Stop()

            ' Nodes, BestMove and LastScore are read after the search returns, so they
            ' describe this position's finished search.
            Dim nodes As Long = benchSearch.Nodes
            Dim ms As Long = sw.ElapsedMilliseconds
            Dim best As UShort = benchSearch.BestMove

            totalNodes += nodes
            totalMs += ms
            HashAdd(signature, CULng(nodes))
            ' The score is widened to Long and masked to its low 32 bits, so a negative score
            ' hashes as its 32-bit two's-complement form; for example, -1 is fed in as
            ' &HFFFFFFFF.
            HashAdd(signature, CULng(CLng(benchSearch.LastScore) And &HFFFFFFFFL))
            HashAdd(signature, best)

            ' A best move of 0 is printed as "0000" rather than being passed to the move
            ' formatter.
            Console.WriteLine("info string bench " & (i + 1).ToString("00") _
                & "/" & FenList.Length.ToString() _
                & " nodes " & nodes.ToString() _
                & " nps " & Nps(nodes, ms).ToString() _
                & " time " & ms.ToString() _
                & " score " & benchSearch.ScoreToUci(benchSearch.LastScore) _
                & " bestmove " & If(best = 0, "0000", Uci.MoveToUci(New Move(best))))
        Next

        ' Total NPS is computed from the summed per-position milliseconds, not from wall-clock
        ' time across the whole loop.
        Console.WriteLine("info string bench total nodes " & totalNodes.ToString() _
            & " time " & totalMs.ToString() _
            & " nps " & Nps(totalNodes, totalMs).ToString() _
            & " signature 0x" & signature.ToString("X16"))
    End Sub

    ''' <summary>
    ''' Returns 0 when no whole millisecond elapsed, which avoids dividing by zero. For example,
    ''' 2,000,000 nodes in 500 ms gives 2,000,000 * 1000 \ 500 = 4,000,000.
    ''' </summary>
    Private Function Nps(ByVal nodes As Long, ByVal ms As Long) As Long
        If ms <= 0 Then Return 0
        Return nodes * 1000 \ ms
    End Function

    ''' <summary>
    ''' The eight bytes of v are fed in low byte first: each byte is XORed into h, then h is
    ''' multiplied by FnvPrime. h is updated in place through ByRef.
    ''' </summary>
    Private Sub HashAdd(ByRef h As ULong, ByVal v As ULong)
        For i As Integer = 0 To 7
            h = (h Xor (v And &HFFUL)) * FnvPrime
            v >>= 8
        Next
    End Sub

End Module
