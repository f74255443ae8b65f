''' <summary>
''' Material values derived from <see cref="TunedValues"/>.
''' </summary>
Public Module PieceValues

    ''' <summary>
    ''' Middlegame material value of a piece type.
    ''' </summary>
    Public Function Value(pt As PieceType) As Integer
        ' Only the middlegame table is read.
        Select Case CInt(pt)
            Case 0 : Return TunedValues.MaterialMg(0)  ' pawn
            Case 1 : Return TunedValues.MaterialMg(1)  ' knight
            Case 2 : Return TunedValues.MaterialMg(2)  ' bishop
            Case 3 : Return TunedValues.MaterialMg(3)  ' rook
            Case 4 : Return TunedValues.MaterialMg(4)  ' queen
        End Select
        ' Any type outside 0-4, king included, gets this fixed value.
        Return 20000 ' king
    End Function

End Module
