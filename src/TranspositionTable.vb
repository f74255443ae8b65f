''' <summary>
''' Caches search results in a power-of-two array of buckets of BucketSize entries; the low key bits
''' pick the bucket and the full key is matched inside it. WriteEntry shifts mate-range scores by
''' ply on the way in and ProbeEntry shifts them back, so stored values don't depend on the node's
''' ply. NewSearch advances a generation that WriteEntry stamps into Age, which lets Store prefer
''' replacing entries from earlier searches.
''' </summary>
Public Class TranspositionTable
    Public Const BucketSize As Integer = 4

    Private entries As TTEntry()
    Private bucketCount As Integer
    Private mask As ULong
    Private generation As Integer

    Public ReadOnly Property Count As Integer
        Get
            Return bucketCount * BucketSize
        End Get
    End Property

    Public Sub New(ByVal mb As Integer)
        Resize(mb)
        generation = 0
    End Sub

    ''' <summary>
    ''' Rounds up to a power-of-two bucket count of 64-byte buckets, at least 1024 and at most 2^28.
    ''' Example: 16 MB gives 16777216 \ 64 = 262144 buckets and 1048576 entries. ReDim discards all
    ''' stored entries.
    ''' </summary>
    Public Sub Resize(ByVal mb As Integer)
        Dim bytes As Long = CLng(mb) * 1024 * 1024
        Dim bucketSizeBytes As Integer = 64
        Dim target As Long = bytes \ bucketSizeBytes
        Dim capBuckets As Integer = 1 << 28

        Dim c As Integer = 1024
        Do While c < target AndAlso c < capBuckets
            c <<= 1
        Loop

        bucketCount = c
        mask = CULng(c) - 1UL
        ReDim entries(c * BucketSize - 1)
    End Sub

    Public Sub Clear()
        Array.Clear(entries, 0, entries.Length)
        generation = 0
    End Sub

    ''' <summary>
    ''' Generation cycles through 1 to 254 to fit CByte. On wrap every Age is reset to 0, which no
    ''' later generation matches, so all old entries count as stale.
    ''' </summary>
    Public Sub NewSearch()
        generation += 1
        If generation > 254 Then
            generation = 1
            For i As Integer = 0 To entries.Length - 1
                entries(i).Age = 0
            Next i
        End If
    End Sub

    ''' <summary>
    ''' Samples the first 1000 buckets (Resize guarantees at least 1024) and returns the per-mille
    ''' share of slots with a non-zero key; 2000 of 4000 gives 500.
    ''' </summary>
    Public Function Hashfull() As Integer
        Dim sample As Integer = Math.Min(1000, bucketCount)
        Dim used As Integer = 0
        Dim total As Integer = 0
        For b As Integer = 0 To sample - 1
            Dim base As Integer = b * BucketSize
            For k As Integer = 0 To BucketSize - 1
                total += 1
                If entries(base + k).Key <> 0UL Then used += 1
            Next k
        Next b
        If total = 0 Then Return 0
        Return CInt(used * 1000L \ total)
    End Function

    Public Function ProbeEntry(ByVal key As ULong, ByVal ply As Integer,
                                 ByRef move As UShort, ByRef score As Integer,
                                 ByRef flag As SByte, ByRef entryDepth As Integer) As Boolean
        Dim base As Integer = CInt(key And mask) * BucketSize
        For k As Integer = 0 To BucketSize - 1
            Dim e = entries(base + k)
            If e.Key = key Then
                move = e.Move
                score = e.Score
                flag = e.Flag
                entryDepth = e.Depth

                ' WriteEntry adds ply to scores beyond ±MateBound, and subtracting ply here makes them
                ' relative to the probing node. Example: a stored 29990 probed at ply 5 returns
                ' 29985.
                If score > MateBound Then
                    score -= ply
                ElseIf score < -MateBound Then
                    score += ply
                End If
                Return True
            End If
        Next k
        Return False
    End Function

    ''' <summary>
    ''' ProbeEntry fills the outputs whenever the key matches, so they hold data even when this
    ''' returns False because the stored depth is too shallow.
    ''' </summary>
    Public Function Probe(ByVal key As ULong, ByVal depth As Integer, ByVal ply As Integer,
                          ByRef move As UShort, ByRef score As Integer, ByRef flag As SByte) As Boolean
        Dim d As Integer = 0
        If Not ProbeEntry(key, ply, move, score, flag, d) Then Return False
        Return d >= depth
    End Function

    Public Sub Store(ByVal key As ULong, ByVal move As UShort, ByVal score As Integer,
                     ByVal depth As Integer, ByVal flag As Integer, ByVal ply As Integer)
        Dim base As Integer = CInt(key And mask) * BucketSize

        For k As Integer = 0 To BucketSize - 1
            Dim e = entries(base + k)
            If e.Key = key Then
                ' Keeps a deeper entry from the current search unless the new flag is Exact and
                ' the old one is not.
                If e.Age = generation AndAlso depth < e.Depth AndAlso (flag <> TtFlags.Exact OrElse e.Flag = TtFlags.Exact) Then
                    Return
                End If
                WriteEntry(base + k, key, move, score, depth, flag, ply)
                Return
            End If
        Next k

        For k As Integer = 0 To BucketSize - 1
            If entries(base + k).Key = 0UL Then
                WriteEntry(base + k, key, move, score, depth, flag, ply)
                Return
            End If
        Next k

        ' Without a matching or empty slot, the shallowest entry from an earlier generation is
        ' replaced, or else the shallowest overall. Stored depths are below Integer.MaxValue, so
        ' victim is always set.
        Dim victim As Integer = -1
        Dim victimDepth As Integer = Integer.MaxValue
        For k As Integer = 0 To BucketSize - 1
            Dim e = entries(base + k)
            If e.Age <> generation AndAlso e.Depth < victimDepth Then
                victimDepth = e.Depth
                victim = base + k
            End If
        Next k
        If victim < 0 Then
            For k As Integer = 0 To BucketSize - 1
                If entries(base + k).Depth < victimDepth Then
                    victimDepth = entries(base + k).Depth
                    victim = base + k
                End If
            Next k
        End If
        WriteEntry(victim, key, move, score, depth, flag, ply)
    End Sub

    Private Sub WriteEntry(ByVal idx As Integer, ByVal key As ULong, ByVal move As UShort,
                           ByVal score As Integer, ByVal depth As Integer, ByVal flag As Integer,
                           ByVal ply As Integer)
        If score > MateBound Then
            score += ply
        ElseIf score < -MateBound Then
            score -= ply
        End If

        ' Capped so the CShort conversion below cannot overflow.
        If depth > 30000 Then depth = 30000

        Dim e As New TTEntry()
        e.Key = key
        ' A store with move 0 for the same key keeps the move already in the slot.
        If move = 0 AndAlso entries(idx).Key = key Then
            e.Move = entries(idx).Move
        Else
            e.Move = move
        End If
        e.Score = CShort(score)
        e.Depth = CShort(depth)
        e.Flag = CSByte(flag)
        e.Age = CByte(generation)
        entries(idx) = e
    End Sub

End Class
