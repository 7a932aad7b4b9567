Namespace Properties
    ''' <summary>
    ''' The product's report and chart strings, read from Resources.resx.
    ''' </summary>
    Public Class Resources
        ''' <summary>
        ''' Created once and shared by every property. It reads the embedded resources named
        ''' pmResources.Properties.Resources in this assembly, falling back from CurrentUICulture
        ''' through its parent cultures to the neutral set; GetString gives Nothing for a key
        ''' missing from all of them.
        ''' </summary>
        Private Shared ReadOnly mResourceManager As New Global.System.Resources.ResourceManager("pmResources.Properties.Resources", GetType(Resources).Assembly)

        ''' <summary>
        ''' Heads the total return column of the Statistics table and also names the total return
        ''' chart table.
        ''' </summary>
        Public Shared ReadOnly Property STR_REPORT_TOTAL_RETURN As String
            Get
                Return mResourceManager.GetString("STR_REPORT_TOTAL_RETURN")
            End Get
        End Property
        Public Shared ReadOnly Property STR_AVERAGE_RETURN As String
            Get
                Return mResourceManager.GetString("STR_AVERAGE_RETURN")
            End Get
        End Property
        ''' <summary>
        ''' Both a Statistics heading and the name of the drawdown chart table, so a translated text
        ''' changes the key by which callers look that table up.
        ''' </summary>
        Public Shared ReadOnly Property STR_MAXIMUM_DRAWDOWN As String
            Get
                Return mResourceManager.GetString("STR_MAXIMUM_DRAWDOWN")
            End Get
        End Property
        Public Shared ReadOnly Property STR_LONGEST_PERIOD As String
            Get
                Return mResourceManager.GetString("STR_LONGEST_PERIOD")
            End Get
        End Property
        ''' <summary>
        ''' Also names the losers chart table and is the first argument of STR_CUMULATIVE_DIST_CHART
        ''' when that chart gets its title.
        ''' </summary>
        Public Shared ReadOnly Property STR_CONSECUTIVE_LOSERS As String
            Get
                Return mResourceManager.GetString("STR_CONSECUTIVE_LOSERS")
            End Get
        End Property
        ''' <summary>
        ''' Heads the first Statistics column, the one that holds the row labels.
        ''' </summary>
        Public Shared ReadOnly Property STR_REPORT_STATISTICS As String
            Get
                Return mResourceManager.GetString("STR_REPORT_STATISTICS")
            End Get
        End Property
        ''' <summary>
        ''' Labels the first Statistics row, which holds the values of the historical path.
        ''' </summary>
        Public Shared ReadOnly Property STR_HISTORICAL_VALUE As String
            Get
                Return mResourceManager.GetString("STR_HISTORICAL_VALUE")
            End Get
        End Property
        Public Shared ReadOnly Property STR_SAMPLE_SIZE As String
            Get
                Return mResourceManager.GetString("STR_SAMPLE_SIZE")
            End Get
        End Property
        Public Shared ReadOnly Property STR_TRIAL_SIZE As String
            Get
                Return mResourceManager.GetString("STR_TRIAL_SIZE")
            End Get
        End Property
        ''' <summary>
        ''' Labels the Statistics row that shows the number of simulated trials.
        ''' </summary>
        Public Shared ReadOnly Property STR_ITERATIONS As String
            Get
                Return mResourceManager.GetString("STR_ITERATIONS")
            End Get
        End Property
        Public Shared ReadOnly Property STR_MEAN As String
            Get
                Return mResourceManager.GetString("STR_MEAN")
            End Get
        End Property
        Public Shared ReadOnly Property STR_MEDIAN As String
            Get
                Return mResourceManager.GetString("STR_MEDIAN")
            End Get
        End Property
        Public Shared ReadOnly Property STR_REPORT_STANDARD_DEVIATION As String
            Get
                Return mResourceManager.GetString("STR_REPORT_STANDARD_DEVIATION")
            End Get
        End Property
        Public Shared ReadOnly Property STR_REPORT_MAXIMUM As String
            Get
                Return mResourceManager.GetString("STR_REPORT_MAXIMUM")
            End Get
        End Property
        Public Shared ReadOnly Property STR_MINIMUM As String
            Get
                Return mResourceManager.GetString("STR_MINIMUM")
            End Get
        End Property
        ''' <summary>
        ''' An ordinal suffix that follows a number, as in the row label "1" &amp;
        ''' STR_ST_PERCENTILE.
        ''' </summary>
        Public Shared ReadOnly Property STR_ST_PERCENTILE As String
            Get
                Return mResourceManager.GetString("STR_ST_PERCENTILE")
            End Get
        End Property
        ''' <summary>
        ''' The suffix for other percentile levels, as in "5" &amp; STR_TH_PERCENTILE.
        ''' </summary>
        Public Shared ReadOnly Property STR_TH_PERCENTILE As String
            Get
                Return mResourceManager.GetString("STR_TH_PERCENTILE")
            End Get
        End Property
        Public Shared ReadOnly Property STR_ANALYSIS_CHART As String
            Get
                Return mResourceManager.GetString("STR_ANALYSIS_CHART")
            End Get
        End Property
        Public Shared ReadOnly Property STR_PROBABILITY As String
            Get
                Return mResourceManager.GetString("STR_PROBABILITY")
            End Get
        End Property
        Public Shared ReadOnly Property STR_NUMBER_CASES As String
            Get
                Return mResourceManager.GetString("STR_NUMBER_CASES")
            End Get
        End Property
        ''' <summary>
        ''' A composite format string filled with the outcome's name, then the run's sizes and its
        ''' iteration count, as in the losers chart title built with 10, 10 and 200.
        ''' </summary>
        Public Shared ReadOnly Property STR_CUMULATIVE_DIST_CHART As String
            Get
                Return mResourceManager.GetString("STR_CUMULATIVE_DIST_CHART")
            End Get
        End Property
    End Class
End Namespace
