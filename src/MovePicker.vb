' ══════════════════════════════════════════════════════════════════════════
'  Staged Move Picker
' ══════════════════════════════════════════════════════════════════════════
'
' Lazy move generation for the main search. Instead of generating and
' scoring the whole move list up front, the picker produces moves in stages
' (hash move, captures, killers, counter move, quiets) and does not
' generate the quiets at all unless the earlier stages fail to cause a
' cutoff.
'
' The picker owns no buffers: the search hands it the Moves / Scores
' arrays and history tables a flat list would use.
' Reset must be called before the first NextMove at each node.

Public Class MovePicker

    Private ReadOnly Pos As Position
    Private ReadOnly Moves() As Move
    Private ReadOnly Scores() As Integer
    Private ReadOnly History(,,) As Integer
    Private ReadOnly Continuation(,,,,) As Integer
    Private ReadOnly FollowUp(,,,,) As Integer
    Private ReadOnly CaptureHistory(,,) As Integer

    Private QSearch As Boolean
    Private TtMove As UShort
    Private Killer1 As UShort
    Private Killer2 As UShort
    Private Counter As UShort
    Private PrevMove As UShort
    Private PrevMove2 As UShort
    Private PrevMove2Piece As Integer
    Private CapturesReady As Integer ' captures already generated + ordered, so the picker skips the redundant pass

    ''' <summary>
    ''' Stage values: 0 TT move, 1 captures, 2 killers, 3 counter move, 4 quiets, 5 done. Each
    ''' value names the stage PrepareNext runs next.
    ''' </summary>
    Private Stage As Integer
    ''' <summary>
    ''' This names the list now in Moves: 1 captures, 2 killers, 3 counter, 4 quiets. It is -1
    ''' before any list.
    ''' </summary>
    Private ListStage As Integer
    Private Index As Integer
    Private Count As Integer
    Private TtYielded As Boolean
    Private K1Yielded As Boolean
    Private K2Yielded As Boolean
    Private CounterYielded As Boolean
    Private PendingTt As Boolean
    Private TtMoveValue As Move

    ' The picker keeps references to the caller's buffers and tables.
    Public Sub New(pos As Position, moves() As Move, scores() As Integer,
        history(,,) As Integer, continuation(,,,,) As Integer, followUp(,,,,) As Integer,
        captureHistory(,,) As Integer)

        Me.Pos = pos
        Me.Moves = moves
        Me.Scores = scores
        Me.History = history
        Me.Continuation = continuation
        Me.FollowUp = followUp
        Me.CaptureHistory = captureHistory
        ' After this Reset, a fresh picker starts at stage 0 with no TT move, killers or
        ' counter.
        Reset(False, 0, 0, 0, 0, 0, 0, 0)
    End Sub

    ' (Re)initialize for a new node. preparedCaptures > 0 means the caller
    ' has already generated and ordered the node's captures into the shared
    ' Moves / Scores arrays. The picker then skips its own capture pass;
    ' the staging is otherwise unchanged.
    Public Sub Reset(qsearch As Boolean, ttMove As UShort, killer1 As UShort, killer2 As UShort,
        counter As UShort, prevMove As UShort, prevMove2 As UShort, prevMove2Piece As Integer,
        Optional preparedCaptures As Integer = 0)

        Me.QSearch = qsearch
        Me.TtMove = ttMove
        Me.Killer1 = killer1
        Me.Killer2 = killer2
        Me.Counter = counter
        Me.PrevMove = prevMove
        Me.PrevMove2 = prevMove2
        Me.PrevMove2Piece = prevMove2Piece
        ' This count must equal the number of ordered captures already at the front of Moves.
        ' Zero makes the picker generate its own.
        CapturesReady = preparedCaptures

        Stage = 0
        ListStage = -1
        Index = 0
        Count = 0
        TtYielded = False
        K1Yielded = False
        K2Yielded = False
        CounterYielded = False
        PendingTt = False
        TtMoveValue = New Move(0US)
    End Sub

    ' Produce the next pseudo-legal move. Returns False when the node's
    ' moves are exhausted. The caller must still verify legality.
    Public Function NextMove(ByRef m As Move) As Boolean

        Do
            ' The TT move is held outside Moves, so it is yielded before any list is
            ' generated.
            If PendingTt Then
                PendingTt = False
                m = TtMoveValue
                Return True
            End If

            If Index < Count Then
                m = Moves(Index)
                Index += 1

                ' Skip entries already yielded from an earlier stage.
                If ListStage = 1 OrElse ListStage = 4 Then
                    If m.Value = TtMove AndAlso TtYielded Then Continue Do
                End If
                If ListStage = 4 Then
                    If m.Value = Killer1 AndAlso K1Yielded Then Continue Do
                    If m.Value = Killer2 AndAlso K2Yielded Then Continue Do
                    If m.Value = Counter AndAlso CounterYielded Then Continue Do
                End If

                Return True
            End If

            ' A stage with nothing to yield returns False but leaves Stage advanced, so the
            ' loop tries the next stage. Only Stage 5 ends the node.
            If Not PrepareNext() AndAlso Stage = 5 Then
                Exit Do
            End If
        Loop

        Return False
    End Function

    ' Advance to the next stage, generating its batch of pseudo-legal
    ' moves. Returns True when the stage has something to yield.
    Private Function PrepareNext() As Boolean

        Select Case Stage
            Case 0
                Stage = 1
                If TtMove <> 0 Then
                    Dim tm As New Move(TtMove)
                    ' In quiescence only a capture or promotion TT move is tried, since only
                    ' the capture stage runs there. IsPseudoLegal is checked because the
                    ' stored value may not be playable in this position.
                    If (Not QSearch OrElse tm.IsCapture OrElse tm.IsPromotion) AndAlso
                        MoveGen.IsPseudoLegal(Pos, tm) Then

                        TtMoveValue = tm
                        PendingTt = True
                        TtYielded = True
                        Return True
                    End If
                End If

            Case 1
                Stage = 2
                GenerateCaptures()
                If Count > 0 Then
                    ListStage = 1
                    Return True
                End If

            Case 2
                ' Quiescence stops after the captures, with no killers, counter or quiets.
                If QSearch Then
                    Stage = 5
                    Return False
                End If
                Stage = 3
                GenerateKillers()
                If Count > 0 Then
                    ListStage = 2
                    Return True
                End If

            Case 3
                Stage = 4
                GenerateCounter()
                If Count > 0 Then
                    ListStage = 3
                    Return True
                End If

            Case 4
                Stage = 5
                GenerateQuiets()
                If Count > 0 Then
                    ListStage = 4
                    Return True
                End If

            Case 5
                Return False
        End Select

        Return False
    End Function

    ' ── Stage generators ──────────────────────────────────────────────────

    Private Sub GenerateCaptures()
        ' The Moves array must still hold those captures in order from index 0.
        If CapturesReady > 0 Then
            ' Reuse the captures the caller already generated and ordered.
            Count = CapturesReady
        Else
            Count = MoveGen.GenerateMoves(Pos, Moves, True)
            If Count > 0 Then MoveGen.OrderMoves(Pos, Moves, Count, Scores, TtMove, Killer1, Killer2, History, Counter, Continuation, PrevMove, FollowUp, PrevMove2, PrevMove2Piece, CaptureHistory)
        End If
        Index = 0
    End Sub

    Private Sub GenerateKillers()
        ' Killers and counter overwrite the front of Moves. The capture list is fully consumed
        ' by the time this runs.
        Count = 0

        ' A killer equal to the TT move is not repeated. Only quiet killers are kept, so none
        ' can duplicate a capture.
        If Killer1 <> 0 AndAlso Killer1 <> TtMove Then
            Dim m As New Move(Killer1)
            If m.IsQuiet AndAlso MoveGen.IsPseudoLegal(Pos, m) Then
                Moves(Count) = m
                Count += 1
                ' The flag is set only when the move is queued, so a rejected killer is not
                ' skipped later in the quiet list.
                K1Yielded = True
            End If
        End If

        ' The Killer2 <> Killer1 test stops one move from being yielded twice.
        If Killer2 <> 0 AndAlso Killer2 <> TtMove AndAlso Killer2 <> Killer1 Then
            Dim m As New Move(Killer2)
            If m.IsQuiet AndAlso MoveGen.IsPseudoLegal(Pos, m) Then
                Moves(Count) = m
                Count += 1
                K2Yielded = True
            End If
        End If

        Index = 0
    End Sub

    Private Sub GenerateCounter()
        Count = 0

        If Counter <> 0 AndAlso Counter <> TtMove AndAlso
            Counter <> Killer1 AndAlso Counter <> Killer2 Then

            Dim m As New Move(Counter)
            If m.IsQuiet AndAlso MoveGen.IsPseudoLegal(Pos, m) Then
                Moves(Count) = m
                Count += 1
                CounterYielded = True
            End If
        End If

        Index = 0
    End Sub

    Private Sub GenerateQuiets()
        Count = MoveGen.GenerateQuietMoves(Pos, Moves)
        ' Ordering uses no TT move, killers or counter here, since NextMove skips any of them
        ' already yielded.
        If Count > 0 Then MoveGen.OrderMoves(Pos, Moves, Count, Scores, 0, 0, 0, History, 0, Continuation, PrevMove, FollowUp, PrevMove2, PrevMove2Piece, Nothing)
        Index = 0
    End Sub

End Class
