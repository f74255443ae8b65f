''' <summary>
''' Calls the Init routine of five modules, one after another, in this order.
''' </summary>
Public Module Init

    Public Sub All()
        Bitboard.Init()
        Magic.Init()
        Zobrist.Init()
        Evaluation.Init()
        KpkBitbase.Init()
    End Sub
End Module
