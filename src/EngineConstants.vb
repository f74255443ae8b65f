Public Module EngineConstants
    ''' <summary>
    ''' MateBound is MateScore minus MaxPly: 30000 - 128 = 29872.
    ''' </summary>
    Public Const MaxPly = 128
    Public Const InfScore = 32000

    ' Mate scoring
    Public Const MateScore = 30000
    ' Anything above this bound is mate score,
    ' anything below is found by substracting 30000 - mate_in_moves
    Public Const MateBound = MateScore - MaxPly

    Public Const StartFen As String = "rnbqkbnr/pppppppp/8/8/8/8/PPPPPPPP/RNBQKBNR w KQkq - 0 1"
End Module
