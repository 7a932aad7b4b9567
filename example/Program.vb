''' <summary>
''' A caller's part: loads two series of returns, simulates them, prints the report's Statistics
''' table and sets up a chart of the total return on a Chart FX stand-in.
''' </summary>
Module Program
    Sub Main()
        ' Two positively correlated series of 250 returns, X(series, observation) from 1.
        Dim rnd As New Random(7)
        Dim X(2, 250) As Double
        For k = 1 To 250
            Dim market = rnd.NextDouble() - 0.5
            X(1, k) = 0.004 + 0.03 * market + 0.01 * (rnd.NextDouble() - 0.5)
            X(2, k) = 0.006 + 0.04 * market + 0.02 * (rnd.NextDouble() - 0.5)
        Next

        Dim values() As AnalysisMonteCarlo.SimValue = {AnalysisMonteCarlo.SimValue.NETPRFT, AnalysisMonteCarlo.SimValue.AVGRETURN,
            AnalysisMonteCarlo.SimValue.MAXDD, AnalysisMonteCarlo.SimValue.NUMBEROF, AnalysisMonteCarlo.SimValue.BETWEENPEAKS}
        Dim mc As New AnalysisMonteCarlo
        mc.CompoundingMethod = AnalysisMonteCarlo.GEOMETRIC
        mc.SimulationMethod = AnalysisMonteCarlo.SimMethod.BOOTSTRAPWITHREPLACEMENT
        mc.SetTrialData(X, 2, 100)
        mc.Simulate(values, 1000, 100)

        Dim report As New MCSimulationDataSet(values)
        report.AddSimulation(mc)
        Dim statistics As DataTable = report.getSimulationDataSet.Tables("Statistics")
        Console.WriteLine(String.Join(" | ", statistics.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
        For Each row As DataRow In statistics.Rows
            Console.WriteLine(String.Join(" | ", row.ItemArray))
        Next

        Dim chart As New ChartFX.WinForms.Chart
        Dim mcChart As New MonteCarloChart(chart, MonteCarloChart.MONTECARLOCHARTTYPE.NETPRFT)
        mcChart.CreateMonteCarloChart(mcChart.CreateValues(report.getSimulationDataSet))
        Console.WriteLine(chart.Titles(0).Text)
        Console.WriteLine("X axis {0} to {1}, Y2 axis {2} to {3}, {4} points", chart.AxisX.Min, chart.AxisX.Max,
                          chart.AxisY2.Min, chart.AxisY2.Max, chart.Data.Points)
    End Sub
End Module
