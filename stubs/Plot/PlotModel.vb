' Stand-in for the plot control library (AspenTech.Visualisation.Controls.Plot): the plot, its frame, graph, axes,
' ranges and data series. Where the callers spell a member two ways, both names carry the same value.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace AspenTech.Visualisation.Controls.Plot

    Public Enum PlotAxisID
        XBottom = 0
        TimeAxis = 0
        Left = 1
        CustomAxis1 = 1
    End Enum

    Public Enum PlotAxisVisualElements
        MajorGridlines = 0
        MajorGrid = 0
    End Enum

    Public Enum LineStyle
        None = 0
        Solid = 1
        Straight = 1
        Ticks = 2
        Crosses = 3
        Short_Dash = 4
        Dash = 5
        StepRight = 6
        StepLeft = 7
        StepCenter = 8
        Spline = 9
    End Enum

    Public Enum SymbolStyle
        None = 0
        Square = 1
        Rectangle = 1
        Up_Triangle = 2
        Triangle = 2
        Down_Triangle = 3
        Diamond = 4
        Cross = 5
        Circle = 6
        Plus = 7
        Curve = 8
        UpSpike = 9
        DownSpike = 10
    End Enum

    Public Enum GraphTitlePosition
        None = 0
        TopLeft = 1
        Centre = 2
    End Enum

    ' One caller hides the legend with Floating, the other with None.
    Public Enum GraphElementPosition
        None = 0
        Floating = 0
        Left = 1
        Right = 2
    End Enum

    ''' <summary>One end of an axis range; Valid marks a value set by hand.</summary>
    Public Structure RRangeValue
        Public Value As Double
        Public Valid As Boolean
    End Structure

    Public Interface IPlot
        ReadOnly Property Frames As ReadOnlyCollection(Of PlotFrame)
    End Interface

    Public Interface IGraphLayout
        ReadOnly Property Graph As IGraph
        Property Title As String
        Property TitleFontFamily As FontFamily
        Property TitlePointSize As Double
        Property TitlePosition As GraphTitlePosition
        Property LegendFontFamily As FontFamily
        Property LegendPointSize As Double
        Property LegendPosition As GraphElementPosition
    End Interface

    Public Interface IGraph
        ReadOnly Property DataSeriesCollection As DataSeriesCollection
        ReadOnly Property Axes As GraphAxes
    End Interface

    Public Interface IGraphAxis
        Property Title As String
        Property TitleFontFamily As FontFamily
        Property LabelFontFamily As FontFamily
        ReadOnly Property DataRange As DataRange
        Sub SetVisualElementColour(element As PlotAxisVisualElements, colour As Color)
    End Interface

    Public Class PlotFrame
        Friend Sub New(layout As IGraphLayout)
            GraphLayout = layout
        End Sub
        Public ReadOnly Property GraphLayout As IGraphLayout
    End Class

    Public Class GraphAxes
        Friend ReadOnly Items() As AxisImpl
        Friend Sub New(graph As GraphImpl)
            Items = {New AxisImpl(graph, 0), New AxisImpl(graph, 1)}
        End Sub
        Public Function GetAxis(id As PlotAxisID) As IGraphAxis
            Return Items(id)
        End Function
    End Class

    ''' <summary>The range of an axis: each end is set by hand (Valid) or follows the data.</summary>
    Public Class DataRange
        Private ReadOnly auto As Func(Of Double())
        Private lo, hi As RRangeValue
        Friend Sub New(auto As Func(Of Double()))
            Me.auto = auto
        End Sub
        Public Property Minimum As RRangeValue
            Get
                Return If(lo.Valid, lo, New RRangeValue With {.Value = auto()(0)})
            End Get
            Set(value As RRangeValue)
                lo = value
            End Set
        End Property
        Public Property Maximum As RRangeValue
            Get
                Return If(hi.Valid, hi, New RRangeValue With {.Value = auto()(1)})
            End Get
            Set(value As RRangeValue)
                hi = value
            End Set
        End Property
        ''' <summary>Fixes both ends; with fixedRange False the axis follows the data again.</summary>
        Public Sub SetAbsolute(minimum As Double, maximum As Double, fixedRange As Boolean)
            lo = New RRangeValue With {.Value = minimum, .Valid = fixedRange}
            hi = New RRangeValue With {.Value = maximum, .Valid = fixedRange}
        End Sub
        Friend Function Current() As Double()
            Dim a = Minimum.Value, b = Maximum.Value
            Return {a, If(b > a, b, a + 1)}
        End Function
    End Class

    Public Class DataSeries
        Implements INotifyPropertyChanged
        Private _label As String
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Public Property Label As String
            Get
                Return _label
            End Get
            Set(value As String)
                _label = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Label"))
            End Set
        End Property
        Public Property Visible As Boolean = True
        Public Property LineColour As Color = Colors.Blue
        Public Property LineStyle As LineStyle = LineStyle.Solid
        Public Property LineWidth As Double = 1
        Public Property SymbolColour As Color = Colors.Blue
        Public Property SymbolStyle As SymbolStyle = SymbolStyle.Square
        Public Property SymbolScale As Double = 1
        ''' <summary>The data, in drawing order.</summary>
        Public ReadOnly Property Points As New List(Of Point)
    End Class

    ''' <summary>Each series added takes the next colour of the palette.</summary>
    Public Class DataSeriesCollection
        Inherits Collection(Of DataSeries)
        Private Shared ReadOnly Palette() As Color = {Colors.Blue, Colors.Red, Colors.Green, Colors.DarkOrange,
            Colors.Purple, Colors.Teal, Colors.Brown, Colors.Magenta, Colors.Olive, Colors.Black}
        Protected Overrides Sub InsertItem(index As Integer, item As DataSeries)
            item.LineColour = Palette(Count Mod Palette.Length)
            item.SymbolColour = item.LineColour
            MyBase.InsertItem(index, item)
        End Sub
    End Class

    Friend Class AxisImpl
        Implements IGraphAxis
        Friend GridColour As Color = Colors.LightGray
        Friend Sub New(graph As GraphImpl, index As Integer)
            DataRange = New DataRange(Function() graph.AutoRange(index))
        End Sub
        Public Property Title As String Implements IGraphAxis.Title
        Public Property TitleFontFamily As FontFamily = SystemFonts.MessageFontFamily Implements IGraphAxis.TitleFontFamily
        Public Property LabelFontFamily As FontFamily = SystemFonts.MessageFontFamily Implements IGraphAxis.LabelFontFamily
        Public ReadOnly Property DataRange As DataRange Implements IGraphAxis.DataRange
        Public Sub SetVisualElementColour(element As PlotAxisVisualElements, colour As Color) Implements IGraphAxis.SetVisualElementColour
            GridColour = colour
        End Sub
    End Class

    Friend Class GraphImpl
        Implements IGraph
        Friend Sub New()
            Axes = New GraphAxes(Me)
        End Sub
        Public ReadOnly Property DataSeriesCollection As New DataSeriesCollection Implements IGraph.DataSeriesCollection
        Public ReadOnly Property Axes As GraphAxes Implements IGraph.Axes

        ''' <summary>The range of the visible data on axis 0 (X) or 1 (Y), widened to whole tick steps.</summary>
        Friend Function AutoRange(index As Integer) As Double()
            Dim lo = Double.MaxValue, hi = Double.MinValue
            For Each s In DataSeriesCollection.Where(Function(d) d.Visible)
                For Each p In s.Points
                    Dim v = If(index = 0, p.X, p.Y)
                    If Double.IsNaN(v) OrElse Double.IsInfinity(v) Then Continue For
                    lo = Math.Min(lo, v)
                    hi = Math.Max(hi, v)
                Next
            Next
            If lo > hi Then Return {0.0, 1.0}
            If lo = hi Then
                Dim d = If(lo = 0, 1, Math.Abs(lo) * 0.1)
                lo -= d
                hi += d
            End If
            Dim st = TickStep(lo, hi)
            Return {Math.Floor(lo / st) * st, Math.Ceiling(hi / st) * st}
        End Function

        Friend Shared Function TickStep(lo As Double, hi As Double) As Double
            Dim raw = (hi - lo) / 5, mag = Math.Pow(10, Math.Floor(Math.Log10(raw))), f = raw / mag
            Return mag * If(f < 1.5, 1, If(f < 3, 2, If(f < 7, 5, 10)))
        End Function
    End Class

    Friend Class LayoutImpl
        Implements IGraphLayout
        Public ReadOnly Property Graph As IGraph = New GraphImpl() Implements IGraphLayout.Graph
        Public Property Title As String Implements IGraphLayout.Title
        Public Property TitleFontFamily As FontFamily = SystemFonts.MessageFontFamily Implements IGraphLayout.TitleFontFamily
        Public Property TitlePointSize As Double = 12 Implements IGraphLayout.TitlePointSize
        Public Property TitlePosition As GraphTitlePosition = GraphTitlePosition.Centre Implements IGraphLayout.TitlePosition
        Public Property LegendFontFamily As FontFamily = SystemFonts.MessageFontFamily Implements IGraphLayout.LegendFontFamily
        Public Property LegendPointSize As Double = 9 Implements IGraphLayout.LegendPointSize
        Public Property LegendPosition As GraphElementPosition = GraphElementPosition.Right Implements IGraphLayout.LegendPosition
    End Class

    Friend Class PlotImpl
        Implements IPlot
        Public ReadOnly Property Frames As New ReadOnlyCollection(Of PlotFrame)({New PlotFrame(New LayoutImpl())}) Implements IPlot.Frames
    End Class

End Namespace
