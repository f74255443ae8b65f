''' <summary>
''' Holds the integer weights as one set of module-level fields, so any code in the project can read
''' them by bare name, with no qualifier or instance. The data comes in three shapes:
''' one-dimensional tables indexed by a count or a small ordinal, two-dimensional tables read as
''' t(group, position), and single scalars. Most names come in an Mg and Eg pair of identical shape.
''' Every field is filled once, when the module is first touched, and nothing here changes a value
''' afterward. The module holds only data, so callers decide how indexes are formed and how values
''' are combined.
''' </summary>
Public Module TunedValues
''' <summary>
''' Five entries, indices 0 to 4, strictly increasing from 84 to 900; an index outside 0..4 raises
''' IndexOutOfRangeException. ReadOnly fixes only the array reference. An assignment such as
''' MaterialMg(0) = 90 still compiles and changes the value every reader sees, so these tables stay
''' constant only because nothing writes to them.
''' </summary>
Public ReadOnly MaterialMg() As Integer = {
    84,
    300,
    313,
    495,
    900
}

''' <summary>
''' Has the same five slots as MaterialMg, and slot by slot each value here is larger, for example
''' 1021 at slot 4 against 900; adding or removing a slot in one of the pair without the other
''' misaligns them.
''' </summary>
Public ReadOnly MaterialEg() As Integer = {
    118,
    293,
    341,
    529,
    1021
}

''' <summary>
''' The nested initializer builds an 8-by-8 array: the first subscript picks the braced group and
''' the second the position inside it, so PawnMgPst(1, 6) is -45. GetLength(0) and GetLength(1) are
''' both 8. The first and last groups are constant at -10 throughout.
''' </summary>
Public ReadOnly PawnMgPst(,) As Integer = {
    {
        -10,
        -10,
        -10,
        -10,
        -10,
        -10,
        -10,
        -10
    },
    {
        48,
        30,
        37,
        64,
        51,
        40,
        -45,
        -57
    },
    {
        7,
        1,
        22,
        25,
        36,
        61,
        29,
        3
    },
    {
        -7,
        -6,
        -4,
        4,
        16,
        18,
        -6,
        -5
    },
    {
        -12,
        -16,
        -5,
        6,
        6,
        1,
        -10,
        -14
    },
    {
        -16,
        -16,
        -14,
        -11,
        -5,
        -9,
        2,
        -8
    },
    {
        -17,
        -16,
        -17,
        -12,
        -12,
        1,
        6,
        -17
    },
    {
        -10,
        -10,
        -10,
        -10,
        -10,
        -10,
        -10,
        -10
    }
}

''' <summary>
''' Same 8-by-8 layout as PawnMgPst, with the outer groups again constant, here at -9; PawnEgPst(1,
''' 7) reads 61 and PawnEgPst(2, 4) reads -24.
''' </summary>
Public ReadOnly PawnEgPst(,) As Integer = {
    {
        -9,
        -9,
        -9,
        -9,
        -9,
        -9,
        -9,
        -9
    },
    {
        55,
        51,
        46,
        2,
        5,
        14,
        54,
        61
    },
    {
        37,
        40,
        10,
        -20,
        -24,
        -10,
        21,
        22
    },
    {
        15,
        6,
        -3,
        -19,
        -16,
        -11,
        0,
        -1
    },
    {
        -1,
        -2,
        -11,
        -14,
        -13,
        -10,
        -6,
        -10
    },
    {
        -8,
        -9,
        -10,
        -8,
        -5,
        -4,
        -11,
        -15
    },
    {
        -5,
        -5,
        -6,
        -6,
        4,
        -4,
        -10,
        -16
    },
    {
        -9,
        -9,
        -9,
        -9,
        -9,
        -9,
        -9,
        -9
    }
}

''' <summary>
''' The strongest negatives sit in group 0, running from -170 at (0, 0) to -16 at (0, 4), while the
''' interior groups are mostly positive, up to 58 at (2, 5).
''' </summary>
Public ReadOnly KnightMgPst(,) As Integer = {
    {
        -170,
        -104,
        -70,
        -42,
        -16,
        -87,
        -87,
        -117
    },
    {
        -34,
        -15,
        13,
        7,
        35,
        27,
        -6,
        -12
    },
    {
        -6,
        16,
        8,
        40,
        44,
        58,
        5,
        -3
    },
    {
        12,
        8,
        30,
        22,
        22,
        31,
        14,
        31
    },
    {
        8,
        13,
        23,
        29,
        32,
        33,
        27,
        18
    },
    {
        -9,
        10,
        17,
        25,
        36,
        28,
        30,
        12
    },
    {
        -16,
        -4,
        7,
        21,
        22,
        16,
        13,
        11
    },
    {
        -42,
        -9,
        -14,
        5,
        10,
        12,
        -6,
        -17
    }
}

''' <summary>
''' Same shape as KnightMgPst but a far narrower range, from -48 at (0, 7) to 21 at (3, 3).
''' </summary>
Public ReadOnly KnightEgPst(,) As Integer = {
    {
        -15,
        -5,
        6,
        -1,
        0,
        -12,
        -5,
        -48
    },
    {
        2,
        8,
        -4,
        1,
        -16,
        -14,
        0,
        -18
    },
    {
        -1,
        -6,
        13,
        4,
        1,
        -18,
        -11,
        -9
    },
    {
        6,
        9,
        11,
        21,
        13,
        8,
        2,
        -2
    },
    {
        7,
        4,
        14,
        12,
        19,
        5,
        2,
        4
    },
    {
        1,
        2,
        -1,
        13,
        9,
        0,
        -3,
        7
    },
    {
        0,
        2,
        0,
        -6,
        -5,
        -1,
        -6,
        3
    },
    {
        3,
        -9,
        1,
        6,
        2,
        -9,
        -5,
        9
    }
}

