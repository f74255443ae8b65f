''' <summary>
''' The one-shot commands, started as program.vb starts them.
''' </summary>
Public Class CommandLineTests

    <Fact>
    Public Sub PerftJoinsTheFenArgumentsAndCountsCastlingEnPassantAndPromotions()
        ' Splitting on spaces hands Main the FEN as several arguments, so this passes only if
        ' everything after the depth is rejoined into one FEN before the depth-3 total of 9467 is
        ' counted.
        Dim args As String() = ("perft 3 r3k2r/Pppp1ppp/1b3nbN/nP6/BBP1P3/q4N2/Pp1P2PP/R2Q1RK1 w kq - 0 1").Split(" "c)
        Dim output As String = Capture(Sub() Program.Main(args))
        Assert.Contains("Total: 9467", output)
    End Sub

    <Fact>
    Public Sub MoveTestPassesEveryCheck()
        Dim failures As Integer = -1
        ' Starting at -1 rather than 0 means the check below cannot pass unless the lambda really
        ' stores what Run returns.
        Dim output As String = Capture(Sub() failures = MoveOrderTest.Run())
        Assert.Equal(0, failures)
        Assert.Contains("all passed", output)
    End Sub

    ''' <summary>
    ''' Node counts, scores and best moves without the timings, which differ from run to run.
    ''' </summary>
    Private Shared Function BenchResult(depth As Integer) As String
        Dim output As String = Capture(Sub() Bench.Run(depth))
        ' Dropping each " nps N" and " time N" leaves only node counts, scores and moves, which
        ' can then be compared as plain strings.
        Return Text.RegularExpressions.Regex.Replace(output, " (nps|time) \d+", "")
    End Function

    <Fact>
    Public Sub BenchIsTheSameOnEveryRun()
        Dim first As String = BenchResult(4)
        Assert.Contains("info string bench 14/14 nodes ", first)
        Assert.Matches("bench total nodes \d+ signature 0x[0-9A-F]{16}", first)
        ' A second run at the same depth in the same process must print exactly the same text as
        ' the first.
        Assert.Equal(first, BenchResult(4))
    End Sub

    <Fact>
    Public Sub TuneSearchRepeatsItsSeedAndRefusesABadOne()
        Dim dir As String = IO.Directory.CreateTempSubdirectory().FullName
        Try
            Dim first As String = IO.Path.Combine(dir, "a.bat")
            Dim second As String = IO.Path.Combine(dir, "b.bat")
            Capture(Sub() TuneSearch.RunCommand({"tunesearch", first, "7"}))
            ' The same seed, 7, written to two files must give byte-for-byte equal scripts.
            Capture(Sub() TuneSearch.RunCommand({"tunesearch", second, "7"}))
            Dim text As String = IO.File.ReadAllText(first)
            Assert.Equal(text, IO.File.ReadAllText(second))
            Assert.Matches("set ""M3_NM_R=\d""", text)
            ' %~dp0 is the batch file's own folder and %* passes on its arguments, so the script
            ' starts the engine beside it with the tuned variables set.
            Assert.EndsWith("""%~dp0Musashi.exe"" %*" & vbCrLf, text)

            Dim bad As String = IO.Path.Combine(dir, "c.bat")
            Capture(Sub() TuneSearch.RunCommand({"tunesearch", bad, "abc"}))
            ' A seed that is not a number must leave no file behind.
            Assert.False(IO.File.Exists(bad))
        Finally
            ' Deleted recursively in Finally so the temporary folder goes even when an assertion
            ' fails.
            IO.Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub LoadEnvTakesValidOverridesAndIgnoresTheRest()
        ' SearchParams is module state shared by every test, so the value is saved here and put
        ' back in Finally.
        Dim saved As Integer = SearchParams.NullMoveR
        Try
            Environment.SetEnvironmentVariable("M3_NM_R", "1")
            SearchParams.LoadEnv()
            Assert.Equal(1, SearchParams.NullMoveR)
            ' Below the minimum of 1, then not a number: both leave the value as it is.
            Environment.SetEnvironmentVariable("M3_NM_R", "0")
            SearchParams.LoadEnv()
            Assert.Equal(1, SearchParams.NullMoveR)
            Environment.SetEnvironmentVariable("M3_NM_R", "two")
            SearchParams.LoadEnv()
            Assert.Equal(1, SearchParams.NullMoveR)
        Finally
            Environment.SetEnvironmentVariable("M3_NM_R", Nothing)
            ' Clearing the variable does not undo what LoadEnv already applied, so the saved value
            ' is restored as well.
            SearchParams.NullMoveR = saved
        End Try
    End Sub

End Class
