' Stand-in for the AddFlow diagram control (Lassalle.Flow): a Windows Forms control that draws nodes and links at a zoom,
' scrolls, selects, moves, links and zooms with the mouse, and prints or exports the diagram through System.Drawing.
Namespace Lassalle.Flow

    Public Class AddFlow
        Inherits Control
        Private Const Pad As Integer = 20
        Private ReadOnly _hsb As New HScrollBar With {.Dock = DockStyle.Bottom, .Visible = False}
        Private ReadOnly _vsb As New VScrollBar With {.Dock = DockStyle.Right, .Visible = False}
        Private _zoom As Double = 1
        Private _scroll As Point
        Private _scrollMode As ScrollbarsDisplayMode = ScrollbarsDisplayMode.Both
        Private _gridDraw, _gridSnap As Boolean
        Private _gridSize As Integer = 16
        ' Mouse drag state
        Private _pressed, _moved As Boolean
        Private _downPt, _curPt, _downScroll As Point
        Private _band As Rectangle?
        Private _moveFrom As Dictionary(Of Node, PointF)
        Private _linkFrom As Node

        Public Event SelectionChanged As EventHandler
        Public Event ZoomChanged As EventHandler
        Public Event Scroll As ScrollEventHandler
        ' The user moved the selected nodes with the mouse.
        Public Event ItemsMoved As EventHandler
        ' The user drew a link between two nodes; Cancel takes it away again.
        Public Event LinkAdded As EventHandler(Of ItemEventArgs)

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or
                     ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
            BackColor = Color.White
            Nodes = New ItemCollection(Of Node)(Me)
            Links = New ItemCollection(Of Link)(Me)
            AddHandler _hsb.Scroll, Sub(s, e) ScrollPosition = New Point(e.NewValue, _scroll.Y)
            AddHandler _vsb.Scroll, Sub(s, e) ScrollPosition = New Point(_scroll.X, e.NewValue)
            Controls.Add(_hsb)
            Controls.Add(_vsb)
        End Sub

        Public ReadOnly Property Nodes As ItemCollection(Of Node)
        Public ReadOnly Property Links As ItemCollection(Of Link)
        Public Property MouseAction As MouseAction

        ' Links first, then nodes: the order they are drawn in.
        Public ReadOnly Property Items As List(Of Item)
            Get
                Return Links.Cast(Of Item).Concat(Nodes).ToList()
            End Get
        End Property

        Public ReadOnly Property SelectedItems As List(Of Item)
            Get
                Return Items.Where(Function(i) i.IsSelected).ToList()
            End Get
        End Property

        ' Setting it selects that item alone (Nothing clears the selection).
        Public Property SelectedItem As Item
            Get
                Return SelectedItems.FirstOrDefault()
            End Get
            Set(value As Item)
                SetSelection({value}, False)
            End Set
        End Property

        Private Sub SetSelection(items As IEnumerable(Of Item), keep As Boolean)
            Dim all = Me.Items, changed = False
            For Each i In all
                Dim sel = items.Contains(i) OrElse (keep AndAlso i.IsSelected)
                changed = changed OrElse sel <> i.IsSelected
                i.IsSelected = sel
            Next
            If changed Then OnSelectionChanged(EventArgs.Empty)
        End Sub

        Protected Friend Overridable Sub OnSelectionChanged(e As EventArgs)
            Invalidate()
            RaiseEvent SelectionChanged(Me, e)
        End Sub

        Friend Sub ItemsChanged()
            ScrollPosition = _scroll
        End Sub

        Public Property ZoomFactor As Double
            Get
                Return _zoom
            End Get
            Set(value As Double)
                value = Math.Max(0.05, Math.Min(20, value))
                If value = _zoom Then Return
                Dim v = ViewSize(), c = ClientToDiagram(New Point(v.Width \ 2, v.Height \ 2))
                _zoom = value
                CenterOn(c)
                RaiseEvent ZoomChanged(Me, EventArgs.Empty)
            End Set
        End Property

        ' The top-left of the view in zoomed pixels, kept within the zoomed diagram.
        Public Property ScrollPosition As Point
            Get
                Return _scroll
            End Get
            Set(value As Point)
                Dim c = ContentSize(), v = ViewSize(), old = _scroll
                _scroll = New Point(Math.Max(0, Math.Min(value.X, c.Width - v.Width)), Math.Max(0, Math.Min(value.Y, c.Height - v.Height)))
                SetBar(_hsb, c.Width, v.Width, _scroll.X)
                SetBar(_vsb, c.Height, v.Height, _scroll.Y)
                Invalidate()
                If _scroll.X <> old.X Then RaiseEvent Scroll(Me, New ScrollEventArgs(ScrollEventType.ThumbPosition, old.X, _scroll.X, ScrollOrientation.HorizontalScroll))
                If _scroll.Y <> old.Y Then RaiseEvent Scroll(Me, New ScrollEventArgs(ScrollEventType.ThumbPosition, old.Y, _scroll.Y, ScrollOrientation.VerticalScroll))
            End Set
        End Property

        Private Sub SetBar(b As ScrollBar, content As Integer, view As Integer, value As Integer)
            b.Visible = _scrollMode = ScrollbarsDisplayMode.Both AndAlso content > view
            b.Maximum = Math.Max(content, 1)
            b.LargeChange = Math.Max(view + 1, 1)
            b.SmallChange = 20
            b.Value = Math.Min(value, b.Maximum)
        End Sub

        Public Property ScrollbarsDisplayMode As ScrollbarsDisplayMode
            Get
                Return _scrollMode
            End Get
            Set(value As ScrollbarsDisplayMode)
                _scrollMode = value
                ScrollPosition = _scroll
            End Set
        End Property

        Public ReadOnly Property HorizontalScroll As HScrollBar
            Get
                Return _hsb
            End Get
        End Property

        Public ReadOnly Property VerticalScroll As VScrollBar
            Get
                Return _vsb
            End Get
        End Property

        Public Property GridDraw As Boolean
            Get
                Return _gridDraw
            End Get
            Set(value As Boolean)
                _gridDraw = value : Invalidate()
            End Set
        End Property

        Public Property GridSnap As Boolean
            Get
                Return _gridSnap
            End Get
            Set(value As Boolean)
                _gridSnap = value
            End Set
        End Property

        Public Property GridSize As Integer
            Get
                Return _gridSize
            End Get
            Set(value As Integer)
                _gridSize = Math.Max(2, value) : Invalidate()
            End Set
        End Property

        ' The point on the nearest grid crossing when snapping is on.
        Public Function SnapToGrid(pt As PointF) As PointF
            If Not _gridSnap Then Return pt
            Return New PointF(CSng(Math.Round(pt.X / _gridSize) * _gridSize), CSng(Math.Round(pt.Y / _gridSize) * _gridSize))
        End Function

        ' The extent of the diagram at zoom 1, from the origin to the far edge of the items plus a margin.
        Public Function GetDiagramSize() As Size
            Dim b = ItemsBounds(False)
            Return New Size(CInt(Math.Ceiling(Math.Max(0, b.Right))) + Pad, CInt(Math.Ceiling(Math.Max(0, b.Bottom))) + Pad)
        End Function

        Private Function ItemsBounds(onlySelected As Boolean) As RectangleF
            Dim all = Items.Where(Function(k) Not onlySelected OrElse k.IsSelected).Select(Function(k) k.Bounds).ToList()
            Return If(all.Count = 0, RectangleF.Empty, all.Aggregate(Function(a, b) RectangleF.Union(a, b)))
        End Function

        Private Function ContentSize() As Size
            Dim d = GetDiagramSize()
            Return New Size(CInt(Math.Ceiling(d.Width * _zoom)), CInt(Math.Ceiling(d.Height * _zoom)))
        End Function

        ' The client area left beside the scrollbars that the content needs.
        Private Function ViewSize() As Size
            Dim c = ContentSize(), w = ClientSize.Width, h = ClientSize.Height
            If _scrollMode = ScrollbarsDisplayMode.Both Then
                For i = 1 To 2
                    w = ClientSize.Width - If(c.Height > h, _vsb.Width, 0)
                    h = ClientSize.Height - If(c.Width > w, _hsb.Height, 0)
                Next
            End If
            Return New Size(Math.Max(w, 1), Math.Max(h, 1))
        End Function

        Public Function ClientToDiagram(p As Point) As PointF
            Return New PointF(CSng((p.X + _scroll.X) / _zoom), CSng((p.Y + _scroll.Y) / _zoom))
        End Function

        Public Function DiagramToClient(p As PointF) As Point
            Return New Point(CInt(p.X * _zoom) - _scroll.X, CInt(p.Y * _zoom) - _scroll.Y)
        End Function

        ' Scrolls so that a diagram point comes to the middle of the view.
        Public Sub CenterOn(p As PointF)
            Dim v = ViewSize()
            ScrollPosition = New Point(CInt(p.X * _zoom - v.Width / 2), CInt(p.Y * _zoom - v.Height / 2))
        End Sub

        ' Zooms so that a diagram rectangle fills the view, and centres it.
        Public Sub ZoomRectangle(r As RectangleF)
            Dim v = ViewSize()
            If r.Width > 0 AndAlso r.Height > 0 Then ZoomFactor = Math.Min(v.Width / r.Width, v.Height / r.Height)
            CenterOn(New PointF(r.X + r.Width / 2, r.Y + r.Height / 2))
        End Sub

        Public Sub ZoomToFit()
            If Nodes.Count = 0 Then Return
            Dim r = ItemsBounds(False)
            r.Inflate(Pad, Pad)
            ZoomRectangle(r)
        End Sub

        ' The top item under a client point: nodes before links, the last added first.
        Public Function GetItemAt(p As Point) As Item
            Dim d = ClientToDiagram(p), tol = CSng(4 / _zoom)
            Return Nodes.Cast(Of Item).Reverse().Concat(Links.Reverse()).FirstOrDefault(Function(i) i.HitTest(d, tol))
        End Function

        Private Sub Render(g As Graphics, src As RectangleF, at As PointF, scale As Single, onlySelected As Boolean, live As Boolean)
            Dim state = g.Save()
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.SetClip(New RectangleF(at.X, at.Y, src.Width * scale, src.Height * scale))
            g.TranslateTransform(at.X, at.Y)
            g.ScaleTransform(scale, scale)
            g.TranslateTransform(-src.X, -src.Y)
            If live AndAlso _gridDraw AndAlso _gridSize * scale >= 4 Then
                Using p As New Pen(Color.Gainsboro, 0)
                    For x = Math.Floor(src.X / _gridSize) * _gridSize To src.Right Step _gridSize
                        g.DrawLine(p, CSng(x), src.Top, CSng(x), src.Bottom)
                    Next
                    For y = Math.Floor(src.Y / _gridSize) * _gridSize To src.Bottom Step _gridSize
                        g.DrawLine(p, src.Left, CSng(y), src.Right, CSng(y))
                    Next
                End Using
            End If
            For Each i In Items.Where(Function(k) Not onlySelected OrElse k.IsSelected)
                i.Draw(g, live)
            Next
            g.Restore(state)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim v = ViewSize()
            Render(e.Graphics, New RectangleF(ClientToDiagram(Point.Empty), New SizeF(CSng(v.Width / _zoom), CSng(v.Height / _zoom))), PointF.Empty, CSng(_zoom), False, True)
            Using p As New Pen(SystemColors.Highlight) With {.DashStyle = Drawing2D.DashStyle.Dash}
                If _band.HasValue Then e.Graphics.DrawRectangle(p, _band.Value)
                If _linkFrom IsNot Nothing Then e.Graphics.DrawLine(p, DiagramToClient(New PointF(_linkFrom.Rect.X + _linkFrom.Rect.Width / 2, _linkFrom.Rect.Y + _linkFrom.Rect.Height / 2)), _curPt)
            End Using
            MyBase.OnPaint(e)
        End Sub

        Protected Overrides Sub OnSizeChanged(e As EventArgs)
            MyBase.OnSizeChanged(e)
            ScrollPosition = _scroll
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            If e.Button <> MouseButtons.Left Then Return
            Focus()
            _pressed = True : _moved = False : _downPt = e.Location : _curPt = e.Location : _downScroll = _scroll
            Dim hit = GetItemAt(e.Location)
            Select Case MouseAction
                Case MouseAction.Select
                    If (ModifierKeys And Keys.Control) = Keys.Control Then
                        If hit IsNot Nothing Then hit.Selected = Not hit.Selected Else _band = New Rectangle(e.Location, Size.Empty)
                    ElseIf hit Is Nothing Then
                        SelectedItem = Nothing
                        _band = New Rectangle(e.Location, Size.Empty)
                    Else
                        If Not hit.Selected Then SelectedItem = hit
                        If TypeOf hit Is Node Then _moveFrom = SelectedItems.OfType(Of Node).ToDictionary(Function(n) n, Function(n) n.Location)
                    End If
                Case MouseAction.Zoom
                    _band = New Rectangle(e.Location, Size.Empty)
                Case MouseAction.AddLink
                    _linkFrom = TryCast(hit, Node)
            End Select
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If Not _pressed Then Return
            _curPt = e.Location
            _moved = _moved OrElse Math.Abs(e.X - _downPt.X) + Math.Abs(e.Y - _downPt.Y) > 3
            If MouseAction = MouseAction.Pan Then
                ScrollPosition = New Point(_downScroll.X - e.X + _downPt.X, _downScroll.Y - e.Y + _downPt.Y)
            ElseIf _moveFrom IsNot Nothing AndAlso _moved Then
                ' The first node lands on the grid and the others keep their places relative to it.
                Dim first = _moveFrom.First().Value
                Dim target = SnapToGrid(New PointF(CSng(first.X + (e.X - _downPt.X) / _zoom), CSng(first.Y + (e.Y - _downPt.Y) / _zoom)))
                For Each kv In _moveFrom
                    kv.Key.Location = New PointF(Math.Max(0, kv.Value.X + target.X - first.X), Math.Max(0, kv.Value.Y + target.Y - first.Y))
                Next
            ElseIf _band.HasValue Then
                _band = Rectangle.FromLTRB(Math.Min(_downPt.X, e.X), Math.Min(_downPt.Y, e.Y), Math.Max(_downPt.X, e.X), Math.Max(_downPt.Y, e.Y))
            End If
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            If _pressed AndAlso e.Button = MouseButtons.Left Then
                _pressed = False
                If _band.HasValue Then
                    Dim b = _band.Value, tl = ClientToDiagram(b.Location), br = ClientToDiagram(New Point(b.Right, b.Bottom))
                    Dim r = RectangleF.FromLTRB(tl.X, tl.Y, br.X, br.Y)
                    _band = Nothing
                    If MouseAction = MouseAction.Zoom Then
                        If b.Width > 4 AndAlso b.Height > 4 Then ZoomRectangle(r)
                        MouseAction = MouseAction.Select
                    Else
                        ' Nodes the band touches, and links whose both ends it touches.
                        Dim hit = Nodes.Where(Function(n) n.Rect.IntersectsWith(r)).ToList()
                        SetSelection(hit.Cast(Of Item).Concat(Links.Where(Function(l) hit.Contains(l.Org) AndAlso hit.Contains(l.Dst))), True)
                    End If
                ElseIf _moveFrom IsNot Nothing AndAlso _moved Then
                    RaiseEvent ItemsMoved(Me, EventArgs.Empty)
                ElseIf _linkFrom IsNot Nothing Then
                    Dim dst = TryCast(GetItemAt(e.Location), Node)
                    If dst IsNot Nothing AndAlso dst IsNot _linkFrom Then
                        Dim l As New Link(_linkFrom, dst), args As New ItemEventArgs(l)
                        Links.Add(l)
                        RaiseEvent LinkAdded(Me, args)
                        If args.Cancel Then Links.Remove(l)
                    End If
                End If
                _moveFrom = Nothing : _linkFrom = Nothing
                Invalidate()
            End If
            MyBase.OnMouseUp(e)
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            ScrollPosition = New Point(_scroll.X, _scroll.Y - e.Delta \ 3)
            MyBase.OnMouseWheel(e)
        End Sub

        ' The diagram region an area names: the items (all or selected) with a margin, or the view.
        Private Function AreaBounds(area As PrintArea) As RectangleF
            If area = PrintArea.Visible Then
                Dim v = ViewSize()
                Return New RectangleF(ClientToDiagram(Point.Empty), New SizeF(CSng(v.Width / _zoom), CSng(v.Height / _zoom)))
            End If
            Dim r = ItemsBounds(area = PrintArea.Selected)
            r.Inflate(Pad, Pad)
            Return r
        End Function

        ' A picture of the area, at the view's zoom for Visible and at zoom 1 otherwise.
        Public Function GetImage(area As PrintArea) As Bitmap
            Dim r = AreaBounds(area), scale = If(area = PrintArea.Visible, CSng(_zoom), 1.0F)
            Dim bmp As New Bitmap(Math.Max(1, CInt(Math.Ceiling(r.Width * scale))), Math.Max(1, CInt(Math.Ceiling(r.Height * scale))))
            Using g = Graphics.FromImage(bmp)
                g.Clear(BackColor)
                Render(g, r, PointF.Empty, scale, area = PrintArea.Selected, False)
            End Using
            Return bmp
        End Function

        ' A document printing the area fitted to one page, or for Tiled at zoom 1 over as many pages as it takes;
        ' the footer text goes at the bottom of each page.
        Public Function CreatePrintDocument(area As PrintArea, Optional footer As String = Nothing) As PrintDocument
            Dim doc As New PrintDocument, page = 0, r = AreaBounds(area)
            AddHandler doc.BeginPrint, Sub(s, e) page = 0
            AddHandler doc.PrintPage,
                Sub(s, e)
                    Dim m = e.MarginBounds, fh = 0.0F
                    If Not String.IsNullOrEmpty(footer) Then
                        fh = e.Graphics.MeasureString(footer, Font, m.Width).Height
                        e.Graphics.DrawString(footer, Font, Brushes.Black, New RectangleF(m.X, m.Bottom - fh, m.Width, fh))
                    End If
                    Dim w = m.Width, h = Math.Max(1, m.Height - fh)
                    If area = PrintArea.Tiled Then
                        Dim cols = Math.Max(1, CInt(Math.Ceiling(r.Width / w))), rows = Math.Max(1, CInt(Math.Ceiling(r.Height / h)))
                        Render(e.Graphics, New RectangleF(r.X + (page Mod cols) * w, r.Y + (page \ cols) * h, w, h), m.Location, 1, False, False)
                        page += 1
                        e.HasMorePages = page < cols * rows
                    Else
                        Render(e.Graphics, r, m.Location, Math.Min(1, Math.Min(w / r.Width, h / r.Height)), area = PrintArea.Selected, False)
                    End If
                End Sub
            Return doc
        End Function
    End Class

End Namespace
