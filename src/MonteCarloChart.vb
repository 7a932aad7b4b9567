' Drives a ChartFX chart that plots one Monte Carlo statistic as a cumulative probability bar
' series on the primary Y axis, a frequency scatter series on the secondary Y axis and an optional
' historical-value marker series. The constructor stores the chart, picks the statistic's table
' name from the chart type, and resets the chart to three plain series. CreateValues pulls that
' table and the matching Statistics rows from a DataSet, fixes axis ranges, legends and titles,
' and returns the table. CreateMonteCarloChart then copies the Value, Probability, Frequency and
' Historical columns of that table into the three series by row index.
Imports System.Drawing

Public Class MonteCarloChart
#Region "Enums"
    ''' <summary>
    ''' Keys for SetConfigParameter; each one selects a single chart property to set, and the
    ''' numbers are what the code is matched on.
    ''' </summary>
    Public Enum CHART_SETTINGS
        TITLE = 1
        CONSTANTLINE_VALUE = 2

        MAX_Y = 3
        MIN_Y = 4

        MAX_Y2 = 5
        MIN_Y2 = 6

        TITLE_X = 7
        TITLE_Y = 8
        TITLE_Y2 = 9

        MIN_X = 10
        MAX_X = 11

        CONSTANTLINE_LABEL = 12


    End Enum
    ''' <summary>
    ''' Selects which statistic is charted; the ChartType setter maps each value to a localized
    ''' table name, and BETWEENPEAKS and NUMBEROF also switch the X labels from percentages to plain
    ''' numbers.
    ''' </summary>
    Public Enum MONTECARLOCHARTTYPE
        NETPRFT = 1
        AVGRETURN = 2
        MAXDD = 3
        NUMBEROF = 4
        BETWEENPEAKS = 5
    End Enum
#End Region
#Region "Members"
    ''' <summary>
    ''' Localized table name set by the ChartType setter; CreateValues uses it as the DataSet table
    ''' name, as the Statistics column name and in the axis and chart titles.
    ''' </summary>
    Dim tblname As String
    Dim m_charttype As MONTECARLOCHARTTYPE
#End Region
#Region "Properties"
    Public Property ChartType As MONTECARLOCHARTTYPE
        Get
            Return Me.m_charttype
        End Get
        Set(value As MONTECARLOCHARTTYPE)
            Me.m_charttype = value
            ' A value outside the five listed cases leaves tblname as it was.
            Select Case Me.m_charttype

                Case MONTECARLOCHARTTYPE.NETPRFT
                    tblname = pmResources.Properties.Resources.STR_REPORT_TOTAL_RETURN
                Case MONTECARLOCHARTTYPE.AVGRETURN
                    tblname = pmResources.Properties.Resources.STR_AVERAGE_RETURN
                Case MONTECARLOCHARTTYPE.MAXDD
                    tblname = pmResources.Properties.Resources.STR_MAXIMUM_DRAWDOWN
                Case MONTECARLOCHARTTYPE.BETWEENPEAKS
                    tblname = pmResources.Properties.Resources.STR_LONGEST_PERIOD
                Case MONTECARLOCHARTTYPE.NUMBEROF
                    tblname = pmResources.Properties.Resources.STR_CONSECUTIVE_LOSERS

            End Select
        End Set
    End Property

#End Region
#Region "Members"
    ''' <summary>
    ''' The chart being drawn on; ResetChart, SetConfigParameter and CreateMonteCarloChart all index
    ''' into its series, titles and axes.
    ''' </summary>
    Dim chart1 As ChartFX.WinForms.Chart
#End Region
#Region "Properties"
    Public Property MCChart As ChartFX.WinForms.Chart
        Get
            Return Me.chart1
        End Get
        Set(value As ChartFX.WinForms.Chart)
            Me.chart1 = value
        End Set
    End Property
#End Region
#Region "Constructors"
    ''' <summary>
    ''' The chart must be assigned before ResetChart runs because every reset step goes through
    ''' chart1; ChartType is set here so tblname is ready for CreateValues.
    ''' </summary>
    Public Sub New(ByRef cht As ChartFX.WinForms.Chart, mccharttype As MONTECARLOCHARTTYPE)
        Me.MCChart = cht
        Me.ChartType = mccharttype
        Call ResetChart()
    End Sub
#End Region
#Region "Methods Private"
    ''' <summary>
    ''' Clears data and bindings and returns every series, title and axis to a neutral state, so a
    ''' chart reused from an earlier run carries no old labels, ranges or grid lines.
    ''' </summary>
    Private Sub ResetChart()
        With Me.chart1
            .Data.Clear()
            .DataSourceSettings.Fields.Clear()
            .DataSource = Nothing
            ' A title is created when none exists, because SetConfigParameter writes the chart
            ' title through Titles(0).
            If .Titles.Count = 0 Then
                Dim tdock As New ChartFX.WinForms.TitleDockable
                tdock.Font = New Font("Arial", 12, FontStyle.Bold)
                tdock.Text = ""
                .Titles.Add(tdock)
            End If
            ' Fixes the count at three series (probability, frequency, historical) before the
            ' loop, so the loop and the later Series(0..2) indexes always cover exactly those.
            .Data.Series = 3
            For i As Integer = 0 To .Series.Count - 1
                .Series(i).Border.Visible = False
                .Series(i).Text = ""
                .Series(i).Border.Effect = 0
            Next
            For i As Integer = 0 To .Titles.Count - 1
                .Titles(i).Text = ""
                .Titles(i).Font = New Font("Arial", 12, FontStyle.Bold)
            Next

            .ToolTipFormat = String.Empty
            .SetMessageText("NoData", pmResources.Properties.Resources.STR_ANALYSIS_CHART)
            .AxisX.Title.Text = ""
            .AxisX.Labels.Clear()
            .AxisX.Grids.Major.Visible = False
            .AxisX.LabelsFormat.CustomFormat = 0
            .AxisX.LabelsFormat.Format = 0
            .AxisX.LabelAngle = 0
            .AxisX.Step = 0
            .AxisX.CustomGridLines.Clear()
            .AxisX.AutoScroll = False
            .AxisX.Font = New Font("Arial", 7, FontStyle.Bold)
            .AxisX.Title.Font = New Font("Arial", 7, FontStyle.Bold)
            .AxisY.Title.Text = ""
            .AxisY.Labels.Clear()
            .AxisY.Grids.Major.Visible = False
            .AxisY.LabelsFormat.CustomFormat = 0
            .AxisY.LabelsFormat.Format = 0
            .AxisY.LabelAngle = 0
            .AxisY.Step = 0
            .AxisY.CustomGridLines.Clear()
            .AxisY.AutoScroll = False
            .AxisY.Font = New Font("Arial", 7, FontStyle.Bold)
            .AxisY.Title.Font = New Font("Arial", 7, FontStyle.Bold)
            ' The frequency series is moved to the secondary axis here, and AxisY2 is made visible
            ' so its count scale shows.
            .Series(1).AxisY = .AxisY2
            .AxisY2.Visible = True
            .AxisY2.Title.Text = ""
            .AxisY2.Labels.Clear()
            .AxisY2.Grids.Major.Visible = False
            .AxisY2.LabelAngle = 0
            .AxisY2.Font = New Font("Arial", 7, FontStyle.Bold)
            .AxisY2.Title.Font = New Font("Arial", 7, FontStyle.Bold)
            .AllSeries.Border.Visible = 0
            .AllSeries.PointLabels.Visible = 0
            .DataGrid.AutoSize = True
            .ToolBar.Visible = True
            .Palette = "Default.Alternate"
            .AllSeries.Line.Width = 1
            .PlotAreaMargin.Left = 35
            .PlotAreaMargin.Top = 35
            .PlotAreaMargin.Right = 5
            .PlotAreaMargin.Bottom = 60
            .AllSeries.MultipleColors = False
            .LegendBox.Visible = False
            .LegendBox.AutoSize = True
            .LegendBox.Dock = 3
            .LegendBox.Font = New Font("Arial", 7, FontStyle.Bold)
            .AllSeries.Border.Color = Color.Blue
            .BackColor = Color.White
            .PlotAreaColor = Color.White
            .View3D.Enabled = False

        End With
    End Sub
    ''' <summary>
    ''' Sets the legend text of series sernum; sernum must be 0, 1 or 2 after ResetChart.
    ''' </summary>
    Private Sub SetLegend(sernum As Integer, serleg As String)
        chart1.Series(sernum).Text = serleg
    End Sub
    Private Sub ResizeLegend()
        chart1.LegendBox.SizeToFit()
    End Sub
    ''' <summary>
    ''' Applies one setting to the chart; CfgValue is converted implicitly to the target property's
    ''' type.
    ''' </summary>
    Private Sub SetConfigParameter(CfgCode As String, CfgValue As Object)
        ' Only values whose text equals the current culture's text of MISSING_DATA are skipped,
        ' leaving that setting unchanged; all other values are applied.
        If CfgValue = AnalysisMonteCarlo.MISSING_DATA.ToString Then
            Exit Sub
        End If
        Select Case CfgCode
            Case CHART_SETTINGS.TITLE
                chart1.Titles(0).Text = CfgValue
            ' The constant-line cases write to the first custom X grid line, so one must have been
            ' added after ResetChart cleared them all.
            Case CHART_SETTINGS.CONSTANTLINE_VALUE
                chart1.AxisX.CustomGridLines(0).Value = CfgValue
            Case CHART_SETTINGS.CONSTANTLINE_LABEL
                chart1.AxisX.CustomGridLines(0).Text = CfgValue
            ' Each axis limit turns AutoScale off first so the set Min or Max is kept, then calls
            ' AdjustScale to apply it.
            Case CHART_SETTINGS.MIN_X
                chart1.AxisX.AutoScale = False
                chart1.AxisX.Min = CfgValue
                chart1.AxisX.AdjustScale()
            Case CHART_SETTINGS.MAX_X
                chart1.AxisX.AutoScale = False
                chart1.AxisX.Max = CfgValue
                chart1.AxisX.AdjustScale()
            Case CHART_SETTINGS.MIN_Y
                chart1.AxisY.AutoScale = False
                chart1.AxisY.Min = CfgValue
                chart1.AxisY.AdjustScale()
            Case CHART_SETTINGS.MAX_Y
                chart1.AxisY.AutoScale = False
                chart1.AxisY.Max = CfgValue
                chart1.AxisY.AdjustScale()
            Case CHART_SETTINGS.MIN_Y2
                chart1.AxisY2.AutoScale = False
                chart1.AxisY2.Min = CfgValue
                chart1.AxisY2.AdjustScale()
            Case CHART_SETTINGS.MAX_Y2
                chart1.AxisY2.AutoScale = False
                chart1.AxisY2.Max = CfgValue
                chart1.AxisY2.AdjustScale()
            Case CHART_SETTINGS.TITLE_X
                chart1.AxisX.Title.Text = CfgValue
            Case CHART_SETTINGS.TITLE_Y
                chart1.AxisY.Title.Text = CfgValue
            Case CHART_SETTINGS.TITLE_Y2
                chart1.AxisY2.Title.Text = CfgValue
        End Select
    End Sub
    ''' <summary>
    ''' Fills the chart from the table returned by CreateValues; every row becomes the same point
    ''' index in all three series, so Data.Points equals the row count.
    ''' </summary>
    Public Sub CreateMonteCarloChart(values As DataTable)
        With Me.chart1
            .AxisX.ForceZero = False
            .Gallery = ChartFX.WinForms.Gallery.Lines
            .Series(0).Gallery = ChartFX.WinForms.Gallery.Bar
            .Series(1).Gallery = ChartFX.WinForms.Gallery.Scatter
            .Series(2).Gallery = ChartFX.WinForms.Gallery.Scatter
            .Series(0).AxisY = Me.chart1.AxisY
            .Series(1).AxisY = Me.chart1.AxisY2
            .Series(2).AxisY = Me.chart1.AxisY2
            .Series(2).MarkerShape = ChartFX.WinForms.MarkerShape.DashLeftTop
            .Series(2).MarkerSize = 5
            .Series(2).Color = Color.GreenYellow
            .Series(1).MarkerShape = ChartFX.WinForms.MarkerShape.Circle
            .Series(1).MarkerSize = 3
            'the format
            If Me.m_charttype = MonteCarloChart.MONTECARLOCHARTTYPE.BETWEENPEAKS Or Me.m_charttype = MonteCarloChart.MONTECARLOCHARTTYPE.NUMBEROF Then

                ' Longest period and consecutive losers are counts, so X labels are plain numbers
                ' with two decimals.
                .AxisX.LabelsFormat.Format = ChartFX.WinForms.AxisFormat.General
                .AxisX.DataFormat.Format = ChartFX.WinForms.AxisFormat.General
                .AxisX.LabelsFormat.CustomFormat = "#0.00"
            Else
                ' The other statistics are fractions, so a value of 0.125 is labelled 12.50%.
                .AxisX.LabelsFormat.Format = ChartFX.WinForms.AxisFormat.Percentage
                .AxisX.DataFormat.Format = ChartFX.WinForms.AxisFormat.General
                .AxisX.LabelsFormat.CustomFormat = "#0.00%"
            End If

            .AxisY.LabelsFormat.Format = ChartFX.WinForms.AxisFormat.Percentage
            .AxisY.LabelsFormat.Decimals = 2
            .AxisX.LabelsFormat.Decimals = 2
            .AxisY.DataFormat.Decimals = 2
            .AxisX.DataFormat.Decimals = 2
            Dim pointindex As Integer = -1
            Dim nohistorical As Boolean = True
            ' With a null table, as CreateValues returns for an empty one, no points are written
            ' and the legend stays hidden.
            If values IsNot Nothing Then

                .Data.Points = values.Rows.Count
                For Each r As DataRow In values.Rows
                    pointindex += 1
                    .Data.X(0, pointindex) = r.Item("Value")
                    .Data.Y(0, pointindex) = r.Item("Probability")
                    .Data.X(1, pointindex) = r.Item("Value")
                    .Data.Y(1, pointindex) = r.Item("Frequency")
                    ' A row with a historical value draws a marker at that X on the zero line, and
                    ' marks that the legend is needed.
                    If Not r.IsNull("Historical") Then
                        .Data.X(2, pointindex) = r.Item("Historical")
                        .Data.Y(2, pointindex) = 0
                        nohistorical = False
                    Else
                        ' Rows without a historical value get 1.0E+108 for both coordinates, so
                        ' series 2 still has one point per row.
                        .Data.X(2, pointindex) = 1.0E+108
                        .Data.Y(2, pointindex) = 1.0E+108
                    End If
                Next

            End If
            ' The legend shows only when at least one row carried a historical value.
            If nohistorical Then
                .LegendBox.Visible = False
            Else
                .LegendBox.Visible = True
            End If
            .AxisY.LabelsFormat.Decimals = 2
            .AxisY.LabelsFormat.CustomFormat = "#0.00%"
            ' AutoScale is turned off on AxisY2 and AxisX so the limits set in CreateValues stay
            ' in force.
            .AxisY2.AutoScale = False
            .AxisY2.LabelsFormat.Format = ChartFX.WinForms.AxisFormat.Number
            .AxisX.AutoScale = False
            .AxisX.LabelAngle = 90
            .View3D.Enabled = True
        End With
    End Sub
    ''' <summary>
    ''' Turns statistic text into a number: "12.5%" gives 0.125, "3.456" gives 3.46 and "7" gives 7.
    ''' Double.Parse follows the current culture and throws on text it cannot read.
    ''' </summary>
    Private Function extractValue(s As String) As Object
        If s.IndexOf("%") <> -1 Then
            s = s.Replace("%", "")
            Return Double.Parse(s) / 100
        Else
            If s.IndexOf(".") <> -1 Then
                Return Math.Round(Double.Parse(s), 2)
            Else
                Return Double.Parse(s)
            End If

        End If
    End Function
    ''' <summary>
    ''' Returns the Monte Carlo table for this chart type and configures axes, legends and titles
    ''' from the Statistics table; returns Nothing when the table has no rows.
    ''' </summary>
    Public Function CreateValues(stat As DataSet) As DataTable
        ' The DataSet must hold a table named tblname with Value and Historical columns, plus a
        ' Statistics table with a column of the same name.
        Dim mcvalues As DataTable = stat.Tables(Me.tblname)
        If mcvalues.Rows.Count = 0 Then Return Nothing

        ' Each lookup takes the Statistics row whose statistic-name column equals a localized
        ' label and reads this chart's column from it, so every label must match at least one row.
        Dim statrows As DataRow() = stat.Tables("Statistics").Select(pmResources.Properties.Resources.STR_REPORT_STATISTICS & "='" & pmResources.Properties.Resources.STR_MINIMUM & "'")
        Dim minval As Double = extractValue(statrows(0).Item(Me.tblname))
        statrows = stat.Tables("Statistics").Select(pmResources.Properties.Resources.STR_REPORT_STATISTICS & "='" & pmResources.Properties.Resources.STR_REPORT_MAXIMUM & "'")
        Dim maxval As Double = extractValue(statrows(0).Item(Me.tblname))
        statrows = stat.Tables("Statistics").Select(pmResources.Properties.Resources.STR_REPORT_STATISTICS & "='" & pmResources.Properties.Resources.STR_HISTORICAL_VALUE & "'")
        Dim historical As Double = extractValue(statrows(0).Item(Me.tblname))
        statrows = stat.Tables("Statistics").Select(pmResources.Properties.Resources.STR_REPORT_STATISTICS & "='" & pmResources.Properties.Resources.STR_SAMPLE_SIZE & "'")
        ' The Object from extractValue is converted implicitly to Integer for the counts.
        Dim samplesize As Integer = extractValue(statrows(0).Item(Me.tblname))
        statrows = stat.Tables("Statistics").Select(pmResources.Properties.Resources.STR_REPORT_STATISTICS & "='" & pmResources.Properties.Resources.STR_ITERATIONS & "'")
        Dim iterations As Integer = extractValue(statrows(0).Item(Me.tblname))
        statrows = stat.Tables("Statistics").Select(pmResources.Properties.Resources.STR_REPORT_STATISTICS & "='" & pmResources.Properties.Resources.STR_TRIAL_SIZE & "'")
        Dim trials As Integer = extractValue(statrows(0).Item(Me.tblname))

        ' The Value rows are Doubles and are read unrounded, so steps below 0.01 are kept.
        Dim min As Double = mcvalues.Rows(0).Item("Value")
        ' The step is the gap between the first two Value rows, so the table needs at least two
        ' rows; for values 0.10 and 0.12 the step is 0.02.
        Dim stp As Double = mcvalues.Rows(1).Item("Value") - min
        ' The historical flag only decides whether series 2 gets a legend entry.
        statrows = mcvalues.Select("Historical IS NOT NULL")
        Dim historicalflag As Boolean = statrows.Length > 0

        ' The X range is padded by one step on the right; with maxval 0.50 and a step of 0.02, the
        ' maximum becomes 0.52.
        Me.SetConfigParameter(MonteCarloChart.CHART_SETTINGS.MAX_X, maxval + stp)
        ' The left edge gets one extra step only when the historical value lies below the minimum,
        ' so its marker stays inside the plot; with minval 0.10 and historical 0.05, MIN_X is
        ' 0.08.
        Me.SetConfigParameter(MonteCarloChart.CHART_SETTINGS.MIN_X, minval - IIf(historical < minval, stp, 0))
        ' The primary axis holds cumulative probability, so it spans 0 to 1.
        Me.SetConfigParameter(MonteCarloChart.CHART_SETTINGS.MAX_Y, 1)
        Me.SetConfigParameter(MonteCarloChart.CHART_SETTINGS.MIN_Y, 0)
        ' The secondary axis spans 0 to the iteration count, since a frequency cannot exceed the
        ' number of iterations.
        Me.SetConfigParameter(MonteCarloChart.CHART_SETTINGS.MAX_Y2, iterations)
        Me.SetConfigParameter(MonteCarloChart.CHART_SETTINGS.MIN_Y2, 0)

        Me.SetLegend(0, pmResources.Properties.Resources.STR_PROBABILITY)
        Me.SetLegend(1, pmResources.Properties.Resources.STR_NUMBER_CASES)
        If historicalflag Then Me.SetLegend(2, pmResources.Properties.Resources.STR_HISTORICAL_VALUE)
        Me.ResizeLegend()

        ' The localized title format takes the table name, sample size, trial size and iteration
        ' count as arguments 0 to 3.
        Dim stitle As String = String.Format(pmResources.Properties.Resources.STR_CUMULATIVE_DIST_CHART, Me.tblname, samplesize.ToString, trials.ToString, iterations.ToString)
        Me.SetConfigParameter(MonteCarloChart.CHART_SETTINGS.TITLE, stitle)
        Me.SetConfigParameter(MonteCarloChart.CHART_SETTINGS.TITLE_X, Me.tblname)
        Me.SetConfigParameter(MonteCarloChart.CHART_SETTINGS.TITLE_Y, pmResources.Properties.Resources.STR_PROBABILITY)
        Me.SetConfigParameter(MonteCarloChart.CHART_SETTINGS.TITLE_Y2, pmResources.Properties.Resources.STR_NUMBER_CASES)
        ' The table is returned unchanged for CreateMonteCarloChart to plot.
        Return mcvalues
    End Function
#End Region
End Class
