''' <summary>
''' Checks the report that MCSimulationDataSet builds from one finished simulation. The report is a
''' Statistics table, with a label column and one column per outcome, plus one chart table per
''' outcome named by its resource string. Each test runs Shuffled, ten returns reordered in 200
''' trials of 10, and compares cells with the simulator's own SampleValue, Percentile and Frequency.
''' Statistics cells are text, with percentages formatted as "#0.00%", while chart cells hold
''' numbers.
''' </summary>
Public Class MCSimulationDataSetTests
    Private ReadOnly values() As SimValue = {SimValue.NETPRFT, SimValue.AVGRETURN, SimValue.MAXDD, SimValue.NUMBEROF, SimValue.BETWEENPEAKS}

    <Fact>
    Sub AddSimulationFillsTheStatisticsAndChartTables()
        Dim mc = Shuffled()
        Dim report As New MCSimulationDataSet(values)

        report.AddSimulation(mc)

        Dim statistics = report.getSimulationDataSet.Tables("Statistics")
        Assert.Equal({STR_REPORT_STATISTICS, STR_REPORT_TOTAL_RETURN, STR_AVERAGE_RETURN, STR_MAXIMUM_DRAWDOWN, STR_CONSECUTIVE_LOSERS, STR_LONGEST_PERIOD},
                     statistics.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(26, statistics.Rows.Count)
        Assert.Equal({STR_HISTORICAL_VALUE, Format(mc.SampleValue(SimValue.MAXDD), "#0.00%"), "2"}, {statistics.Rows(0)(0), statistics.Rows(0)(3), statistics.Rows(0)(4)})
        Assert.Equal({STR_ITERATIONS, "200"}, {statistics.Rows(3)(0), statistics.Rows(3)(1)})
        ' The mean is rounded to 2 decimals before it becomes the cell's text.
        Assert.Equal({STR_MEAN, CStr(Math.Round(mc.SimulatedMean(SimValue.BETWEENPEAKS), 2))}, {statistics.Rows(4)(0), statistics.Rows(4)(5)})
        Dim losers = report.getSimulationDataSet.Tables(STR_CONSECUTIVE_LOSERS)
        Assert.Equal({"Value", "Probability", "Frequency", "Historical"}, losers.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.NotEmpty(losers.Rows)
    End Sub

    <Fact>
    Sub ChartRowsAndPercentileRows()
        Dim mc = Shuffled()
        Dim report As New MCSimulationDataSet(values)
        report.AddSimulation(mc)
        Dim tables = report.getSimulationDataSet.Tables

        ' Every shuffle has the same total return, so its chart has no rows.
        Assert.Empty(tables(STR_REPORT_TOTAL_RETURN).Rows)

        Dim drawdown = tables(STR_MAXIMUM_DRAWDOWN).Rows
        Dim min = mc.SimulatedMin(SimValue.MAXDD), max = mc.SimulatedMax(SimValue.MAXDD)
        Assert.Equal(min, drawdown(0)("Value"))
        ' The drawdown rows step from the simulated minimum to the maximum in 50 equal parts.
        Assert.Equal((max - min) / 50, drawdown(1)("Value") - drawdown(0)("Value"), 10)
        Assert.Equal(max, drawdown(drawdown.Count - 1)("Value"), 10)

        ' Runs of losers step by whole units, and the historical run of 2 marks one row.
        Dim losers = tables(STR_CONSECUTIVE_LOSERS).Rows.Cast(Of DataRow)
        Assert.Equal(Enumerable.Range(CInt(mc.SimulatedMin(SimValue.NUMBEROF)), losers.Count).Select(Function(i) CDbl(i)),
                     losers.Select(Function(r) r("Value")).Cast(Of Double))
        Dim marked = losers.Where(Function(r) Not r.IsNull("Historical")).ToArray()
        Assert.Equal(1, marked.Length)
        Assert.Equal({2.0, 2.0}, {marked(0)("Value"), marked(0)("Historical")})
        Dim frequency = mc.Frequency(SimValue.NUMBEROF, 2, "")
        ' Frequency counts the trials at or below the historical run of 2, and Probability is the
        ' share of the 200 trials above it.
        Assert.Equal({CDbl(frequency), 1 - frequency / 200}, {marked(0)("Frequency"), marked(0)("Probability")})

        ' The "5th" row reads the level that 95 percent of the trials reach.
        Dim statistics = tables("Statistics").Rows
        ' Rows 9 and 10 hold the 1st and 5th percentiles, read at levels 99 and 95.
        Assert.Equal({"1" & STR_ST_PERCENTILE, Format(mc.Percentile(99, SimValue.MAXDD), "#0.00%")}, {statistics(9)(0), statistics(9)(3)})
        Assert.Equal({"5" & STR_TH_PERCENTILE, Format(mc.Percentile(95, SimValue.MAXDD), "#0.00%")}, {statistics(10)(0), statistics(10)(3)})
    End Sub
End Class
