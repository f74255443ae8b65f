''' <summary>
''' Result of probing the KPK bitbase table.
''' </summary>
Public Enum KpkValue As Byte
    ''' <summary>
    ''' No member is 0, so a default KpkValue matches no named result.
    ''' </summary>
    Invalid = 1
    Draw = 2
    Win = 3
End Enum
