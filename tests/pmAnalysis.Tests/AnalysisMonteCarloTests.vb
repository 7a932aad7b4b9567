''' <summary>
''' Checks AnalysisMonteCarlo from end to end. SetTrialData loads returns laid out as X(series,
''' observation) from index 1. Simulate draws trials by Monte Carlo or by bootstrap with or without
''' replacement. SampleValue, the Simulated statistics, Percentile and Frequency then read the
''' historical path and the simulated distribution. Most tests build a one-series simulator with
''' Loaded, choose SimulationMethod and CompoundingMethod, run Simulate and compare the results with
''' values worked by hand. Calls go load, simulate, read: before a run the readers give
''' MISSING_DATA, and loading again drops the earlier run.
''' </summary>
Public Class AnalysisMonteCarloTests
    Private ReadOnly s As String = ""

    <Fact>
    Sub SetTrialDataLoadsTheSeriesAndReportsProgress()
        Dim mc As New AnalysisMonteCarlo
        Dim progress As New List(Of Integer)
        AddHandler mc.SimulationStatus, Sub(pct) progress.Add(pct)
        ' Row 0 and column 0 are padding. In each period the two series sum to 0.03, so the
        ' expected net profit of 0.09 is a plain sum, where compounding would give 1.03^3 - 1 ≈
        ' 0.0927.
        Dim X(,) As Double = {{0, 0, 0, 0}, {0, 0.01, 0.03, -0.01}, {0, 0.02, 0, 0.04}}

        ' SetTrialData answers False after a successful load, and its status events arrive during
        ' the call, before it returns.
        Assert.False(mc.SetTrialData(X, 2, 3))

        Assert.Equal({51, 90, 100}, progress)
        Assert.Equal(3, mc.SampleSize)
        Assert.Equal(0.09, mc.SampleValue(SimValue.NETPRFT), 10)
    End Sub

    <Fact>
    Sub MonteCarloDrawsFromTheSampleMeanAndDeviation()
        ' Eight returns alternating 0.01 and 0.03 have mean 0.02 and squared deviations summing to
        ' 8 × 0.0001, which gives the n - 1 sample deviation ≈ 0.0107 worked below.
        Dim mc = Loaded(0.01, 0.03, 0.01, 0.03, 0.01, 0.03, 0.01, 0.03)
        mc.SimulationMethod = SimMethod.MONTECARLO

        mc.Simulate({SimValue.AVGRETURN}, 2000, 25)

        Dim sampleDeviation = Math.Sqrt(0.0001 * 8 / 7)
        ' Averages of 25 normal draws deviate by about 0.0107 / 5 ≈ 0.00214, so the mean of 2000
        ' such averages wanders by about 0.00005; the ±0.0005 window is about ten of those.
        Assert.InRange(mc.SimulatedMean(SimValue.AVGRETURN), 0.0195, 0.0205)
        ' Averaging 25 draws shrinks the deviation by sqrt(25) = 5, so this ratio should sit near
        ' 1.
        Assert.InRange(mc.SimulatedStdDev(SimValue.AVGRETURN) / (sampleDeviation / 5), 0.9, 1.1)
        ' Each trial draws afresh: 100 one-point trials give 100 different values.
        mc.Simulate({SimValue.AVGRETURN}, 100, 1)
        ' A bootstrap of this sample could give only 0.01 or 0.03 for one-point trials. 100
        ' distinct readings at levels 1 to 100 show that each Monte Carlo trial takes a fresh
        ' normal draw and that each whole level reads its own sorted result.
        Assert.Equal(100, Enumerable.Range(1, 100).Select(Function(level) mc.Percentile(CDbl(level), SimValue.AVGRETURN)).Distinct().Count())
    End Sub

    <Fact>
    Sub MonteCarloWithSeveralSeriesKeepsTheirMeansAndCovariance()
        Dim rnd As New Random(3)
        Dim X(2, 200) As Double
        Dim sums(199) As Double
        For k = 1 To 200
            ' common moves both series together, which makes their covariance positive and the
            ' variance of their sum larger than var1 + var2.
            Dim common = rnd.NextDouble() - 0.5
            X(1, k) = 0.01 + 0.02 * common + 0.01 * (rnd.NextDouble() - 0.5)
            X(2, k) = 0.02 + 0.03 * common + 0.02 * (rnd.NextDouble() - 0.5)
            sums(k - 1) = X(1, k) + X(2, k)
        Next
        ' var1 + var2 + 2 cov12 is the variance of the summed series.
        Dim variance = sums.Sum(Function(v) (v - sums.Average()) ^ 2) / 199
        Dim mc As New AnalysisMonteCarlo
        mc.CompoundingMethod = ARITHMETIC
        mc.SimulationMethod = SimMethod.MONTECARLO
        mc.SetTrialData(X, 2, 50)

        mc.Simulate({SimValue.AVGRETURN, SimValue.NETPRFT}, 2000, 100)

        ' The draws must keep each series' mean, so the simulated average return lands within
        ' 0.001 of the historical one.
        Assert.Equal(mc.SampleValue(SimValue.AVGRETURN), mc.SimulatedMean(SimValue.AVGRETURN), 0.001)
        ' A trial's net profit adds 100 period returns, which gives 100 times the one-period
        ' variance. If the series were drawn independently, the ratio would fall near sqrt(0.0018
        ' / 0.003) ≈ 0.77, so it stays above 0.9 only when the covariance is kept.
        Assert.InRange(mc.SimulatedStdDev(SimValue.NETPRFT) / Math.Sqrt(100 * variance), 0.9, 1.1)
    End Sub

    <Fact>
    Sub BootstrapWithReplacementRepeatsObservations()
        Dim mc = Loaded(-1, 1)
        mc.SimulationMethod = SimMethod.BOOTSTRAPWITHREPLACEMENT

        ' NETPRFT reaches -3 or 3 only when all three draws match, a 1 in 8 chance for each end in
        ' every trial; 400 trials miss an end with odds of about (7/8)^400.
        mc.Simulate({SimValue.NETPRFT}, 400, 3)

        Assert.Equal(-3, mc.SimulatedMin(SimValue.NETPRFT))
        Assert.Equal(3, mc.SimulatedMax(SimValue.NETPRFT))
    End Sub

    <Fact>
    Sub BootstrapWithoutReplacementUsesEachObservationOnce()
        Dim mc = Loaded(0.01, 0.02, 0.03, 0.04)
        mc.SimulationMethod = SimMethod.BOOTSTRAPWITHOUTREPLACEMENT

        ' Four draws without replacement from four returns are only a reordering, and summing
        ' ignores order, so every trial nets exactly 0.1.
        mc.Simulate({SimValue.NETPRFT}, 100, 4)

        Assert.Equal(0.1, mc.SimulatedMin(SimValue.NETPRFT), 10)
        Assert.Equal(0.1, mc.SimulatedMax(SimValue.NETPRFT), 10)
    End Sub

    <Fact>
    Sub OutcomeStatisticsOfTheHistoricalPath()
        Dim mc = Loaded(0.1, -0.05, -0.1, 0.2)
        mc.CompoundingMethod = GEOMETRIC

        ' Equity runs 1.1, 1.045, 0.9405, 1.1286, giving a net of 0.1286. The plain returns
        ' average 0.15 / 4 = 0.0375, and the fall from the 1.1 peak is 0.1595 / 1.1 = 0.145. The
        ' run -0.05, -0.1 counts 2 losers, and a new high comes 3 periods after the peak.
        Assert.Equal(0.1286, mc.SampleValue(SimValue.NETPRFT), 10)
        Assert.Equal(0.0375, mc.SampleValue(SimValue.AVGRETURN), 10)
        Assert.Equal(0.145, mc.SampleValue(SimValue.MAXDD), 10)
        Assert.Equal(2, mc.SampleValue(SimValue.NUMBEROF))
        Assert.Equal(3, mc.SampleValue(SimValue.BETWEENPEAKS))
    End Sub

    <Fact>
    Sub OutcomeRulesForCompoundingDrawdownLosersAndPeaks()
        ' Equity peaks after the first period, a zero return splits the losers, and the path ends
        ' under water.
        Dim mc = Loaded(0.2, -0.2, 0, -0.1, -0.1)
        mc.CompoundingMethod = GEOMETRIC
        ' Equity runs 1.2, 0.96, 0.96, 0.864, 0.7776, giving a net of -0.2224 and a drawdown of
        ' 0.4224 / 1.2 = 0.352 off the first peak.
        Assert.Equal(-0.2224, mc.SampleValue(SimValue.NETPRFT), 10)
        Assert.Equal(0.352, mc.SampleValue(SimValue.MAXDD), 10)
        ' The zero return ends the first run of one loser, which leaves -0.1, -0.1 as the longest
        ' run, of 2.
        Assert.Equal(2, mc.SampleValue(SimValue.NUMBEROF))
        ' No new high follows the peak at period 1, so the four periods to the end of the path
        ' count as the gap.
        Assert.Equal(4, mc.SampleValue(SimValue.BETWEENPEAKS))

        mc.CompoundingMethod = ARITHMETIC
        ' Added up, the returns reach 0.2 and then fall to -0.2. Both the net and the drop of 0.4
        ' are plain return units, with no division by the peak.
        Assert.Equal(-0.2, mc.SampleValue(SimValue.NETPRFT), 10)
        Assert.Equal(0.4, mc.SampleValue(SimValue.MAXDD), 10)
    End Sub

    <Fact>
    Sub TheSimulatedDistributionCanBeRead()
        Dim mc = Loaded(0, 1)
        mc.SimulationMethod = SimMethod.BOOTSTRAPWITHREPLACEMENT
        ' Before any Simulate, the readers answer MISSING_DATA instead of a statistic.
        Assert.Equal(MISSING_DATA, mc.SimulatedMean(SimValue.AVGRETURN))

        mc.Simulate({SimValue.AVGRETURN}, 100, 1)

        ' Frequency counts the results at or below the level. One-point trials from {0, 1} give
        ' only 0 or 1, so the count at 0.5 is the number of zeros.
        Dim ones = 100 - mc.Frequency(SimValue.AVGRETURN, 0.5, s)
        ' Level 0 gives the same count, which shows that ties with the level are included.
        Assert.Equal(100 - ones, mc.Frequency(SimValue.AVGRETURN, 0, s))
        Assert.Equal(ones / 100, mc.SimulatedMean(SimValue.AVGRETURN), 10)
        ' With 100 results the median averages the 50th and 51st sorted values, so it is 0.5 only
        ' when exactly 50 trials drew a one.
        Assert.Equal(If(ones > 50, 1, If(ones = 50, 0.5, 0)), mc.SimulatedMedian(SimValue.AVGRETURN))
        ' For 0/1 results, the squared deviations from the mean ones / 100 sum to ones × (100 -
        ' ones) / 100, and that sum is divided by n - 1 = 99.
        Assert.Equal(Math.Sqrt(ones * (100 - ones) / 100 / 99), mc.SimulatedStdDev(SimValue.AVGRETURN), 10)
        Assert.Equal(0, mc.SimulatedMin(SimValue.AVGRETURN))
        Assert.Equal(1, mc.SimulatedMax(SimValue.AVGRETURN))
        ' TrialSize and TrialIterations report the arguments of the last Simulate.
        Assert.Equal(1, mc.TrialSize)
        Assert.Equal(100, mc.TrialIterations)
    End Sub

    <Fact>
    Sub PercentileAndFrequencyRules()
        Dim mc = Loaded(0, 1)
        mc.SimulationMethod = SimMethod.BOOTSTRAPWITHREPLACEMENT
        mc.Simulate({SimValue.AVGRETURN}, 100, 1)
        Dim probability As Object = 0.0
        ' The sorted results are the zeros, then the ones.
        Dim zeros = mc.Frequency(SimValue.AVGRETURN, 0.5, s, probability)
        Assert.Equal(1 - zeros / 100, probability)
        ' A level below every result counts 0, and a level at the largest result counts all 100.
        Assert.Equal(0, mc.Frequency(SimValue.AVGRETURN, -1, s))
        Assert.Equal(100, mc.Frequency(SimValue.AVGRETURN, 1, s))

        ' Level 100 - zeros reads the first one; half a level more lies halfway to the last zero.
        Assert.Equal(1, mc.Percentile(100 - zeros, SimValue.AVGRETURN))
        Assert.Equal(0.5, mc.Percentile(100.5 - zeros, SimValue.AVGRETURN), 10)
        ' Higher levels walk down the sorted results: with 40 zeros, levels 60, 60.5 and 61 give
        ' 1, 0.5 and 0.
        Assert.Equal(0, mc.Percentile(101 - zeros, SimValue.AVGRETURN))

        ' Loading again drops the earlier run, so the Double reader returns MISSING_DATA and the
        ' count returns MISSING_DATAI.
        mc.SetTrialData({{0, 0, 0}, {0, 0, 1}}, 1, 1)
        Assert.Equal(MISSING_DATA, mc.Percentile(50, SimValue.AVGRETURN))
        Assert.Equal(MISSING_DATAI, mc.Frequency(SimValue.AVGRETURN, 0.5, s))
    End Sub

    <Fact>
    Sub SimulationReportsProgressAndLogsErrors()
        Dim mc = Loaded(0.01, -0.01)
        mc.SimulationMethod = SimMethod.BOOTSTRAPWITHREPLACEMENT
        Dim progress As New List(Of Integer)
        AddHandler mc.SimulationStatus, Sub(pct) progress.Add(pct)

        ' Simulate also answers False on a completed run, and these 300 iterations raise three
        ' status events, the last at 100.
        Assert.False(mc.Simulate({SimValue.NETPRFT}, 300, 5))
        Assert.Equal({33, 67, 100}, progress)

        ' Failures are logged to MonteCarloDebug.LOG under the profile's Local Data folder. The
        ' folder is removed only when this test created it, so an existing log stays.
        Dim folder = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Local Data")
        Dim created = Not IO.Directory.Exists(folder)
        IO.Directory.CreateDirectory(folder)
        Try
            ' Casting 9 to SimMethod gives a method that the run rejects. The logged line holds
            ' "Simulate ERROR " and the message of the exception, which still reaches the caller.
            mc.SimulationMethod = CType(9, SimMethod)
            Dim ex = Assert.ThrowsAny(Of Exception)(Function() mc.Simulate({SimValue.NETPRFT}, 10, 5))
            Assert.Contains("Simulate ERROR " & ex.Message, IO.File.ReadAllText(IO.Path.Combine(folder, "MonteCarloDebug.LOG")))
        Finally
            If created Then IO.Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Sub BadRunsThrowAndAStoppedRunEndsEarly()
        Dim mc As New AnalysisMonteCarlo
        mc.SimulationMethod = SimMethod.BOOTSTRAPWITHREPLACEMENT
        ' Simulate before SetTrialData fails with a message containing "not loaded", and a series
        ' count of 0 is refused at load time.
        Assert.Contains("not loaded", Assert.ThrowsAny(Of Exception)(Function() mc.Simulate({SimValue.NETPRFT}, 10, 5)).Message)
        Assert.Contains("Wrong number of series", Assert.ThrowsAny(Of Exception)(Function() mc.SetTrialData({{0, 0}}, 0, 5)).Message)

        mc = Loaded(0.01, -0.01)
        mc.SimulationMethod = SimMethod.BOOTSTRAPWITHOUTREPLACEMENT
        ' Zero iterations and a zero trial size are both refused.
        Assert.ThrowsAny(Of Exception)(Function() mc.Simulate({SimValue.NETPRFT}, 0, 2))
        Assert.ThrowsAny(Of Exception)(Function() mc.Simulate({SimValue.NETPRFT}, 10, 0))
        ' Without replacement, a trial cannot draw 3 observations from a sample of 2.
        Assert.Equal("Historical sample too small for this simulation.", Assert.ThrowsAny(Of Exception)(Function() mc.Simulate({SimValue.NETPRFT}, 10, 3)).Message)

        Dim stops = 0
        AddHandler mc.SimulationStatus, Sub(pct)
                                            stops += 1
                                            ' The stop is requested at the first status event, and
                                            ' no further event fires after it.
                                            If stops = 1 Then mc.StopSimulation = True
                                        End Sub
        Assert.False(mc.Simulate({SimValue.NETPRFT}, 1000, 2))
        Assert.Equal(1, stops)
        ' A stopped run keeps no results: its iteration count is 0 and the readers give
        ' MISSING_DATA, even though Simulate answered False.
        Assert.Equal(0, mc.TrialIterations)
        Assert.Equal(MISSING_DATA, mc.SimulatedMean(SimValue.NETPRFT))
        ' The request is cleared, so the next run goes to the end.
        mc.Simulate({SimValue.NETPRFT}, 200, 2)
        Assert.Equal(200, mc.TrialIterations)
    End Sub

    <Fact>
    Sub StatisticsHelpers()
        Dim mc As New AnalysisMonteCarlo
        ' Two series of three observations, series first; Y holds the same data observation first.
        Dim X(,) As Double = {{0, 0, 0, 0}, {0, 1, 2, 3}, {0, 2, 4, 7}}
        Dim Y(,) As Double = {{0, 0, 0}, {0, 1, 2}, {0, 2, 4}, {0, 3, 7}}
        Dim avg2 = 13 / 3
        ' Series 1 of the series-first X holds 1, 2, 3 after the padding at index 0, so its mean
        ' is 2.
        Assert.Equal(2, mc.Average(X, 1))
        ' The trailing 1 reads Y observation first; its column 2 holds 2, 4, 7, with mean 13 / 3.
        Assert.Equal(avg2, mc.Average(Y, 2, 1), 10)
        ' StdDev is handed the mean and divides by n - 1: deviations -1, 0, 1 give sqrt(2 / 2) =
        ' 1.
        Assert.Equal(1, mc.StdDev(X, 1, 2), 10)
        ' The deviations -7/3, -1/3 and 8/3 square to 114/9, which over n - 1 = 2 is 19/3.
        Assert.Equal(Math.Sqrt(19 / 3), mc.StdDev(Y, 2, avg2, 1), 10)
        ' The products of deviations (-1)(-7/3) + 0 + (1)(8/3) = 5, divided by n - 1 = 2, give
        ' 2.5.
        Assert.Equal(2.5, mc.Covariance(X, 1, 2, 2, avg2), 10)
        Dim correl = 2.5 / Math.Sqrt(19 / 3)
        ' Correl takes both means and both deviations and divides the covariance by their product,
        ' 1 × sqrt(19 / 3).
        Assert.Equal(correl, mc.Correl(X, 1, 2, 2, avg2, 1, Math.Sqrt(19 / 3)), 10)
        Assert.Equal(correl, mc.Correl(Y, 1, 2, 2, avg2, 1, Math.Sqrt(19 / 3), 1), 10)

        ' The 1-based helpers skip index 0: 3, 1, 2 average 2, with a deviation of 1.
        Assert.Equal(2, mc.Avg1({0, 3, 1, 2}))
        Assert.Equal(1, mc.StdDev1({0, 3, 1, 2}), 10)
        ' Median1 reads elements 1 onward, so 1, 2, 3, 4 give 2.5 and 1 to 5 give 3.
        Assert.Equal(2.5, mc.Median1({0, 1, 2, 3, 4}))
        Assert.Equal(3, mc.Median1({0, 1, 2, 3, 4, 5}))

        Dim draws = Enumerable.Range(1, 20000).Select(Function(i) mc.Gauss()).ToArray()
        ' The mean of 20000 standard normal draws errs by about 0.007, so ±0.05 is about seven of
        ' those; the root mean square checks the unit deviation.
        Assert.InRange(draws.Average(), -0.05, 0.05)
        Assert.InRange(Math.Sqrt(draws.Select(Function(d) d * d).Average()), 0.95, 1.05)
        ' Far from 0 too, the indices keep to their bounds.
        Dim indices = Enumerable.Range(1, 300).Select(Function(i) mc.BootStrapIndex(1048578, 1048576)).Distinct().OrderBy(Function(i) i)
        ' All three values appear in 300 draws, so both bounds can be drawn; missing any one of
        ' them has odds of (2/3)^300.
        Assert.Equal({1048576, 1048577, 1048578}, indices)
    End Sub

    <Fact>
    Sub SearchSortAndNormalDeviateRules()
        Dim mc As New AnalysisMonteCarlo
        Dim sorted() As Double = {0, 1, 2, 2, 3}
        ' InterpSearch returns the highest index whose value does not exceed the key, counting
        ' index 0. The duplicated 2 gives the later index 3, 2.5 also gives 3, 0.5 gives 0, and a
        ' key above the top gives the last index.
        Assert.Equal(1, mc.InterpSearch(sorted, 1))
        Assert.Equal(4, mc.InterpSearch(sorted, 3))
        Assert.Equal(3, mc.InterpSearch(sorted, 2))
        Assert.Equal(3, mc.InterpSearch(sorted, 2.5))
        Assert.Equal(0, mc.InterpSearch(sorted, 0.5))
        Assert.Equal(4, mc.InterpSearch(sorted, 5))
        Assert.Equal(3, mc.InterpSearch({0, 2, 2, 2}, 3))

        Dim list() As Double = {9, 3, 1, 2, 3, 1, 2}
        mc.QuicksortRanks(list, 1, 6)
        ' Only positions 1 to 6 are sorted, so the 9 at position 0 stays where it is.
        Assert.Equal({9, 1, 1, 2, 2, 3, 3}, list)
        ' A short range at the end of a long list takes its pivot from inside the range.
        Dim longList(1048577) As Double
        For i = 1 To 200
            ' The pair is reset to 2, 1 before each of the 200 sorts, so every pass starts
            ' reversed.
            longList(1048576) = 2
            longList(1048577) = 1
            mc.QuicksortRanks(longList, 1048576, 1048577)
            Assert.Equal({1.0, 2.0}, {longList(1048576), longList(1048577)})
        Next

        ' PQCalc turns a tail percentage into a standard normal deviate, 1.645 at 5 percent; 95
        ' gives the same magnitude.
        Assert.Equal(1.645, mc.PQCalc(5), 3)
        Assert.Equal(mc.PQCalc(5), mc.PQCalc(95), 10)
        ' Levels of 100 and above, or below 0, give MISSING_DATA.
        Assert.Equal(MISSING_DATA, mc.PQCalc(100))
        Assert.Equal(MISSING_DATA, mc.PQCalc(-1))
    End Sub
End Class
