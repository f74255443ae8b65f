''' <summary>
''' Material values derived from <see cref="TunedValues"/>.
''' </summary>
Public Module PieceValues

    ''' <summary>
    ''' Middlegame material value of a piece type.
    ''' </summary>
    Public Function Value(pt As PieceType) As Integer
        ' Only the middlegame table is read.
        Select Case pt
            Case PieceType.Pawn : Return TunedValues.MaterialMg(PieceType.Pawn)
            Case PieceType.Knight : Return TunedValues.MaterialMg(PieceType.Knight)
            Case PieceType.Bishop : Return TunedValues.MaterialMg(PieceType.Bishop)
            Case PieceType.Rook : Return TunedValues.MaterialMg(PieceType.Rook)
            Case PieceType.Queen : Return TunedValues.MaterialMg(PieceType.Queen)
        End Select
        ' Any other type, king included, gets this fixed value.
        Return 20000 ' king
    End Function

End Module
