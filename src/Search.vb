''' <summary>
''' Runs an alpha-beta game-tree search over a Position. IterativeDeepening calls Negamax at
''' increasing depths, and Negamax hands leaf positions to Quiescence. Negamax and Quiescence share
''' per-ply scratch state indexed by ply: move buffers, MovePickers, the moves that led to each
''' node, static evals, extension counts and the triangular PV table. Each recursive call writes the
''' entries for ply + 1 before it descends. Killer, history, counter-move and capture tables persist
''' across searches; they feed move ordering through MovePicker and reduction decisions, and are
''' updated after each node's move loop. A search ends on its depth or time limit or when
''' StopRequested is set, either by CheckTime or from outside; stopped calls return 0 and
''' IterativeDeepening discards that iteration.
''' </summary>
Public Class Search
    Public Pos As Position
    Public TT As TranspositionTable

    ''' <summary>
    ''' Two quiet moves per ply. Slot 0 holds the newest and slot 1 the one it displaced; Negamax
    ''' shifts them after a quiet best move.
    ''' </summary>
    Public Killers(1, 128) As UShort
    ''' <summary>
    ''' Indexed by color, piece type and destination square. UpdateHist adds a bonus for a node's
    ''' best quiet move and a malus for the other quiets searched there.
    ''' </summary>
    Public History(1, 5, 63) As Integer
    ''' <summary>
    ''' Indexed by the color that made the previous move, that move's piece type and its
    ''' destination; holds the quiet move that was best in reply.
    ''' </summary>
    Public CounterMove(1, 5, 63) As UShort
    ''' <summary>
    ''' Indexed by color, the previous move's piece type and square, then the current move's piece
    ''' type and destination.
    ''' </summary>
    Public ContinuationHistory(1, 5, 63, 5, 63) As Integer
    ''' <summary>
    ''' Same shape as ContinuationHistory, but keyed by the move two plies back, which is the side
    ''' to move's own previous move.
    ''' </summary>
    Public FollowUpHistory(1, 5, 63, 5, 63) As Integer
    ''' <summary>
    ''' Indexed by victim type, destination square and attacking piece type, as the updates after
    ''' Negamax's move loop use it.
    ''' </summary>
    Public CaptureHistory(5, 63, 5) As Integer

    ''' <summary>
    ''' prevMoves(ply) is the move that led to the node at ply, written by the parent just before
    ''' recursing; it stays 0 at the root and after a null move. Sized 130 so writes at ply + 1 stay
    ''' in range.
    ''' </summary>
    Private prevMoves(129) As UShort
    Private prevMovePiece(129) As Integer
    ''' <summary>
    ''' Holds NoStaticEval where no eval was computed (in check or skipped); improving compares
    ''' against the entry two plies back.
    ''' </summary>
    Private StaticEvals(129) As Integer
    Private Const NoStaticEval As Integer = Integer.MinValue

    ''' <summary>
    ''' Per-ply lists, reused from node to node, of the quiet moves and non-promotion captures that
    ''' were actually searched; they decide which moves get a history malus.
    ''' </summary>
    Private quietsByPly(129) As List(Of UShort)
    Private capturesByPly(129) As List(Of UShort)

    ''' <summary>
    ''' Running counts of check and singular extensions on the current path. Each node copies its
    ''' parent's count, then writes the count for the move being searched so the child reads it at
    ''' ply - 1.
    ''' </summary>
    Private Extensions(128) As Integer
    Private SingularExt(128) As Integer
    ''' <summary>
    ''' singularVerifyActive counts nested verification searches in progress. singularVerifyNodes
    ''' and nodesAtIterationStart together cap how much of an iteration verification may spend.
    ''' </summary>
    Private singularVerifyActive As Integer
    Private singularVerifyNodes As Long
    Private nodesAtIterationStart As Long
    Public Nodes As Long

    Private stopRequestedFlag As Boolean
    ''' <summary>
    ''' Volatile access makes a stop set from another thread visible to the running search.
    ''' </summary>
    Public Property StopRequested As Boolean
        Get
            Return Threading.Volatile.Read(stopRequestedFlag)
        End Get
        Set(value As Boolean)
            Threading.Volatile.Write(stopRequestedFlag, value)
        End Set
    End Property

    ''' <summary>
    ''' Infinite disables the mate-stop. A DepthLimit of zero or less means MaxPly, and a NodesLimit
    ''' of zero or less means no node limit.
    ''' </summary>
    Public Infinite As Boolean
    Public DepthLimit As Integer
    Public NodesLimit As Long


    ''' <summary>
    ''' When NodeDelayMs is positive, Negamax sleeps that long every NodeDelayInterval nodes;
    ''' Quiescence never sleeps.
    ''' </summary>
    Public NodeDelayMs As Integer = 0
    Public NodeDelayInterval As Integer = 1024

    ''' <summary>
    ''' Milliseconds measured from the last searchClock restart, and 0 disables each limit.
    ''' OptimumTime is consulted only between iterations, MaximumTime inside CheckTime.
    ''' </summary>
    Public OptimumTime As Long
    Public MaximumTime As Long
    Public StartTime As Long

    ''' <summary>
    ''' Triangular PV table: row ply holds the best line found from that ply and PVLength(ply) its
    ''' length. Row 0 is the root line that gets printed and supplies BestMove.
    ''' </summary>
    Public PVTable(128, 128) As UShort
    Public PVLength(128) As Integer
    Public BestMove As UShort
    Public SearchDepthReached As Integer
    Public LastScore As Integer
    Public SelectiveDepth As Integer

    ''' <summary>
    ''' Each ply owns a 256-move buffer, and the MovePicker for that ply is built over the same
    ''' buffer. Any move generation at a ply therefore overwrites what that ply's picker reads.
    ''' </summary>
    Private movesByPly(129)() As Move
    Private scoresByPly(129)() As Integer
    Private pickerByPly(129) As MovePicker

    Private ReadOnly searchClock As New Stopwatch

    ''' <summary>
    ''' Shared by all instances and filled once by the first constructor. Indexed by depth 0 to 129
    ''' and move number 0 to LmrMaxMoves; entries below LmrMinDepth or LmrCutStartMove stay 0.
    ''' </summary>
    Private Shared LmrTable As Integer(,)
    Private Const LmrMaxMoves As Integer = 64

    ''' <summary>
    ''' The pickers receive references to the history arrays. That is why the reset methods clear
    ''' those arrays in place with Array.Clear instead of allocating new ones.
    ''' </summary>
    Public Sub New(pos As Position, tt As TranspositionTable)
        Me.Pos = pos
        Me.TT = tt

        If LmrTable Is Nothing Then
            LmrTable = New Integer(129, LmrMaxMoves) {}
            For d As Integer = 0 To 129
                For m As Integer = 0 To LmrMaxMoves
                    If d >= SearchParams.LmrMinDepth AndAlso m >= SearchParams.LmrCutStartMove Then
                        ' Example with base 0.5 and divisor 2 at depth 8, move 10: ln 8 times ln
                        ' 10 is about 4.79, halved to 2.39, plus 0.5 gives 2.89, which floors to a
                        ' reduction of 2.
                        Dim r As Integer = CInt(Math.Floor(SearchParams.LmrFormulaBase + Math.Log(d) * Math.Log(m) / SearchParams.LmrDiv))
                        If r > SearchParams.LmrCap Then r = SearchParams.LmrCap
                        LmrTable(d, m) = r
                    End If
                Next
            Next
        End If

        For ply As Integer = 0 To 129
            movesByPly(ply) = New Move(255) {}
            scoresByPly(ply) = New Integer(255) {}
            quietsByPly(ply) = New List(Of UShort)(LmrMaxMoves)
            capturesByPly(ply) = New List(Of UShort)(32)
            pickerByPly(ply) = New MovePicker(pos, movesByPly(ply), scoresByPly(ply), History, ContinuationHistory, FollowUpHistory, CaptureHistory)
        Next
    End Sub

    ''' <summary>
    ''' Clears only per-search state and starts a new table generation. Killers and histories
    ''' survive, so ordering knowledge carries into the next search.
    ''' </summary>
    Public Sub ResetStats()
        Nodes = 0
        SearchDepthReached = 0
        LastScore = 0
        BestMove = 0
        Array.Clear(prevMoves, 0, prevMoves.Length)
        Array.Clear(prevMovePiece, 0, prevMovePiece.Length)
        Array.Clear(StaticEvals, 0, StaticEvals.Length)
        Array.Clear(Extensions, 0, Extensions.Length)
        Array.Clear(SingularExt, 0, SingularExt.Length)
        singularVerifyActive = 0
        singularVerifyNodes = 0L
        nodesAtIterationStart = 0L
        Array.Clear(PVTable, 0, PVTable.Length)
        Array.Clear(PVLength, 0, PVLength.Length)
        TT.NewSearch()
    End Sub

    ''' <summary>
    ''' Also wipes the learned ordering tables, for a position unrelated to earlier searches.
    ''' </summary>
    Public Sub ResetGame()
        ResetStats()
        Array.Clear(Killers, 0, Killers.Length)
        Array.Clear(History, 0, History.Length)
        Array.Clear(CounterMove, 0, CounterMove.Length)
        Array.Clear(ContinuationHistory, 0, ContinuationHistory.Length)
        Array.Clear(FollowUpHistory, 0, FollowUpHistory.Length)
        Array.Clear(CaptureHistory, 0, CaptureHistory.Length)
    End Sub

    ''' <summary>
    ''' Each depth runs with an aspiration window around the last score, widens the window on
    ''' failure, and records the result only when the iteration finishes without a stop.
    ''' </summary>
    Public Sub IterativeDeepening()
        ResetStats()

        searchClock.Restart()
        StartTime = searchClock.ElapsedMilliseconds

        Dim maxDepth As Integer = DepthLimit
        If maxDepth <= 0 Then maxDepth = MaxPly

        Dim alpha As Integer = -InfScore
        Dim beta As Integer = InfScore
        Dim previousScore As Integer = 0
        Dim window As Integer = SearchParams.AspirationWindowBase
        Dim previousElapsedMs As Long = 0L

        For depth As Integer = 1 To maxDepth
            If StopRequested Then Exit For

            ' Predicts whether another iteration fits. If the last iteration took 200 ms,
            ' TmNextIterPct is 150, 500 ms have elapsed and OptimumTime is 700, then 500 + 300 >
            ' 700, so the loop stops.
            If depth > 1 AndAlso OptimumTime > 0 Then
                Dim now As Long = elapsedMs()
                If now >= OptimumTime OrElse
                   (SearchParams.TmNextIterPct > 0 AndAlso previousElapsedMs > 0 AndAlso
                    now + previousElapsedMs * SearchParams.TmNextIterPct \ 100 > OptimumTime) Then
                    Exit For
                End If
            End If

            SearchDepthReached = depth
            SelectiveDepth = 0

            Dim iterStartMs As Long = elapsedMs()
            singularVerifyNodes = 0L
            nodesAtIterationStart = Nodes

            ' A mate score from the previous iteration disables the window, because mate scores
            ' jump by large steps between depths.
            Dim useAspiration As Boolean = SearchParams.AspirationEnabled AndAlso
                                           depth >= SearchParams.AspirationStartDepth AndAlso
                                           Math.Abs(previousScore) < MateBound
            If useAspiration Then
                alpha = previousScore - window
                beta = previousScore + window
            Else
                alpha = -InfScore
                beta = InfScore
            End If

            Dim origAlpha As Integer = alpha
            Dim origBeta As Integer = beta

            ' After a fail high only beta moves and after a fail low only alpha moves, each by
            ' delta past the returned score, for up to AspirationMaxRetries retries.
            Dim score As Integer = Negamax(depth, alpha, beta, 0, True, False, 0)
            Dim delta As Integer = SearchParams.AspirationWindowStep
            For aspRetry As Integer = 1 To SearchParams.AspirationMaxRetries
                If Not useAspiration OrElse StopRequested OrElse (score > alpha AndAlso score < beta) Then Exit For
                If score >= beta Then
                    beta = score + delta
                Else
                    alpha = score - delta
                End If
                If alpha < -InfScore Then alpha = -InfScore
                If beta > InfScore Then beta = InfScore
                ' Grows delta by a percentage: with 150 percent and delta 20, it becomes 20 + 20 *
                ' 50 \ 100 = 30.
                delta += delta * (SearchParams.AspirationMarginGrowthPct - 100) \ 100
                score = Negamax(depth, alpha, beta, 0, True, False, 0)
            Next

            ' If the retries still end outside the window, one full-window search settles the
            ' score.
            If useAspiration AndAlso (score <= alpha OrElse score >= beta) Then
                If Not StopRequested Then
                    alpha = -InfScore
                    beta = InfScore
                    score = Negamax(depth, alpha, beta, 0, True, False, 0)
                End If
            End If

            ' A stopped iteration's score and PV are incomplete, so they are thrown away and
            ' BestMove keeps the previous iteration's move.
            If StopRequested Then Exit For

            previousScore = score
            LastScore = score
            If PVLength(0) > 0 Then BestMove = PVTable(0, 0)

            ' Each failure widens the next iteration's starting window by a step; a first search
            ' that lands inside its window resets it to the base.
            If useAspiration Then
                If score >= origBeta Then window += SearchParams.AspirationWindowStep
                If score <= origAlpha Then window += SearchParams.AspirationWindowStep
                If score > origAlpha AndAlso score < origBeta Then
                    window = SearchParams.AspirationWindowBase
                End If
            End If

            ' This iteration's duration is the basis for the next iteration's time prediction.
            previousElapsedMs = elapsedMs() - iterStartMs

            PrintInfo(depth, score)

            ' Mate-stop: a forced root-perspective mate at engine depth mateDist stays valid iff depth >= mateDist.
            Dim mateDist As Integer = MateScore - score
            ' Example: score MateScore - 3 gives mateDist 3, so the search stops at depth 3 or
            ' deeper, where the mating line is fully covered.
            If Not Infinite AndAlso score > MateBound - SearchParams.MateStopMargin AndAlso depth >= mateDist Then
                Exit For
            End If
        Next

        searchClock.Stop()
    End Sub

    Private Function elapsedMs() As Long
        Return searchClock.ElapsedMilliseconds
    End Function

    ''' <summary>
    ''' Makes later elapsed times, and so every time limit, count from this call.
    ''' </summary>
    Public Sub RebaseTimer()
        searchClock.Restart()
        StartTime = searchClock.ElapsedMilliseconds
    End Sub

    ''' <summary>
    ''' Enforces the hard limits only: the node limit and MaximumTime. Both work by setting
    ''' StopRequested, which every search level polls.
    ''' </summary>
    Private Sub CheckTime()
        If StopRequested Then Return
        If NodesLimit > 0 AndAlso Nodes >= NodesLimit Then
            StopRequested = True
            Return
        End If

        If MaximumTime > 0 AndAlso elapsedMs() >= MaximumTime Then
            StopRequested = True
        End If
    End Sub

    ''' <summary>
    ''' Returns the score from the side to move's view. isPv marks nodes on the principal line,
    ''' cutNode marks expected fail-high nodes, and a nonzero excludedMove runs a singular
    ''' verification that skips that move and stores nothing in the table.
    ''' </summary>
    Private Function Negamax(depth As Integer, alpha As Integer, beta As Integer, ply As Integer, isPv As Boolean, cutNode As Boolean, Optional excludedMove As UShort = 0) As Integer

        Nodes += 1
        If ply > SelectiveDepth Then SelectiveDepth = ply
        If NodeDelayMs > 0 AndAlso Nodes Mod NodeDelayInterval = 0 Then Threading.Thread.Sleep(NodeDelayMs)
        ' TimeCheckNodes serves as a bit mask; with a mask of 1023, the clock is read once every
        ' 1024 nodes.
        If (Nodes And SearchParams.TimeCheckNodes) = 0 Then CheckTime()
        If StopRequested Then Return 0
        If ply >= MaxPly Then
            Return Quiescence(alpha, beta, ply)
        End If

        ' Inherits the path's extension counts so the check and singular caps apply along the
        ' whole line rather than per node.
        Dim extension As Integer = If(ply = 0, 0, Extensions(ply - 1))
        Extensions(ply) = extension

        Dim singularExtension As Integer = If(ply = 0, 0, SingularExt(ply - 1))
        SingularExt(ply) = singularExtension

        ' Leaves the line empty unless some move raises alpha below.
        PVLength(ply) = 0
        ' The root is exempt so that a move is always searched there even in a drawn position.
        If ply > 0 AndAlso IsDraw() Then Return 0

        ' Mate-distance bounds: at ply 3 no score below -MateScore + 3 is reachable here, and a
        ' window that empties this way cannot change the parent's result.
        alpha = Math.Max(alpha, -MateScore + ply)
        beta = Math.Min(beta, MateScore - ply - 1)
        If alpha >= beta Then Return alpha

        'TT Probe

        Dim ttMove As UShort = 0
        ' Cutoffs from the table are taken only at non-root, non-PV nodes outside a verification
        ' search, so PV lines stay exact and the excluded-move search is not answered by the
        ' excluded move's own entry.
        Dim ttScore As Integer = 0
        Dim ttBound As SByte = 0
        Dim ttDepth As Integer = 0
        Dim ttHit As Boolean = TT.ProbeEntry(Pos.Key, ply, ttMove, ttScore, ttBound, ttDepth)

        If ttHit AndAlso ttDepth >= depth Then
            If ply > 0 AndAlso Not isPv AndAlso excludedMove = 0 Then
                If ttBound = TtFlags.Exact Then Return ttScore
                If ttBound = TtFlags.LowerBound AndAlso ttScore >= beta Then Return ttScore
                If ttBound = TtFlags.UpperBound AndAlso ttScore <= alpha Then Return ttScore
                If ttBound = TtFlags.LowerBound AndAlso ttScore > alpha Then alpha = ttScore
                If ttBound = TtFlags.UpperBound AndAlso ttScore < beta Then beta = ttScore
            End If
        End If

        Dim inCheck As Boolean = Pos.InCheck(Pos.SideToMove)

        ' Comes after the probe, so a stored bound can cut before quiescence runs.
        If depth <= 0 Then
            Return Quiescence(alpha, beta, ply)
        End If

        ' The previous move's piece now stands on its destination square, which gives the piece
        ' type used for the counter-move and continuation lookups.
        Dim prevMove As UShort = prevMoves(ply)
        Dim prevToSq As Integer = -1
        Dim prevMovedPieceType As Integer = 0
        Dim counterMoveHint As UShort = 0
        If prevMove <> 0 Then
            Dim pm As New Move(prevMove)
            prevToSq = pm.ToSq
            prevMovedPieceType = PieceCodes.PieceTypeOf(Pos.Mailbox(pm.ToSq))
            counterMoveHint = CounterMove(Pos.SideToMove Xor 1, prevMovedPieceType, prevToSq)
        End If

        Dim prevMove2 As UShort = 0
        Dim prevMove2Piece As Integer = 0
        ' The move two plies up is the side to move's own last move and keys FollowUpHistory.
        GetPrevMove2(ply, prevMove2, prevMove2Piece)

        ' Static eval for forward-pruning heuristics.
        Dim staticEval As Integer = NoStaticEval
        ' The deepest depth at which any of the eval-based pruning steps can fire.
        Dim neededStaticDepth As Integer = System.Math.Max(
            SearchParams.RfpMaxDepth,
            SearchParams.FutilityMaxDepth)
        If SearchParams.RazoringEnabled Then neededStaticDepth = Math.Max(neededStaticDepth, SearchParams.RazorMaxDepth)
        ' When ImprovingEnabled is off, evaluate only where RFP/futility/razoring can use it;
        ' when on, always evaluate so Improving has a candidate eval to compare against at ply-2.
        If Not inCheck AndAlso (SearchParams.ImprovingEnabled OrElse
                                (depth <= neededStaticDepth AndAlso (Not isPv OrElse depth <= 2))) Then
            ' Evaluation returns a White-relative score; multiplying by -1 for Black turns it into
            ' the side to move's view.
            staticEval = Evaluation.EvaluateCached(Pos) * If(Pos.SideToMove = Color.White, 1, -1)
        End If
        StaticEvals(ply) = staticEval

        ' improving stays False when ImprovingEnabled is off.
        Dim improving As Boolean = False
        ' Improving means this side's eval rose since its last turn. It stays False when either
        ' eval is missing, for example because a side was in check.
        If SearchParams.ImprovingEnabled AndAlso ply >= 2 AndAlso staticEval <> NoStaticEval Then
            Dim prev2Eval As Integer = StaticEvals(ply - 2)
            If prev2Eval <> NoStaticEval Then improving = staticEval > prev2Eval
        End If

        If excludedMove = 0 AndAlso Not isPv AndAlso
           System.Math.Abs(beta) < MateBound AndAlso
           SearchParams.RfpEnabled AndAlso
           depth <= SearchParams.RfpMaxDepth AndAlso
           staticEval <> NoStaticEval Then
            ' Example with margin 80 at depth 3: an eval of 500 against beta 200 gives 500 - 240 =
            ' 260 >= 200, so the node returns 500 without searching. Being improving shrinks the
            ' margin, never below zero.
            Dim rfpMargin As Integer = SearchParams.RfpMarginPerDepth
            If improving Then rfpMargin -= SearchParams.RfpImprovingBonus
            If rfpMargin < 0 Then rfpMargin = 0
            If (staticEval - rfpMargin * depth) >= beta Then
                Return staticEval
            End If
        End If

        ' Only when the eval plus a depth margin cannot reach alpha does a null-window quiescence
        ' probe at alpha - margin decide whether to skip the full search.
        If excludedMove = 0 AndAlso SearchParams.RazoringEnabled AndAlso Not isPv AndAlso Not inCheck AndAlso ttMove = 0 AndAlso Math.Abs(alpha) < MateBound AndAlso depth <= SearchParams.RazorMaxDepth AndAlso staticEval + SearchParams.RazorMargin(depth) <= alpha Then
            Dim razorMargin As Integer = SearchParams.RazorMargin(depth)
            Dim razorAlpha As Integer = alpha - razorMargin
            Dim razorScore As Integer = Quiescence(razorAlpha, razorAlpha + 1, ply)
            If StopRequested Then Return 0
            ' Quiescence cannot see stalemate, so a position with no legal move returns the draw
            ' score instead.
            If razorScore <= razorAlpha Then
                ' Mover missed; make sure alpha was not bypassing a stalemate.
                If Not Pos.HasLegalMove() Then Return 0
                Return razorScore
            End If
        End If

        ' oldAlpha keeps the entry window, which decides whether the stored bound is exact or an
        ' upper bound.
        Dim bestScore As Integer = -InfScore
        Dim bestMoveValue As UShort = 0
        Dim oldAlpha As Integer = alpha
        Dim legalMoves As Integer = 0

        ' ---- Null move pruning ----
        ' Skip if: in check, PV node, no previous move (grandparent was null), insufficient depth.
        ' Also skip when the side to move lacks non-pawn material (zugzwang risk).
        If excludedMove = 0 AndAlso
           SearchParams.NullMoveEnabled AndAlso
           Not isPv AndAlso
           Not inCheck AndAlso
           prevMove <> 0 AndAlso
           depth >= SearchParams.NullMoveMinDepth AndAlso
           Pos.HasNonPawnMaterial(Pos.SideToMove) Then

            ' Reduction grows with depth: with base 2 and divisor 3 at depth 9, R = 2 + 3 = 5,
            ' then capped at NullMoveCap.
            Dim nmR As Integer = SearchParams.NullMoveR + depth \ SearchParams.NullMoveDepthDiv
            If nmR > SearchParams.NullMoveCap Then nmR = SearchParams.NullMoveCap

            Pos.MakeNullMove()
            ' A null move has no from-square; publish 0 so the opponent's
            ' continuation-history for this ply isn't read or updated.
            prevMoves(ply + 1) = 0
            ' Together with the prevMove <> 0 condition above, the zero written here stops two
            ' null moves in a row.
            prevMovePiece(ply + 1) = 0
            Dim nullScore As Integer = -Negamax(depth - 1 - nmR, -beta, -beta + 1, ply + 1, False, False, 0)
            Pos.UnmakeNullMove()

            If StopRequested Then
                Return 0
            End If
            ' Passing the move and still reaching beta is taken as proof that this node fails
            ' high.
            If nullScore >= beta Then
                Return nullScore
            End If
        End If

        ' At a PV node without a table move, a shallower search at the same ply seeds the table;
        ' the re-probe then picks up the move it stored.
        If isPv AndAlso ttMove = 0 AndAlso depth >= SearchParams.IidMinDepth AndAlso Not inCheck Then
            Dim iidDiv As Integer = SearchParams.IidDepthDiv
            If iidDiv < 2 Then iidDiv = 2
            Negamax(depth \ iidDiv, alpha, beta, ply, True, False, 0)
            If StopRequested Then Return 0
            TT.Probe(Pos.Key, depth, ply, ttMove, ttScore, ttBound)
        End If

        Dim currentMoves As Move() = movesByPly(ply)
        Dim currentScores As Integer() = scoresByPly(ply)

        ' ---- ProbCut ----
        If excludedMove = 0 AndAlso
           SearchParams.ProbCutEnabled AndAlso
           Not isPv AndAlso
           Not inCheck AndAlso
           depth >= SearchParams.ProbCutMinDepth AndAlso
           beta + SearchParams.ProbCutMargin < MateBound Then
            ' Uses movesByPly(ply), which this ply's picker also reads, so ProbCut must finish
            ' before mp.Reset below.
            Dim probCutMoveCount = MoveGen.GenerateMoves(Pos, currentMoves, True)
            If probCutMoveCount > 0 Then
                MoveGen.OrderMoves(Pos, currentMoves, probCutMoveCount, currentScores, ttMove, Killers(0, ply), Killers(1, ply), History, counterMoveHint, ContinuationHistory, prevMove, FollowUpHistory, prevMove2, prevMove2Piece, CaptureHistory)
                Dim probCutBeta As Integer = beta + SearchParams.ProbCutMargin
                Dim probCutTests As Integer = 0
                For mIdx As Integer = 0 To probCutMoveCount - 1
                    If probCutTests >= SearchParams.ProbCutMaxTests Then Exit For
                    Dim pcMove As Move = currentMoves(mIdx)
                    ' Only captures and queen promotions are tried, whatever the generator
                    ' returned.
                    If Not (pcMove.IsCapture OrElse (pcMove.IsPromotion AndAlso pcMove.PromotionType = PieceType.Queen)) Then Continue For
                    If Pos.CapturesKing(pcMove) Then Continue For
                    If SearchParams.ProbCutSeeEnabled AndAlso See.Evaluate(Pos, pcMove) < SearchParams.ProbCutSeeThreshold Then Continue For
                    Dim pcPt As Integer = PieceCodes.PieceTypeOf(Pos.Mailbox(pcMove.FromSq))
                    Pos.MakeMove(pcMove)
                    If Pos.InCheck(Pos.SideToMove Xor 1) Then
                        Pos.UnmakeMove(pcMove)
                        Continue For
                    End If
                    prevMoves(ply + 1) = pcMove.Value
                    prevMovePiece(ply + 1) = pcPt
                    probCutTests += 1
                    ' A reduced-depth null-window search at beta + ProbCutMargin; a score at or
                    ' above that bound is returned as the node's fail high. Only moves that pass
                    ' legality count toward ProbCutMaxTests.
                    Dim pcScore As Integer = -Negamax(depth - SearchParams.ProbCutReduction, -probCutBeta, -probCutBeta + 1, ply + 1, False, False, 0)
                    Pos.UnmakeMove(pcMove)
                    If StopRequested Then Return 0
                    If pcScore >= probCutBeta Then
                        Return pcScore
                    End If
                Next
            End If
        End If

        Dim ttMoveExtension As Integer = 0

        ' Budget example: after 1,000,000 nodes in this iteration with SingularVerifyBudgetPct at
        ' 10, new verifications start only while singularVerifyNodes is at most 100,000.
        If SearchParams.SingularEnabled AndAlso excludedMove = 0 AndAlso Not InSingularVerify() AndAlso ply > 0 AndAlso ttMove <> 0 AndAlso Not inCheck AndAlso depth >= SearchParams.SingularMinDepth AndAlso singularExtension < SearchParams.SingularMaxExtensions AndAlso ttHit AndAlso ttDepth >= depth - SearchParams.SingularTtDepthMargin AndAlso (ttBound = TtFlags.Exact OrElse ttBound = TtFlags.LowerBound) AndAlso ttScore >= beta AndAlso Math.Abs(beta) < MateBound AndAlso Math.Abs(ttScore) < MateBound AndAlso
        (SearchParams.SingularVerifyBudgetPct <= 0 OrElse singularVerifyNodes * 100 <= (Nodes - nodesAtIterationStart) * SearchParams.SingularVerifyBudgetPct) Then
            Dim ttMoveObj As New Move(ttMove)
            If MoveGen.IsPseudoLegal(Pos, ttMoveObj) AndAlso Pos.MoveIsLegal(ttMoveObj) Then
                Dim verDepth As Integer = SearchParams.SingularVerifyDepth(depth)
                If ply + verDepth < MaxPly Then
                    Dim singularBeta As Integer = beta - SearchParams.SingularMarginPerDepth * depth
                    ' Keeps singularBeta inside the mate-distance range for this ply.
                    If singularBeta < -MateScore + ply + 1 Then singularBeta = -MateScore + ply + 1
                    If singularBeta > MateScore - ply - 1 Then singularBeta = MateScore - ply - 1
                    Dim preVerifyNodes As Long = Nodes
                    Dim verifyScore As Integer
                    ' The Try/Finally restores the counter even if the search throws, which keeps
                    ' nested verification and history updates blocked only while verification
                    ' runs.
                    singularVerifyActive += 1
                    Try
                        verifyScore = Negamax(verDepth, singularBeta - 1, singularBeta, ply, False, False, ttMove)
                    Finally
                        singularVerifyActive -= 1
                    End Try
                    singularVerifyNodes += Nodes - preVerifyNodes
                    If StopRequested Then Return 0
                    ' Every alternative failed low against singularBeta, so the table move is
                    ' extended: by 2 when the table score clears beta by enough at a deep non-PV
                    ' node, otherwise by 1.
                    If verifyScore < singularBeta Then
                        ttMoveExtension = 1
                        If Not isPv AndAlso SearchParams.SingularDoubleExtMinDepth > 0 AndAlso depth >= SearchParams.SingularDoubleExtMinDepth AndAlso ttScore - beta >= SearchParams.SingularDoubleExtMargin Then
                            ttMoveExtension = 2
                        End If
                        ' Clips to the path cap: with a cap of 3 and 2 already used, an extension
                        ' of 2 becomes 1.
                        If singularExtension + ttMoveExtension > SearchParams.SingularMaxExtensions Then ttMoveExtension = SearchParams.SingularMaxExtensions - singularExtension
                    End If
                End If
            End If
        End If

        quietsByPly(ply).Clear()
        capturesByPly(ply).Clear()
        Dim mp As MovePicker = pickerByPly(ply)
        ' False, as against True in Quiescence; the table move, killers and counter move serve as
        ' ordering hints.
        mp.Reset(False, ttMove, Killers(0, ply), Killers(1, ply), counterMoveHint, prevMove, prevMove2, prevMove2Piece, 0)

        Dim curMove As Move
        While mp.NextMove(curMove)
            ' During verification the table move is skipped, so the loop measures the other moves
            ' alone.
            If excludedMove <> 0 AndAlso curMove.Value = excludedMove Then Continue While
            If Pos.CapturesKing(curMove) Then
                Continue While
            End If

            ' See.Evaluate reads the board before the move, so it runs before MakeMove; the
            ' decision waits until it is known whether the move gives check, because checks are
            ' never dropped. Requiring bestScore > -InfScore guarantees one move is searched
            ' first.
            Dim seePruneCandidate As Boolean =
                excludedMove = 0 AndAlso
                bestScore > -InfScore AndAlso
                depth <= SearchParams.SeePruneMaxDepth AndAlso
                Not inCheck AndAlso
                (curMove.IsCapture OrElse curMove.IsPromotion) AndAlso
                See.Evaluate(Pos, curMove) < -CInt(PieceValues.Value(PieceType.Pawn) * SearchParams.SeePrunePawns) * depth

            Dim pt As Integer = PieceCodes.PieceTypeOf(Pos.Mailbox(curMove.FromSq))
            Pos.MakeMove(curMove)
            ' A move that leaves the mover's own king attacked is illegal and skipped uncounted.
            If Pos.InCheck(Pos.SideToMove Xor 1) Then
                Pos.UnmakeMove(curMove)
                Continue While
            End If

            Dim givesCheck As Boolean = Pos.InCheck(Pos.SideToMove)

            If seePruneCandidate AndAlso Not givesCheck Then
                Pos.UnmakeMove(curMove)
                Continue While
            End If

            ' Moves dropped by late-move or futility pruning below still count here. Every pruning
            ' step requires bestScore > -InfScore, so at least one move is searched and the node
            ' never returns the -InfScore sentinel.
            legalMoves += 1

            ' Only the first legal move at a PV node continues the principal line.
            Dim isFirstMove As Boolean = isPv AndAlso legalMoves = 1

            Dim isCapture As Boolean = curMove.IsCapture
            Dim isPromotion As Boolean = curMove.IsPromotion

            ' Example: with LmpBase 3 at depth 2, lmpMax is 7, and a divisor of 2 when not
            ' improving lowers it to 3.
            Dim lmpMax As Integer = SearchParams.LmpBase + depth * depth
            If SearchParams.ImprovingEnabled AndAlso Not improving Then
                Dim lmpDivisor As Integer = SearchParams.LmpImprovingDiv
                If lmpDivisor < 1 Then lmpDivisor = 1
                If lmpDivisor > 1 Then lmpMax \= lmpDivisor
            End If

            ' Once enough moves have been tried, the remaining quiet non-checking moves other than
            ' the table move and killers are skipped.
            If excludedMove = 0 AndAlso
               bestScore > -InfScore AndAlso
               SearchParams.LmpEnabled AndAlso
               depth <= SearchParams.LmpMaxDepth AndAlso
               legalMoves >= lmpMax AndAlso
               Not isCapture AndAlso
               Not isPromotion AndAlso
               Not inCheck AndAlso
               Not givesCheck AndAlso
               curMove.Value <> ttMove AndAlso
               curMove.Value <> Killers(0, ply) AndAlso
               curMove.Value <> Killers(1, ply) Then
                Pos.UnmakeMove(curMove)
                Continue While
            End If

            Dim futilityMargin As Integer = SearchParams.FutilityMarginPerDepth * depth
            If SearchParams.ImprovingEnabled AndAlso Not improving Then futilityMargin += SearchParams.FutilityImprovingBonus
            ' A quiet move is skipped when the static eval plus a depth-scaled margin still cannot
            ' reach alpha.
            If excludedMove = 0 AndAlso
               Not isPv AndAlso
               bestScore > -InfScore AndAlso
               SearchParams.FutilityEnabled AndAlso
               depth <= SearchParams.FutilityMaxDepth AndAlso
               staticEval + futilityMargin <= alpha AndAlso
               Not isCapture AndAlso
               Not isPromotion AndAlso
               Not inCheck AndAlso
               Not givesCheck AndAlso
               curMove.Value <> ttMove AndAlso
               curMove.Value <> Killers(0, ply) AndAlso
               curMove.Value <> Killers(1, ply) Then
                Pos.UnmakeMove(curMove)
                Continue While
            End If

            Dim newDepth As Integer = depth - 1
            Dim newExtension As Integer = extension

            ' The check extension is limited per path by the count inherited through Extensions.
            If givesCheck AndAlso ply > 0 AndAlso depth >= SearchParams.CheckExtMinDepth AndAlso newExtension < SearchParams.MaxCheckExtensions Then
                newDepth += 1
                newExtension += 1
            End If

            Dim newSingularExtension As Integer = singularExtension
            ' Only the table move receives the singular extension, and it is added to the path's
            ' singular count.
            If ttMoveExtension > 0 AndAlso curMove.Value = ttMove Then
                newDepth += ttMoveExtension
                newSingularExtension = singularExtension + ttMoveExtension
            End If

            If SearchParams.LmrEnabled AndAlso depth >= SearchParams.LmrMinDepth Then
                Dim lmrMin As Integer = If(isPv, SearchParams.LmrPvStartMove, SearchParams.LmrCutStartMove)
                If legalMoves >= lmrMin AndAlso
                   Not isCapture AndAlso
                   Not isPromotion AndAlso
                   Not inCheck AndAlso
                   Not givesCheck AndAlso
                   (curMove.Value <> ttMove) AndAlso
                   (curMove.Value <> Killers(0, ply)) AndAlso
                   (curMove.Value <> Killers(1, ply)) Then

                    ' Both indices are clamped to the table's bounds, so move numbers past
                    ' LmrMaxMoves share the last column.
                    Dim r As Integer = LmrTable(Math.Min(depth, 129), Math.Min(legalMoves, LmrMaxMoves))
                    If cutNode Then
                        r += SearchParams.LmrCutNodeBonus
                    End If

                    ' History gates are read-only here.
                    Dim ptIdx As Integer = pt
                    ' After MakeMove the side to move has flipped, so Xor 1 here indexes the
                    ' mover, matching how the updates after the loop index the same tables before
                    ' the move.
                    Dim histScore As Integer = History(Pos.SideToMove Xor 1, ptIdx, curMove.ToSq)
                    If prevMove <> 0 Then
                        Dim contScore As Integer = ContinuationHistory(Pos.SideToMove, prevMovedPieceType, prevToSq, ptIdx, curMove.ToSq)
                        If contScore > histScore Then histScore = contScore
                    End If
                    If SearchParams.FollowUpHistoryEnabled AndAlso prevMove2 <> 0 Then
                        Dim fuMove As New Move(prevMove2)
                        Dim fuScore As Integer = FollowUpHistory(Pos.SideToMove Xor 1, prevMove2Piece, fuMove.ToSq, ptIdx, curMove.ToSq)
                        If fuScore > histScore Then histScore = fuScore
                    End If

                    If SearchParams.HistoryEnabled AndAlso histScore >= SearchParams.LmrHistThreshold Then
                        r -= 1
                    End If

                    If SearchParams.ImprovingEnabled AndAlso Not improving Then r += SearchParams.LmrImprovingBonus

                    If r < SearchParams.LmrMinReduction Then r = SearchParams.LmrMinReduction

                    ' Replaces newDepth outright. Nothing is lost, because checking moves and the
                    ' table move never reach this branch.
                    newDepth = depth - 1 - r
                End If
            End If

            Extensions(ply) = newExtension
            SingularExt(ply) = newSingularExtension

            ' Recorded only after every pruning test, so a pruned move never receives a history
            ' malus.
            If curMove.IsQuiet Then
                quietsByPly(ply).Add(curMove.Value)
            ElseIf SearchParams.CaptureHistEnabled AndAlso curMove.IsCapture AndAlso Not curMove.IsPromotion Then
                capturesByPly(ply).Add(curMove.Value)
            End If

            prevMoves(ply + 1) = curMove.Value
            prevMovePiece(ply + 1) = pt
            Dim score As Integer

            ' The first move gets the full window. Later moves get a null window and are
            ' re-searched only if they beat alpha.
            If legalMoves = 1 Then
                score = -Negamax(newDepth, -beta, -alpha, ply + 1, isFirstMove, Not isFirstMove AndAlso Not cutNode, 0)
            Else
                score = -Negamax(newDepth, -alpha - 1, -alpha, ply + 1, False, Not cutNode, 0)
                If Not StopRequested AndAlso score > alpha Then
                    ' A reduced move that beats alpha is first verified at full depth with a null
                    ' window, if PvsNullReverify is on, then re-searched with the full window.
                    If newDepth < depth - 1 Then
                        Extensions(ply) = newExtension
                        If SearchParams.PvsNullReverify Then
                            score = -Negamax(depth - 1, -alpha - 1, -alpha, ply + 1, False, Not cutNode, 0)
                            If Not StopRequested AndAlso score > alpha AndAlso score < beta Then
                                Extensions(ply) = newExtension
                                score = -Negamax(depth - 1, -beta, -alpha, ply + 1, isPv, False, 0)
                            End If
                        Else
                            score = -Negamax(depth - 1, -beta, -alpha, ply + 1, isPv, False, 0)
                        End If
                    ElseIf score < beta Then
                        Extensions(ply) = newExtension
                        score = -Negamax(newDepth, -beta, -alpha, ply + 1, isPv, False, 0)
                    End If
                End If
            End If

            ' A stopped search gives a meaningless score; the position is restored before the 0 is
            ' returned.
            If StopRequested Then
                Pos.UnmakeMove(curMove)
                Return 0
            End If

            If score > bestScore Then
                bestScore = score
                bestMoveValue = curMove.Value

                If score > alpha Then
                    alpha = score

                    ' Extends the child's line with this move to form this ply's PV.
                    PVTable(ply, 0) = curMove.Value
                    Dim childLen As Integer = PVLength(ply + 1)
                    For i As Integer = 0 To childLen - 1
                        PVTable(ply, i + 1) = PVTable(ply + 1, i)
                    Next

                    PVLength(ply) = childLen + 1
                    ' Beta cutoff: the remaining moves cannot change the parent's decision.
                    If alpha >= beta Then
                        Pos.UnmakeMove(curMove)
                        Exit While
                    End If
                End If
            End If

            Pos.UnmakeMove(curMove)
        End While

        ' ---- no-legal-move handling ----
        If legalMoves = 0 Then
            ' When a singular-search exclusion was active and every candidate was the
            ' excluded hash move, fail low at alpha rather than returning a spurious mate.
            If excludedMove <> 0 Then Return alpha
            ' -MateScore + ply makes a nearer mate score worse for the mated side, so the search
            ' prefers the shortest mate.
            Return If(inCheck, -MateScore + ply, 0)
        End If

        ' The heuristic tables are left untouched during verification, since that search skips the
        ' real best move.
        If Not InSingularVerify() Then
            If bestMoveValue <> 0 Then
                Dim bestM As New Move(bestMoveValue)
                If bestM.IsQuiet Then
                    ' Shifting only when the move differs keeps the two killer slots distinct.
                    If Killers(0, ply) <> bestMoveValue Then
                        Killers(1, ply) = Killers(0, ply)
                        Killers(0, ply) = bestMoveValue
                    End If

                    Dim ptBest As Integer = PieceCodes.PieceTypeOf(Pos.Mailbox(bestM.FromSq))
                    ' Example: depth 5 gives a bonus of 25, unless HistoryBonusCap is lower.
                    Dim histBonus As Integer = Math.Min(depth * depth, SearchParams.HistoryBonusCap)

                    If prevMove <> 0 Then
                        ' Records this move as the reply to the opponent's previous move.
                        CounterMove(Pos.SideToMove Xor 1, prevMovedPieceType, prevToSq) = bestMoveValue
                        If SearchParams.HistoryEnabled Then UpdateHist(ContinuationHistory(Pos.SideToMove Xor 1, prevMovedPieceType, prevToSq, ptBest, bestM.ToSq), histBonus)
                    End If
                    If SearchParams.HistoryEnabled AndAlso SearchParams.FollowUpHistoryEnabled AndAlso prevMove2 <> 0 Then
                        Dim pm2 As New Move(prevMove2)
                        UpdateHist(FollowUpHistory(Pos.SideToMove, prevMove2Piece, pm2.ToSq, ptBest, bestM.ToSq), histBonus)
                    End If
                    If SearchParams.HistoryEnabled Then UpdateHist(History(Pos.SideToMove, ptBest, bestM.ToSq), histBonus)
                End If
            End If

            If SearchParams.HistoryEnabled Then
                ' Every other quiet move searched here receives the matching malus in the same
                ' tables.
                For Each qMoveVal In quietsByPly(ply)
                    If qMoveVal = bestMoveValue Then Continue For

                    Dim quietM As New Move(qMoveVal)
                    Dim pt As Integer = PieceCodes.PieceTypeOf(Pos.Mailbox(quietM.FromSq))

                    Dim malusBonus As Integer = -Math.Min(depth * depth, SearchParams.HistoryBonusCap)

                    UpdateHist(History(Pos.SideToMove, pt, quietM.ToSq), malusBonus)

                    If prevMove <> 0 Then
                        UpdateHist(ContinuationHistory(Pos.SideToMove Xor 1, prevMovedPieceType, prevToSq, pt, quietM.ToSq), malusBonus)
                    End If

                    If SearchParams.FollowUpHistoryEnabled AndAlso prevMove2 <> 0 Then
                        Dim fuMove As New Move(prevMove2)
                        UpdateHist(FollowUpHistory(Pos.SideToMove, prevMove2Piece, fuMove.ToSq, pt, quietM.ToSq), malusBonus)
                    End If
                Next
            End If

            ' The best non-promotion capture is rewarded, and the other captures searched are
            ' penalised by the same amount.
            If SearchParams.CaptureHistEnabled Then
                Dim chBonus As Integer = Math.Min(depth * depth, SearchParams.HistoryBonusCap)
                If bestMoveValue <> 0 Then
                    Dim bestM As New Move(bestMoveValue)
                    If bestM.IsCapture AndAlso Not bestM.IsPromotion Then
                        UpdateHist(CaptureHistory(CaptureVictimType(bestM), bestM.ToSq, PieceCodes.PieceTypeOf(Pos.Mailbox(bestM.FromSq))), chBonus)
                    End If
                End If
                For Each cv In capturesByPly(ply)
                    If cv <> bestMoveValue Then
                        Dim capM As New Move(cv)
                        UpdateHist(CaptureHistory(CaptureVictimType(capM), capM.ToSq, PieceCodes.PieceTypeOf(Pos.Mailbox(capM.FromSq))), -chBonus)
                    End If
                Next
            End If
        End If

        ' A fail high stores a lower bound and a fail low an upper bound.
        Dim ttFlag As Integer
        ' Fail high gives a lower bound, a score above the entry alpha is exact, and anything else
        ' is an upper bound.
        If bestScore >= beta Then
            ttFlag = TtFlags.LowerBound
        ElseIf bestScore > oldAlpha Then
            ttFlag = TtFlags.Exact
        Else
            ttFlag = TtFlags.UpperBound
        End If
        ' Verification results would misstate the node, since they ignore the table move.
        If excludedMove = 0 Then TT.Store(Pos.Key, bestMoveValue, bestScore, depth, ttFlag, ply)
        Return bestScore
    End Function

    ''' <summary>
    ''' Searches captures (and all evasions when in check) until the position is quiet, using the
    ''' static eval as a stand-pat floor. It stores only depth-0 bounds.
    ''' </summary>
    Private Function Quiescence(alpha As Integer, beta As Integer, ply As Integer) As Integer
        Nodes += 1
        If ply > SelectiveDepth Then SelectiveDepth = ply
        If (Nodes And SearchParams.QsTimeCheckNodes) = 0 Then CheckTime()
        If StopRequested Then Return 0
        ' Past ply 126 it returns the plain eval so the per-ply arrays are never overrun.
        If ply > 126 Then Return Evaluation.EvaluateCached(Pos) * If(Pos.SideToMove = Color.White, 1, -1)
        If ply > 0 AndAlso IsDraw() Then Return 0

        ' QS independent enable toggle. When disabled, skip TT probe/store entirely.
        Dim qsTtEnabled As Boolean = SearchParams.QsTtEnabled

        ' --- TT probe (QS default depth = 0) ---
        Dim ttMove As UShort = 0
        ' At depth 0 any stored entry qualifies, and its cutoffs apply at every node, PV nodes
        ' included.
        Dim ttScore As Integer = 0
        Dim ttBound As SByte = 0
        If qsTtEnabled AndAlso TT.Probe(Pos.Key, 0, ply, ttMove, ttScore, ttBound) Then
            If ttBound = TtFlags.Exact Then Return ttScore
            If ttBound = TtFlags.LowerBound AndAlso ttScore >= beta Then Return ttScore
            If ttBound = TtFlags.UpperBound AndAlso ttScore <= alpha Then Return ttScore
            If ttBound = TtFlags.LowerBound AndAlso ttScore > alpha Then alpha = ttScore
            If ttBound = TtFlags.UpperBound AndAlso ttScore < beta Then beta = ttScore
        End If

        Dim inCheck As Boolean = Pos.InCheck(Pos.SideToMove)
        Dim ttBestMove As UShort = 0
        Dim bestScore As Integer

        ' In check, standing pat is not allowed: every legal evasion is searched, ordered like the
        ' main search.
        If inCheck Then
            bestScore = -InfScore
            Dim moves As Move() = movesByPly(ply)
            Dim scores As Integer() = scoresByPly(ply)

            Dim prevMove As UShort = prevMoves(ply)
            Dim counterMoveHint As UShort = 0
            If prevMove <> 0 Then
                Dim pm As New Move(prevMove)
                Dim prevPT As Integer = PieceCodes.PieceTypeOf(Pos.Mailbox(pm.ToSq))
                counterMoveHint = CounterMove(Pos.SideToMove Xor 1, prevPT, pm.ToSq)
            End If
            Dim prevMove2 As UShort = 0
            Dim prevMove2Piece As Integer = 0
            GetPrevMove2(ply, prevMove2, prevMove2Piece)

            Dim moveCount As Integer = MoveGen.GenerateMoves(Pos, moves, False)
            MoveGen.OrderMoves(Pos, moves, moveCount, scores, ttMove, Killers(0, ply), Killers(1, ply), History, counterMoveHint, ContinuationHistory, prevMove, FollowUpHistory, prevMove2, prevMove2Piece, CaptureHistory)

            For i As Integer = 0 To moveCount - 1
                Dim evasion As Move = moves(i)
                If Pos.CapturesKing(evasion) Then
                    Continue For
                End If

                Dim pt As Integer = PieceCodes.PieceTypeOf(Pos.Mailbox(evasion.FromSq))
                Pos.MakeMove(evasion)
                If Pos.InCheck(Pos.SideToMove Xor 1) Then
                    Pos.UnmakeMove(evasion)
                    Continue For
                End If

                prevMoves(ply + 1) = evasion.Value
                prevMovePiece(ply + 1) = pt
                Dim score As Integer = -Quiescence(-beta, -alpha, ply + 1)
                Pos.UnmakeMove(evasion)
                If StopRequested Then Return 0
                If score > bestScore Then
                    bestScore = score
                    ttBestMove = evasion.Value
                    If score > alpha Then
                        alpha = score
                        If alpha >= beta Then
                            Exit For
                        End If
                    End If
                End If
            Next

            ' No legal evasion means checkmate, scored by ply so that nearer mates rank worse for
            ' the mated side.
            If bestScore = -InfScore Then
                bestScore = -MateScore + ply
                Dim ttFlag0 As Integer = If(bestScore >= beta, TtFlags.LowerBound, TtFlags.UpperBound)
                If qsTtEnabled Then TT.Store(Pos.Key, 0, bestScore, 0, ttFlag0, ply)
                Return bestScore
            End If

            Dim ttFlagInCheck As Integer = If(bestScore >= beta, TtFlags.LowerBound, TtFlags.UpperBound)
            If qsTtEnabled Then TT.Store(Pos.Key, ttBestMove, bestScore, 0, ttFlagInCheck, ply)
            Return bestScore
        End If

        ' ---- Lazy-eval shortcut (cheap non-cached eval + margin) ----
        If SearchParams.LazyEvalEnabled AndAlso Math.Abs(beta) < MateBound Then
            ' If even a cheap eval minus a margin clears beta, the full evaluation is skipped.
            Dim qsLazy As Integer = Evaluation.EvaluateLazy(Pos) * If(Pos.SideToMove = Color.White, 1, -1)
            If qsLazy - SearchParams.LazyEvalMargin >= beta Then
                Return qsLazy
            End If
        End If

        ' Stand pat: the side to move can decline every capture, so its eval is a lower bound on
        ' the node's score.
        bestScore = Evaluation.EvaluateCached(Pos) * If(Pos.SideToMove = Color.White, 1, -1)
        If bestScore >= beta Then
            If qsTtEnabled Then TT.Store(Pos.Key, 0, bestScore, 0, TtFlags.LowerBound, ply)
            Return bestScore
        End If
        If bestScore > alpha Then
            alpha = bestScore
        End If

        Dim qsPrevMove As UShort = prevMoves(ply)
        Dim qsCounterMove As UShort = 0
        If qsPrevMove <> 0 Then
            Dim pm As New Move(qsPrevMove)
            Dim pt As Integer = PieceCodes.PieceTypeOf(Pos.Mailbox(pm.ToSq))
            qsCounterMove = CounterMove(Pos.SideToMove Xor 1, pt, pm.ToSq)
        End If
        Dim qsPrevMove2 As UShort = 0
        Dim qsPrevMove2Piece As Integer = 0
        GetPrevMove2(ply, qsPrevMove2, qsPrevMove2Piece)
        Dim qsPicker As MovePicker = pickerByPly(ply)
        ' True selects the picker's quiescence mode; killer slots are passed as 0.
        qsPicker.Reset(True, ttMove, 0, 0, qsCounterMove, qsPrevMove, qsPrevMove2, qsPrevMove2Piece, 0)
        Dim qsMove As Move

        While qsPicker.NextMove(qsMove)
            Dim captureValue As Integer
            If qsMove.IsPromotion Then
                captureValue = 0
            Else
                captureValue = PieceValues.Value(If(qsMove.IsEnPassant, PieceType.Pawn, PieceCodes.PieceTypeOf(Pos.Mailbox(qsMove.ToSq))))
            End If
            ' Example: a stand-pat of -300 capturing a 100-point piece with DeltaMargin 150 gives
            ' -50, so the capture is skipped when alpha is above -50. Promotions are exempt.
            If Not qsMove.IsPromotion AndAlso bestScore + captureValue + SearchParams.DeltaMargin < alpha Then
                Continue While
            End If

            ' Non-promoting moves whose See.Evaluate score falls below QsSeeThreshold are skipped
            ' before they are made.
            If Not qsMove.IsPromotion AndAlso See.Evaluate(Pos, qsMove) < SearchParams.QsSeeThreshold Then
                Continue While
            End If

            If Pos.CapturesKing(qsMove) Then
                Continue While
            End If

            Dim pt As Integer = PieceCodes.PieceTypeOf(Pos.Mailbox(qsMove.FromSq))
            Pos.MakeMove(qsMove)
            If Pos.InCheck(Pos.SideToMove Xor 1) Then
                Pos.UnmakeMove(qsMove)
                Continue While
            End If

            prevMoves(ply + 1) = qsMove.Value
            prevMovePiece(ply + 1) = pt
            Dim score As Integer = -Quiescence(-beta, -alpha, ply + 1)
            Pos.UnmakeMove(qsMove)
            If StopRequested Then Return 0
            If score > bestScore Then
                bestScore = score
                ttBestMove = qsMove.Value
                If score > alpha Then
                    alpha = score
                    If alpha >= beta Then
                        Exit While
                    End If
                End If
            End If
        End While

        ' Quiescence never stores an exact bound, only a lower or an upper bound.
        Dim ttFlagOut As Integer = If(bestScore >= beta, TtFlags.LowerBound, TtFlags.UpperBound)
        If qsTtEnabled Then TT.Store(Pos.Key, ttBestMove, bestScore, 0, ttFlagOut, ply)
        Return bestScore
    End Function

    ''' <summary>
    ''' Pulls the value toward the bonus. With h equal to HistoryGravity and a positive bonus b, the
    ''' change is b - b = 0, so values settle at plus or minus HistoryGravity while |bonus| stays
    ''' below it.
    ''' </summary>
    Private Shared Sub UpdateHist(ByRef h As Integer, bonus As Integer)
        h += bonus - h * Math.Abs(bonus) \ SearchParams.HistoryGravity
    End Sub

    ''' <summary>
    ''' En passant captures land on an empty square, so the victim is set to a pawn explicitly.
    ''' </summary>
    Private Function CaptureVictimType(m As Move) As Integer
        If m.IsEnPassant Then Return PieceType.Pawn
        Return PieceCodes.PieceTypeOf(Pos.Mailbox(m.ToSq))
    End Function

    Private Function InSingularVerify() As Boolean
        Return singularVerifyActive > 0
    End Function

    ''' <summary>
    ''' Returns zeros at the root and at ply 1 reads the root's empty entry.
    ''' </summary>
    Private Sub GetPrevMove2(ply As Integer, ByRef prevMove2 As UShort, ByRef prevMove2Piece As Integer)
        prevMove2 = 0
        prevMove2Piece = 0
        If ply >= 1 Then
            prevMove2 = prevMoves(ply - 1)
            prevMove2Piece = prevMovePiece(ply - 1)
        End If
    End Sub

    ''' <summary>
    ''' The fifty-move rule counts half-moves, hence 100.
    ''' </summary>
    Private Function IsDraw() As Boolean
        If Pos.FiftyMove >= 100 Then Return True
        If Pos.IsInsufficientMaterial() Then Return True
        Return Pos.IsRepetition()
    End Function

    ''' <summary>
    ''' Example: MateScore - 1 gives (1 + 1) \ 2 = 1, printed as "mate 1"; -MateScore + 2 gives (2 +
    ''' 1) \ 2 = 1, printed as "mate -1". Other scores are printed as centipawns.
    ''' </summary>
    Public Function ScoreToUci(score As Integer) As String
        If score > MateScore Then score = MateScore
        If score < -MateScore Then score = -MateScore

        If score > MateBound Then
            Dim mateIn As Integer = (MateScore - score + 1) \ 2
            Return "mate " & mateIn.ToString()
        End If

        If score < -MateBound Then
            Dim matedIn As Integer = (MateScore + score + 1) \ 2
            Return "mate " & (-matedIn).ToString()
        End If

        Return "cp " & score.ToString()
    End Function

    ''' <summary>
    ''' nodes per second is Nodes * 1000 divided by elapsed milliseconds, and reads 0 when no
    ''' millisecond has elapsed.
    ''' </summary>
    Private Sub PrintInfo(depth As Integer, score As Integer)
        Dim nps As Integer = 0
        Dim elapsed As Long = elapsedMs()

        If elapsed > 0 Then nps = CInt(Math.Min(Int64.MaxValue, Nodes * 1000L \ elapsed))

        Dim sb As New System.Text.StringBuilder()
        sb.Append("info depth ").Append(depth)
        sb.Append(" seldepth ").Append(SelectiveDepth)
        sb.Append(" score ").Append(ScoreToUci(score))
        sb.Append(" nodes ").Append(Nodes)
        sb.Append(" nps ").Append(nps)
        sb.Append(" hashfull ").Append(TT.Hashfull())
        sb.Append(" time ").Append(elapsed)
        sb.Append(" pv")

        For i As Integer = 0 To PVLength(0) - 1
            sb.Append(" ").Append(Uci.MoveToUci(New Move(PVTable(0, i))))
        Next

        Console.WriteLine(sb.ToString())
    End Sub


End Class