''' <summary>
''' The lowest values gather in group 0, down to -110 at (0, 4), while the later groups are mostly
''' positive, peaking at 37 at (6, 6).
''' </summary>
Public ReadOnly BishopMgPst(,) As Integer = {
    {
        -34,
        -41,
        -48,
        -93,
        -110,
        -72,
        -50,
        -64
    },
    {
        -18,
        -16,
        -5,
        -20,
        -22,
        -9,
        -43,
        -26
    },
    {
        -3,
        11,
        6,
        14,
        10,
        34,
        8,
        14
    },
    {
        -7,
        6,
        16,
        16,
        20,
        10,
        6,
        -17
    },
    {
        4,
        -1,
        5,
        32,
        25,
        5,
        3,
        20
    },
    {
        11,
        20,
        23,
        14,
        19,
        27,
        24,
        25
    },
    {
        12,
        21,
        23,
        12,
        20,
        25,
        37,
        25
    },
    {
        8,
        22,
        7,
        6,
        12,
        -1,
        19,
        23
    }
}

''' <summary>
''' Values stay within -27 to 19, with the extremes at (7, 7) and (3, 3) respectively.
''' </summary>
Public ReadOnly BishopEgPst(,) As Integer = {
    {
        0,
        2,
        -4,
        11,
        5,
        -1,
        -7,
        -1
    },
    {
        -8,
        2,
        0,
        -4,
        -1,
        -8,
        9,
        -16
    },
    {
        0,
        -2,
        5,
        1,
        -1,
        3,
        -8,
        -7
    },
    {
        1,
        6,
        7,
        19,
        12,
        3,
        -1,
        -5
    },
    {
        -8,
        8,
        13,
        12,
        8,
        14,
        0,
        -15
    },
    {
        2,
        9,
        13,
        12,
        18,
        10,
        7,
        -9
    },
    {
        -4,
        -8,
        -10,
        5,
        1,
        -6,
        -10,
        -19
    },
    {
        -11,
        -1,
        3,
        -4,
        -2,
        6,
        -18,
        -27
    }
}

''' <summary>
''' Group 2 holds the largest values, up to 61 at (2, 6), while groups 4 to 6 each start between -20
''' and -24 at position 0.
''' </summary>
Public ReadOnly RookMgPst(,) As Integer = {
    {
        -10,
        -11,
        -17,
        -18,
        -9,
        16,
        15,
        10
    },
    {
        -13,
        -18,
        -5,
        7,
        -10,
        6,
        8,
        24
    },
    {
        -11,
        9,
        4,
        6,
        30,
        35,
        61,
        29
    },
    {
        -15,
        -3,
        -3,
        2,
        0,
        15,
        16,
        7
    },
    {
        -20,
        -22,
        -15,
        -10,
        -6,
        -18,
        6,
        -7
    },
    {
        -24,
        -17,
        -14,
        -11,
        -6,
        2,
        27,
        8
    },
    {
        -23,
        -14,
        -7,
        -4,
        1,
        4,
        16,
        -13
    },
    {
        -13,
        -4,
        0,
        6,
        10,
        7,
        9,
        -7
    }
}

''' <summary>
''' Unlike most tables here, group 0 is uniformly positive (12 to 26) and group 1 uniformly negative
''' (-6 to -29).
''' </summary>
Public ReadOnly RookEgPst(,) As Integer = {
    {
        21,
        20,
        26,
        21,
        16,
        12,
        14,
        16
    },
    {
        -16,
        -6,
        -8,
        -19,
        -17,
        -19,
        -20,
        -29
    },
    {
        15,
        13,
        11,
        7,
        -2,
        -7,
        -7,
        -7
    },
    {
        19,
        12,
        16,
        9,
        1,
        -4,
        0,
        1
    },
    {
        14,
        14,
        12,
        6,
        4,
        5,
        -1,
        -1
    },
    {
        9,
        5,
        2,
        0,
        -4,
        -8,
        -20,
        -14
    },
    {
        2,
        2,
        2,
        -3,
        -10,
        -13,
        -20,
        -11
    },
    {
        3,
        0,
        1,
        -10,
        -16,
        -11,
        -13,
        -13
    }
}

''' <summary>
''' Groups 0 to 3 are almost all negative, bottoming at -83 at (1, 4), and groups 4 to 7 almost all
''' positive, topping at 39 at (6, 7).
''' </summary>
Public ReadOnly QueenMgPst(,) As Integer = {
    {
        -42,
        -29,
        -15,
        -1,
        -24,
        -14,
        0,
        -39
    },
    {
        -10,
        -32,
        -29,
        -56,
        -83,
        -38,
        -44,
        22
    },
    {
        -2,
        -7,
        -5,
        -24,
        -27,
        -12,
        6,
        -7
    },
    {
        -9,
        -1,
        -8,
        -25,
        -18,
        -12,
        -3,
        -7
    },
    {
        7,
        -4,
        3,
        2,
        11,
        8,
        18,
        18
    },
    {
        10,
        17,
        14,
        11,
        18,
        24,
        34,
        26
    },
    {
        13,
        18,
        21,
        29,
        29,
        35,
        38,
        39
    },
    {
        11,
        15,
        22,
        23,
        26,
        15,
        18,
        23
    }
}

''' <summary>
''' Partly reverses that split: groups 1 to 4 are mostly positive, up to 59 at (1, 4), while groups
''' 6 and 7 are entirely negative, down to -64 at (6, 7).
''' </summary>
Public ReadOnly QueenEgPst(,) As Integer = {
    {
        1,
        -7,
        2,
        -7,
        -3,
        -1,
        -27,
        4
    },
    {
        -10,
        12,
        25,
        43,
        59,
        30,
        27,
        -6
    },
    {
        -5,
        5,
        20,
        26,
        36,
        9,
        -15,
        -12
    },
    {
        9,
        13,
        16,
        37,
        24,
        14,
        15,
        1
    },
    {
        -2,
        21,
        17,
        31,
        19,
        10,
        6,
        2
    },
    {
        -21,
        0,
        13,
        10,
        12,
        10,
        -2,
        -12
    },
    {
        -20,
        -20,
        -16,
        -9,
        -10,
        -38,
        -61,
        -64
    },
    {
        -17,
        -21,
        -17,
        -10,
        -28,
        -36,
        -38,
        -44
    }
}

''' <summary>
''' Spreads from -99 at (4, 7) to 81 at (1, 3). No group reads the same from both ends, so mirroring
''' a position within a group changes its value.
''' </summary>
Public ReadOnly KingMgPst(,) As Integer = {
    {
        44,
        30,
        56,
        -6,
        24,
        0,
        19,
        46
    },
    {
        -47,
        38,
        19,
        81,
        57,
        49,
        16,
        -27
    },
    {
        -54,
        71,
        22,
        16,
        28,
        78,
        36,
        -7
    },
    {
        -23,
        -2,
        -4,
        -28,
        -24,
        -10,
        -19,
        -80
    },
    {
        -27,
        8,
        -10,
        -45,
        -40,
        -23,
        -36,
        -99
    },
    {
        -11,
        26,
        -8,
        -32,
        -24,
        -13,
        2,
        -41
    },
    {
        27,
        3,
        -6,
        -39,
        -43,
        -18,
        4,
        11
    },
    {
        13,
        39,
        24,
        -39,
        -6,
        -29,
        18,
        18
    }
}

''' <summary>
''' The four corner entries, -85, -69, -71 and -85, are the four most negative values in the table,
''' and the middle positions run higher; group 3, for example, reads -9, 20, 34, 45, 45, 39, 30, 14.
''' </summary>
Public ReadOnly KingEgPst(,) As Integer = {
    {
        -85,
        -37,
        -33,
        -6,
        -18,
        -7,
        -12,
        -69
    },
    {
        -10,
        14,
        18,
        9,
        19,
        31,
        31,
        7
    },
    {
        4,
        19,
        31,
        37,
        41,
        37,
        38,
        12
    },
    {
        -9,
        20,
        34,
        45,
        45,
        39,
        30,
        14
    },
    {
        -19,
        6,
        25,
        40,
        39,
        30,
        18,
        7
    },
    {
        -24,
        -4,
        13,
        24,
        22,
        16,
        0,
        -11
    },
    {
        -42,
        -16,
        -3,
        9,
        10,
        -1,
        -22,
        -44
    },
    {
        -71,
        -58,
        -36,
        -13,
        -19,
        -24,
        -56,
        -85
    }
}

''' <summary>
''' Nine entries, indices 0 to 8, rising strictly from -34 to 32. Any index below 0 or above 8
''' raises IndexOutOfRangeException, so whatever count indexes this table must stay within 0..8.
''' </summary>
Public ReadOnly KnightMobMg() As Integer = {
    -34,
    -11,
    -2,
    4,
    9,
    15,
    21,
    26,
    32
}

''' <summary>
''' Nine entries like KnightMobMg, but not monotonic: the values climb to 19 at index 7 and drop to
''' 12 at index 8.
''' </summary>
Public ReadOnly KnightMobEg() As Integer = {
    -75,
    -39,
    -15,
    -4,
    5,
    15,
    18,
    19,
    12
}

''' <summary>
''' Fourteen entries, indices 0 to 13, mostly rising from -4 to 68, with one dip at index 12 (51
''' after 60).
''' </summary>
Public ReadOnly BishopMobMg() As Integer = {
    -4,
    5,
    15,
    21,
    28,
    31,
    34,
    36,
    37,
    45,
    52,
    60,
    51,
    68
}

''' <summary>
''' Fourteen entries, matching BishopMobMg in length; peaks at 31 at index 8 and ends at -2 at index
''' 13.
''' </summary>
Public ReadOnly BishopMobEg() As Integer = {
    -26,
    -5,
    6,
    15,
    22,
    29,
    30,
    30,
    31,
    23,
    20,
    11,
    25,
    -2
}

''' <summary>
''' Fifteen entries, indices 0 to 14, running from -18 to 16, with small dips at index 4 (-6 after
''' -5) and index 11 (6 after 8).
''' </summary>
Public ReadOnly RookMobMg() As Integer = {
    -18,
    -11,
    -8,
    -5,
    -6,
    -1,
    0,
    2,
    5,
    6,
    8,
    6,
    10,
    10,
    16
}

''' <summary>
''' Fifteen entries; rises from -19 to a peak of 49 at index 12, then falls to 40 at index 14.
''' </summary>
Public ReadOnly RookMobEg() As Integer = {
    -19,
    8,
    13,
    17,
    25,
    30,
    35,
    39,
    41,
    45,
    45,
    48,
    49,
    47,
    40
}

