Public Module PawnHash

    ' ── Pawn + King Evaluation Hash Table ─────────────────────────────────────
    ' Caches the white and black middlegame / endgame terms of the evaluation
    ' that depend on the pawn key only, so positions in a search tree that
    ' share their pawns share one entry.

    Private Structure Entry
        Public Key As ULong
        Public MgW As Short
        Public EgW As Short
        Public MgB As Short
        Public EgB As Short
    End Structure

    ''' <summary>
    ''' This is 2^18 - 1: the low 18 key bits pick the slot. Mask is the array's upper bound, so the
    ''' table holds 262,144 entries.
    ''' </summary>
    Private Const Mask As ULong = 262143UL

    Dim table(CInt(Mask)) As Entry

    Public Sub Clear()
        Array.Clear(table, 0, table.Length)
    End Sub

    ' On a hit, gives back the cached white / black term pairs and returns True.
    Public Function Probe(key As ULong, ByRef mgW As Integer, ByRef egW As Integer, ByRef mgB As Integer, ByRef egB As Integer) As Boolean
        Dim slot = table(CInt(key And Mask))

        ' The full key is compared, so two keys sharing the low 18 bits never return each other's
        ' terms. The later Store evicts the earlier entry.
        If slot.Key = key Then
            mgW = slot.MgW
            egW = slot.EgW
            mgB = slot.MgB
            egB = slot.EgB
            Return True
        End If

        Return False
    End Function

    ' Stores the white / black term pairs, replacing whatever held the slot.
    Public Sub Store(key As ULong, mgW As Integer, egW As Integer, mgB As Integer, egB As Integer)
        Dim slot As Entry
        slot.Key = key
        ' Each term must fit in a Short, -32768 to 32767.
        slot.MgW = CShort(mgW)
        slot.EgW = CShort(egW)
        slot.MgB = CShort(mgB)
        slot.EgB = CShort(egB)

        table(CInt(key And Mask)) = slot
    End Sub

End Module
