' Stand-in for the AddFlow diagram control (Lassalle.Flow): the items a diagram holds, nodes and the links between them.
' Coordinates are diagram units (one unit is one pixel at zoom 1).
Namespace Lassalle.Flow

    Public Enum ScrollbarsDisplayMode
        None
        Both
    End Enum

    ' What a left drag on the diagram does.
    Public Enum MouseAction
        [Select]
        Pan
        Zoom
        AddLink
    End Enum

    ' In the order of the flowsheet's print options (0..3).
    Public Enum PrintArea
        All
        Selected
        Visible
        Tiled
    End Enum

    Public Class ItemEventArgs
        Inherits EventArgs
        Public Sub New(item As Item)
            Me.Item = item
        End Sub
        Public ReadOnly Property Item As Item
        Public Property Cancel As Boolean
    End Class

    Public MustInherit Class Item
        Friend Owner As AddFlow
        Friend IsSelected As Boolean
        Private _text As String = ""
        Private _font As Font
        Private _textColor As Color = Color.Black
        Private _drawColor As Color
        Protected Shared ReadOnly Measurer As Graphics = Graphics.FromImage(New Bitmap(1, 1))

        Public Property Tag As Object

        Public ReadOnly Property AddFlow As AddFlow
            Get
                Return Owner
            End Get
        End Property

        Protected Sub Changed()
            If Owner IsNot Nothing Then Owner.ItemsChanged()
        End Sub

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = If(value, "") : Changed()
            End Set
        End Property

        ' Nothing means the control's font.
        Public Property Font As Font
            Get
                Return If(_font, If(Owner IsNot Nothing, Owner.Font, Control.DefaultFont))
            End Get
            Set(value As Font)
                _font = value : Changed()
            End Set
        End Property

        Public Property TextColor As Color
            Get
                Return _textColor
            End Get
            Set(value As Color)
                _textColor = value : Changed()
            End Set
        End Property

        ' Border of a node, line of a link; Transparent draws none.
        Public Property DrawColor As Color
            Get
                Return _drawColor
            End Get
            Set(value As Color)
                _drawColor = value : Changed()
            End Set
        End Property

        Public Property Selected As Boolean
            Get
                Return IsSelected
            End Get
            Set(value As Boolean)
                If value = IsSelected Then Return
                IsSelected = value
                If Owner IsNot Nothing Then Owner.OnSelectionChanged(EventArgs.Empty)
            End Set
        End Property

        Public MustOverride ReadOnly Property Bounds As RectangleF
        Friend MustOverride Function HitTest(pt As PointF, tolerance As Single) As Boolean
        Friend MustOverride Sub Draw(g As Graphics, showSelection As Boolean)

        ' Centred in a rectangle wider than the measured one: text drawn at a zoom is wider than measured and would wrap out of sight.
        Protected Sub DrawText(g As Graphics, r As RectangleF, vertical As StringAlignment)
            If _text = "" Then Return
            Using b As New SolidBrush(_textColor), f As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = vertical}
                g.DrawString(_text, Font, b, RectangleF.Inflate(r, r.Width, 0), f)
            End Using
        End Sub
    End Class

    Public Class Node
        Inherits Item
        Private _rect As RectangleF
        Private _image As Image
        Private _oriented As Image
        Private _orientation As RotateFlipType
        Private _fillColor As Color = Color.Transparent

        Public Sub New()
            DrawColor = Color.Transparent
        End Sub

        Public Sub New(x As Single, y As Single, width As Single, height As Single, Optional text As String = "")
            Me.New()
            _rect = New RectangleF(x, y, width, height)
            Me.Text = text
        End Sub

        Public Property Rect As RectangleF
            Get
                Return _rect
            End Get
            Set(value As RectangleF)
                _rect = value : Changed()
            End Set
        End Property

        Public Property Location As PointF
            Get
                Return _rect.Location
            End Get
            Set(value As PointF)
                Rect = New RectangleF(value, _rect.Size)
            End Set
        End Property

        Public Property Size As SizeF
            Get
                Return _rect.Size
            End Get
            Set(value As SizeF)
                Rect = New RectangleF(_rect.Location, value)
            End Set
        End Property

        Public Property Image As Image
            Get
                Return _image
            End Get
            Set(value As Image)
                _image = value : _oriented = Nothing : Changed()
            End Set
        End Property

        ' How the image is turned and mirrored when drawn (rotation first, then the horizontal flip).
        Public Property ImageOrientation As RotateFlipType
            Get
                Return _orientation
            End Get
            Set(value As RotateFlipType)
                _orientation = value : _oriented = Nothing : Changed()
            End Set
        End Property

        Public Property FillColor As Color
            Get
                Return _fillColor
            End Get
            Set(value As Color)
                _fillColor = value : Changed()
            End Set
        End Property

        ' Orientation value = quarter turns + 4 * flipped; a turn after a flip runs the other way.
        Public Sub RotateClockwise()
            Dim v = CInt(_orientation), flipped = v >= 4
            Dim c = New PointF(_rect.X + _rect.Width / 2, _rect.Y + _rect.Height / 2)
            _rect = New RectangleF(c.X - _rect.Height / 2, c.Y - _rect.Width / 2, _rect.Height, _rect.Width)
            ImageOrientation = CType((v + If(flipped, 3, 1)) Mod 4 + If(flipped, 4, 0), RotateFlipType)
        End Sub

        Public Sub FlipHorizontal()
            ImageOrientation = CType(CInt(_orientation) Xor 4, RotateFlipType)
        End Sub

        Public Sub FlipVertical()
            Dim v = CInt(_orientation) Xor 4
            ImageOrientation = CType((v + 2) Mod 4 + (v And 4), RotateFlipType)
        End Sub

        Public ReadOnly Property Links As List(Of Link)
            Get
                If Owner Is Nothing Then Return New List(Of Link)
                Return Owner.Links.Where(Function(l) l.Org Is Me OrElse l.Dst Is Me).ToList()
            End Get
        End Property

        ' A node with an image carries its text below the image; one without, inside its rectangle.
        Private Function TextRect() As RectangleF
            If _image Is Nothing Then Return _rect
            Dim sz = Measurer.MeasureString(Text, Font)
            Return New RectangleF(_rect.X + (_rect.Width - sz.Width) / 2, _rect.Bottom + 2, sz.Width, sz.Height)
        End Function

        Public Overrides ReadOnly Property Bounds As RectangleF
            Get
                Return If(_image Is Nothing OrElse Text = "", _rect, RectangleF.Union(_rect, TextRect()))
            End Get
        End Property

        Friend Overrides Function HitTest(pt As PointF, tolerance As Single) As Boolean
            Return _rect.Contains(pt)
        End Function

        Friend Overrides Sub Draw(g As Graphics, showSelection As Boolean)
            If _fillColor.A > 0 Then
                Using b As New SolidBrush(_fillColor)
                    g.FillRectangle(b, _rect)
                End Using
            End If
            If _image IsNot Nothing Then
                If _oriented Is Nothing Then
                    _oriented = CType(_image.Clone(), Image)
                    _oriented.RotateFlip(_orientation)
                End If
                g.DrawImage(_oriented, _rect)
            End If
            If DrawColor.A > 0 Then
                Using p As New Pen(DrawColor, 0)
                    g.DrawRectangle(p, _rect.X, _rect.Y, _rect.Width, _rect.Height)
                End Using
            End If
            DrawText(g, TextRect(), If(_image Is Nothing, StringAlignment.Center, StringAlignment.Near))
            If showSelection AndAlso Selected Then
                Using p As New Pen(SystemColors.Highlight, 0) With {.DashStyle = Drawing2D.DashStyle.Dash}
                    g.DrawRectangle(p, _rect.X - 3, _rect.Y - 3, _rect.Width + 6, _rect.Height + 6)
                End Using
            End If
        End Sub
    End Class

    Public Class Link
        Inherits Item
        Private _org, _dst As Node
        Private _orthogonal As Boolean
        Private _arrowDst As Boolean = True

        Public Sub New(org As Node, dst As Node, Optional text As String = "")
            _org = org : _dst = dst
            DrawColor = Color.Black
            Me.Text = text
        End Sub

        Public Property Org As Node
            Get
                Return _org
            End Get
            Set(value As Node)
                _org = value : Changed()
            End Set
        End Property

        Public Property Dst As Node
            Get
                Return _dst
            End Get
            Set(value As Node)
                _dst = value : Changed()
            End Set
        End Property

        ' Bend points between the two ends; when empty the link is straight or, if Orthogonal, routed in right angles.
        Public ReadOnly Property Points As New List(Of PointF)

        Public Property Orthogonal As Boolean
            Get
                Return _orthogonal
            End Get
            Set(value As Boolean)
                _orthogonal = value : Changed()
            End Set
        End Property

        Public Property ArrowDst As Boolean
            Get
                Return _arrowDst
            End Get
            Set(value As Boolean)
                _arrowDst = value : Changed()
            End Set
        End Property

        Private Shared Function Center(r As RectangleF) As PointF
            Return New PointF(r.X + r.Width / 2, r.Y + r.Height / 2)
        End Function

        ' Where the line from the rectangle's centre toward a point leaves the rectangle.
        Private Shared Function Clip(r As RectangleF, toward As PointF) As PointF
            Dim c = Center(r), dx = toward.X - c.X, dy = toward.Y - c.Y, t = 1.0F
            If dx <> 0 Then t = Math.Min(t, r.Width / 2 / Math.Abs(dx))
            If dy <> 0 Then t = Math.Min(t, r.Height / 2 / Math.Abs(dy))
            Return New PointF(c.X + dx * t, c.Y + dy * t)
        End Function

        ' The drawn line: from the border of Org through the bends to the border of Dst.
        Public Function GetPoints() As PointF()
            Dim a = Center(_org.Rect), b = Center(_dst.Rect)
            Dim pts As New List(Of PointF) From {a}
            If Points.Count > 0 Then
                pts.AddRange(Points)
            ElseIf _orthogonal Then
                If Math.Abs(b.X - a.X) >= Math.Abs(b.Y - a.Y) Then
                    Dim m = (a.X + b.X) / 2
                    pts.Add(New PointF(m, a.Y)) : pts.Add(New PointF(m, b.Y))
                Else
                    Dim m = (a.Y + b.Y) / 2
                    pts.Add(New PointF(a.X, m)) : pts.Add(New PointF(b.X, m))
                End If
            End If
            pts.Add(b)
            pts(0) = Clip(_org.Rect, pts(1))
            pts(pts.Count - 1) = Clip(_dst.Rect, pts(pts.Count - 2))
            Return pts.ToArray()
        End Function

        Public Overrides ReadOnly Property Bounds As RectangleF
            Get
                Dim pts = GetPoints()
                Dim x = pts.Min(Function(p) p.X), y = pts.Min(Function(p) p.Y)
                Return New RectangleF(x, y, pts.Max(Function(p) p.X) - x, pts.Max(Function(p) p.Y) - y)
            End Get
        End Property

        Friend Overrides Function HitTest(pt As PointF, tolerance As Single) As Boolean
            Dim pts = GetPoints()
            For i = 0 To pts.Length - 2
                Dim a = pts(i), dx = pts(i + 1).X - a.X, dy = pts(i + 1).Y - a.Y
                Dim len2 = dx * dx + dy * dy
                Dim t = If(len2 = 0, 0, Math.Max(0, Math.Min(1, ((pt.X - a.X) * dx + (pt.Y - a.Y) * dy) / len2)))
                Dim ex = a.X + t * dx - pt.X, ey = a.Y + t * dy - pt.Y
                If ex * ex + ey * ey <= tolerance * tolerance Then Return True
            Next
            Return False
        End Function

        Friend Overrides Sub Draw(g As Graphics, showSelection As Boolean)
            Dim pts = GetPoints(), sel = showSelection AndAlso Selected
            Dim color = If(sel, SystemColors.Highlight, DrawColor)
            Using p As New Pen(color, If(sel, 2.0F, 1.0F)), b As New SolidBrush(color)
                g.DrawLines(p, pts)
                Dim tip = pts(pts.Length - 1), from = pts(pts.Length - 2)
                Dim dx = tip.X - from.X, dy = tip.Y - from.Y, len = CSng(Math.Sqrt(dx * dx + dy * dy))
                If _arrowDst AndAlso len > 0 Then
                    dx /= len : dy /= len
                    g.FillPolygon(b, {tip, New PointF(tip.X - 8 * dx - 4 * dy, tip.Y - 8 * dy + 4 * dx), New PointF(tip.X - 8 * dx + 4 * dy, tip.Y - 8 * dy - 4 * dx)})
                End If
            End Using
            Dim i = (pts.Length - 1) \ 2
            Dim m As New PointF((pts(i).X + pts(i + 1).X) / 2, (pts(i).Y + pts(i + 1).Y) / 2)
            DrawText(g, New RectangleF(m.X - 200, m.Y - 100, 400, 200), StringAlignment.Center)
        End Sub
    End Class

    ' Nodes or links of one diagram: adding gives the item its diagram, removing a node removes its links.
    Public Class ItemCollection(Of T As Item)
        Inherits Collection(Of T)
        Private ReadOnly _owner As AddFlow

        Friend Sub New(owner As AddFlow)
            _owner = owner
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As T)
            item.Owner = _owner
            MyBase.InsertItem(index, item)
            _owner.ItemsChanged()
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Dim item = Me(index)
            MyBase.RemoveItem(index)
            item.Owner = Nothing
            If TypeOf item Is Node Then
                For Each l In _owner.Links.Where(Function(k) k.Org Is item OrElse k.Dst Is item).ToList()
                    _owner.Links.Remove(l)
                Next
            End If
            If item.IsSelected Then item.IsSelected = False : _owner.OnSelectionChanged(EventArgs.Empty)
            _owner.ItemsChanged()
        End Sub

        Protected Overrides Sub ClearItems()
            While Count > 0
                RemoveAt(Count - 1)
            End While
        End Sub
    End Class

End Namespace