''' <summary>
''' Twenty-eight entries, indices 0 to 27, so any count from 28 up is out of range; the values rise
''' unevenly to 87 at index 24 and fall to 20 at index 27.
''' </summary>
Public ReadOnly QueenMobMg() As Integer = {
    -2,
    2,
    -2,
    0,
    2,
    5,
    7,
    7,
    10,
    11,
    12,
    13,
    15,
    15,
    16,
    18,
    16,
    20,
    25,
    38,
    39,
    67,
    62,
    64,
    87,
    48,
    66,
    20
}

''' <summary>
''' Twenty-eight entries, the same length as QueenMobMg. Negative at both ends (-117 at index 0, -36
''' at index 27), it holds 42 across indices 13 to 15 and peaks at 49 at index 16.
''' </summary>
Public ReadOnly QueenMobEg() As Integer = {
    -117,
    -96,
    -54,
    -31,
    -17,
    -11,
    4,
    17,
    24,
    27,
    34,
    38,
    38,
    42,
    42,
    42,
    49,
    43,
    40,
    28,
    26,
    6,
    -1,
    -15,
    -21,
    -26,
    -43,
    -36
}

''' <summary>
''' Thirty-two entries, indices 0 to 31, never decreasing: zero at indices 0 to 3, 80 at 13, 545
''' across 21 to 24 and 616 from 25 to 31. An index of 32 or more raises IndexOutOfRangeException,
''' so an unbounded count must be capped at 31 to reach the top value.
''' </summary>
Public ReadOnly KingSafetyTable() As Integer = {
    0,
    0,
    0,
    0,
    5,
    6,
    6,
    6,
    6,
    9,
    25,
    41,
    58,
    80,
    110,
    142,
    153,
    189,
    197,
    320,
    324,
    545,
    545,
    545,
    545,
    616,
    616,
    616,
    616,
    616,
    616,
    616
}

''' <summary>
''' Seven entries, indices 0 to 6. Zero at indices 0 and 5 and negative at 1 to 4 (lowest -29 at
''' index 2), with the only positive value, 7, at index 6.
''' </summary>
Public ReadOnly PassedMg() As Integer = {
    0,
    -19,
    -29,
    -23,
    -4,
    0,
    7
}

''' <summary>
''' Same seven slots as PassedMg but never decreasing: zero through index 2, then 14, 40, 94 and
''' 132.
''' </summary>
Public ReadOnly PassedEg() As Integer = {
    0,
    0,
    0,
    14,
    40,
    94,
    132
}

''' <summary>
''' The scalar weights from here on are ReadOnly fields rather than Const. They are set at run time
''' by the module initializer and cannot appear where a constant expression is required, such as an
''' attribute argument or an Optional parameter default.
''' </summary>
Public ReadOnly BishopPairMg As Integer = 32
Public ReadOnly BishopPairEg As Integer = 59
Public ReadOnly RookPairMg As Integer = 7
Public ReadOnly RookPairEg As Integer = 3
Public ReadOnly DoubledMg As Integer = 0
Public ReadOnly DoubledEg As Integer = 11
Public ReadOnly IsolatedMg As Integer = 3
Public ReadOnly IsolatedEg As Integer = 5
Public ReadOnly ConnectedMg As Integer = 5
Public ReadOnly ConnectedEg As Integer = -2
Public ReadOnly BackwardMg As Integer = 6
Public ReadOnly BackwardEg As Integer = 2
Public ReadOnly BackwardSemiMg As Integer = 3
Public ReadOnly BackwardSemiEg As Integer = 9
''' <summary>
''' Both zero, as are BishopOpenMg/Eg and CandidatePassedMg/Eg further down, so any sum they join is
''' unchanged and any product with them is zero.
''' </summary>
Public ReadOnly HangingMg As Integer = 0
Public ReadOnly HangingEg As Integer = 0
Public ReadOnly RookOpenMg As Integer = 27
Public ReadOnly RookOpenEg As Integer = 10
Public ReadOnly RookSemiMg As Integer = 11
Public ReadOnly RookSemiEg As Integer = 17
Public ReadOnly RookSeventhMg As Integer = 5
Public ReadOnly RookSeventhEg As Integer = 31
''' <summary>
''' Has no Mg or Eg partner, unlike the paired fields around it.
''' </summary>
Public ReadOnly TempoBonus As Integer = 27
''' <summary>
''' 2-by-3 array indexed ShelterMg(group, position): group 0 holds 5, 18, 12 and group 1 holds 26,
''' 16, 9, so ShelterMg(1, 0) is 26. A first index above 1 or a second above 2 is out of range.
''' </summary>
Public ReadOnly ShelterMg(,) As Integer = {
    {
        5,
        18,
        12
    },
    {
        26,
        16,
        9
    }
}

''' <summary>
''' These four scalars carry only an Mg value, with no Eg partner anywhere in the module.
''' </summary>
Public ReadOnly KingSemiOpenFileMg As Integer = 7
Public ReadOnly KingOpenFileMg As Integer = 52
Public ReadOnly CastlingRightsLostMg As Integer = 43
Public ReadOnly QueenProximityMg As Integer = 10
''' <summary>
''' Same 2-by-3 shape as ShelterMg; both groups rise along the position, so StormMg(0, 2) is 21 and
''' StormMg(1, 2) is 19.
''' </summary>
Public ReadOnly StormMg(,) As Integer = {
    {
        3,
        18,
        21
    },
    {
        3,
        18,
        19
    }
}

