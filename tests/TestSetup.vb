<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The tests share the engine's module state, so the tables are built once per run, as Sub Main
''' builds them, and console output is read by redirecting Console.Out.
''' </summary>
Public Module TestSetup

    Private ready As Boolean

    Public Sub EnsureInit()
        If ready Then Return
        SearchParams.LoadEnv()
        Init.All()
        ready = True
    End Sub

    ''' <summary>
    ''' The position of the FEN after the given UCI moves, each of which must be legal there.
    ''' </summary>
    Public Function Play(fen As String, ParamArray moves As String()) As Position
        EnsureInit()
        Dim p As New Position()
        p.SetFen(fen)
        For Each s As String In moves
            Dim m As Move = Uci.MoveFromUci(p, s)
            Assert.NotEqual(0, m.Value)
            p.MakeMove(m)
        Next
        Return p
    End Function

    ''' <summary>
    ''' Runs the action with Console.Out captured and returns what it wrote.
    ''' </summary>
    Public Function Capture(action As Action) As String
        EnsureInit()
        Dim saved As IO.TextWriter = Console.Out
        Dim sw As New IO.StringWriter()
        Console.SetOut(sw)
        Try
            action()
        Finally
            Console.SetOut(saved)
        End Try
        Return sw.ToString()
    End Function

End Module
