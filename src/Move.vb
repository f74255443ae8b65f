' Packs a move's from-square, to-square and flag into one 16-bit value, and decodes those fields
' through read-only properties, so a move is stored and copied as a single number. Every predicate
' reads Flag, the top four bits, and compares it with MoveFlags values. PromotionType maps the
' promotion flags to a piece type. ToString passes the move to the UCI formatter.
Imports System.Runtime.CompilerServices

''' <summary>
''' A move packed into 16 bits, the classic chess-programming layout:
'''     bits 0-5   from-square (0-63)
'''     bits 6-11  to-square   (0-63)
'''     bits 12-15 flags
''' Flags 0-3 are quiet moves (2 and 3 castling), 4 is a capture, 5 an
''' en-passant capture, 8 and above a promotion (12 and above with capture).
''' </summary>
Public Structure Move

    Public ReadOnly Value As UShort

    Public Sub New(packed As UShort)
        Me.Value = packed
    End Sub

    Public Sub New(from As Integer, toSquare As Integer, flagBits As Integer)
        ' Callers must pass squares 0-63 and a flag 0-15, because fields are not masked before
        ' being combined; from 12, to 28, flag 0 packs to 28*64 + 12 = 1804.
        Me.Value = CUShort(((flagBits << 12) Or (toSquare << 6) Or from) And &HFFFF)
    End Sub

    Public ReadOnly Property FromSq As Integer
        Get
            Return Value And 63
        End Get
    End Property

    Public ReadOnly Property ToSq As Integer
        Get
            ' Shifting past the six from-bits and masking six bits recovers the to-square, so 1804
            ' gives 28.
            Return (Value >> 6) And 63
        End Get
    End Property

    Public ReadOnly Property Flag As Integer
        Get
            ' Value has 16 bits, so a 12-bit shift leaves exactly the four flag bits without a
            ' mask.
            Return CInt(Value >> 12)
        End Get
    End Property

    Public ReadOnly Property IsCapture As Boolean
        Get
            ' Every flag at or above KnightPromoCapture counts as a capture, which covers the
            ' capturing promotions.
            Return Flag = MoveFlags.Capture OrElse Flag = MoveFlags.EnPassant OrElse
                   Flag >= MoveFlags.KnightPromoCapture
        End Get
    End Property

    Public ReadOnly Property IsPromotion As Boolean
        Get
            Return Flag >= MoveFlags.KnightPromo
        End Get
    End Property

    Public ReadOnly Property IsCastle As Boolean
        Get
            Return Flag = MoveFlags.KingCastle OrElse Flag = MoveFlags.QueenCastle
        End Get
    End Property

    Public ReadOnly Property IsEnPassant As Boolean
        Get
            Return Flag = MoveFlags.EnPassant
        End Get
    End Property

    Public ReadOnly Property IsQuiet As Boolean
        Get
            Return Flag = MoveFlags.Quiet OrElse Flag = MoveFlags.DoublePawnPush OrElse
                   Flag = MoveFlags.KingCastle OrElse Flag = MoveFlags.QueenCastle
        End Get
    End Property

    ''' <summary> Promotion piece type; only meaningful when IsPromotion. </summary>
    Public ReadOnly Property PromotionType As PieceType
        Get
            Select Case Flag
                Case MoveFlags.KnightPromo, MoveFlags.KnightPromoCapture
                    Return PieceType.Knight
                Case MoveFlags.BishopPromo, MoveFlags.BishopPromoCapture
                    Return PieceType.Bishop
                Case MoveFlags.RookPromo, MoveFlags.RookPromoCapture
                    Return PieceType.Rook
                Case Else
                    ' Any flag not listed falls back to queen, non-promotion flags included.
                    Return PieceType.Queen
            End Select
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Uci.MoveToUci(Me)
    End Function

End Structure
