Module Samples
    ''' <summary>
    ''' A simulator holding the returns as its one series, X(1, 1 To n).
    ''' </summary>
    Function Loaded(ParamArray returns() As Double) As AnalysisMonteCarlo
        Dim X(1, returns.Length) As Double
        For k = 1 To returns.Length
            X(1, k) = returns(k - 1)
        Next
        Dim mc As New AnalysisMonteCarlo
        mc.SetTrialData(X, 1, returns.Length)
        Return mc
    End Function

    ''' <summary>
    ''' Ten returns, five losers, whose longest run of losers is 2: every shuffle of them has the
    ''' same total return and a run of 1 to 5 losers.
    ''' </summary>
    Function Shuffled() As AnalysisMonteCarlo
        Dim mc = Loaded(-0.01, -0.02, 0.03, -0.01, 0.02, 0.01, -0.03, 0.02, 0.01, -0.02)
        mc.SimulationMethod = SimMethod.BOOTSTRAPWITHOUTREPLACEMENT
        mc.Simulate({SimValue.NETPRFT, SimValue.AVGRETURN, SimValue.MAXDD, SimValue.NUMBEROF, SimValue.BETWEENPEAKS}, 200, 10)
        Return mc
    End Function
End Module
