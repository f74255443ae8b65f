''' <summary>
''' Chooses a run mode from the first command-line argument, compared case-insensitively, and
''' otherwise starts the interactive engine. The tunesearch mode is handed off before search
''' parameters are loaded and modules are initialized; every later mode runs after both. Each mode
''' returns as soon as its own work is done.
''' </summary>
Module Program
    Public versione As String = "2.0"
    Public autore As String = "Luca Bianchi"

    Sub Main(args As String())
        If args.Length >= 1 AndAlso args(0).ToLowerInvariant() = "tunesearch" Then
            TuneSearch.RunCommand(args)
            Return
        End If

        SearchParams.LoadEnv()
        Init.All()

        ' A bare "perft" with no depth fails this check and, matching nothing later, falls through
        ' to the engine.
        If args.Length >= 2 AndAlso args(0).ToLowerInvariant() = "perft" Then
            Dim depth As Integer = 0
            ' A non-numeric depth leaves depth at 0, because TryParse writes 0 on failure.
            Integer.TryParse(args(1), depth)

            Dim p As New Position()
            If args.Length >= 3 Then
                ' Arguments from the third on are rejoined with spaces, rebuilding a FEN that the
                ' shell split into separate words.
                p.SetFen(String.Join(" ", args, 2, args.Length - 2))
            Else
                p.SetStartPosition()
            End If

            MoveGen.PerftDivide(p, depth)
            Return
        End If

        If args.Length >= 1 AndAlso args(0).ToLowerInvariant() = "kpk" Then
            Dim p As New Position()
            If args.Length >= 2 Then
                p.SetFen(String.Join(" ", args, 1, args.Length - 1))
            Else
                p.SetStartPosition()
            End If

            Console.WriteLine("kpk: " & KpkBitbase.Describe(p))
            Return
        End If

        If args.Length >= 2 AndAlso args(0).ToLowerInvariant() = "kpkdump" Then
            KpkBitbase.DumpToFile(args(1))
            Console.WriteLine("kpk bitbase written to " & args(1))
            Return
        End If

        If args.Length >= 1 AndAlso args(0).ToLowerInvariant() = "bench" Then
            Dim depth As Integer = 0
            If args.Length >= 2 Then
                ' A missing or invalid depth is passed on as 0.
                Integer.TryParse(args(1), depth)
            End If
            Bench.Run(depth)
            Return
        End If

        If args.Length >= 1 AndAlso args(0).ToLowerInvariant() = "movetest" Then
            Dim failures As Integer = MoveOrderTest.Run()
            ' A nonzero exit code reports failed move-order checks to the caller.
            If failures > 0 Then Environment.Exit(1)
            Return
        End If

        Dim eng As New Engine()
        eng.Run()
    End Sub
End Module
