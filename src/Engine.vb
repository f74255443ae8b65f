Imports System.Threading

Public Class Engine
    Public Pos As Position
    Public TT As TranspositionTable
    Public Search As Musashi.Search

    Private searchThread As Thread

    ''' <summary>
    ''' This is both the advertised maximum and the clamp applied in setoption.
    ''' </summary>
    Private Const MaxHashMb As Integer = 1024
    Private hashMb As Integer = 32
    Private gameMoves As New List(Of String)
    Private gameFromStartpos As Boolean = True

    ' Search lifecycle synchronisation.
    '   searchEpoch identifies the search being run; incremented every time a
    '   new search is armed or the engine state is replaced (fatal timeout
    '   recovery).  stopRequestedForEpoch records the epoch in which
    '   StopRequested was asserted, so the worker notices a "stop" that
    '   arrived before it started searching.
    Private searchEpoch As Integer = 0
    ''' <summary>
    ''' Epochs start at 0 and a search is armed only after an increment, so -1 never matches a real
    ''' epoch.
    ''' </summary>
    Private stopRequestedForEpoch As Integer = -1

#Region "Ponder bookkeeping"
    ' Snapshot of the "go" time controls the last ponder search was given, so
    ' ponderhit can re-derive a fresh time budget from the current clock.
    Private ponderActive As Boolean
    Private ponderWtime As Long
    Private ponderBtime As Long
    Private ponderWinc As Long
    Private ponderBinc As Long
    Private ponderMovestogo As Integer
    Private ponderMovetime As Long
#End Region

#Region "Best-move reporting"
    ' A legal move captured as soon as the search is armed.  If the search
    ' has no best move of its own when a "bestmove" is owed, this is the
    ' fallback so an illegal 0000 is not emitted for a real board position.
    Private fallbackMove As UShort

    ' Claim flag guaranteeing exactly one "bestmove" per issued search,
    ' chosen among worker/stop/watchdog races.  0 = unclaimed.
    Private reportClaimed As Integer

    ' One-shot safety timer armed from MaximumTime.  If a search outlives its
    ' own time budget without the worker reporting, the watchdog stops it and
    ' reports the best move.
    Private watchdog As Timer
    ' Slack past MaximumTime before the watchdog fires.
    Private Const WatchdogSlackMs As Long = 150

    ' Bound on how long StopSearch() waits for the worker to finish.  When it
    ' expires, the worker is treated as stuck: the best available move is
    ' reported immediately and the search state is rebuilt.
    Private Const WorkerJoinTimeoutMs As Integer = 250
#End Region

    Public Sub New()
        Pos = New Position()
        Pos.SetStartPosition()
        TT = New TranspositionTable(hashMb)
        Search = New Search(Pos, TT)
    End Sub

#Region "Search lifecycle management"

    Private Function IsSearching() As Boolean
        Return searchThread IsNot Nothing AndAlso searchThread.IsAlive
    End Function

    ' Requests the current search to stop and waits for the worker thread to
    ' finish, so that any subsequently-issued command runs against settled
    ' shared state.
    Private Sub StopSearch()
        ' Mark the armed search as stopping before requesting stop, so a
        ' worker that has not yet started searching still observes the stop.
        stopRequestedForEpoch = searchEpoch
        ' The flag is raised after the epoch mark. A worker that has not started yet is caught by
        ' the epoch comparison in SearchWorker.
        Search.StopRequested = True
        If searchThread IsNot Nothing Then
            If IsSearching() AndAlso Not searchThread.Join(WorkerJoinTimeoutMs) Then
                ' Fatal timeout: report immediately, then rebuild the engine
                ' state so the unresponsive worker cannot interfere with
                ' subsequent commands.
                ReportBestMoveGuarded(searchEpoch, If(Search.BestMove <> 0, Search.BestMove, fallbackMove))
                Console.WriteLine("info string worker thread unresponsive: search state rebuilt")
                ' The new state must be built only after the report above. Building it replaces
                ' Search, which would lose the BestMove being read. It also advances searchEpoch,
                ' so any report the stuck worker makes later is dropped by the epoch check.
                NewEngineState()
            End If
            ' The thread is cleared even when a stuck worker is still alive, so IsSearching
            ' reports False from here on.
            searchThread = Nothing
        End If
    End Sub

    ' Replaces the entire search state (position, TT, search) with fresh
    ' instances.  Used as fatal-timeout recovery when the worker does not
    ' finish within WorkerJoinTimeoutMs.
    Private Sub NewEngineState()
        searchEpoch += 1
        Pos = New Position()
        Pos.SetStartPosition()
        TT = New TranspositionTable(hashMb)
        Search = New Musashi.Search(Pos, TT)
        gameMoves.Clear()
        gameFromStartpos = True
    End Sub

#End Region

#Region "UCI entry point"

    Public Sub Run()
        Do
            Dim line As String = Console.ReadLine()
            ' ReadLine returns Nothing when input ends; this is treated like "quit".
            If line Is Nothing Then Exit Do
            line = line.Trim()
            If line = "" Then Continue Do
            Try
                HandleCommand(line)
            Catch ex As Exception
                ' A single failing command must not end the command loop.
                Console.Error.WriteLine("info string error: " & ex.Message)
            End Try
            ' "quit" is checked after HandleCommand so its StopSearch runs first. The StopSearch
            ' after the loop then finds no thread and does nothing more.
            If line = "quit" Then Exit Do
        Loop
        ' Input ended or "quit" arrived: make sure no search keeps running.
        StopSearch()
    End Sub

    Public Sub HandleCommand(line As String)
        ' Only spaces separate tokens, and runs of spaces collapse because empty entries are
        ' removed.
        Dim parts As String() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length = 0 Then Return

        Select Case parts(0)
            Case "uci"
                Console.WriteLine("id name Musashi " & Program.versione)
                Console.WriteLine("id author Example Author")
                Console.WriteLine("option name Hash type spin default 32 min 1 max " & MaxHashMb.ToString())
                Console.WriteLine("option name Book type check default true")

                ' Advanced search features
                Console.WriteLine("option name Aspiration Window type check default true")
                Console.WriteLine("option name ProbCut type check default true")
                Console.WriteLine("option name Null Move Pruning type check default true")
                Console.WriteLine("option name Reverse Futility Pruning type check default true")
                Console.WriteLine("option name Improving type check default true")
                Console.WriteLine("option name Razoring type check default true")
                Console.WriteLine("option name Futility Pruning type check default true")
                Console.WriteLine("option name Late Move Pruning type check default true")
                Console.WriteLine("option name Late Move Reduction type check default true")
                Console.WriteLine("option name History type check default true")
                Console.WriteLine("option name Follow-up History type check default true")
                Console.WriteLine("option name Capture History type check default true")
                Console.WriteLine("option name Singular Extension type check default true")
                Console.WriteLine("option name Lazy Evaluation type check default true")

                ' Time management
                Console.WriteLine("option name Move Overhead type spin default 20 min 0 max 1000")
                Console.WriteLine("option name NodeDelay type spin default 0 min 0 max 1000")
                Console.WriteLine("option name NodeDelayInterval type spin default 1024 min 1 max 1000000")

                Console.WriteLine("uciok")

            Case "isready"
                Console.WriteLine("readyok")

            Case "setoption"
                ' "setoption name <name> value <value>"
                Dim nameIdx As Integer = Array.IndexOf(parts, "name")
                Dim valueIdx As Integer = Array.IndexOf(parts, "value")
                If nameIdx >= 0 AndAlso valueIdx > nameIdx Then
                    ' Option names may contain spaces, so every token between "name" and "value"
                    ' is joined. A setoption with no "value" token is ignored.
                    Dim optName As String = String.Join(" ", parts, nameIdx + 1, valueIdx - nameIdx - 1)
                    Dim optValue As String = String.Join(" ", parts, valueIdx + 1, parts.Length - valueIdx - 1)

                    ' Spaces and hyphens are removed before matching. For example, "Follow-up
                    ' History" becomes "followuphistory".
                    Select Case optName.Replace(" ", "").Replace("-", "").ToLowerInvariant()
                        Case "hash"
                            Dim mb As Integer = 0
                            If Integer.TryParse(optValue, mb) Then
                                If mb < 1 Then mb = 1
                                If mb > MaxHashMb Then mb = MaxHashMb
                                hashMb = mb
                                ' The search is stopped before the table is resized, so no worker
                                ' probes it while it is reallocated.
                                StopSearch()
                                TT.Resize(hashMb)
                            End If

                        Case "nodedelay"
                            Dim ms As Integer = 0
                            If Integer.TryParse(optValue, ms) Then
                                If ms < 0 Then ms = 0
                                If ms > 1000 Then ms = 1000
                                Search.NodeDelayMs = ms
                            End If

                        Case "nodedelayinterval"
                            Dim interval As Integer = 0
                            If Integer.TryParse(optValue, interval) Then
                                If interval < 1 Then interval = 1
                                Search.NodeDelayInterval = interval
                            End If

                        Case "moveoverhead"
                            Dim ms As Integer = 0
                            If Integer.TryParse(optValue, ms) Then
                                If ms < 0 Then ms = 0
                                If ms > 1000 Then ms = 1000
                                SearchParams.TmMoveOverhead = ms
                            End If

                        Case Else
                            ' An unrecognised value such as "yes" leaves the option unchanged.
                            Dim bval As Boolean = False
                            Dim ok As Boolean = True
                            Select Case optValue.ToLowerInvariant()
                                Case "true", "on", "1"
                                    bval = True
                                Case "false", "off", "0"
                                    bval = False
                                Case Else
                                    ok = False
                            End Select

                            If ok Then
                                Select Case optName.Replace(" ", "").Replace("-", "").ToLowerInvariant()
                                    Case "aspirationwindow", "aspirationenabled"
                                        SearchParams.AspirationEnabled = bval
                                    Case "probcut", "probcutenabled"
                                        SearchParams.ProbCutEnabled = bval
                                    Case "nullmovepruning", "nullmoveenabled"
                                        SearchParams.NullMoveEnabled = bval
                                    Case "reversefutility", "reversefutilitypruning", "rfpenabled"
                                        SearchParams.RfpEnabled = bval
                                    Case "improving", "improvingenabled"
                                        SearchParams.ImprovingEnabled = bval
                                    Case "razoring", "razoringenabled"
                                        SearchParams.RazoringEnabled = bval
                                    Case "futilitypruning", "futilityenabled"
                                        SearchParams.FutilityEnabled = bval
                                    Case "lmp", "latemovepruning", "lmpenabled"
                                        SearchParams.LmpEnabled = bval
                                    Case "latemovereduction", "lmrenabled"
                                        SearchParams.LmrEnabled = bval
                                    Case "history", "historyenabled"
                                        SearchParams.HistoryEnabled = bval
                                    Case "followuphistory", "followuphistoryenabled"
                                        SearchParams.FollowUpHistoryEnabled = bval
                                    Case "capturehistory", "capturehistoryenabled"
                                        SearchParams.CaptureHistEnabled = bval
                                    Case "singularextension", "singularenabled"
                                        SearchParams.SingularEnabled = bval
                                    Case "lazyevaluation", "lazyevalenabled"
                                        SearchParams.LazyEvalEnabled = bval
                                    Case "openingbooklet", "openingbook", "booklet", "book"
                                        OpeningBooklet.Enabled = bval
                                End Select
                            End If
                    End Select
                End If

            Case "ucinewgame"
                StopSearch()
                ' The search is stopped first so the worker is not writing the table while it is
                ' cleared.
                TT.Clear()
                Search.ResetGame()
                gameMoves.Clear()
                gameFromStartpos = True

            Case "position"
                ' Accepted formats:
                '   position startpos
                '   position startpos moves a2a4 e7e5
                '   position fen <fen...> [moves ...]
                If parts.Length < 2 Then Return

                Dim baseIndex As Integer
                Dim isStartpos As Boolean = (parts(1) = "startpos")
                Dim isFen As Boolean = (parts(1) = "fen")
                If Not isStartpos AndAlso Not isFen Then Return

                Dim fenStr As String = Nothing
                If isStartpos Then
                    baseIndex = 2
                Else
                    Dim movesIdx As Integer = 2
                    ' At most six tokens (indices 2 to 7) are taken as the FEN. Scanning stops
                    ' early at "moves".
                    While movesIdx < parts.Length AndAlso movesIdx < 8 AndAlso parts(movesIdx) <> "moves"
                        movesIdx += 1
                    End While
                    ' A bare "position fen" with nothing after it is ignored.
                    If movesIdx <= 2 Then Return
                    fenStr = String.Join(" ", parts, 2, movesIdx - 2)
                    ' The FEN is validated before StopSearch, so a rejected position leaves the
                    ' current position and any running search untouched.
                    If Not Pos.IsValidFen(fenStr) Then Return
                    baseIndex = movesIdx
                End If

                StopSearch()
                gameMoves.Clear()

                If isStartpos Then
                    Pos.SetStartPosition()
                    gameFromStartpos = True
                Else
                    Pos.SetFen(fenStr)
                    ' The book is consulted only when the FEN describes the start position.
                    gameFromStartpos = OpeningBooklet.IsStartposFen(fenStr)
                End If

                ' "moves" section
                If baseIndex < parts.Length AndAlso parts(baseIndex) = "moves" Then
                    Dim i As Integer = baseIndex + 1
                    While i < parts.Length
                        Dim m As Move = Uci.MoveFromUci(Pos, parts(i))
                        ' A move that does not resolve (Value 0) is neither played nor added to
                        ' gameMoves. The following moves are still applied.
                        If m.Value <> 0 Then
                            Pos.MakeMove(m)
                            gameMoves.Add(parts(i))
                        End If
                        i += 1
                    End While
                End If

            Case "go"
                StartGo(parts)

            Case "stop"
                StopSearch()

            Case "ponderhit"
                PonderHit()

            Case "perft"
                ' perft <depth> -- performance test for move generator.
                If parts.Length <= 1 Then Return
                Dim depth As Integer = 0
                ' A non-numeric depth leaves depth at 0.
                Integer.TryParse(parts(1), depth)
                StopSearch()
                Dim sw As New Stopwatch()
                sw.Start()
                MoveGen.PerftDivide(Pos, depth)
                sw.Stop()
                Console.WriteLine("time: " & sw.ElapsedMilliseconds.ToString() & " ms")

            Case "quit"
                StopSearch()

            Case "eval"
                StopSearch()
                Console.WriteLine("info string eval (white perspective): " & Evaluation.Evaluate(Pos).ToString())

            Case "bench"
                ' Benchmark run, optionally with a depth argument.
                Dim depth As Integer = 0
                If parts.Length > 1 Then Integer.TryParse(parts(1), depth)
                StopSearch()
                Bench.Run(depth)

            Case "d"
                ' Display the current position as a FEN string.
                StopSearch()
                Console.WriteLine(Pos.ToFen())
        End Select
    End Sub

    Private Shared Function GoValue(parts As String(), ByRef i As Integer) As String
        ' This returns Nothing when the keyword is the last token, and leaves i unchanged.
        If i + 1 >= parts.Length Then Return Nothing
        i += 1
        Return parts(i)
    End Function

#End Region

#Region "Go: time budget, ponder handling, search dispatch"

    Private Sub StartGo(parts As String())
        ' Cancel any running search and let the worker fully terminate before
        ' initialising fresh state.
        StopSearch()

        Search.StopRequested = False
        Search.Infinite = False
        Search.DepthLimit = 0
        Search.NodesLimit = 0
        Search.OptimumTime = 0
        Search.MaximumTime = 0

        ' -1 marks "not sent", so that a clock of 0 is still treated as a time control.
        Dim wtime As Long = -1
        Dim btime As Long = -1
        Dim winc As Long = 0
        Dim binc As Long = 0
        Dim movestogo As Integer = 0
        Dim movetime As Long = 0
        Dim ponderFlag As Boolean = False
        Dim mateMode As Boolean = False

        ' GoValue advances gi by reference, so keyword arguments are skipped. Tokens not listed
        ' here, such as searchmoves and its moves, fall through without effect.
        For gi As Integer = 1 To parts.Length - 1
            Select Case parts(gi)
                Case "infinite"
                    Search.Infinite = True
                Case "ponder"
                    ponderFlag = True
                Case "depth"
                    Dim v As String = GoValue(parts, gi)
                    ' TryParse writes 0 on failure, so a malformed value leaves the limit at 0.
                    If v IsNot Nothing Then Integer.TryParse(v, Search.DepthLimit)
                Case "nodes"
                    Dim v As String = GoValue(parts, gi)
                    If v IsNot Nothing Then Long.TryParse(v, Search.NodesLimit)
                Case "movetime"
                    Dim v As String = GoValue(parts, gi)
                    If v IsNot Nothing Then Long.TryParse(v, movetime)
                Case "wtime"
                    Dim v As String = GoValue(parts, gi)
                    If v IsNot Nothing Then Long.TryParse(v, wtime)
                Case "btime"
                    Dim v As String = GoValue(parts, gi)
                    If v IsNot Nothing Then Long.TryParse(v, btime)
                Case "winc"
                    Dim v As String = GoValue(parts, gi)
                    If v IsNot Nothing Then Long.TryParse(v, winc)
                Case "binc"
                    Dim v As String = GoValue(parts, gi)
                    If v IsNot Nothing Then Long.TryParse(v, binc)
                Case "movestogo"
                    Dim v As String = GoValue(parts, gi)
                    If v IsNot Nothing Then Integer.TryParse(v, movestogo)
                Case "mate"
                    ' Translate a "go mate <N>" request into a depth limit.
                    ' GoValue consumes the next token so the loop moves past
                    ' the argument.
                    Dim matev As String = GoValue(parts, gi)
                    Dim mateval As Integer = 0
                    If matev IsNot Nothing Then Integer.TryParse(matev, mateval)
                    If mateval > 0 Then
                        Search.DepthLimit = Math.Max(SearchParams.TmMateMinDepth, mateval * SearchParams.TmMateFactor + SearchParams.TmMateOffset)
                    End If
                    ' Mate mode is set even when N is missing or not positive; in that case the
                    ' depth limit is simply left as parsed.
                    mateMode = True
            End Select
        Next

        If ponderFlag Then
            ' "go ponder": think on the opponent's time.  Search indefinitely and
            ' remember the clocks so ponderhit can re-arm a proper time budget.
            ponderActive = True
            ponderWtime = wtime
            ponderBtime = btime
            ponderWinc = winc
            ponderBinc = binc
            ponderMovestogo = movestogo
            ponderMovetime = movetime
            Search.Infinite = True
            Search.OptimumTime = 0
            Search.MaximumTime = 0
        Else
            ponderActive = False
            ApplyTimeBudget(wtime, btime, winc, binc, movestogo, movetime)
        End If

        ' Opening book shortcut: skipped for infinite, ponder, mate and
        ' searchmoves requests.
        If OpeningBooklet.Enabled AndAlso gameFromStartpos AndAlso
           Not Search.Infinite AndAlso Not ponderFlag AndAlso
           Not mateMode AndAlso
           Array.IndexOf(parts, "searchmoves") < 0 Then
            Dim bookMove As String = Nothing
            If OpeningBooklet.TryGetMove(gameMoves, bookMove) Then
                Dim bm As Move = Uci.MoveFromUci(Pos, bookMove)
                If bm.Value <> 0 Then
                    Console.WriteLine("info string opening book: " & bookMove)
                    ' A book move is reported without starting a worker, so no epoch, claim or
                    ' watchdog is involved. The previous search was already stopped above.
                    ReportBestMove(bm.Value)
                    Return
                End If
            End If
        End If

        ' A search is armed: invalidate any "stop" aimed at earlier epochs, and
        ' capture a legal fallback so that the bestmove safety net never emits
        ' an illegal 0000.
        searchEpoch += 1
        ' This value is captured in a local so the worker lambda and the watchdog carry this
        ' search's epoch, not whatever the field holds when they run.
        Dim armedEpoch As Integer = searchEpoch
        ' The fallback is computed on the caller's thread, before the worker starts changing Pos
        ' during search.
        fallbackMove = FirstLegalMove(Pos)
        Search.BestMove = 0
        reportClaimed = 0
        ' When MaximumTime is 0 (infinite, ponder, or depth/nodes-only requests), no watchdog is
        ' armed.
        ArmWatchdog(armedEpoch, Search.MaximumTime)

        searchThread = New Thread(New ThreadStart(Sub() SearchWorker(armedEpoch)))
        searchThread.IsBackground = True
        searchThread.Start()
    End Sub

    ' Derives OptimumTime (early-stop target) and MaximumTime (hard cap) from the
    ' UCI time controls.  With no explicit time control the search is left
    ' time-unlimited.
    Private Sub ApplyTimeBudget(wtime As Long, btime As Long, winc As Long, binc As Long,
                                movestogo As Integer, movetime As Long)
        ' For an infinite search, OptimumTime and MaximumTime stay at the 0 set by StartGo.
        If Search.Infinite Then Return

        If movetime > 0 Then
            ' Fixed time per move.  Budget the full move time minus the overhead.
            Dim mt As Long = movetime - SearchParams.TmMoveOverhead
            ' The result is kept at 1 ms or more, because 0 means "no time limit". For example,
            ' movetime 1000 with Move Overhead 20 gives 980 for both the soft target and the hard
            ' cap.
            If mt < 1 Then mt = 1
            Search.OptimumTime = mt
            Search.MaximumTime = mt
        ElseIf wtime >= 0 OrElse btime >= 0 Then
            ' Only the side to move's clock counts. If only the opponent's clock was sent, mytime
            ' is -1 and is clamped to 0 below.
            Dim mytime As Long = If(Pos.SideToMove = Color.White, wtime, btime)
            If mytime < 0 Then mytime = 0
            Dim myinc As Long = If(Pos.SideToMove = Color.White, winc, binc)

            ' Reserve a safety fraction of the clock to absorb scheduling and
            ' other overhead.
            Dim safeClock As Long = mytime * SearchParams.TmSafetyReservePct \ 100
            ' This guards against a reserve percentage above 100 making usableClock negative
            ' before the overhead is subtracted.
            If safeClock > mytime Then safeClock = mytime
            Dim usableClock As Long = mytime - safeClock - SearchParams.TmMoveOverhead
            If usableClock < 0 Then usableClock = 0

            Dim optTime As Long
            If movestogo > 0 Then
                optTime = usableClock \ (movestogo * SearchParams.TmMovesToGoDiv) + myinc \ SearchParams.TmIncDiv
            Else
                optTime = usableClock \ SearchParams.TmTimeDiv + myinc \ SearchParams.TmIncDiv
            End If
            ' The clamps run in this order: cap to a fraction of the clock, raise to the minimum,
            ' cap to usableClock, then raise to 1 ms. With a nearly empty clock optTime can end up
            ' below TmMinTime, but never at 0, which means "no time limit".
            If optTime > usableClock \ SearchParams.TmMaxTimeDiv Then optTime = usableClock \ SearchParams.TmMaxTimeDiv
            If optTime < SearchParams.TmMinTime Then optTime = SearchParams.TmMinTime
            If optTime > usableClock Then optTime = usableClock
            If optTime < 1 Then optTime = 1
            Search.OptimumTime = optTime
            ' The hard cap lets the search run past the soft target, still
            ' bounded well below the remaining clock.
            Dim hardTime As Long = optTime * 2
            If hardTime > usableClock \ SearchParams.TmHardCapDiv Then hardTime = usableClock \ SearchParams.TmHardCapDiv
            ' The hard cap is never allowed below the soft target, even when the clock fraction
            ' above is smaller.
            If hardTime < optTime Then hardTime = optTime
            Search.MaximumTime = hardTime
        End If
        ' No time control at all: leave OptimumTime/MaximumTime at 0 so the
        ' search is time-unlimited.
    End Sub

    Public Sub PonderHit()
        ' A ponderhit with no ponder search outstanding is ignored.
        If ponderActive Then
            ponderActive = False
            Search.Infinite = False
            ' Rebase the clock and re-arm the time budget so the move is played
            ' within the real time controls.
            Search.RebaseTimer()
            ' These are the clocks sent with "go ponder", not a fresh reading.
            ApplyTimeBudget(ponderWtime, ponderBtime, ponderWinc, ponderBinc, ponderMovestogo, ponderMovetime)
            ' The pondering search is still the current one, so the watchdog is armed for the
            ' present searchEpoch.
            ArmWatchdog(searchEpoch, Search.MaximumTime)
        End If
    End Sub

#End Region

#Region "Search worker and bestmove reporting"

    Private Sub SearchWorker(epoch As Integer)
        ' A stop that arrived before the worker got here skips the search entirely, but a bestmove
        ' is still owed and reported below.
        If epoch <> stopRequestedForEpoch Then
            Try
                Search.IterativeDeepening()
            Catch ex As Exception
                ' An exception in iterative deepening must not kill the engine
                ' nor leave the GUI without a bestmove.
                Console.WriteLine("info string search exception: " & ex.Message)
            End Try
        End If
        ' The worker always attempts a report, whether it searched, was stopped early or threw.
        ' The claim decides whether it prints.
        ReportBestMoveGuarded(epoch, If(Search.BestMove <> 0, Search.BestMove, fallbackMove))
    End Sub

    ' Reports "bestmove" exactly once per issued search: every reporting site
    ' claims the report with an atomic compare-exchange on reportClaimed.
    Private Sub ReportBestMoveGuarded(epoch As Integer, bm As UShort)
        ' This drops reports from a superseded search. Examples are a worker left running after a
        ' rebuild, or a timer callback from an earlier go.
        If epoch <> searchEpoch Then Return
        ' Worker, stop and watchdog may all race to this point. Only the first caller flips the
        ' flag from 0 to 1 and prints; every later call returns silently.
        If Interlocked.CompareExchange(reportClaimed, 1, 0) <> 0 Then Return
        If bm = 0 Then
            Console.WriteLine("bestmove 0000")
        Else
            Console.WriteLine("bestmove " & Uci.MoveToUci(New Move(bm)))
        End If
    End Sub

    Private Sub ArmWatchdog(epoch As Integer, maximumTime As Long)
        If watchdog IsNot Nothing Then
            watchdog.Dispose()
            watchdog = Nothing
        End If
        If maximumTime > 0 Then
            watchdog = New Timer(AddressOf WatchdogTick, epoch,
                                 TimeSpan.FromMilliseconds(CDbl(maximumTime + WatchdogSlackMs)),
                                 Timeout.InfiniteTimeSpan)
        End If
    End Sub

    Private Sub WatchdogTick(state As Object)
        ' Fires on a timer thread: the search overran its time budget without
        ' the worker reporting.  Stop it and report the best available move.
        Dim epoch As Integer = CInt(state)
        ' A timer already queued when ArmWatchdog disposed it can still fire. The epoch check
        ' makes such a callback a no-op.
        If epoch <> searchEpoch Then Return
        ' Setting the flag stops the worker's search, while the report goes out now rather than
        ' waiting for the worker.
        Search.StopRequested = True
        ReportBestMoveGuarded(epoch, If(Search.BestMove <> 0, Search.BestMove, fallbackMove))
    End Sub

    ''' <summary>
    ''' Each generated move is checked with MoveIsLegal. The function returns 0 only when no legal
    ''' move exists.
    ''' </summary>
    Private Shared Function FirstLegalMove(pos As Position) As UShort
        ' The buffer holds 256 moves.
        Dim ml(255) As Move
        Dim moveCount As Integer = MoveGen.GenerateMoves(pos, ml, False)
        For i = 0 To moveCount - 1
            If pos.MoveIsLegal(ml(i)) Then Return ml(i).Value
        Next
        Return 0
    End Function

    ' Reports a bestmove immediately without a search (opening book),
    ' falling back to the first legal move when none is given.
    Private Sub ReportBestMove(bm As UShort)
        ' This path has no claim or epoch check because it runs with no worker active.
        If bm = 0 Then bm = FirstLegalMove(Pos)
        If bm = 0 Then
            Console.WriteLine("bestmove 0000")
        Else
            Console.WriteLine("bestmove " & Uci.MoveToUci(New Move(bm)))
        End If
    End Sub

#End Region

End Class