''' <summary>
''' Same 2-by-3 shape; no entry exceeds the matching StormMg entry, for example (0, 1) is 3 here
''' against 18 and (1, 0) is 0 against 3.
''' </summary>
Public ReadOnly BlockedStormMg(,) As Integer = {
    {
        3,
        3,
        21
    },
    {
        0,
        2,
        10
    }
}

Public ReadOnly OutpostKnightMg As Integer = 4
Public ReadOnly OutpostKnightEg As Integer = 8
Public ReadOnly OutpostBishopMg As Integer = 10
Public ReadOnly OutpostBishopEg As Integer = 3
Public ReadOnly KnightClosedMg As Integer = 2
Public ReadOnly KnightClosedEg As Integer = 10
Public ReadOnly BishopOpenMg As Integer = 0
Public ReadOnly BishopOpenEg As Integer = 0
''' <summary>
''' Another Mg-only weight with no Eg counterpart.
''' </summary>
Public ReadOnly WeakSquareMg As Integer = 1
Public ReadOnly ConRookMg As Integer = 0
Public ReadOnly ConRookEg As Integer = 11
Public ReadOnly ConRook7Mg As Integer = 1
Public ReadOnly ConRook7Eg As Integer = 31
Public ReadOnly BlockedMg As Integer = 5
Public ReadOnly BlockedEg As Integer = 17
''' <summary>
''' The six ThreatBy...Mg values here and their ThreatBy...Eg counterparts further down sit in
''' separate blocks, so editing one side means finding the other. ThreatByPawnRookEg and
''' ThreatByPawnQueenEg are zero.
''' </summary>
Public ReadOnly ThreatByPawnMinorMg As Integer = 55
Public ReadOnly ThreatByPawnRookMg As Integer = 69
Public ReadOnly ThreatByPawnQueenMg As Integer = 54
Public ReadOnly ThreatByMinorRookMg As Integer = 53
Public ReadOnly ThreatByMinorQueenMg As Integer = 52
Public ReadOnly ThreatByRookQueenMg As Integer = 72
Public ReadOnly HangingMinorMg As Integer = 22
Public ReadOnly HangingRookMg As Integer = 24
Public ReadOnly HangingQueenMg As Integer = 7
''' <summary>
''' These SafeCheck Mg weights pair with the SafeCheck Eg weights declared after the threat block
''' rather than beside them.
''' </summary>
Public ReadOnly SafeCheckNMg As Integer = 24
Public ReadOnly SafeCheckBMg As Integer = 21
Public ReadOnly SafeCheckRMg As Integer = 33
Public ReadOnly SafeCheckQMg As Integer = 12
''' <summary>
''' All four are Mg-only, and both RookTropism weights are zero.
''' </summary>
Public ReadOnly KingTropismMg As Integer = 10
Public ReadOnly QueenTropismToEnemyKingMg As Integer = 9
Public ReadOnly RookTropismToEnemyKingMg As Integer = 0
Public ReadOnly RookTropismToOurKingMg As Integer = 0
Public ReadOnly ThreatByPawnMinorEg As Integer = 16
Public ReadOnly ThreatByPawnRookEg As Integer = 0
Public ReadOnly ThreatByPawnQueenEg As Integer = 0
Public ReadOnly ThreatByMinorRookEg As Integer = 8
Public ReadOnly ThreatByMinorQueenEg As Integer = 9
Public ReadOnly ThreatByRookQueenEg As Integer = 11
Public ReadOnly HangingMinorEg As Integer = 33
Public ReadOnly HangingRookEg As Integer = 13
Public ReadOnly HangingQueenEg As Integer = 0
Public ReadOnly SafeCheckNEg As Integer = 8
Public ReadOnly SafeCheckBEg As Integer = 8
Public ReadOnly SafeCheckREg As Integer = 3
Public ReadOnly SafeCheckQEg As Integer = 13
''' <summary>
''' Both TwoMinorsVsRookPawn values are negative while both RookVsTwoMinors values are small
''' positives, so these two are not negatives of each other.
''' </summary>
Public ReadOnly TwoMinorsVsRookPawnMg As Integer = -8
Public ReadOnly TwoMinorsVsRookPawnEg As Integer = -16
Public ReadOnly RookVsTwoMinorsMg As Integer = 2
Public ReadOnly RookVsTwoMinorsEg As Integer = 1
''' <summary>
''' The next eight fields form two mirrored pairs of exact negatives: TwoRooksVsQueen 3/-54 against
''' QueenVsTwoRooks -3/54, and ThreeMinorsVsQueen 4/-31 against QueenVsThreeMinors -4/31. Changing
''' one side without the other breaks that symmetry.
''' </summary>
Public ReadOnly TwoRooksVsQueenMg As Integer = 3
Public ReadOnly TwoRooksVsQueenEg As Integer = -54
Public ReadOnly QueenVsTwoRooksMg As Integer = -3
Public ReadOnly QueenVsTwoRooksEg As Integer = 54
Public ReadOnly ThreeMinorsVsQueenMg As Integer = 4
Public ReadOnly ThreeMinorsVsQueenEg As Integer = -31
Public ReadOnly QueenVsThreeMinorsMg As Integer = -4
Public ReadOnly QueenVsThreeMinorsEg As Integer = 31
''' <summary>
''' The RookPawnVs and RookVsBishopKnight weights that follow all lie between -5 and 8.
''' </summary>
Public ReadOnly RookPawnVsBishopKnightMg As Integer = -3
Public ReadOnly RookPawnVsBishopKnightEg As Integer = -5
Public ReadOnly RookVsBishopKnightMg As Integer = -2
Public ReadOnly RookVsBishopKnightEg As Integer = -1
Public ReadOnly RookPawnVsTwoBishopsMg As Integer = 0
Public ReadOnly RookPawnVsTwoBishopsEg As Integer = 8
Public ReadOnly BadBishopMg As Integer = 2
Public ReadOnly BadBishopEg As Integer = 9
''' <summary>
''' Both values are negative, unlike the scalars next to them.
''' </summary>
Public ReadOnly DuoMg As Integer = -1
Public ReadOnly DuoEg As Integer = -2
Public ReadOnly OutsidePassedMg As Integer = 0
Public ReadOnly OutsidePassedEg As Integer = 28
Public ReadOnly PawnIslandsMg As Integer = 11
Public ReadOnly PawnIslandsEg As Integer = 6
Public ReadOnly CandidatePassedMg As Integer = 0
Public ReadOnly CandidatePassedEg As Integer = 0
''' <summary>
''' The Mg value, 26, is thirteen times the Eg value of 2.
''' </summary>
Public ReadOnly ProtectedPassedMg As Integer = 26
Public ReadOnly ProtectedPassedEg As Integer = 2
Public ReadOnly RookBehindOwnPassedMg As Integer = 21
Public ReadOnly RookBehindOwnPassedEg As Integer = 9
Public ReadOnly RookInFrontOfEnemyPassedMg As Integer = 0
Public ReadOnly RookInFrontOfEnemyPassedEg As Integer = 7
''' <summary>
''' As with ProtectedPassed, the Mg value dominates: 41 against an Eg value of 2.
''' </summary>
Public ReadOnly TrappedBishopMg As Integer = 41
Public ReadOnly TrappedBishopEg As Integer = 2
Public ReadOnly TrappedRookMg As Integer = 11
Public ReadOnly TrappedRookEg As Integer = 9

End Module
