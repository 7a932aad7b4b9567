' Stand-in for the commercial Chart FX WinForms chart control, which no package registry serves.
' It holds only the types and members that pmAnalysis uses, keeps what is set so that a caller can
' read it back, and draws nothing.

Public Enum Gallery
    Lines
    Bar
    Scatter
End Enum

Public Enum MarkerShape
    Circle
    DashLeftTop
End Enum

Public Enum AxisFormat
    General
    Number
    Percentage
End Enum

Public Class Chart
    Inherits System.Windows.Forms.Control

    Public ReadOnly Property Data As ChartData
    Public ReadOnly Property Series As New List(Of SeriesSettings)
    Public ReadOnly Property AllSeries As New SeriesSettings
    Public ReadOnly Property Titles As New List(Of TitleDockable)
    Public ReadOnly Property AxisX As New Axis
    Public ReadOnly Property AxisY As New Axis
    Public ReadOnly Property AxisY2 As New Axis
    Public ReadOnly Property LegendBox As New LegendBox
    Public ReadOnly Property DataSourceSettings As New DataSourceSettings
    Public ReadOnly Property PlotAreaMargin As New PlotMargin
    Public ReadOnly Property DataGrid As New Part
    Public ReadOnly Property ToolBar As New Part
    Public ReadOnly Property View3D As New Part
    Public ReadOnly Property Messages As New Dictionary(Of String, String)
    Public Property DataSource As Object
    Public Property Gallery As Gallery
    Public Property ToolTipFormat As String
    Public Property Palette As String
    Public Property PlotAreaColor As Color

    Sub New()
        Data = New ChartData(Series)
    End Sub

    Public Sub SetMessageText(name As String, text As String)
        Messages(name) = text
    End Sub
End Class

''' <summary>
''' The points of every series: Series sets how many series the chart has, Points how many points
''' each holds, and X and Y hold the point at (series, point). Both counts reset the points.
''' </summary>
Public Class ChartData
    Private ReadOnly mSeries As List(Of SeriesSettings)
    Private mPoints As Integer
    Private mX(,) As Double
    Private mY(,) As Double

    Friend Sub New(series As List(Of SeriesSettings))
        mSeries = series
        Clear()
    End Sub

    Public Property Series As Integer
        Get
            Return mSeries.Count
        End Get
        Set(value As Integer)
            mSeries.Clear()
            For i = 1 To value
                mSeries.Add(New SeriesSettings)
            Next
            Clear()
        End Set
    End Property

    Public Property Points As Integer
        Get
            Return mPoints
        End Get
        Set(value As Integer)
            mPoints = value
            ReDim mX(mSeries.Count - 1, mPoints - 1)
            ReDim mY(mSeries.Count - 1, mPoints - 1)
        End Set
    End Property

    Public Property X(series As Integer, point As Integer) As Double
        Get
            Return mX(series, point)
        End Get
        Set(value As Double)
            mX(series, point) = value
        End Set
    End Property

    Public Property Y(series As Integer, point As Integer) As Double
        Get
            Return mY(series, point)
        End Get
        Set(value As Double)
            mY(series, point) = value
        End Set
    End Property

    Public Sub Clear()
        Points = 0
    End Sub
End Class

Public Class SeriesSettings
    Public ReadOnly Property Border As New Border
    Public ReadOnly Property PointLabels As New Part
    Public ReadOnly Property Line As New Part
    Public Property Text As String
    Public Property Gallery As Gallery
    Public Property AxisY As Axis
    Public Property MarkerShape As MarkerShape
    Public Property MarkerSize As Integer
    Public Property Color As Color
    Public Property MultipleColors As Boolean
End Class

Public Class Axis
    Public ReadOnly Property Title As New TitleDockable
    Public ReadOnly Property Labels As New List(Of String)
    Public ReadOnly Property Grids As New Grids
    Public ReadOnly Property LabelsFormat As New ValueFormat
    Public ReadOnly Property DataFormat As New ValueFormat
    Public ReadOnly Property CustomGridLines As New List(Of CustomGridLine)
    Public Property LabelAngle As Integer
    Public Property [Step] As Double
    Public Property AutoScroll As Boolean
    Public Property Font As Font
    Public Property Visible As Boolean = True
    Public Property AutoScale As Boolean = True
    Public Property ForceZero As Boolean = True
    Public Property Min As Double
    Public Property Max As Double

    ''' <summary>
    ''' Rescales the drawn axis to Min and Max; the stand-in draws nothing.
    ''' </summary>
    Public Sub AdjustScale()
    End Sub
End Class

Public Class TitleDockable
    Public Property Text As String
    Public Property Font As Font
End Class

Public Class Grids
    Public ReadOnly Property Major As New Part
End Class

Public Class ValueFormat
    Public Property Format As AxisFormat
    Public Property CustomFormat As String
    Public Property Decimals As Integer
End Class

Public Class CustomGridLine
    Public Property Value As Double
    Public Property Text As String
End Class

Public Class Border
    Public Property Visible As Boolean = True
    Public Property Effect As Integer
    Public Property Color As Color
End Class

Public Class LegendBox
    Public Property Visible As Boolean = True
    Public Property AutoSize As Boolean
    Public Property Dock As Integer
    Public Property Font As Font

    ''' <summary>
    ''' Fits the drawn legend to its texts; the stand-in draws nothing.
    ''' </summary>
    Public Sub SizeToFit()
    End Sub
End Class

Public Class DataSourceSettings
    Public ReadOnly Property Fields As New List(Of String)
End Class

Public Class PlotMargin
    Public Property Left As Integer
    Public Property Top As Integer
    Public Property Right As Integer
    Public Property Bottom As Integer
End Class

''' <summary>
''' A part of the chart that is shown or not, with the size and switch settings that pmAnalysis sets.
''' </summary>
Public Class Part
    Public Property Visible As Boolean = True
    Public Property Enabled As Boolean
    Public Property AutoSize As Boolean
    Public Property Width As Integer
End Class
