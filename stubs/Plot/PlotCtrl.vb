' Stand-in for the plot control library (AspenTech.Visualisation.Controls.Plot): the WPF chart control. It draws the
' title, legend, axes with their grid lines and tick labels, and each visible series as lines and symbols.
Imports System.Globalization

Namespace AspenTech.Visualisation.Controls.Plot

    Public Class PlotCtrl
        Inherits FrameworkElement

        Private Const LabelSize As Double = 11
        Private Shared ReadOnly AxisPen As New Pen(Brushes.Black, 1)
        Public ReadOnly Property Plot As IPlot = New PlotImpl()

        ''' <summary>Redraws the chart after its data or format changed.</summary>
        Public Sub Refresh()
            InvalidateVisual()
        End Sub

        Private Function Text(s As String, family As FontFamily, size As Double) As FormattedText
            Return New FormattedText(If(s, ""), CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface(family, FontStyles.Normal, FontWeights.Normal, FontStretches.Normal),
                                     size, Brushes.Black, VisualTreeHelper.GetDpi(Me).PixelsPerDip)
        End Function

        Private Shared Function Ticks(r() As Double) As List(Of Double)
            Dim st = GraphImpl.TickStep(r(0), r(1)), l As New List(Of Double)
            For k = Math.Ceiling(r(0) / st - 0.000001) To Math.Floor(r(1) / st + 0.000001)
                l.Add(If(Math.Abs(k) < 0.5, 0, k * st))
            Next
            Return l
        End Function

        Protected Overrides Sub OnRender(dc As DrawingContext)
            Dim w = ActualWidth, h = ActualHeight
            dc.DrawRectangle(Brushes.White, Nothing, New Rect(0, 0, w, h))
            Dim lay = Plot.Frames(0).GraphLayout, graph = DirectCast(lay.Graph, GraphImpl)
            Dim ax = graph.Axes.Items(0), ay = graph.Axes.Items(1)
            Dim top = 8.0, leftEdge = 8.0, rightEdge = w - 12

            If lay.TitlePosition <> GraphTitlePosition.None AndAlso Not String.IsNullOrEmpty(lay.Title) Then
                Dim ft = Text(lay.Title, lay.TitleFontFamily, lay.TitlePointSize * 96 / 72)
                dc.DrawText(ft, New Point(If(lay.TitlePosition = GraphTitlePosition.Centre, (w - ft.Width) / 2, 8), top))
                top += ft.Height + 6
            End If

            Dim shown = graph.DataSeriesCollection.Where(Function(s) s.Visible).ToList()
            Dim legend As New List(Of FormattedText), legendW = 0.0
            If lay.LegendPosition <> GraphElementPosition.None Then
                For Each s In shown
                    legend.Add(Text(s.Label, lay.LegendFontFamily, lay.LegendPointSize * 96 / 72))
                    legendW = Math.Max(legendW, legend.Last().Width + 40)
                Next
                If lay.LegendPosition = GraphElementPosition.Left Then leftEdge += legendW Else rightEdge -= legendW
            End If

            Dim rx = ax.DataRange.Current(), ry = ay.DataRange.Current()
            Dim tx = Ticks(rx), ty = Ticks(ry)
            Dim labelsY = ty.Select(Function(v) Text(v.ToString("G6"), ay.LabelFontFamily, LabelSize)).ToList()
            Dim labelH = Text("0", ax.LabelFontFamily, LabelSize).Height
            Dim titleX = If(String.IsNullOrEmpty(ax.Title), Nothing, Text(ax.Title, ax.TitleFontFamily, LabelSize + 1))
            Dim titleY = If(String.IsNullOrEmpty(ay.Title), Nothing, Text(ay.Title, ay.TitleFontFamily, LabelSize + 1))
            Dim areaLeft = leftEdge + If(titleY Is Nothing, 0, titleY.Height + 4) + labelsY.Select(Function(f) f.Width).DefaultIfEmpty(0).Max() + 6
            Dim areaBottom = h - 6 - labelH - If(titleX Is Nothing, 0, titleX.Height + 2)
            If rightEdge - areaLeft < 10 OrElse areaBottom - top < 10 Then Return
            Dim area As New Rect(areaLeft, top + labelH / 2, rightEdge - areaLeft, areaBottom - top - labelH / 2)
            Dim sx = Function(v As Double) area.Left + (v - rx(0)) / (rx(1) - rx(0)) * area.Width
            Dim sy = Function(v As Double) area.Bottom - (v - ry(0)) / (ry(1) - ry(0)) * area.Height

            Dim gridX As New Pen(New SolidColorBrush(ax.GridColour), 1), gridY As New Pen(New SolidColorBrush(ay.GridColour), 1)
            For Each v In tx
                Dim x = sx(v), ft = Text(v.ToString("G6"), ax.LabelFontFamily, LabelSize)
                If ax.GridColour.A > 0 Then dc.DrawLine(gridX, New Point(x, area.Top), New Point(x, area.Bottom))
                dc.DrawLine(AxisPen, New Point(x, area.Bottom), New Point(x, area.Bottom + 4))
                dc.DrawText(ft, New Point(x - ft.Width / 2, area.Bottom + 4))
            Next
            For i = 0 To ty.Count - 1
                Dim y = sy(ty(i))
                If ay.GridColour.A > 0 Then dc.DrawLine(gridY, New Point(area.Left, y), New Point(area.Right, y))
                dc.DrawLine(AxisPen, New Point(area.Left - 4, y), New Point(area.Left, y))
                dc.DrawText(labelsY(i), New Point(area.Left - 6 - labelsY(i).Width, y - labelH / 2))
            Next
            dc.DrawRectangle(Nothing, AxisPen, area)
            If titleX IsNot Nothing Then dc.DrawText(titleX, New Point(area.Left + (area.Width - titleX.Width) / 2, area.Bottom + 4 + labelH))
            If titleY IsNot Nothing Then
                Dim c As New Point(leftEdge + titleY.Height / 2, area.Top + area.Height / 2)
                dc.PushTransform(New RotateTransform(-90, c.X, c.Y))
                dc.DrawText(titleY, New Point(c.X - titleY.Width / 2, c.Y - titleY.Height / 2))
                dc.Pop()
            End If

            dc.PushClip(New RectangleGeometry(area))
            For Each s In shown
                Dim pts = s.Points.Where(Function(p) Not (Double.IsNaN(p.X) OrElse Double.IsNaN(p.Y))).Select(Function(p) New Point(sx(p.X), sy(p.Y))).ToList()
                If pts.Count > 1 AndAlso s.LineStyle <> LineStyle.None Then dc.DrawGeometry(Nothing, SeriesPen(s), Line(pts, s.LineStyle))
                If s.SymbolStyle <> SymbolStyle.None Then pts.ForEach(Sub(p) Symbol(dc, s, p))
            Next
            dc.Pop()

            Dim ly = area.Top, lx = If(lay.LegendPosition = GraphElementPosition.Left, 8, w - legendW)
            For i = 0 To legend.Count - 1
                Dim s = shown(i), mid As New Point(lx + 14, ly + legend(i).Height / 2)
                If s.LineStyle <> LineStyle.None Then dc.DrawLine(SeriesPen(s), New Point(lx, mid.Y), New Point(lx + 28, mid.Y))
                If s.SymbolStyle <> SymbolStyle.None Then Symbol(dc, s, mid)
                dc.DrawText(legend(i), New Point(lx + 34, ly))
                ly += legend(i).Height + 2
            Next
        End Sub

        Private Shared Function SeriesPen(s As DataSeries) As Pen
            Dim p As New Pen(New SolidColorBrush(s.LineColour), s.LineWidth)
            Select Case s.LineStyle
                Case LineStyle.Ticks : p.DashStyle = DashStyles.Dot
                Case LineStyle.Crosses : p.DashStyle = DashStyles.DashDot
                Case LineStyle.Short_Dash : p.DashStyle = New DashStyle({2.0, 2.0}, 0)
                Case LineStyle.Dash : p.DashStyle = DashStyles.Dash
            End Select
            Return p
        End Function

        Private Shared Function Line(p As List(Of Point), style As LineStyle) As Geometry
            Dim g As New StreamGeometry()
            Using c = g.Open()
                c.BeginFigure(p(0), False, False)
                For i = 1 To p.Count - 1
                    Dim a = p(i - 1), b = p(i), m = (a.X + b.X) / 2
                    Select Case style
                        Case LineStyle.StepRight : c.LineTo(New Point(b.X, a.Y), True, False)
                        Case LineStyle.StepLeft : c.LineTo(New Point(a.X, b.Y), True, False)
                        Case LineStyle.StepCenter
                            c.LineTo(New Point(m, a.Y), True, False)
                            c.LineTo(New Point(m, b.Y), True, False)
                    End Select
                    If style = LineStyle.Spline Then
                        Dim p0 = p(Math.Max(i - 2, 0)), p3 = p(Math.Min(i + 1, p.Count - 1))
                        c.BezierTo(New Point(a.X + (b.X - p0.X) / 6, a.Y + (b.Y - p0.Y) / 6),
                                   New Point(b.X - (p3.X - a.X) / 6, b.Y - (p3.Y - a.Y) / 6), b, True, True)
                    Else
                        c.LineTo(b, True, False)
                    End If
                Next
            End Using
            Return g
        End Function

        Private Shared Sub Symbol(dc As DrawingContext, s As DataSeries, c As Point)
            Dim r = 4 * s.SymbolScale, b As New SolidColorBrush(s.SymbolColour), pen As New Pen(b, 1.5)
            Select Case s.SymbolStyle
                Case SymbolStyle.Square : dc.DrawRectangle(b, Nothing, New Rect(c.X - r, c.Y - r, 2 * r, 2 * r))
                Case SymbolStyle.Circle : dc.DrawEllipse(b, Nothing, c, r, r)
                Case SymbolStyle.Up_Triangle : Polygon(dc, b, New Point(c.X, c.Y - r), New Point(c.X + r, c.Y + r), New Point(c.X - r, c.Y + r))
                Case SymbolStyle.Down_Triangle : Polygon(dc, b, New Point(c.X, c.Y + r), New Point(c.X + r, c.Y - r), New Point(c.X - r, c.Y - r))
                Case SymbolStyle.Diamond : Polygon(dc, b, New Point(c.X, c.Y - r), New Point(c.X + r, c.Y), New Point(c.X, c.Y + r), New Point(c.X - r, c.Y))
                Case SymbolStyle.Cross
                    dc.DrawLine(pen, New Point(c.X - r, c.Y - r), New Point(c.X + r, c.Y + r))
                    dc.DrawLine(pen, New Point(c.X - r, c.Y + r), New Point(c.X + r, c.Y - r))
                Case SymbolStyle.Plus
                    dc.DrawLine(pen, New Point(c.X - r, c.Y), New Point(c.X + r, c.Y))
                    dc.DrawLine(pen, New Point(c.X, c.Y - r), New Point(c.X, c.Y + r))
                Case SymbolStyle.UpSpike : dc.DrawLine(pen, c, New Point(c.X, c.Y - 2 * r))
                Case SymbolStyle.DownSpike : dc.DrawLine(pen, c, New Point(c.X, c.Y + 2 * r))
                Case SymbolStyle.Curve
                    Dim g As New StreamGeometry()
                    Using gc = g.Open()
                        gc.BeginFigure(New Point(c.X - r, c.Y + r / 2), False, False)
                        gc.ArcTo(New Point(c.X + r, c.Y + r / 2), New Size(r, r), 0, False, SweepDirection.Clockwise, True, False)
                    End Using
                    dc.DrawGeometry(Nothing, pen, g)
            End Select
        End Sub

        Private Shared Sub Polygon(dc As DrawingContext, b As Brush, ParamArray p() As Point)
            Dim g As New StreamGeometry()
            Using c = g.Open()
                c.BeginFigure(p(0), True, True)
                c.PolyLineTo(p.Skip(1).ToList(), True, False)
            End Using
            dc.DrawGeometry(b, Nothing, g)
        End Sub

    End Class

End Namespace
