Imports ChartFX.WinForms

Public Class MonteCarloChartTests
    ''' <summary>
    ''' Charts the runs of losers of the simulation on the chart, as a caller does, and returns the
    ''' chart table.
    ''' </summary>
    Private Function ChartOf(mc As AnalysisMonteCarlo, chart As Chart) As DataTable
        Dim report As New MCSimulationDataSet({SimValue.NUMBEROF})
        report.AddSimulation(mc)
        Dim mcChart As New MonteCarloChart(chart, MonteCarloChart.MONTECARLOCHARTTYPE.NUMBEROF)
        Dim table = mcChart.CreateValues(report.getSimulationDataSet)
        mcChart.CreateMonteCarloChart(table)
        Return table
    End Function

    <Fact>
    Sub CreateValuesAndCreateMonteCarloChartSetUpTheChart()
        Dim chart As New Chart

        Dim table = ChartOf(Shuffled(), chart)

        Assert.Equal(String.Format(STR_CUMULATIVE_DIST_CHART, STR_CONSECUTIVE_LOSERS, 10, 10, 200), chart.Titles(0).Text)
        Assert.Equal(table.Rows.Count, chart.Data.Points)
        For i = 0 To table.Rows.Count - 1
            Assert.Equal({table.Rows(i)("Value"), table.Rows(i)("Probability"), table.Rows(i)("Value"), table.Rows(i)("Frequency")},
                         {chart.Data.X(0, i), chart.Data.Y(0, i), chart.Data.X(1, i), chart.Data.Y(1, i)})
        Next
    End Sub

    <Fact>
    Sub AxisRangesAndTheHistoricalMark()
        Dim mc = Shuffled()
        Dim chart As New Chart
        ChartOf(mc, chart)

        Assert.Equal({mc.SimulatedMin(SimValue.NUMBEROF), mc.SimulatedMax(SimValue.NUMBEROF) + 1}, {chart.AxisX.Min, chart.AxisX.Max})
        Assert.Equal({0.0, 1.0, 0.0, 200.0}, {chart.AxisY.Min, chart.AxisY.Max, chart.AxisY2.Min, chart.AxisY2.Max})
        Assert.True(chart.LegendBox.Visible)
        Dim points = Enumerable.Range(0, chart.Data.Points).Select(Function(i) {chart.Data.X(2, i), chart.Data.Y(2, i)})
        Assert.Equal({2.0, 0.0}, Assert.Single(points, Function(p) p(0) < 1.0E+108))

        ' Two series whose sum never loses while trials mixing them do: the historical run of 0
        ' lies below every trial, which pads the X axis on the left and marks no row.
        Dim X(,) As Double = {{0, 0, 0}, {0, 0.02, -0.01}, {0, -0.01, 0.02}}
        mc = New AnalysisMonteCarlo
        mc.SetTrialData(X, 2, 100)
        mc.SimulationMethod = SimMethod.BOOTSTRAPWITHREPLACEMENT
        mc.Simulate({SimValue.NUMBEROF}, 200, 100)
        ChartOf(mc, chart)

        Assert.Equal(mc.SimulatedMin(SimValue.NUMBEROF) - 1, chart.AxisX.Min)
        Assert.False(chart.LegendBox.Visible)
        Assert.All(Enumerable.Range(0, chart.Data.Points), Sub(i) Assert.Equal({1.0E+108, 1.0E+108}, {chart.Data.X(2, i), chart.Data.Y(2, i)}))
    End Sub
End Class
