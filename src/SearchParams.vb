''' <summary>
''' Holds the search's tunable switches and numeric parameters as public module fields with built-in
''' defaults. It also has two helpers that turn a depth into a razoring margin or a
''' singular-verification depth. LoadEnv lets every parameter except the RazorMargins elements be
''' overridden from an M3_-prefixed environment variable, and a missing, unparsable or below-minimum
''' value keeps the current setting. LoadEnv reads indices 0, 1 and 4 of TunedValues.MaterialMg, so
''' that array must hold at least five entries before it is called. Calling LoadEnv again re-applies
''' the environment on top of whatever values are current.
''' </summary>
Public Module SearchParams

    Public AspirationEnabled As Boolean = True
    Public ProbCutEnabled As Boolean = True
    Public NullMoveEnabled As Boolean = True
    Public RfpEnabled As Boolean = True
    Public FutilityEnabled As Boolean = True
    Public LmpEnabled As Boolean = True
    Public LmrEnabled As Boolean = True
    Public HistoryEnabled As Boolean = True
    Public FollowUpHistoryEnabled As Boolean = True

    Public AspirationStartDepth As Integer = 4
    Public AspirationWindowBase As Integer = 25
    ''' <summary>
    ''' Computed once from the default AspirationWindowBase when the module initialises, so it
    ''' starts at 50. Overriding only the base from the environment leaves it unchanged;
    ''' M3_ASPIRATION_WINDOW_STEP sets it separately.
    ''' </summary>
    Public AspirationWindowStep As Integer = AspirationWindowBase * 2
    Public MateStopMargin As Integer = 20
    Public AspirationMaxRetries As Integer = 3
    Public AspirationMarginGrowthPct As Integer = 150

    Public RfpMaxDepth As Integer = 5
    Public RfpMarginPerDepth As Integer = 100
    Public ImprovingEnabled As Boolean = True
    Public RfpImprovingBonus As Integer = 35
    Public LmpImprovingDiv As Integer = 1
    Public LmrImprovingBonus As Integer = 0
    Public FutilityImprovingBonus As Integer = 0

    Public RazoringEnabled As Boolean = True
    ''' <summary>
    ''' ReadOnly fixes only the array reference, not its elements, and LoadEnv has no variable for
    ''' these margins.
    ''' </summary>
    Public ReadOnly RazorMargins As Integer() = {250, 450, 550}
    ''' <summary>
    ''' Starts at 3, the length of RazorMargins, but LoadEnv can raise it above that, and
    ''' RazorMargin then keeps returning the last margin for the extra depths.
    ''' </summary>
    Public RazorMaxDepth As Integer = RazorMargins.Length
    Public NullMoveMinDepth As Integer = 2
    Public NullMoveR As Integer = 3
    Public NullMoveDepthDiv As Integer = 6
    Public NullMoveCap As Integer = 6
    Public IidMinDepth As Integer = 4
    Public IidDepthDiv As Integer = 2
    Public ProbCutMinDepth As Integer = 5
    Public ProbCutMargin As Integer = 200
    Public ProbCutReduction As Integer = 4
    Public ProbCutMaxTests As Integer = 3
    Public ProbCutSeeEnabled As Boolean = True
    Public ProbCutSeeThreshold As Integer = 0
    Public SeePruneMaxDepth As Integer = 8
    Public SeePrunePawns As Double = 1.0
    Public LmpMaxDepth As Integer = 6
    Public LmpBase As Integer = 3
    Public FutilityMaxDepth As Integer = 5
    Public FutilityMarginPerDepth As Integer = 175

    Public CheckExtMinDepth As Integer = 3
    Public MaxCheckExtensions As Integer = 1

    Public SingularEnabled As Boolean = True
    Public SingularMinDepth As Integer = 8
    Public SingularTtDepthMargin As Integer = 3
    Public SingularMarginPerDepth As Integer = 2
    Public SingularVerifyDepthDiv As Integer = 2
    Public SingularMaxExtensions As Integer = 1
    Public SingularDoubleExtMinDepth As Integer = 0
    Public SingularDoubleExtMargin As Integer = 100
    Public SingularVerifyBudgetPct As Integer = 10

    Public LmrMinDepth As Integer = 3
    Public LmrCutStartMove As Integer = 2
    Public LmrPvStartMove As Integer = 4
    Public LmrFormulaBase As Double = 0.6
    Public LmrDiv As Double = 2.0
    Public LmrCap As Integer = 5
    Public LmrHistThreshold As Integer = 4096
    Public LmrMinReduction As Integer = 1
    Public LmrCutNodeBonus As Integer = 1

    Public PvsNullReverify As Boolean = True

    Public HistoryBonusCap As Integer = 400
    Public HistoryGravity As Integer = 16384
    Public CaptureHistEnabled As Boolean = True

    Public CaptureHistWeight As Integer = 1
    Public CaptureHistClamp As Integer = 550
    Public TimeCheckNodes As Integer = 1023
    Public QsTimeCheckNodes As Integer = 2047
    Public DeltaMargin As Integer = 200
    Public QsSeeThreshold As Integer = 0
    Public QsTtEnabled As Boolean = True
    Public LazyEvalEnabled As Boolean = False
    Public LazyEvalMargin As Integer = 150
    Public TmNextIterPct As Integer = 0
    Public TmMoveOverhead As Integer = 20
    Public TmIncDiv As Integer = 2
    Public TmMovesToGoDiv As Integer = 1
    Public TmTimeDiv As Integer = 40
    Public TmMaxTimeDiv As Integer = 3
    Public TmMinTime As Integer = 10
    Public TmSafetyReservePct As Integer = 5
    Public TmHardCapDiv As Integer = 2
    Public TmMateMinDepth As Integer = 8
    Public TmMateFactor As Integer = 2
    Public TmMateOffset As Integer = 4

    ''' <summary>
    ''' Maps depth 1 to the first margin and clamps below to the first and above to the last: depth
    ''' 2 gives 450, depth 0 gives 250 and depth 7 gives 550.
    ''' </summary>
    Public Function RazorMargin(ByVal depth As Integer) As Integer
        Dim idx As Integer = depth - 1
        If idx < 0 Then Return RazorMargins(0)
        If idx >= RazorMargins.Length Then idx = RazorMargins.Length - 1
        RazorMargin = RazorMargins(idx)
    End Function

    ''' <summary>
    ''' Integer-divides one less than depth by SingularVerifyDepthDiv and never returns less than 1.
    ''' Depth 8 with divisor 2 gives 7 \ 2 = 3, while depth 2 gives 0, which is raised to 1.
    ''' </summary>
    Public Function SingularVerifyDepth(ByVal depth As Integer) As Integer
        Dim div As Integer = SingularVerifyDepthDiv
        ' LoadEnv already rejects divisors below 1, but the field is public, and this guard keeps
        ' a zero from reaching the division.
        If div < 1 Then div = 1
        Dim r As Integer = (depth - 1) \ div
        If r < 1 Then r = 1
        SingularVerifyDepth = r
    End Function

    ''' <summary>
    ''' Each variable is read independently, so a bad or absent one affects only its own field. The
    ''' number passed to ReadInt or ReadDouble is the smallest accepted value, and anything lower is
    ''' ignored rather than clamped.
    ''' </summary>
    Public Sub LoadEnv()
        ReadBool("M3_ASPIRATION_ENABLED", AspirationEnabled)
        ReadBool("M3_PROBCUT_ENABLED", ProbCutEnabled)
        ReadBool("M3_NM_ENABLED", NullMoveEnabled)
        ReadBool("M3_RFP_ENABLED", RfpEnabled)
        ReadBool("M3_FUTILITY_ENABLED", FutilityEnabled)
        ReadBool("M3_LMP_ENABLED", LmpEnabled)
        ReadBool("M3_LMR_ENABLED", LmrEnabled)
        ReadBool("M3_HISTORY_ENABLED", HistoryEnabled)
        ReadBool("M3_FOLLOWUP_HISTORY_ENABLED", FollowUpHistoryEnabled)
        ReadInt("M3_ASPIRATION_START_DEPTH", AspirationStartDepth, 1)
        ReadInt("M3_ASPIRATION_WINDOW_BASE", AspirationWindowBase, 1)
        ReadInt("M3_ASPIRATION_WINDOW_STEP", AspirationWindowStep, 1)
        ReadInt("M3_ASPIRATION_MAX_RETRIES", AspirationMaxRetries, 0)
        ReadInt("M3_ASPIRATION_MARGIN_GROWTH_PCT", AspirationMarginGrowthPct, 100)
        ReadInt("M3_MATE_STOP_MARGIN", MateStopMargin, 0)
        ReadInt("M3_RFP_MAX_DEPTH", RfpMaxDepth, 1)
        ReadInt("M3_RFP_MARGIN_PER_DEPTH", RfpMarginPerDepth, 0)
        ReadBool("M3_IMPROVING_ENABLED", ImprovingEnabled)
        ReadInt("M3_RFP_IMPROVING_BONUS", RfpImprovingBonus, 0)
        ReadInt("M3_LMP_IMPROVING_DIV", LmpImprovingDiv, 1)
        ReadInt("M3_LMR_IMPROVING_BONUS", LmrImprovingBonus, 0)
        ReadInt("M3_FUTILITY_IMPROVING_BONUS", FutilityImprovingBonus, 0)
        ReadBool("M3_RAZORING_ENABLED", RazoringEnabled)
        ReadInt("M3_RAZOR_MAX_DEPTH", RazorMaxDepth, 1)
        ReadInt("M3_NM_MIN_DEPTH", NullMoveMinDepth, 1)
        ReadInt("M3_NM_R", NullMoveR, 1)
        ReadInt("M3_NM_DEPTH_DIV", NullMoveDepthDiv, 1)
        ReadInt("M3_NM_CAP", NullMoveCap, 1)
        ReadInt("M3_IID_MIN_DEPTH", IidMinDepth, 1)
        ' This divisor must be at least 2, while the other divisors read here accept 1.
        ReadInt("M3_IID_DEPTH_DIV", IidDepthDiv, 2)
        ReadInt("M3_PROBCUT_MIN_DEPTH", ProbCutMinDepth, 1)
        ReadInt("M3_PROBCUT_MARGIN", ProbCutMargin, 0)
        ReadInt("M3_PROBCUT_REDUCTION", ProbCutReduction, 1)
        ReadInt("M3_PROBCUT_MAX_TESTS", ProbCutMaxTests, 1)
        ReadBool("M3_PROBCUT_SEE_ENABLED", ProbCutSeeEnabled)
        ' A floor of -32000 lets this threshold and M3_QS_SEE_THRESHOLD go negative; they are the
        ' only integer settings here that accept values below zero.
        ReadInt("M3_PROBCUT_SEE_THRESHOLD", ProbCutSeeThreshold, -32000)
        ReadInt("M3_SEE_PRUNE_MAX_DEPTH", SeePruneMaxDepth, 1)
        ReadDouble("M3_SEE_PRUNE_PAWNS", SeePrunePawns, 0.1)
        ReadInt("M3_LMP_MAX_DEPTH", LmpMaxDepth, 1)
        ReadInt("M3_LMP_BASE", LmpBase, 0)
        ReadInt("M3_FUTILITY_MAX_DEPTH", FutilityMaxDepth, 1)
        ReadInt("M3_FUTILITY_MARGIN_PER_DEPTH", FutilityMarginPerDepth, 0)
        ReadInt("M3_CHECKEXT_MIN_DEPTH", CheckExtMinDepth, 1)
        ReadInt("M3_MAX_CHECK_EXT", MaxCheckExtensions, 0)
        ReadBool("M3_SINGULAR_ENABLED", SingularEnabled)
        ReadInt("M3_SINGULAR_MIN_DEPTH", SingularMinDepth, 1)
        ReadInt("M3_SINGULAR_TT_DEPTH_MARGIN", SingularTtDepthMargin, 0)
        ReadInt("M3_SINGULAR_MARGIN", SingularMarginPerDepth, 0)
        ReadInt("M3_SINGULAR_VERIFY_DEPTH_DIV", SingularVerifyDepthDiv, 1)
        ReadInt("M3_SINGULAR_MAX_EXT", SingularMaxExtensions, 0)
        ReadInt("M3_SINGULAR_DOUBLE_EXT_MIN_DEPTH", SingularDoubleExtMinDepth, 0)
        ReadInt("M3_SINGULAR_DOUBLE_EXT_MARGIN", SingularDoubleExtMargin, 0)
        ReadInt("M3_SINGULAR_VERIFY_BUDGET_PCT", SingularVerifyBudgetPct, 0)
        ReadInt("M3_LMR_MIN_DEPTH", LmrMinDepth, 1)
        ReadInt("M3_LMR_CUT_START", LmrCutStartMove, 1)
        ReadInt("M3_LMR_PV_START", LmrPvStartMove, 1)
        ReadDouble("M3_LMR_FORMULA_BASE", LmrFormulaBase, 0.0)
        ReadDouble("M3_LMR_DIV", LmrDiv, 0.1)
        ReadInt("M3_LMR_CAP", LmrCap, 1)
        ReadInt("M3_LMR_HIST_THRESHOLD", LmrHistThreshold, 0)
        ReadInt("M3_LMR_MIN_REDUCTION", LmrMinReduction, 0)
        ReadInt("M3_LMR_CUTNODE_BONUS", LmrCutNodeBonus, 0)
        ReadBool("M3_PVS_NULL_REVERIFY", PvsNullReverify)
        ReadInt("M3_HISTORY_BONUS_CAP", HistoryBonusCap, 1)
        ReadInt("M3_HISTORY_GRAVITY", HistoryGravity, 1)
        ReadBool("M3_CAPHIST_ENABLED", CaptureHistEnabled)
        ReadInt("M3_CAPHIST_WEIGHT", CaptureHistWeight, 0)
        ReadInt("M3_CAPHIST_CLAMP", CaptureHistClamp, 0)
        ' Runs right after the clamp is read, so an environment value is capped too. It runs on
        ' every LoadEnv call even when no variable is set, so it can also lower the default 550.
        EnforceCaptureHistClampBound()
        ReadInt("M3_TIME_CHECK_NODES", TimeCheckNodes, 1)
        ReadInt("M3_QS_TIME_CHECK_NODES", QsTimeCheckNodes, 1)
        ReadInt("M3_DELTA", DeltaMargin, 0)
        ReadInt("M3_QS_SEE_THRESHOLD", QsSeeThreshold, -32000)
        ReadBool("M3_QS_TT_ENABLED", QsTtEnabled)
        ReadBool("M3_LAZY_ENABLED", LazyEvalEnabled)
        ReadInt("M3_LAZY_MARGIN", LazyEvalMargin, 0)
        ReadInt("M3_TM_NEXT_ITER_PCT", TmNextIterPct, 0)
        ReadInt("M3_TM_MOVE_OVERHEAD", TmMoveOverhead, 0)
        ReadInt("M3_TM_INC_DIV", TmIncDiv, 1)
        ReadInt("M3_TM_MOVESTOGO_DIV", TmMovesToGoDiv, 1)
        ReadInt("M3_TM_TIME_DIV", TmTimeDiv, 1)
        ReadInt("M3_TM_MAX_TIME_DIV", TmMaxTimeDiv, 1)
        ReadInt("M3_TM_MIN_TIME", TmMinTime, 0)
        ReadInt("M3_TM_SAFETY_RESERVE_PCT", TmSafetyReservePct, 0)
        ReadInt("M3_TM_HARD_CAP_DIV", TmHardCapDiv, 1)
        ReadInt("M3_TM_MATE_MIN_DEPTH", TmMateMinDepth, 1)
        ReadInt("M3_TM_MATE_FACTOR", TmMateFactor, 1)
        ReadInt("M3_TM_MATE_OFFSET", TmMateOffset, 0)
    End Sub

    ''' <summary>
    ''' Int32.TryParse returns False for an unset variable or non-numeric text, and a parsed value
    ''' below min is dropped, so field is written only on success.
    ''' </summary>
    Private Sub ReadInt(ByVal name As String, ByRef field As Integer, ByVal min As Integer)
        Dim s As String = Environment.GetEnvironmentVariable(name)
        Dim n As Integer = 0
        If Int32.TryParse(s, n) AndAlso n >= min Then field = n
    End Sub

    ''' <summary>
    ''' Only ever lowers CaptureHistClamp, to ((MaterialMg(1) - MaterialMg(0)) * 16 - MaterialMg(4))
    ''' \ 2. For example, if index 1 exceeded index 0 by 10 and index 4 held 40, the cap would be
    ''' (160 - 40) \ 2 = 60, and a clamp of 550 would drop to 60.
    ''' </summary>
    Private Sub EnforceCaptureHistClampBound()
        Dim lowValue As Integer = TunedValues.MaterialMg(0)
        Dim highValue As Integer = TunedValues.MaterialMg(1)
        Dim reserve As Integer = TunedValues.MaterialMg(4)
        Dim maxClamp As Integer = ((highValue - lowValue) * 16 - reserve) \ 2
        ' A negative result is raised to 0, so this step never pushes the clamp below zero.
        If maxClamp < 0 Then maxClamp = 0
        If CaptureHistClamp > maxClamp Then CaptureHistClamp = maxClamp
    End Sub

    ''' <summary>
    ''' Matching is case-insensitive after trimming, so " ON " sets True. An unset variable or any
    ''' unlisted word leaves field unchanged.
    ''' </summary>
    Private Sub ReadBool(ByVal name As String, ByRef field As Boolean)
        Dim s As String = Environment.GetEnvironmentVariable(name)
        If s Is Nothing Then Return
        Select Case s.Trim().ToLowerInvariant()
            Case "0", "false", "off", "no" : field = False
            Case "1", "true", "on", "yes" : field = True
        End Select
    End Sub

    ''' <summary>
    ''' Parses with the invariant culture, so a period is the decimal separator whatever the
    ''' machine's locale. On failure, or for a value below min, field keeps its value.
    ''' </summary>
    Private Sub ReadDouble(ByVal name As String, ByRef field As Double, ByVal min As Double)
        Dim s As String = Environment.GetEnvironmentVariable(name)
        Dim n As Double = 0.0
        If Double.TryParse(s, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, n) AndAlso n >= min Then field = n
    End Sub

End Module
