''' <summary>
''' Declares two plain value records: one hash-table slot tagged with a 64-bit key, and one move's
''' squares, piece codes and prior position state.
''' </summary>
Public Structure TTEntry
    Public Key As ULong
    Public Move As UShort
    Public Score As Short
    Public Depth As Short
    ''' <summary>
    ''' Typed SByte to match the Exact, LowerBound and UpperBound constants in TtFlags.
    ''' </summary>
    Public Flag As SByte
    Public Age As Byte
End Structure

Public Structure UndoInfo
    Public CapturedCode As Integer
    Public EnPassantSquare As Integer
    Public CastlingRights As Integer
    Public FiftyMove As Integer
    Public Key As ULong
    Public PawnKey As ULong
    Public MovedPiece As Integer
    Public Flag As Integer
    Public FromSq As Integer
    Public ToSq As Integer
    Public PromoCode As Integer
    Public CastleRookFrom As Integer
    Public CastleRookTo As Integer
    Public EpCapturedSq As Integer
    Public FullMoveNumber As Integer
End Structure
