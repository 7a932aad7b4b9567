' Builds a DataSet that holds the results of a Monte Carlo analysis, ready for a report grid and
' for probability charts. The constructor takes the list of simulated values and creates tables
' from it: one "Statistics" table with a label column plus one text column per value, and one
' chart table per value, named by the same resource string. AddSimulation then fills those tables
' from an AnalysisMonteCarlo object, which must cover the same values. It first writes the
' statistics rows and then a sampled frequency curve for each value. Calling AddSimulation again
' appends further rows to the same tables.
Option Explicit On
Imports pmResources.Properties.Resources

Public Class MCSimulationDataSet

    ''' <summary>
    ''' Created by the constructor and never replaced, so the DataSet returned by
    ''' getSimulationDataSet is the same instance that AddSimulation keeps filling.
    ''' </summary>
    Private ds As DataSet

    ''' <summary>
    ''' The property contains the dataset holding the data of monte carlo simulation to be visualized or reported.
    ''' </summary>
    Public ReadOnly Property getSimulationDataSet As DataSet
        Get
            Return ds
        End Get
    End Property

    ''' <summary>
    ''' Adds to the existing dataset the simulation contained in the AnalysisMonteCarlo instance
    ''' </summary>
    ''' <param name="mc">The monte carlo simulation object</param>
    Public Sub AddSimulation(mc As AnalysisMonteCarlo)

        ' Both steps walk svalues in the same order as the constructor, so column i + 1 of the
        ' grid and each chart table line up with the value they were created for.
        addSimulationGridData(mc)
        For i = 0 To svalues.GetUpperBound(0)
            addPropabilityChartData(mc, svalues(i))
        Next

    End Sub

    Private Sub addPropabilityChartData(mc As AnalysisMonteCarlo, r As AnalysisMonteCarlo.SimValue)

        Dim prob As Double
        Dim tableName As String = ""
        ' These names must match the ones given in CreatePropabilityChartTable, because the table
        ' is found by name; change both mappings together.
        Select Case r
            Case AnalysisMonteCarlo.SimValue.NETPRFT
                tableName = STR_REPORT_TOTAL_RETURN
            Case AnalysisMonteCarlo.SimValue.AVGRETURN
                tableName = STR_AVERAGE_RETURN
            Case AnalysisMonteCarlo.SimValue.MAXDD
                tableName = STR_MAXIMUM_DRAWDOWN
            Case AnalysisMonteCarlo.SimValue.BETWEENPEAKS
                tableName = STR_LONGEST_PERIOD
            Case AnalysisMonteCarlo.SimValue.NUMBEROF
                tableName = STR_CONSECUTIVE_LOSERS
        End Select
        Dim table As DataTable = ds.Tables(tableName)
        Dim x As Double

        Dim min = mc.SimulatedMin(r)
        Dim max = mc.SimulatedMax(r)
        Dim sampleValue = mc.SampleValue(r)

        Dim partitions As Integer = 50
        ' When every simulated result is the same, the range cannot be split into steps, so this
        ' value's chart table gets no rows from this simulation.
        If Math.Abs(max - min) < 1.0E-06 Then
            Exit Sub
        End If

        ' The range is split into 50 steps. For example, min 0.10 and max 0.60 give a step of
        ' 0.01, which samples 51 points from 0.10 to 0.60.
        Dim stepvalue = (max - min) / partitions

        If r = AnalysisMonteCarlo.SimValue.NUMBEROF Or r = AnalysisMonteCarlo.SimValue.BETWEENPEAKS Then
            ' Counts get a whole-number step of at least 1; Int drops the fraction and then 1 is
            ' added. For example, min 2 and max 30 give 0.56, so the step becomes 1. Min 0 and max
            ' 100 give 2, so the step becomes 3.
            stepvalue = Int(stepvalue) + 1
        End If

        x = min
        ' Starting one step below min makes the first interval reach down past min, so a
        ' historical value equal to min still gets marked on the first row.
        Dim previousx As Double = min - stepvalue
        ' The 1e-6 tolerance keeps the last point when the repeated additions land a rounding
        ' error above max.
        While x < max Or Math.Abs(x - max) < 0.000001
            Dim frequency As Double
            Dim s As String = ""
            ' The row stores prob as it stands after this call; s is not used afterwards.
            frequency = mc.Frequency(r, x, s, prob)
            ' Frequency returning MISSING_DATA means there is no point for this value, and no row
            ' is added.
            If frequency <> AnalysisMonteCarlo.MISSING_DATA Then
                Dim row As DataRow
                row = table.NewRow
                row("Value") = x
                row("Probability") = prob
                row("Frequency") = frequency
                ' The historical value is marked only on the row whose interval (previous x, x]
                ' contains it, the first row's starting one step below min. Other rows leave
                ' Historical null.
                If sampleValue > previousx And sampleValue <= x Then
                    row("Historical") = sampleValue
                End If
                table.Rows.Add(row)
            End If
            previousx = x
            ' With min 0, max 100 and step 3, x goes 0, 3, ..., 99. Then 102 overshoots, so x is
            ' set to exactly 100, and the curve always ends on max.
            If x < max Then
                x = x + stepvalue
                If x > max Then
                    ' An overshoot of 1e-10 or less is left alone; the loop tolerance still treats
                    ' that x as max.
                    If Math.Abs(x - max) > 0.0000000001 Then
                        x = max
                    End If
                End If
            Else
                ' Once x has reached max, stepping past it ends the loop.
                x = x + stepvalue
            End If

        End While

    End Sub

    ''' <summary>
    ''' Appends 26 rows to "Statistics": historical value, sample size, trial size, iterations,
    ''' mean, median, standard deviation, maximum, minimum and 17 percentile rows. Column 0 of each
    ''' row holds the label.
    ''' </summary>
    Private Sub addSimulationGridData(mc As AnalysisMonteCarlo)

        Dim row As DataRow
        row = ds.Tables("Statistics").NewRow
        row(STR_REPORT_STATISTICS) = STR_HISTORICAL_VALUE
        For i = 0 To svalues.GetUpperBound(0)
            Dim ret As Double
            ret = mc.SampleValue(svalues(i))
            If svalues(i) <> AnalysisMonteCarlo.SimValue.BETWEENPEAKS And svalues(i) <> AnalysisMonteCarlo.SimValue.NUMBEROF Then
                ' Column i + 1 belongs to svalues(i) because column 0 holds the row label. Grid
                ' cells are strings: percentages, except streaks and flat periods, which are counts
                ' shown as a number rounded to 2 places.
                row(i + 1) = Format(ret, "#0.00%")
            Else
                ' Counts are rounded to two places rather than shown as percentages. For example,
                ' 12.345 is stored as 12.35.
                row(i + 1) = Math.Round(ret, 2)
            End If
        Next
        ds.Tables("Statistics").Rows.Add(row)

        row = ds.Tables("Statistics").NewRow
        row(STR_REPORT_STATISTICS) = STR_SAMPLE_SIZE
        For i = 0 To svalues.GetUpperBound(0)
            Dim ret As Double
            ' Sample size, trial size and iterations do not depend on the value, so the same
            ' number is repeated in every column of their rows.
            ret = mc.SampleSize
            row(i + 1) = ret
        Next
        ds.Tables("Statistics").Rows.Add(row)

        row = ds.Tables("Statistics").NewRow
        row(STR_REPORT_STATISTICS) = STR_TRIAL_SIZE
        For i = 0 To svalues.GetUpperBound(0)
            Dim ret As Double
            ret = mc.TrialSize
            row(i + 1) = ret
        Next
        ds.Tables("Statistics").Rows.Add(row)

        row = ds.Tables("Statistics").NewRow
        row(STR_REPORT_STATISTICS) = STR_ITERATIONS
        For i = 0 To svalues.GetUpperBound(0)
            Dim ret As Double
            ret = mc.TrialIterations
            row(i + 1) = ret
        Next
        ds.Tables("Statistics").Rows.Add(row)


        row = ds.Tables("Statistics").NewRow
        row(STR_REPORT_STATISTICS) = STR_MEAN
        For i = 0 To svalues.GetUpperBound(0)
            Dim ret As Double
            ret = mc.SimulatedMean(svalues(i))
            If svalues(i) <> AnalysisMonteCarlo.SimValue.BETWEENPEAKS And svalues(i) <> AnalysisMonteCarlo.SimValue.NUMBEROF Then
                row(i + 1) = Format(ret, "#0.00%")
            Else
                row(i + 1) = Math.Round(ret, 2)
            End If
        Next
        ds.Tables("Statistics").Rows.Add(row)

        row = ds.Tables("Statistics").NewRow
        row(STR_REPORT_STATISTICS) = STR_MEDIAN
        For i = 0 To svalues.GetUpperBound(0)
            Dim ret As Double
            ret = mc.SimulatedMedian(svalues(i))
            If svalues(i) <> AnalysisMonteCarlo.SimValue.BETWEENPEAKS And svalues(i) <> AnalysisMonteCarlo.SimValue.NUMBEROF Then
                row(i + 1) = Format(ret, "#0.00%")
            Else
                row(i + 1) = Math.Round(ret, 2)
            End If
        Next
        ds.Tables("Statistics").Rows.Add(row)


        row = ds.Tables("Statistics").NewRow
        row(STR_REPORT_STATISTICS) = STR_REPORT_STANDARD_DEVIATION
        For i = 0 To svalues.GetUpperBound(0)
            Dim ret As Double
            ret = mc.SimulatedStdDev(svalues(i))
            If svalues(i) <> AnalysisMonteCarlo.SimValue.BETWEENPEAKS And svalues(i) <> AnalysisMonteCarlo.SimValue.NUMBEROF Then
                row(i + 1) = Format(ret, "#0.00%")
            Else
                row(i + 1) = Math.Round(ret, 2)
            End If
        Next
        ds.Tables("Statistics").Rows.Add(row)

        row = ds.Tables("Statistics").NewRow
        row(STR_REPORT_STATISTICS) = STR_REPORT_MAXIMUM
        For i = 0 To svalues.GetUpperBound(0)
            Dim ret As Double
            ret = mc.SimulatedMax(svalues(i))
            If svalues(i) <> AnalysisMonteCarlo.SimValue.BETWEENPEAKS And svalues(i) <> AnalysisMonteCarlo.SimValue.NUMBEROF Then
                row(i + 1) = Format(ret, "#0.00%")
            Else
                row(i + 1) = Math.Round(ret, 2)
            End If
        Next
        ds.Tables("Statistics").Rows.Add(row)

        row = ds.Tables("Statistics").NewRow
        row(STR_REPORT_STATISTICS) = STR_MINIMUM
        For i = 0 To svalues.GetUpperBound(0)
            Dim ret As Double
            ret = mc.SimulatedMin(svalues(i))
            If svalues(i) <> AnalysisMonteCarlo.SimValue.BETWEENPEAKS And svalues(i) <> AnalysisMonteCarlo.SimValue.NUMBEROF Then
                row(i + 1) = Format(ret, "#0.00%")
            Else
                row(i + 1) = Math.Round(ret, 2)
            End If
        Next
        ds.Tables("Statistics").Rows.Add(row)

        ' The labels are kept as strings so they can be used directly in the row label.
        Dim vpercentiles = Split("1,5,10,15,20,25,30,40,50,60,70,75,80,85,90,95,99", ",")
        For index = 0 To UBound(vpercentiles, 1)
            ' The percentile asked of mc is 100 minus the label. For example, the "5" row calls
            ' Percentile(95, ...) and the "99" row calls Percentile(1, ...).
            Dim percentile As Double = 100 - CDbl(vpercentiles(index))
            row = ds.Tables("Statistics").NewRow
            ' Only the first label, "1", takes the STR_ST_PERCENTILE suffix; every other label
            ' takes STR_TH_PERCENTILE.
            row(STR_REPORT_STATISTICS) = vpercentiles(index) & IIf(index = 0, STR_ST_PERCENTILE, STR_TH_PERCENTILE)
            For i = 0 To svalues.GetUpperBound(0)
                Dim ret As Double
                ret = mc.Percentile(percentile, svalues(i))
                If svalues(i) <> AnalysisMonteCarlo.SimValue.BETWEENPEAKS And svalues(i) <> AnalysisMonteCarlo.SimValue.NUMBEROF Then
                    row(i + 1) = Format(ret, "#0.00%")
                Else
                    row(i + 1) = Math.Round(ret, 2)
                End If
            Next
            ds.Tables("Statistics").Rows.Add(row)
        Next

    End Sub

    ''' <summary>
    ''' Set once by the constructor. Its order fixes the grid column order, and its entries decide
    ''' which chart tables exist.
    ''' </summary>
    Private svalues() As AnalysisMonteCarlo.SimValue

    ''' <summary>
    ''' Constructor of the object. The constructor requires an array which declares the simulation values which are contained in
    ''' the simulation object which is passed later on to the AddSimulation() method. 
    ''' </summary>
    ''' <param name="s">The simulation values contained in the object which is passed later on to the AddSimulation() method.</param>
    Sub New(s As AnalysisMonteCarlo.SimValue())

        ds = New DataSet
        ' svalues must be assigned before the tables are built, because both Create functions read
        ' it.
        svalues = s
        Dim gridDataTable As DataTable = CreateSimulationGridTable()
        ds.Tables.Add(gridDataTable)

        ' Each listed value gets its own chart table. A value listed twice would produce a second
        ' table with the same name, which DataTableCollection.Add rejects.
        For i = 0 To svalues.GetUpperBound(0)
            Dim chartTable As DataTable = CreatePropabilityChartTable(svalues(i))
            ds.Tables.Add(chartTable)
        Next

    End Sub

    Private Function CreateSimulationGridTable() As DataTable
        Dim gridDataTable As New DataTable
        ' " ".GetType is String, so every grid cell holds text, numbers included. A value listed
        ' twice in svalues would likewise fail here on a duplicate column name.
        gridDataTable.Columns.Add(STR_REPORT_STATISTICS, " ".GetType)
        For i = 0 To svalues.GetUpperBound(0)
            Select Case svalues(i)
                Case AnalysisMonteCarlo.SimValue.NETPRFT
                    gridDataTable.Columns.Add(STR_REPORT_TOTAL_RETURN, " ".GetType)
                Case AnalysisMonteCarlo.SimValue.AVGRETURN
                    gridDataTable.Columns.Add(STR_AVERAGE_RETURN, " ".GetType)
                Case AnalysisMonteCarlo.SimValue.MAXDD
                    gridDataTable.Columns.Add(STR_MAXIMUM_DRAWDOWN, " ".GetType)
                Case AnalysisMonteCarlo.SimValue.BETWEENPEAKS
                    gridDataTable.Columns.Add(STR_LONGEST_PERIOD, " ".GetType)
                Case AnalysisMonteCarlo.SimValue.NUMBEROF
                    gridDataTable.Columns.Add(STR_CONSECUTIVE_LOSERS, " ".GetType)
            End Select
        Next
        gridDataTable.TableName = "Statistics"
        Return gridDataTable
    End Function

    Private Function CreatePropabilityChartTable(r As AnalysisMonteCarlo.SimValue) As DataTable
        Dim chartTable As New DataTable
        ' Double.MaxValue.GetType is Double, so all four chart columns are numeric. Historical
        ' stays null except on the one row that marks the sample value.
        chartTable.Columns.Add("Value", Double.MaxValue.GetType)
        chartTable.Columns.Add("Probability", Double.MaxValue.GetType)
        chartTable.Columns.Add("Frequency", Double.MaxValue.GetType)
        chartTable.Columns.Add("Historical", Double.MaxValue.GetType)
        Dim str As String = Nothing
        Select Case r
            Case AnalysisMonteCarlo.SimValue.NETPRFT
                str = STR_REPORT_TOTAL_RETURN
            Case AnalysisMonteCarlo.SimValue.AVGRETURN
                str = STR_AVERAGE_RETURN
            Case AnalysisMonteCarlo.SimValue.MAXDD
                str = STR_MAXIMUM_DRAWDOWN
            Case AnalysisMonteCarlo.SimValue.BETWEENPEAKS
                str = STR_LONGEST_PERIOD
            Case AnalysisMonteCarlo.SimValue.NUMBEROF
                str = STR_CONSECUTIVE_LOSERS
        End Select
        ' The table is looked up by this name in addPropabilityChartData. If the value matches no
        ' case, str stays Nothing.
        chartTable.TableName = str
        Return chartTable
    End Function

End Class
