''' <summary>
''' Three distinct SByte codes telling whether a stored score is exact or a bound.
''' </summary>
Public Module TtFlags

    Public Const Exact As SByte = 0
    Public Const LowerBound As SByte = 1
    Public Const UpperBound As SByte = 2

End Module
