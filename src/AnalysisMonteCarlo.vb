' Computes statistics of a return path: cumulative return (compounded or summed), average, maximum
' drawdown, longest losing streak and longest stretch without a new cumulative high. SetTrialData
' copies a series-by-point matrix and derives per-series means, standard deviations and
' covariances. Simulate then builds many synthetic trials, either by correlated normal draws or by
' resampling the historical points, sums each trial across series into one path and records the
' requested statistics per trial. Afterwards each result array is sorted and summarised by
' SimValue for the Simulated* getters, Percentile and Frequency. Calls must go SetTrialData,
' Simulate, then queries; SetTrialData clears earlier results.
Imports System.Math


Public Class AnalysisMonteCarlo
    ''' <summary>
    ''' Chooses the trial generator in Simulate; the default value 0 matches no member, so Simulate
    ''' throws until SimulationMethod is set.
    ''' </summary>
    Public Enum SimMethod
        MONTECARLO = 1
        BOOTSTRAPWITHREPLACEMENT = 2
        BOOTSTRAPWITHOUTREPLACEMENT = 3
    End Enum
    ''' <summary>
    ''' Values 1 to 5 double as indexes into amean, amedian, aminS, amaxS and astandarddev, and each
    ''' maps to one of Simulated1 to Simulated5 in this order.
    ''' </summary>
    Public Enum SimValue
        NETPRFT = 1
        AVGRETURN = 2
        MAXDD = 3
        NUMBEROF = 4
        BETWEENPEAKS = 5
    End Enum
    ''' <summary>
    ''' Percent progress: SetTrialData raises 51, 90 and 100, and Simulate raises it every 100
    ''' trials.
    ''' </summary>
    Public Event SimulationStatus(ByVal pct As Integer)
    ''' <summary>
    ''' Only GEOMETRIC is tested by CummReturn and MaxDrawDown, so ARITHMETIC, the default 0 and any
    ''' other value all sum returns instead of compounding them.
    ''' </summary>
    Public Const GEOMETRIC As Integer = 1
    Public Const ARITHMETIC As Integer = 2

    ''' <summary>
    ''' Points per series in the loaded sample, taken from the upper bound of the matrix's second
    ''' dimension in SetTrialData.
    ''' </summary>
    Public ReadOnly Property SampleSize As Integer
        Get
            SampleSize = mSampleUBound
        End Get
    End Property

    Public Structure MCReturnRecord
        Dim RDate As Date
        Dim RValue As Double
    End Structure

    Public Property CompoundingMethod As Integer
        Get
            Return mCompoundingMethod
        End Get
        Set(value As Integer)
            mCompoundingMethod = value
        End Set
    End Property
    Sub New()
        InitializeValues()
    End Sub


    Public Sub WriteDebugLog(ByRef sErrorDesc As String)
        Try
            ' Appends to a log file in a "Local Data" folder under the user profile; any exception
            ' while logging, such as a missing folder, is swallowed so logging cannot interrupt a
            ' calculation.
            Dim sPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Local Data", "MonteCarloDebug.LOG")
            Dim iFilenum = FreeFile()
            FileOpen(iFilenum, sPath, OpenMode.Append)
            PrintLine(iFilenum, sErrorDesc)
            FileClose(iFilenum)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Simulate stores the trial length here only after a full run; Simulate takes the length as an
    ''' argument and does not read this.
    ''' </summary>
    Public Property TrialSize As Integer
        Get
            Return mtrialsize
        End Get
        Set(value As Integer)
            mtrialsize = value
        End Set
    End Property
    ''' <summary>
    ''' Count of sorted results that GetPercentile, GetFrequency and CalculateSimulatedStat index
    ''' into, so changing it by hand changes how those read the arrays.
    ''' </summary>
    Public Property TrialIterations As Integer
        Get
            Return miteration
        End Get
        Set(value As Integer)
            miteration = value
        End Set
    End Property
    ''' <summary>
    ''' Polled by Simulate after each trial and each statistic; once seen it is cleared and Simulate
    ''' returns False.
    ''' </summary>
    Public WriteOnly Property StopSimulation As Boolean
        Set(value As Boolean)
            mStop = value
        End Set
    End Property
    Private mStop As Boolean
    Public Property SimulationMethod As SimMethod
        Get
            Return mMethod
        End Get
        Set(value As SimMethod)
            mMethod = value
        End Set
    End Property
    ''' <summary>
    ''' Per-series mean, standard deviation and covariance, indexed from 1 and filled by
    ''' SetTrialData for GenerateDataPoints.
    ''' </summary>
    Private avgX() As Double
    Private stdX() As Double
    Private CovX(,) As Double
    ''' <summary>
    ''' Historical sample as (series, point), both from 1, read by bootstrapping and SampleValue.
    ''' </summary>
    Private mSample(,) As Double
    Private mSampleLBound As Integer
    Private mSampleUBound As Integer
    'Returns
    Private simulated() As Double
    ''' <summary>
    ''' Per-trial results, indexes 1 to the trial count with 0 unused; CalculateSimulatedStat sorts
    ''' them ascending in place, which Percentile and Frequency rely on.
    ''' </summary>
    Private Simulated1() As Double
    Private Simulated2() As Double
    Private Simulated3() As Double
    Private Simulated4() As Double
    Private Simulated5() As Double
    ''' <summary>
    ''' Summary statistics indexed by SimValue, reset to MISSING_DATA by InitializeValues.
    ''' </summary>
    Private amedian() As Double
    Private amean() As Double
    Private aminS() As Double
    Private amaxS() As Double
    Private astandarddev() As Double
    Private mtrialsize As Integer
    Private mnumseries As Integer
    Private miteration As Integer
    ''' <summary>
    ''' btrialdataloaded is set only when Simulate completes and gates Percentile and Frequency;
    ''' bsampledataloaded is set by SetTrialData and gates both trial generators.
    ''' </summary>
    Private btrialdataloaded As Boolean
    Private bsampledataloaded As Boolean
    Private median As Double
    Private mean As Double
    Private mins As Double
    Private maxS As Double
    Private standarddev As Double
    Private mValue As Double
    Private mMethod As SimMethod
    Private mCompoundingMethod As Integer
    ''' <summary>
    ''' Sentinels for unavailable results: MISSING_DATA from the Double getters and PQCalc,
    ''' MISSING_DATAI from GetFrequency.
    ''' </summary>
    Public Const MISSING_DATA As Double = -777.777
    Public Const MISSING_DATAI As Short = -777
    ''' <summary>
    ''' Coefficients of PQCalc's rational approximation.
    ''' </summary>
    Private Const C0 As Double = 2.515517
    Private Const C1 As Double = 0.802853
    Private Const C2 As Double = 0.010328
    Private Const D1 As Double = 1.432788
    Private Const D2 As Double = 0.189269
    Private Const D3 As Double = 0.001308
    Private Const CUT_OFF As Short = 1
    Function SimulatedStdDev(ByVal lwhat As SimValue) As Double
        ' Returns MISSING_DATA until a completed Simulate has summarised this statistic since the
        ' last reset.
        Return astandarddev(lwhat)
    End Function
    Function SimulatedMean(ByVal lwhat As SimValue) As Double
        Return amean(lwhat)
    End Function
    Function SimulatedMedian(ByVal lwhat As SimValue) As Double
        Return amedian(lwhat)
    End Function
    Function SimulatedMin(ByVal lwhat As SimValue) As Double
        Return aminS(lwhat)
    End Function
    Function SimulatedMax(ByVal lwhat As SimValue) As Double
        SimulatedMax = amaxS(lwhat)
    End Function

    Function SampleValue(ByVal lwhat As SimValue) As Double
        Dim r() As Double, i As Integer
        Dim j As Integer

        ' Index 0 stays zero and each point is summed across series, matching how trials are
        ' built, so the historical value is comparable to the simulated distribution.
        ReDim r(mSampleUBound)
        For j = 1 To mSampleUBound
            For i = 1 To mnumseries
                r(j) = r(j) + mSample(i, j)
            Next i
        Next j
        Select Case lwhat
            Case SimValue.NETPRFT
                SampleValue = NetProfit(r)
            Case SimValue.AVGRETURN
                SampleValue = Avg1(r)
            Case SimValue.MAXDD
                SampleValue = MaxDrawDown(r)
            Case SimValue.NUMBEROF
                SampleValue = ConsecutiveLosers(r)
            Case SimValue.BETWEENPEAKS
                SampleValue = LongestBetweenEquityPeak(r)
        End Select
    End Function

    Function Percentile(ByRef conflevel As Double, ByRef lwhat As SimValue) As Double
        ' Percentile and Frequency read whichever Simulated array matches lwhat; any error in the
        ' lookup is logged by the helpers and the sentinel is returned.
        Select Case lwhat
            Case SimValue.NETPRFT
                Percentile = GetPercentile(Simulated1, conflevel)
            Case SimValue.AVGRETURN
                Percentile = GetPercentile(Simulated2, conflevel)
            Case SimValue.MAXDD
                Percentile = GetPercentile(Simulated3, conflevel)
            Case SimValue.NUMBEROF
                Percentile = GetPercentile(Simulated4, conflevel)
            Case SimValue.BETWEENPEAKS
                Percentile = GetPercentile(Simulated5, conflevel)
        End Select
    End Function

    Function Frequency(ByRef lwhat As SimValue, ByRef dto As Double, ByRef serrors As String, Optional ByRef Probability As Object = Nothing) As Integer
        Select Case lwhat
            Case SimValue.NETPRFT
                Frequency = GetFrequency(Simulated1, dto, serrors, Probability)
            Case SimValue.AVGRETURN
                Frequency = GetFrequency(Simulated2, dto, serrors, Probability)
            Case SimValue.MAXDD
                Frequency = GetFrequency(Simulated3, dto, serrors, Probability)
            Case SimValue.NUMBEROF
                Frequency = GetFrequency(Simulated4, dto, serrors, Probability)
            Case SimValue.BETWEENPEAKS
                Frequency = GetFrequency(Simulated5, dto, serrors, Probability)
        End Select
    End Function


    Private Function GetPercentile(ByRef simulated() As Double, ByRef conflevel As Double) As Double
        Dim idx As Integer
        Dim tempindex As Double
        Dim tempint As Integer
        Dim tempvalue As Double
        GetPercentile = MISSING_DATA
        Try
            If btrialdataloaded Then
                ' Counts from the top of the ascending results. With 1000 trials and conflevel 5,
                ' tempindex is 50, idx is 951 and simulated(951) is returned; with conflevel 2.55,
                ' tempindex is 25.5, idx is 976 and the result lies halfway from simulated(976)
                ' toward simulated(975).
                tempindex = miteration / 100 * conflevel
                tempint = Int(tempindex)
                ' Levels so small that fewer than one trial falls in the tail are clamped to the
                ' top element, simulated(miteration).
                If tempint < 1 Then tempint = 1
                idx = miteration - tempint + 1
                If Abs(tempindex - tempint) < 0.000001 Then
                    tempvalue = simulated(idx)
                ElseIf tempint = 1 Then
                    tempvalue = simulated(idx)
                Else
                    tempvalue = simulated(idx) + (simulated(idx - 1) - simulated(idx)) * (tempindex - tempint)
                End If
                GetPercentile = tempvalue
            End If
        Catch ex As Exception
            WriteDebugLog("GetPercentile ERROR " & ex.Message)
        End Try

    End Function

    Function GetFrequency(ByRef simulated() As Double, ByRef dto As Double, ByRef serrors As String, Optional ByRef Probability As Object = Nothing) As Integer
        Dim lngPos As Integer
        GetFrequency = MISSING_DATAI
        Try
            If btrialdataloaded Then
                ' InterpSearch returns how many sorted results are at or below dto. With 1000
                ' trials and 900 at or below dto, the result is 900 and Probability becomes 0.1,
                ' the share above dto.
                lngPos = InterpSearch(simulated, dto)

                ' Probability is filled only when the caller passes a non-Nothing object; errors
                ' leave MISSING_DATAI and copy the message into serrors.
                If Not IsNothing(Probability) Then
                    Probability = 1 - lngPos / miteration
                End If
                GetFrequency = lngPos
            End If
        Catch ex As Exception
            WriteDebugLog("GetFrequency ERROR: " & ex.Message)
            serrors = ex.Message
            Exit Function
        End Try
    End Function


    Function SetTrialData(ByRef X(,) As Double, ByRef numseries As Integer, ByRef TrialSize As Integer) As Boolean
        Dim j, k As Integer
        SetTrialData = True

        Try

            ' Resets flags and summaries first, so loading new data discards any earlier
            ' simulation results before the new ones exist.
            InitializeValues()

            If numseries <= 0 Then Throw New Exception("Wrong number of series :" & numseries)
            mnumseries = numseries
            ReDim avgX(mnumseries)
            ReDim stdX(mnumseries)
            ReDim CovX(mnumseries, mnumseries)

            mSampleLBound = 1
            ' Points are counted along the second dimension and series along the first, both read
            ' from index 1.
            mSampleUBound = UBound(X, 2)

            ReDim mSample(mnumseries, mSampleUBound)
            RaiseEvent SimulationStatus(51)
            For k = 1 To mnumseries
                For j = mSampleLBound To mSampleUBound
                    mSample(k, j) = X(k, j)
                Next j
            Next k

            ' Average and StdDev use the default dimension 2, reading row k; StdDev divides by n -
            ' 1, so a single point gives NaN.
            For k = 1 To mnumseries
                avgX(k) = Average(X, k)
                stdX(k) = StdDev(X, k, avgX(k))
            Next k
            RaiseEvent SimulationStatus(90)

            For k = 1 To mnumseries
                For j = 1 To mnumseries
                    ' Sample covariance with n - 1, so each diagonal entry equals the square of
                    ' the matching stdX value; GenerateDataPoints factors this matrix.
                    CovX(k, j) = Covariance(X, k, j, avgX(k), avgX(j))
                Next j


            Next k
            RaiseEvent SimulationStatus(100)

            bsampledataloaded = True
            ' False signals success; failures are logged and rethrown with the same message.
            SetTrialData = False
        Catch ex As Exception
            WriteDebugLog("PerformBasicStat ERROR " & ex.Message)

            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Geometric: returns 0.1 and 0.2 give 1 × 1.1 × 1.2 − 1 = 0.32; otherwise the sum 0.3. Called
    ''' with lfrom 1 by every caller, so each result is the cumulative return up to lto.
    ''' </summary>
    Private Function CummReturn(ByVal lfrom As Integer, ByVal lto As Integer, ByVal r() As Double) As Double
        Dim i As Integer
        Dim re As Double
        If mCompoundingMethod = GEOMETRIC Then
            re = 1
        Else
            re = 0
        End If
        For i = lfrom To lto
            If mCompoundingMethod = GEOMETRIC Then
                ' While the running product is negative the factor becomes 1 minus the return
                ' instead of 1 plus it.
                If re < 0 Then
                    re = re * (r(i) * -1 + 1)
                Else
                    re = re * (r(i) + 1)
                End If
            Else
                re = re + r(i)
            End If
        Next i

        If mCompoundingMethod = GEOMETRIC Then
            re = re - 1
        End If
        CummReturn = re
    End Function

    Private Function NetProfit(ByRef r() As Double) As Double
        NetProfit = CummReturn(1, UBound(r), r)
    End Function

    Private Function LongestBetweenEquityPeak(ByRef r() As Double) As Integer
        Dim retv As Double
        Dim equityPeak As Double
        Dim lDuration As Integer
        Dim lMaxDuration As Integer
        Dim k As Integer
        lDuration = 0

        ' Counts steps until a cumulative return beats the previous peak, which starts at 0.
        ' Cumulative 0.1, 0.05, 0.02, 0.12 gives 1 for the first peak, then 3 for the climb back,
        ' so 3; the step making the new peak is included. A path never above 0 returns its full
        ' length. Each step recomputes the cumulative return from point 1.
        For k = 1 To UBound(r)
            retv = CummReturn(1, k, r)

            lDuration = lDuration + 1
            'store the longest string of the below water equity periods
            If retv > equityPeak Then
                equityPeak = retv
                If lMaxDuration < lDuration Then
                    lMaxDuration = lDuration
                End If
                lDuration = 0
            End If
        Next k
        ' Counts the stretch still below the peak when the path ends.
        If lMaxDuration < lDuration Then
            lMaxDuration = lDuration
        End If
        LongestBetweenEquityPeak = lMaxDuration
    End Function
    Private Function MaxDrawDown(ByRef r() As Double) As Double
        Dim i As Integer
        Dim currentatm As Double
        Dim re As Double
        Dim openMaxDD As Double
        Dim maxdraw As Double

        ' The running peak starts at 0. With cumulative 0.2 then −0.1, geometric gives |0.9 / 1.2
        ' − 1| = 0.25 and summed gives |−0.1 − 0.2| = 0.3; the largest such gap is returned as a
        ' positive number.
        For i = 1 To UBound(r)
            re = CummReturn(1, i, r)
            If re > maxdraw Then
                maxdraw = re
            End If
            If mCompoundingMethod = GEOMETRIC Then
                currentatm = (re + 1) / (maxdraw + 1) - 1
            Else
                currentatm = re - maxdraw
            End If
            currentatm = Abs(currentatm)
            If openMaxDD < currentatm Then
                openMaxDD = currentatm
            End If
        Next i
        MaxDrawDown = openMaxDD
    End Function
    Private Function ConsecutiveLosers(ByRef r() As Double) As Double
        Dim i As Integer
        Dim maxNumLosers As Integer
        Dim lConsecutiveLosers As Integer

        maxNumLosers = 0

        ' Only strictly negative returns extend a streak; zero ends it. −1, −2, 3, −1, −1, −1
        ' gives 3, with the final streak caught after the loop.
        For i = 1 To UBound(r)
            If r(i) < 0 Then
                lConsecutiveLosers = lConsecutiveLosers + 1
            Else
                If maxNumLosers < lConsecutiveLosers Then
                    maxNumLosers = lConsecutiveLosers
                End If
                lConsecutiveLosers = 0
            End If
        Next

        If maxNumLosers < lConsecutiveLosers Then
            maxNumLosers = lConsecutiveLosers
        End If
        ConsecutiveLosers = maxNumLosers
    End Function

    ''' <summary>
    ''' lwhat lists the statistics to compute, from index 0. Returns False on completion or when
    ''' stopped, and True only if a generator returns True; exceptions are logged, zero miteration
    ''' and are rethrown.
    ''' </summary>
    Function Simulate(ByRef lwhat() As SimValue, ByRef lNumiteration As Integer, ByRef lnumpoints As Integer) As Boolean
        Dim j, i As Integer
        Dim bcontinue As Boolean
        ' Empty placeholder; each generator ReDims it to lnumpoints + 1 per trial.
        Dim rsamp(-1) As Double

        Simulate = True
        Try
            If lNumiteration <= 0 Then Throw New Exception("The number of iterations should be greater than 0.")
            If lnumpoints <= 0 Then Throw New Exception("The trial size should be greater than 0.")
            ' Rnd is seeded from the system timer once a run: reseeding it for every trial would
            ' start many trials from the same few states.
            Randomize()
            ' Only the requested arrays are reallocated, with index 0 unused; unknown values are
            ' skipped here but throw in the trial loop.
            For i = 0 To UBound(lwhat)
                Select Case lwhat(i)
                    Case SimValue.NETPRFT
                        ReDim Simulated1(lNumiteration)
                    Case SimValue.AVGRETURN
                        ReDim Simulated2(lNumiteration)
                    Case SimValue.MAXDD
                        ReDim Simulated3(lNumiteration)
                    Case SimValue.NUMBEROF
                        ReDim Simulated4(lNumiteration)
                    Case SimValue.BETWEENPEAKS
                        ReDim Simulated5(lNumiteration)
                End Select
            Next
            For j = 1 To lNumiteration
                Select Case Me.mMethod
                    Case SimMethod.MONTECARLO
                        bcontinue = GenerateDataPoints(rsamp, lnumpoints)
                    Case SimMethod.BOOTSTRAPWITHREPLACEMENT
                        bcontinue = BootStrapDataPoints(rsamp, False, lnumpoints)
                    Case SimMethod.BOOTSTRAPWITHOUTREPLACEMENT
                        bcontinue = BootStrapDataPoints(rsamp, True, lnumpoints)
                    Case Else
                        bcontinue = True
                        Throw New Exception("Unknow simulation method " & mMethod)
                End Select

                If bcontinue Then Exit Function
                For i = 0 To UBound(lwhat)
                    Select Case lwhat(i)
                        Case SimValue.NETPRFT
                            Simulated1(j) = NetProfit(rsamp)
                        Case SimValue.AVGRETURN
                            Simulated2(j) = Avg1(rsamp)
                        Case SimValue.MAXDD
                            Simulated3(j) = MaxDrawDown(rsamp)
                        Case SimValue.NUMBEROF
                            Simulated4(j) = ConsecutiveLosers(rsamp)
                        Case SimValue.BETWEENPEAKS
                            Simulated5(j) = LongestBetweenEquityPeak(rsamp)
                        Case Else
                            Throw New Exception("Can not perform simulation. Unknown simulated value " & lwhat(i))
                    End Select
                Next
                If j Mod (100) = 0 Then
                    ' The percent is a Double rounded to Integer on the way into the event.
                    RaiseEvent SimulationStatus(j / lNumiteration * 100)
                End If
                ' A stop leaves miteration, mtrialsize and btrialdataloaded as they were before
                ' this call.
                If mStop Then
                    mStop = False
                    Simulate = False
                    Exit Function
                End If
            Next j
            ' miteration must be set before the summaries, because CalculateSimulatedStat sorts
            ' and indexes by it.
            miteration = lNumiteration
            mtrialsize = lnumpoints
            For i = 0 To UBound(lwhat)
                Select Case lwhat(i)
                    Case SimValue.NETPRFT
                        CalculateSimulatedStat(Simulated1, SimValue.NETPRFT)
                    Case SimValue.AVGRETURN
                        CalculateSimulatedStat(Simulated2, SimValue.AVGRETURN)
                    Case SimValue.MAXDD
                        CalculateSimulatedStat(Simulated3, SimValue.MAXDD)
                    Case SimValue.NUMBEROF
                        CalculateSimulatedStat(Simulated4, SimValue.NUMBEROF)
                    Case SimValue.BETWEENPEAKS
                        CalculateSimulatedStat(Simulated5, SimValue.BETWEENPEAKS)
                End Select
                If mStop Then
                    mStop = False
                    Simulate = False
                    Exit Function
                End If
            Next
            btrialdataloaded = True
            Simulate = False
        Catch ex As Exception
            WriteDebugLog("Simulate ERROR " & ex.Message)
            miteration = 0
            Throw
        End Try
    End Function

    Public Sub CalculateSimulatedStat(ByRef simulated() As Double, ByRef iStatNum As Integer)
        ' Sorting comes first: median, minimum at index 1 and maximum at miteration all depend on
        ' ascending order, as do later Percentile and Frequency calls.
        QuicksortRanks(simulated, 1, miteration)
        amean(iStatNum) = Avg1(simulated)
        amedian(iStatNum) = Median1(simulated)
        astandarddev(iStatNum) = StdDev1(simulated)
        aminS(iStatNum) = simulated(1)
        amaxS(iStatNum) = simulated(miteration)

    End Sub
    ''' <summary>
    ''' breplace True means without replacement, matching how Simulate passes it. Each point draws
    ''' an independent index per series and sums those values, so points from different series are
    ''' not kept paired.
    ''' </summary>
    Function BootStrapDataPoints(ByRef r() As Double, ByRef breplace As Boolean, ByRef lnumpoints As Integer) As Boolean
        Dim j, i As Integer
        Dim k As Integer
        Dim aindex(,) As Boolean
        BootStrapDataPoints = True

        Try
            If bsampledataloaded = False Then Throw New Exception("Sample data was not loaded")

            ' Without replacement a trial longer than the sample is rejected, since the retry loop
            ' below could then never find an unused index.
            If lnumpoints > mSampleUBound And breplace Then Throw New Exception("Historical sample too small for this simulation.")

            ReDim aindex(mnumseries, mSampleUBound)
            ReDim r(lnumpoints)
            For j = 1 To lnumpoints
                r(j) = 0

                For i = 1 To mnumseries
                    k = BootStrapIndex(mSampleUBound, mSampleLBound)
                    ' Redraws while the index is marked used; marks are kept only when breplace is
                    ' True, and aindex is fresh each call, so the limit applies within one trial
                    ' only.
                    While aindex(i, k)
                        k = BootStrapIndex(mSampleUBound, mSampleLBound)
                    End While
                    aindex(i, k) = breplace

                    r(j) = r(j) + mSample(i, k)
                Next
            Next j
            BootStrapDataPoints = False
        Catch ex As Exception
            WriteDebugLog("cCalc: BootStrapDataPoints ERROR " & ex.Message)

            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' With one series, each point is drawn from a normal distribution with that series' sample
    ''' mean and standard deviation. With several series, the normal draws are combined through
    ''' tempa, the lower Cholesky factor of CovX, shifted by each series' mean, and summed over the
    ''' series.
    ''' </summary>
    Function GenerateDataPoints(ByRef r() As Double, ByRef lnumpoints As Integer) As Boolean
        ' The factor is rebuilt on every call, once per trial. Variances 4 and 9 with covariance 3
        ' give tempa(1,1) = 2, tempa(2,1) = 1.5 and tempa(2,2) = √6.75 ≈ 2.598.
        Dim j, i As Integer
        Dim l As Integer
        Dim tempa(,) As Double
        Dim datapoints(,) As Double
        Dim temp As Double
        GenerateDataPoints = True

        Try
            If bsampledataloaded = False Then Throw New Exception("Sample data was not loaded")

            If mnumseries = 1 Then 'number of series
                ReDim r(lnumpoints)
                For i = 1 To lnumpoints
                    r(i) = Gauss() * stdX(1) + avgX(1)
                Next i

            Else
                ReDim tempa(mnumseries, mnumseries)

                For i = 1 To mnumseries
                    For j = i To mnumseries
                        temp = 0
                        For l = 1 To i - 1
                            temp = temp + tempa(i, l) * tempa(j, l)
                        Next l
                        If j = i Then
                            tempa(i, j) = Sqrt(CovX(i, j) - temp)
                        Else
                            ' A zero diagonal leaves the entries below it at 0, so that series
                            ' adds no correlated part for later ones.
                            If tempa(i, i) <> 0 Then


                                tempa(j, i) = (CovX(i, j) - temp) / tempa(i, i)
                            End If
                        End If
                    Next j
                Next i

                ReDim datapoints(mnumseries, lnumpoints)
                For i = 1 To mnumseries
                    For j = 1 To lnumpoints
                        datapoints(i, j) = Gauss()
                    Next j
                Next i

                ReDim r(lnumpoints)
                ' Each point sums, over series j, row j of tempa times that point's independent
                ' normal draws plus avgX(j).
                For i = 1 To lnumpoints
                    For j = 1 To mnumseries
                        temp = 0
                        For l = 1 To mnumseries
                            temp = temp + datapoints(l, i) * tempa(j, l)
                        Next l
                        r(i) = r(i) + temp + avgX(j)

                    Next j
                Next i
            End If
            GenerateDataPoints = False
        Catch ex As Exception
            WriteDebugLog("cCalc: GenerateDataPoints ERROR " & ex.Message)

            Throw New Exception(ex.Message)
        End Try
    End Function

    Private Sub InitializeValues()
        Dim i As Integer
        ' Index 0 is allocated but unused; every slot starts at MISSING_DATA. mMethod and
        ' mCompoundingMethod are not reset here.
        ReDim amean(SimValue.BETWEENPEAKS)
        ReDim amedian(SimValue.BETWEENPEAKS)
        ReDim aminS(SimValue.BETWEENPEAKS)
        ReDim amaxS(SimValue.BETWEENPEAKS)
        ReDim astandarddev(SimValue.BETWEENPEAKS)
        'simulation results
        For i = 0 To SimValue.BETWEENPEAKS
            amean(i) = MISSING_DATA
            amedian(i) = MISSING_DATA
            aminS(i) = MISSING_DATA
            amaxS(i) = MISSING_DATA
            astandarddev(i) = MISSING_DATA
        Next i
        miteration = 0
        mnumseries = 0
        mtrialsize = 0
        btrialdataloaded = False
        bsampledataloaded = False
        mStop = False
    End Sub


    ''' <summary>
    ''' Expects X sorted ascending from index 1. Returns the index of the last element not above
    ''' target, or 0 when every element is above it. An exact match at the upper end, or a single
    ''' one at the lower end, is returned at once.
    ''' </summary>
    Public Function InterpSearch(ByRef X() As Double, ByRef target As Double) As Integer
        Dim lower As Integer
        Dim upper As Integer
        Dim curloc As Integer
        Dim mid As Integer
        Dim lNumObs As Integer
        ' With X = 1, 2, 2, 5, 7 and target 3: curloc is 1 + Int(5 / 2) = 3, X(3) = 2 ≤ 3 and X(4)
        ' = 5 > 3, so 3 is returned, the count of values not above 3. The probe is always the
        ' midpoint, not an interpolated position.
        lNumObs = UBound(X)

        lower = 1
        upper = lNumObs

        If X(upper) = target Then
            InterpSearch = upper
            Exit Function
        ElseIf X(lower) = target AndAlso X(lower + 1) > target Then
            InterpSearch = lower
            Exit Function
        End If

        While (lower <= upper)
            ' A range of equal values answers at once: all of it when below target, otherwise 0.
            If X(lower) = X(upper) Then
                If X(lower) < target Then
                    InterpSearch = upper
                Else
                    InterpSearch = 0
                End If
                Exit Function
            End If

            If X(upper) < target Then
                InterpSearch = upper
                Exit Function
            End If

            If X(lower) > target Then
                InterpSearch = 0
                Exit Function
            End If


            ' Midpoint biased upward, so curloc is above lower whenever the range holds two or
            ' more elements.
            curloc = lower + Int((upper - lower + 1) / 2)


            ' look for a item in the current location
            If X(curloc) > target And X(curloc - 1) <= target Then
                InterpSearch = curloc - 1
                Exit Function
            ElseIf X(curloc) <= target And (curloc = lNumObs) Then
                InterpSearch = curloc
                Exit Function
            ElseIf X(curloc) <= target And X(curloc + 1) > target Then
                InterpSearch = curloc
                Exit Function
            ElseIf X(curloc) > target Then
                If curloc = lower Then
                    Exit While
                End If
                upper = curloc - 1
            Else
                If curloc = upper Then
                    Exit While
                End If
                lower = curloc + 1
            End If
        End While
        InterpSearch = 0
    End Function

    Private Function SelectionsortRanks(ByRef List() As Double, ByRef MINi As Integer, ByRef MAXi As Integer) As Short
        Dim i As Integer
        Dim j As Integer
        Dim swap As Double
        Dim swap2 As Integer
        ' Finds the smallest remaining value and swaps it to position i; for ranges of one element
        ' or none, as QuicksortRanks passes, no pass runs and the list is unchanged.
        For i = MINi To MAXi - 1
            swap = List(i)
            swap2 = i
            For j = i + 1 To MAXi
                If List(j) < swap Then
                    swap = List(j)
                    swap2 = j
                End If
            Next j
            List(swap2) = List(i)
            List(i) = swap
        Next i
        Return 0
    End Function
    Function QuicksortRanks(ByRef List() As Double, ByVal MINi As Integer, ByVal MAXi As Integer) As Short
        'Sorts the elements in List()
        Dim pvt As Double 'pivot value
        Dim up As Integer 'index pointer counting up
        Dim down As Integer 'index pointer counting down
        Dim i As Integer
        'if fewer than two elements to sort then do selection sort and exit
        If MAXi - MINi < 1 Then
            SelectionsortRanks(List, MINi, MAXi)
            QuicksortRanks = 0
            Exit Function
        End If
        'Find PIVOT value and put it in first location in List
        i = Int((MAXi - MINi + 1) * CDbl(Rnd()) + MINi)
        pvt = List(i)
        List(i) = List(MINi)
        up = MINi
        down = MAXi
        Do
            'Search for a value in List() that is smaller than PIVOT value
            Do While List(down) >= pvt
                down = down - 1
                If down <= up Then Exit Do
            Loop
            If down <= up Then
                'If no value smaller than pivot then put PIVOT value in List(up)
                List(up) = pvt
                Exit Do
            End If
            List(up) = List(down)
            'Pointers up and down have not passed each other.  Search for value larger than PIVOT value
            up = up + 1
            Do While List(up) < pvt
                up = up + 1
                If up >= down Then Exit Do
            Loop
            If up >= down Then
                'pointers crossed, put PIVOT into List(down)
                up = down
                List(down) = pvt
                Exit Do
            End If
            List(down) = List(up)
        Loop

        QuicksortRanks(List, MINi, up - 1)
        QuicksortRanks(List, up + 1, MAXi)
        Return 0
    End Function


    Function Median1(ByRef X() As Double) As Double
        Dim numobs As Integer
        numobs = UBound(X)

        ' Expects X sorted from index 1. Four values give (X(2) + X(3)) / 2; five give X(3).
        If numobs > 0 AndAlso numobs Mod 2 = 0 Then
            Median1 = (X(numobs \ 2) + X(numobs \ 2 + 1)) / 2
        Else
            Median1 = X((numobs + 1) \ 2)
        End If
    End Function

    Function PQCalc(ByRef dConfLevel As Double) As Double
        Dim P, dLength, t As Double
        PQCalc = MISSING_DATA
        '/* limit the confidence level to [0.00000,1.00000] */
        If dConfLevel < 0 Or dConfLevel >= 100 Then Exit Function
        P = dConfLevel / 100
        ' Folds to the smaller tail, so 95 and 5 give the same magnitude. For 95: P = 0.05, t =
        ' √ln 400 ≈ 2.448, and the result is about 1.645, a standard normal deviate with no sign.
        If P > 0.5 Then P = 1 - P
        t = Math.Sqrt(Math.Log(1 / (P ^ 2)))
        dLength = t - (C0 + C1 * t + C2 * t ^ 2) / (1 + D1 * t + D2 * t ^ 2 + D3 * t ^ 3)

        PQCalc = dLength
    End Function

    Function Correl(ByRef deltaX(,) As Double, ByRef imarket As Integer, ByRef jmarket As Integer, ByRef avgi As Double, ByRef avgj As Double, ByRef stdi As Double, ByRef stdj As Double, Optional ByRef bydimension As Object = Nothing) As Double
        ' pass by dimension = 2 means that the deltaX variable is passed as a time series matrix  [date, variable]
        '                   = 1 means that the deltaX variable is passed as a variable series matrix [variable, date]
        If IsNothing(bydimension) Then bydimension = 2
        Correl = 0

        Dim length As Integer = UBound(deltaX, bydimension)

        If stdi * stdj <> 0 Then
            Correl = Covariance(deltaX, imarket, jmarket, avgi, avgj, bydimension) / (stdi * stdj)
        End If
    End Function

    Function Covariance(ByRef deltaX(,) As Double, ByRef imarket As Integer, ByRef jmarket As Integer, ByRef avgi As Double, ByRef avgj As Double, Optional ByRef bydimension As Object = Nothing) As Double
        ' pass by dimension = 2 means that the deltaX variable is passed as a time series matrix  [date, variable]
        '                   = 1 means that the deltaX variable is passed as a variable series matrix [variable, date]
        If IsNothing(bydimension) Then bydimension = 2
        Covariance = 0
        Dim i As Integer
        Dim length As Integer = UBound(deltaX, bydimension)
        Dim cov As Double = 0

        ' With dimension 2 the series is the first index and points run along the second, as in
        ' the matrix SetTrialData loads.
        If bydimension = 2 Then
            For i = 1 To length
                cov = cov + (deltaX(imarket, i) - avgi) * (deltaX(jmarket, i) - avgj)
            Next
        Else
            For i = 1 To length
                cov = cov + (deltaX(i, imarket) - avgi) * (deltaX(i, jmarket) - avgj)
            Next
        End If


        ' Sample covariance: series 1, 2, 3 and 2, 4, 6 with means 2 and 4 give (2 + 0 + 2) / 2 =
        ' 2. One point divides by zero.
        cov = cov / (length - 1)

        Covariance = cov

    End Function

    Function StdDev1(ByRef temp() As Double) As Double
        Dim i As Integer
        Dim variance As Double
        Dim avg As Double
        Dim length As Integer

        StdDev1 = 0
        ' Indexes 1 to UBound, so index 0 is excluded; divides by n − 1.
        length = UBound(temp)
        avg = Avg1(temp)
        variance = 0

        For i = 1 To length
            variance = variance + (temp(i) - avg) ^ 2
        Next

        StdDev1 = Sqrt(variance / (length - 1))

    End Function

    Function Avg1(ByRef temp() As Double) As Double
        Dim i As Integer
        Dim avg As Double
        Dim length As Integer

        Avg1 = 0
        length = UBound(temp)

        avg = 0
        For i = 1 To length
            avg = avg + temp(i)
        Next

        ' An array with only index 0 gives 0 / 0, which is NaN.
        avg = avg / length

        Avg1 = avg

    End Function


    Function StdDev(ByRef deltaX(,) As Double, ByRef imarket As Integer, ByRef avg As Double, Optional ByRef bydimension As Object = Nothing) As Double
        ' pass by dimension = 2 means that the deltaX variable is passed as a time series matrix  [date, variable]
        '                   = 1 means that the deltaX variable is passed as a variable series matrix [variable, date]
        Dim i As Integer
        Dim variance As Double
        Dim length As Integer
        If IsNothing(bydimension) Then bydimension = 2
        StdDev = 0
        length = UBound(deltaX, bydimension)
        variance = 0
        If bydimension = 2 Then
            For i = 1 To length
                variance = variance + (deltaX(imarket, i) - avg) ^ 2
            Next
        Else
            For i = 1 To length
                variance = variance + (deltaX(i, imarket) - avg) ^ 2
            Next
        End If
        ' Sample standard deviation along row imarket when dimension is 2, dividing by n − 1.
        variance = Sqrt(variance / (length - 1))
        StdDev = variance
    End Function

    Function Average(ByRef deltaX(,) As Double, ByRef imarket As Integer, Optional ByRef bydimension As Object = Nothing) As Double
        Dim i As Integer
        Dim avg As Double
        Dim length As Integer
        ' pass by dimension = 2 means that the deltaX variable is passed as a time series matrix  [date, variable]
        '                   = 1 means that the deltaX variable is passed as a variable series matrix [variable, date]
        If IsNothing(bydimension) Then bydimension = 2
        Average = 0
        length = UBound(deltaX, bydimension)
        avg = 0
        If bydimension = 2 Then
            For i = 1 To length
                avg = avg + deltaX(imarket, i)
            Next
        Else
            For i = 1 To length
                avg = avg + deltaX(i, imarket)
            Next
        End If

        ' Returns 0 for an empty row instead of dividing by zero.
        If length <> 0 Then
            avg = avg / length
            Average = avg
        End If

    End Function
    Function Gauss() As Double
        ' This function corresponds to the Box-Muller generation of normally distributed random
        ' variable
        Dim x As Double
        Dim y As Double
        Dim w As Double
        w = 1
        ' Draws points in the square (−1, 1)² until one falls strictly inside the unit circle,
        ' about 78.5% of draws.
        Do While w >= 1
            x = 2 * Rnd() - 1
            y = 2 * Rnd() - 1
            w = x ^ 2 + y ^ 2
        Loop
        ' Only y is scaled; x serves just for acceptance. The result is a standard normal deviate
        ' that GenerateDataPoints shifts and scales.
        Gauss = y * Sqrt(-2 * Log(w) / w)
    End Function   'Function Gauss End

    Function BootStrapIndex(ByRef upperbound As Integer, ByRef lowerbound As Integer) As Integer
        ' Uniform integer from lowerbound to upperbound inclusive, because Rnd is below 1: bounds
        ' 1 and 250 give Int(250 × Rnd + 1), from 1 to 250.
        BootStrapIndex = Int((upperbound - lowerbound + 1) * CDbl(Rnd()) + lowerbound)
    End Function

End Class
