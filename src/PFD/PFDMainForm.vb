''' <summary>
''' The flowsheet of the current case: every unit operation as a node, every pipe as a link between its end nodes (a free
''' pipe end is a small dot that connects when dropped on a node), and annotations. Node places, pipe routes and annotations
''' are kept in FlarenetCase.PFDLayout. Changes it makes to the case carry itself as sender.
''' </summary>
Public Class PFDMainForm
    Inherits UserControl

    ''' <summary>
    ''' isClickOnAnno is True exactly when clickedAnnotation is not Nothing. Every click raises this
    ''' event, including clicks on empty space.
    ''' </summary>
    Public Event PFDSingleClick(clickedAnnotation As Annotation, isClickOnAnno As Boolean)
    Public Event PFDDoubleClick(operations As List(Of UnitOperationBase))
    ''' <summary>
    ''' Raised from Flow_ZoomChanged after each change of the zoom factor, carrying the factor now
    ''' in force.
    ''' </summary>
    Public Event PFDZoomFactorChanged(newZoomFactor As Double)
    ''' <summary>New operations were dropped; result True keeps them.</summary>
    Public Event UnitOperationDraggedIn(operations As List(Of UnitOperationBase), ByRef result As Boolean)
    Public Event DisplayLabelTypeChanged()
    ''' <summary>
    ''' Raised by SetMode only when pan mode turns on or off. The argument is the new state.
    ''' </summary>
    Public Event PanModeChanged(panMode As Boolean)

    ''' <summary>
    ''' Owns the AddFlow control the whole screen draws on. It is created before anything else in
    ''' the constructor because Flow is taken from it.
    ''' </summary>
    Public ReadOnly m_PFDManager As PFDManager
    ''' <summary>The window that owns the dialogs the screen opens.</summary>
    Public Property ParentWindow As Object
    Public Property SelectedAnnotation As Annotation

    ''' <summary>
    ''' Items on the diagram carry their meaning in Tag. A UnitOperationBase tag marks an operation
    ''' node or a pipe link, a PipeEnd marks a free pipe end, and an Annotation marks an annotation
    ''' node.
    ''' </summary>
    Private WithEvents Flow As AddFlow
    ''' <summary>
    ''' The case last drawn. CurrentCase compares it by reference to notice a switch of case.
    ''' </summary>
    Private _case As FlarenetCase
    ''' <summary>
    ''' True while DrawCase rebuilds the diagram, so that SaveLayout does not write a half-built
    ''' layout back into the case.
    ''' </summary>
    Private _drawing As Boolean
    ' Layout fields by key: a unit operation's UID (x, y, orientation), a pipe end's UID.in/.out (x, y), a pipe's UID (orthogonal).
    Private ReadOnly _pos As New Dictionary(Of String, String())
    ''' <summary>
    ''' Starts empty, so operations show only their names until RefreshTextForUnitOperationByLabel
    ''' supplies label names.
    ''' </summary>
    Private _labels As IEnumerable(Of String) = New String() {}
    ''' <summary>
    ''' The label type last seen. RefreshPFDFromPreferences compares against it to decide whether to
    ''' raise DisplayLabelTypeChanged.
    ''' </summary>
    Private _displayLabel As Byte
    ''' <summary>
    ''' The place of the next imported source. ResetValuesOnXYAxis resets it and
    ''' AddSourceFromImportSource moves it down.
    ''' </summary>
    Private _importAt As New PointF(40, 40)
    ''' <summary>
    ''' Shared, so a copy made in one flowsheet screen can be pasted into another. It stays Nothing
    ''' until the first copy, which CanPasteObjects checks.
    ''' </summary>
    Private Shared _clip As List(Of ClipItem)

    ''' <summary>
    ''' Tag of the 8 by 8 dot drawn for a pipe end with no operation. Inlet is True for the end on
    ''' the pipe's inlet side, and KeyOf turns it into the layout key UID.in or UID.out.
    ''' </summary>
    Private Class PipeEnd
        Public ReadOnly Pipe As Pipe, Inlet As Boolean
        Public Sub New(pipe As Pipe, inlet As Boolean)
            Me.Pipe = pipe
            Me.Inlet = inlet
        End Sub
    End Class

    ' A copied operation: a detached copy, its source data per scenario, its places and (for a pipe) the copied ends.
    Private Class ClipItem
        Public Op As UnitOperationBase
        Public ReadOnly Data As New Dictionary(Of Scenario, SourceData)
        Public ReadOnly Places As New Dictionary(Of String, PointF)
        ''' <summary>
        ''' Positions within the copied selection of the operation on the pipe's first inlet or
        ''' outlet, or -1 when that operation was not copied, leaving that end free after pasting.
        ''' </summary>
        Public InIdx, OutIdx As Integer
    End Class

    ''' <summary>
    ''' _displayLabel is set before RefreshPFDFromPreferences so that building the control raises no
    ''' DisplayLabelTypeChanged. CurrentCase then draws the current case, if there is one, because
    ''' _case starts as Nothing.
    ''' </summary>
    Public Sub New()
        m_PFDManager = New PFDManager(Me)
        Flow = m_PFDManager.AddFlow1
        Controls.Add(Flow)
        _displayLabel = Prefs().DisplayLabel
        RefreshPFDFromPreferences(Prefs())
        CurrentCase()
    End Sub

    Private Shared Function Prefs() As Preference
        Return FlarenetApplication.Instance.GetPreferences()
    End Function

    ''' <summary>The current case; the diagram is drawn again when another case became current.</summary>
    Private Function CurrentCase() As FlarenetCase
        ' Public entry points call this, so a change of current case is picked up and drawn lazily
        ' at the next call.
        Dim c = FlarenetApplication.Instance.CurrentCase
        If c IsNot _case Then
            _case = c
            DrawCase()
        End If
        Return c
    End Function

#Region "Drawing"
    Private Sub DrawCase()
        _drawing = True
        Flow.Nodes.Clear()
        _pos.Clear()
        If _case IsNot Nothing Then
            ' Layout lines are split on line feeds and fields on "|". A case without a layout yet
            ' is read as an empty string.
            For Each f In If(_case.PFDLayout, "").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Split("|"c))
                ' Lines not starting with "@" are stored by key for later placement. An "@" line
                ' becomes an annotation only with exactly eight fields (marker, x, y, font name,
                ' size, ARGB colour, style, escaped text); any other "@" line is skipped.
                If f(0) <> "@" Then
                    _pos(f(0)) = f
                ElseIf f.Length = 8 Then
                    AddAnnotation(New Annotation With {.PfdFontName = f(3), .PfdFontSize = Num(f(4)), .PfdColor = Color.FromArgb(CInt(f(5))),
                                  .PfdFontStyle = CType(CInt(f(6)), FontStyle), .Text = Uri.UnescapeDataString(f(7))}, New PointF(Num(f(1)), Num(f(2))))
                End If
            Next
            ' False sorts before True, so operations other than pipes are drawn first and each
            ' pipe then finds its end nodes already on the diagram.
            For Each op In _case.UnitOperations.OrderBy(Function(o) TypeOf o Is Pipe).ToList()
                DrawUnitOperation(op, False)
            Next
        End If
        ' Reset after drawing so that imports go to the right of what was just drawn.
        ResetValuesOnXYAxis()
        _drawing = False
    End Sub

    ''' <summary>
    ''' Invariant culture keeps layout numbers stable across locales. 12.5 is always written and
    ''' read as "12.5", never "12,5".
    ''' </summary>
    Private Shared Function Num(s As String) As Single
        Return Single.Parse(s, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Txt(v As Single) As String
        Return v.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Gives the layout key of a tag: the UID for an operation, UID.in or UID.out for a free pipe
    ''' end, and Nothing for an annotation or any other tag.
    ''' </summary>
    Private Shared Function KeyOf(tag As Object) As String
        Dim e = TryCast(tag, PipeEnd)
        If e IsNot Nothing Then Return e.Pipe.UID & If(e.Inlet, ".in", ".out")
        Return TryCast(tag, UnitOperationBase)?.UID
    End Function

    ''' <summary>
    ''' Replaces the whole entry, dropping any stored orientation, and leaves the key in the first
    ''' field as DrawCase does.
    ''' </summary>
    Private Sub Place(key As String, p As PointF)
        _pos(key) = {key, Txt(p.X), Txt(p.Y)}
    End Sub

    Private Function PosOf(key As String, def As PointF) As PointF
        Dim f As String() = Nothing
        ' Entries shorter than three fields, such as a pipe's key|0 route entry, carry no place
        ' and fall back to def.
        If Not _pos.TryGetValue(key, f) OrElse f.Length < 3 Then Return def
        Return New PointF(Num(f(1)), Num(f(2)))
    End Function

    Private Function NodeOf(tag As Object) As Node
        Return Flow.Nodes.FirstOrDefault(Function(n) n.Tag Is tag)
    End Function

    Private Function LinkOf(tag As Object) As Link
        Return Flow.Links.FirstOrDefault(Function(l) l.Tag Is tag)
    End Function

    ''' <summary>The number of nodes upstream of an operation on its longest path.</summary>
    Private Shared Function Level(op As UnitOperationBase, Optional depth As Integer = 0) As Integer
        ' The cap stops the recursion after 30 levels, so connections that loop back on themselves
        ' cannot recurse without end. Pipes are stepped through rather than counted: in source →
        ' pipe → separator, Level(separator) is Level(source) + 1 = 1.
        If depth > 30 Then Return 0
        Return op.Inlets.SelectMany(Function(p) p.Inlets).Select(Function(u) Level(u, depth + 1) + 1).DefaultIfEmpty(0).Max()
    End Function

    ''' <summary>The node of a unit operation other than a pipe, made when missing: at its layout place, else in its flow column.</summary>
    Private Function AddNode(op As UnitOperationBase, Optional img As Image = Nothing) As Node
        Dim n = NodeOf(op)
        ' Pipes are drawn as links by DrawPipe, so this returns Nothing for a pipe without a node
        ' and never makes one.
        If n IsNot Nothing OrElse TypeOf op Is Pipe Then Return n
        ' Default column and row: x is 40 + 150 per level and y is 40 + 90 per operation node
        ' already at that x. An operation at level 2 with two nodes already at x = 340 goes to
        ' (340, 220), unless the layout holds its place.
        Dim x = 40 + 150 * Level(op)
        Dim at = PosOf(op.UID, New PointF(x, 40 + 90 * Flow.Nodes.Where(Function(k) TypeOf k.Tag Is UnitOperationBase AndAlso k.Location.X = x).Count()))
        img = If(img, If(TryCast(GetType(FnetResources.ResourcePFDImages).GetProperty(op.GetType().Name & "0")?.GetValue(Nothing), Image), New Bitmap(32, 32)))
        n = New Node(at.X, at.Y, img.Width, img.Height, TextOf(op)) With {.Image = img, .Tag = op, .DrawColor = Color.DimGray, .TextColor = Prefs().PfdFontColor}
        Dim f As String() = Nothing
        If _pos.TryGetValue(op.UID, f) AndAlso f.Length > 3 Then
            n.ImageOrientation = CType(CInt(f(3)), RotateFlipType)
            ' In RotateFlipType the odd values are quarter turns (for example Rotate90FlipNone =
            ' 1), so width and height are swapped: a 32 wide, 48 high image gets a 48 by 32 node.
            If CInt(f(3)) Mod 2 = 1 Then n.Size = New SizeF(img.Height, img.Width)
        End If
        Flow.Nodes.Add(n)
        Return n
    End Function

    ''' <summary>Draws a pipe's link again from its connections; a pipe no longer in the case loses its link.</summary>
    Private Sub DrawPipe(p As Pipe)
        If p Is Nothing Then Return
        Dim old = LinkOf(p), f As String() = Nothing
        ' An existing link keeps its route style. Otherwise the layout entry UID|1 means
        ' orthogonal.
        Dim ortho = If(old IsNot Nothing, old.Orthogonal, _pos.TryGetValue(p.UID, f) AndAlso f.Length = 2 AndAlso f(1) = "1")
        ' Free-end dots are removed only after their current places are stored, so the redraw
        ' below puts them back where they were, including where the user dragged them.
        For Each d In Flow.Nodes.Where(Function(n) TypeOf n.Tag Is PipeEnd AndAlso DirectCast(n.Tag, PipeEnd).Pipe Is p).ToList()
            Place(KeyOf(d.Tag), d.Location)
            Flow.Nodes.Remove(d)
        Next
        If old IsNot Nothing Then Flow.Links.Remove(old)
        ' At this point the old link and dots are gone. A pipe no longer in the case stays
        ' undrawn, which is how deleted pipes disappear.
        If CurrentCase() Is Nothing OrElse Not _case.UnitOperations.Contains(p) Then Return
        Dim org, dst As Node
        ' The connected side is resolved first, so that a free end can be placed next to it.
        If p.Inlets.Count > 0 Then
            org = EndNode(p, True, Nothing)
            dst = EndNode(p, False, org)
        Else
            dst = EndNode(p, False, Nothing)
            org = EndNode(p, True, dst)
        End If
        Flow.Links.Add(New Link(org, dst, TextOf(p)) With {.Tag = p, .Orthogonal = ortho, .TextColor = Prefs().PfdFontColor})
    End Sub

    Private Function EndNode(p As Pipe, inlet As Boolean, other As Node) As Node
        Dim ops = If(inlet, p.Inlets, p.Outlets)
        If ops.Count > 0 Then Return AddNode(ops(0))
        Dim e As New PipeEnd(p, inlet)
        ' A free end with no placed counterpart goes 80 right of the diagram at y 40. Otherwise it
        ' sits 80 left of the other node for an inlet (not below 0) or 80 right of it for an
        ' outlet, vertically centred. For a 32 by 32 node at (100, 40), an inlet dot lands at (20,
        ' 52).
        Dim def = If(other Is Nothing, New PointF(Flow.GetDiagramSize().Width + 80, 40), New PointF(If(inlet, Math.Max(0, other.Rect.X - 80), other.Rect.Right + 80), other.Rect.Y + other.Rect.Height / 2 - 4))
        Dim at = PosOf(KeyOf(e), def)
        Dim d As New Node(at.X, at.Y, 8, 8) With {.Tag = e, .FillColor = Color.Black}
        Flow.Nodes.Add(d)
        Return d
    End Function

    Private Sub AddAnnotation(ann As Annotation, at As PointF)
        ' An annotation is a 1 by 1 node that only anchors its place.
        ' m_PFDManager.UpdateAnnotation is then called with the annotation.
        Flow.Nodes.Add(New Node(at.X, at.Y, 1, 1) With {.Tag = ann})
        m_PFDManager.UpdateAnnotation(ann)
    End Sub

    ''' <summary>Writes the layout into the case, marking it modified when it changed.</summary>
    Friend Sub SaveLayout()
        ' Only what is on the diagram now is written: one line per node (annotation, operation or
        ' free end) and one per link for its route style.
        If _drawing OrElse CurrentCase() Is Nothing Then Return
        Dim lines As New List(Of String)
        For Each n In Flow.Nodes
            Dim a = TryCast(n.Tag, Annotation)
            If a IsNot Nothing Then
                ' The annotation text is URI-escaped so that "|" or line breaks inside it cannot
                ' split the line or field when DrawCase reads it back.
                lines.Add(String.Join("|", "@", Txt(n.Location.X), Txt(n.Location.Y), a.PfdFontName, Txt(a.PfdFontSize), a.PfdColor.ToArgb(), CInt(a.PfdFontStyle), Uri.EscapeDataString(a.Text)))
            Else
                lines.Add(String.Join("|", KeyOf(n.Tag), Txt(n.Location.X), Txt(n.Location.Y), CInt(n.ImageOrientation)))
            End If
        Next
        lines.AddRange(Flow.Links.Select(Function(l) KeyOf(l.Tag) & If(l.Orthogonal, "|1", "|0")))
        Dim s = String.Join(vbLf, lines)
        ' An unchanged layout leaves the case's dirty flag alone, so repeated saves after no-op
        ' moves do not mark the case modified.
        If s = _case.PFDLayout Then Return
        _case.PFDLayout = s
        _case.IsDirty = True
    End Sub

    ''' <summary>Draws an operation made elsewhere (withConnections: and its pipes too).</summary>
    Public Sub DrawUnitOperation(node As UnitOperationBase, withConnections As Boolean)
        If TypeOf node Is Pipe Then
            DrawPipe(DirectCast(node, Pipe))
        Else
            AddNode(node)
            If withConnections Then
                ' TryCast yields Nothing for connections that are not pipes, and DrawPipe ignores
                ' Nothing.
                For Each p In node.Inlets.Concat(node.Outlets).ToList()
                    DrawPipe(TryCast(p, Pipe))
                Next
            End If
        End If
    End Sub

    Public Sub UpdateNodeForUnitOperation(node As UnitOperationBase, aggregator As Object)
        Dim n = NodeOf(node)
        If n IsNot Nothing Then
            ' Links already drawn are redrawn first, so pipes that lost their connection to this
            ' operation get free ends. DrawUnitOperation then adds links for connections that are
            ' new.
            For Each l In n.Links
                DrawPipe(TryCast(l.Tag, Pipe))
            Next
        End If
        DrawUnitOperation(node, True)
        RefreshTextForUnitOperationWithoutLabel()
    End Sub

    ''' <summary>Removes an operation's node or link; pipes that ended on a removed node keep a free end where it was.</summary>
    Public Sub DeleteNodeForUnitOperation(node As UnitOperationBase)
        Dim n = NodeOf(node)
        ' Without a node the operation is a pipe or was never drawn. DrawPipe removes the link of
        ' a pipe that is no longer in the case.
        If n Is Nothing Then
            DrawPipe(TryCast(node, Pipe))
            Return
        End If
        Dim links = n.Links
        For Each l In links
            ' When the link starts at the deleted node, the pipe's inlet end was there, so that
            ' end's free dot is placed at the node's centre, offset 4 for half the dot size.
            Place(KeyOf(New PipeEnd(DirectCast(l.Tag, Pipe), l.Org Is n)), New PointF(n.Rect.X + n.Rect.Width / 2 - 4, n.Rect.Y + n.Rect.Height / 2 - 4))
        Next
        Flow.Nodes.Remove(n)
        ' The pipes are redrawn from the case's connections, so the operation must already have
        ' left the case. The callers in this class delete it from the case first.
        For Each l In links
            DrawPipe(DirectCast(l.Tag, Pipe))
        Next
    End Sub
#End Region

#Region "Labels"
    Private Function TextOf(op As UnitOperationBase) As String
        Dim kind = CType(Prefs().DisplayLabel, Common.en_DisplayLabelType)
        ' NameOnly shows just the name, ResultsOnly just the label values, and any other type
        ' shows the name above the values. Labels without a value are left out rather than shown
        ' empty.
        Dim lines = If(kind = Common.en_DisplayLabelType.NameOnly, New List(Of String), _labels.Select(Function(l) LabelValue(op, l)).Where(Function(v) v IsNot Nothing).ToList())
        If kind <> Common.en_DisplayLabelType.ResultsOnly Then lines.Insert(0, op.Name)
        Return String.Join(vbLf, lines)
    End Function

    ''' <summary>The value of the property a label names, of the operation, of its data or of its run results in the current scenario, in display units.</summary>
    Private Function LabelValue(op As UnitOperationBase, label As String) As String
        ' Label names are matched to property names with spaces removed, so "Inlet Pressure" looks
        ' up InletPressure.
        Dim name = label.Replace(" ", "")
        ' Only sources have scenario data, and only when the case has a current scenario. For
        ' other operations the second candidate is Nothing and is skipped.
        Dim data As Object = If(TypeOf op Is SourceBase AndAlso CurrentCase()?.CurrentScenario IsNot Nothing, _case.CurrentScenario.GetSourceData(op.UID), Nothing)
        For Each o In New Object() {op, data}
            Dim p = o?.GetType().GetProperty(name)
            If p Is Nothing Then Continue For
            Dim v = p.GetValue(o)
            ' Doubles are converted to display units and shown to five significant digits, so
            ' 101.325123 shows as "101.33".
            If TypeOf v Is Double Then Return UnitConverter.ToDisplay(UnitConverter.UnitTypeOf(o.GetType(), name), CDbl(v)).ToString("G5")
            Return Convert.ToString(v)
        Next
        ' When neither the operation nor its data has the property, the name is looked up in the
        ' solver results of the current scenario. NaN means no value and drops the label.
        Dim ref As New VariableReference With {.ObjectUID = op.UID, .PropertyName = name}
        Dim r = ref.Value(If(CurrentCase()?.CurrentScenario Is Nothing, Nothing, _case.CurrentSolver.GetResults(_case.CurrentScenario)))
        Return If(Double.IsNaN(r), Nothing, UnitConverter.ToDisplay(ref.UnitType, r).ToString("G5"))
    End Function

    Public Function GetUnitStringByLabelName(labelName As String) As String
        Dim name = labelName.Replace(" ", "")
        ' The unit is the first that is not None, found by trying every operation type in the
        ' assembly that holds UnitOperationBase, then SourceData, then a result variable of that
        ' name.
        Return UnitConverter.UnitText(GetType(UnitOperationBase).Assembly.GetTypes().
            Where(Function(t) t.IsSubclassOf(GetType(UnitOperationBase)) OrElse t Is GetType(SourceData)).
            Select(Function(t) UnitConverter.UnitTypeOf(t, name)).Concat({New VariableReference With {.PropertyName = name}.UnitType}).FirstOrDefault(Function(q) q <> Common.en_UnitType.None))
    End Function

    Public Function GetTextLabelWithUnit(labelName As String) As String
        Dim unit = GetUnitStringByLabelName(labelName)
        ' A label without a unit is shown bare. With a unit it reads, for example, "Pressure
        ' [kPa]" when the unit text is "kPa".
        Return If(unit = "", labelName, labelName & " [" & unit & "]")
    End Function

    Public Sub RefreshTextForUnitOperationByLabel(list As ObservableCollection(Of String))
        ' The collection is kept by reference, so later changes to it show at the next text
        ' refresh.
        _labels = list
        RefreshTextForUnitOperationWithoutLabel()
    End Sub

    ''' <summary>Writes every operation's text again: name and/or label values, as the label type says.</summary>
    Public Sub RefreshTextForUnitOperationWithoutLabel()
        For Each i In Flow.Items.Where(Function(k) TypeOf k.Tag Is UnitOperationBase)
            i.Text = TextOf(DirectCast(i.Tag, UnitOperationBase))
            i.TextColor = Prefs().PfdFontColor
        Next
    End Sub

    Public Sub RefreshPFDFromPreferences(prefs As Preference)
        ' The font size is raised to at least 1 because a Font cannot be made with a size of zero
        ' or less.
        Flow.Font = New Font(prefs.PfdFontName, Math.Max(1, prefs.PfdFontSize))
        RefreshTextForUnitOperationWithoutLabel()
        If prefs.DisplayLabel = _displayLabel Then Return
        _displayLabel = prefs.DisplayLabel
        RaiseEvent DisplayLabelTypeChanged()
    End Sub
#End Region

#Region "Palette, import, clipboard"
    ''' <summary>Starts the drag of a palette item; afterwards the window accepts file drops again.</summary>
    Public Sub OnButtonToolboxMouseDown(dragItem As Object)
        ' DoDragDrop returns only when the drag ends, so AllowDrop is set on the owning window
        ' after the drop or cancel.
        If TypeOf dragItem Is DragItem Then Flow.DoDragDrop(dragItem, DragDropEffects.Copy)
        If ParentWindow IsNot Nothing Then ParentWindow.AllowDrop = True
    End Sub

    Private Sub Flow_DragOver(sender As Object, e As DragEventArgs) Handles Flow.DragEnter, Flow.DragOver
        ' Only palette items are accepted. Other dragged data, such as files, show the no-drop
        ' cursor.
        e.Effect = If(e.Data.GetDataPresent(GetType(DragItem)), DragDropEffects.Copy, DragDropEffects.None)
    End Sub

    Private Sub Flow_DragDrop(sender As Object, e As DragEventArgs) Handles Flow.DragDrop
        Dim item = TryCast(e.Data.GetData(GetType(DragItem)), DragItem)
        If item IsNot Nothing Then DropItem(item, Flow.PointToClient(New Point(e.X, e.Y)))
    End Sub

    ''' <summary>Adds a new operation of the item's type at a client point; it stays only when the screen's editor says OK.</summary>
    Friend Sub DropItem(item As DragItem, at As Point)
        Dim c = CurrentCase()
        If c Is Nothing Then Return
        Dim op = CType(Activator.CreateInstance(item.DataType), UnitOperationBase)
        ' The drop point is turned into diagram coordinates and snapped to the grid. A pipe's ends
        ' are placed 100 apart, so a pipe dropped at (200, 120) runs from (200, 120) to (300,
        ' 120).
        Dim p = Flow.SnapToGrid(Flow.ClientToDiagram(at))
        Place(op.UID, p)
        Place(op.UID & ".in", p)
        Place(op.UID & ".out", p + New SizeF(100, 0))
        ' The operation joins the case before it is drawn, so DrawPipe finds it there and draws
        ' its link.
        c.AddUnitOperation(op, Me)
        AddNode(op, item.Icon)
        DrawPipe(TryCast(op, Pipe))
        Dim keep = False
        ' Handlers set keep to True to accept the new operation. With no handler, or if no handler
        ' sets it, the operation is removed again.
        RaiseEvent UnitOperationDraggedIn(New List(Of UnitOperationBase) From {op}, keep)
        If keep Then
            RefreshTextForUnitOperationWithoutLabel()
        Else
            c.DeleteUnitOperation(op, Me)
            DeleteNodeForUnitOperation(op)
        End If
        ' Called on both paths so that the layout matches the diagram whether the operation stayed
        ' or not.
        SaveLayout()
    End Sub

    ''' <summary>Imported sources are placed one below the other in a column right of the diagram.</summary>
    Public Sub ResetValuesOnXYAxis()
        ' An empty diagram starts the column at x 40. Otherwise it starts 40 right of the drawn
        ' diagram.
        _importAt = New PointF(If(Flow.Nodes.Count = 0, 40, Flow.GetDiagramSize().Width + 40), 40)
    End Sub

    ''' <summary>Draws an imported source, adding it to the case (an operation of the item's type) when no operation has that name.</summary>
    Public Sub AddSourceFromImportSource(name As String, item As DragItem)
        Dim c = CurrentCase()
        If c Is Nothing Then Return
        ' An existing operation of that name is reused rather than duplicated, and one that is
        ' already drawn is left where it is.
        Dim op = c.FindUnitOperation(name)
        If op Is Nothing Then
            op = CType(Activator.CreateInstance(item.DataType), UnitOperationBase)
            op.Name = name
            c.AddUnitOperation(op, Me)
        End If
        If NodeOf(op) IsNot Nothing Then Return
        Place(op.UID, _importAt)
        ' Each import moves the next one 90 lower. With a diagram 500 wide, the first source goes
        ' to (540, 40) and the next to (540, 130).
        _importAt.Y += 90
        AddNode(op, item.Icon)
        SaveLayout()
    End Sub

    Public Sub DeleteSourceFromImportSource(uo As UnitOperationBase)
        ' The case is changed before the diagram, so the pipes redrawn by
        ' DeleteNodeForUnitOperation no longer see this source.
        CurrentCase()?.DeleteUnitOperation(uo, Me)
        DeleteNodeForUnitOperation(uo)
        SaveLayout()
    End Sub

    Private Function SelectedOps() As List(Of UnitOperationBase)
        Return Flow.SelectedItems.Select(Function(i) TryCast(i.Tag, UnitOperationBase)).Where(Function(o) o IsNot Nothing).ToList()
    End Function

    ''' <summary>Copies the public settable values (not UID and Name) and a pipe's fittings or a source's composition.</summary>
    Private Shared Sub CopyProps(src As Object, dst As Object)
        ' Values are assigned as they are, so properties holding objects end up shared between
        ' source and copy. UID and Name are skipped so each copy keeps its own identity.
        For Each p In src.GetType().GetProperties().Where(Function(k) k.CanWrite AndAlso k.GetIndexParameters().Length = 0 AndAlso k.Name <> "UID" AndAlso k.Name <> "Name")
            p.SetValue(dst, p.GetValue(src))
        Next
        If TypeOf src Is SourceData Then
            For Each kv In DirectCast(src, SourceData).Composition
                ' Composition entries are written into the target's existing dictionary. New
                ' fitting objects are appended after any fittings the target already has.
                DirectCast(dst, SourceData).Composition(kv.Key) = kv.Value
            Next
        ElseIf TypeOf src Is Pipe Then
            DirectCast(dst, Pipe).Fittings.AddRange(DirectCast(src, Pipe).Fittings.Select(Function(k) New PipeFitting With {.Name = k.Name, .Count = k.Count}))
        End If
    End Sub

    ''' <summary>Copies the selected operations with their places, source data and the connections among them.</summary>
    Public Function CopyObjects() As Boolean
        Dim ops = SelectedOps()
        If ops.Count = 0 Then Return False
        ' Every copy replaces the whole clipboard. An empty selection returns False and leaves the
        ' previous copy in place.
        _clip = New List(Of ClipItem)
        For Each o In ops
            Dim ci As New ClipItem With {.Op = CType(Activator.CreateInstance(o.GetType()), UnitOperationBase), .InIdx = -1, .OutIdx = -1}
            CopyProps(o, ci.Op)
            If TypeOf o Is SourceBase Then
                For Each s In _case.ScenManager
                    ' Source data is cloned per scenario at copy time, so later edits to the
                    ' original do not reach the pasted copy.
                    ci.Data(s) = s.GetSourceData(o.UID).Clone()
                Next
            End If
            Dim n = NodeOf(o), l = LinkOf(o)
            If n IsNot Nothing Then ci.Places("") = n.Location
            If l IsNot Nothing Then
                Dim pts = l.GetPoints()
                ' The link's end points are centres of the free dots or nodes, and subtracting 4
                ' gives the top-left place of an 8 by 8 dot.
                ci.Places(".in") = pts(0) - New SizeF(4, 4)
                ci.Places(".out") = pts(pts.Length - 1) - New SizeF(4, 4)
                ' Only the first inlet and outlet are kept. IndexOf gives -1 for an operation
                ' outside the selection, which PasteObjects reads as no connection.
                If o.Inlets.Count > 0 Then ci.InIdx = ops.IndexOf(o.Inlets(0))
                If o.Outlets.Count > 0 Then ci.OutIdx = ops.IndexOf(o.Outlets(0))
            End If
            _clip.Add(ci)
        Next
        Return True
    End Function

    Public Function CanPasteObjects() As Boolean
        Return _clip IsNot Nothing AndAlso CurrentCase() IsNot Nothing
    End Function

    ''' <summary>Adds copies of the copied operations, each paste a step lower right, and selects them.</summary>
    Public Sub PasteObjects()
        ' Callers are expected to check CanPasteObjects first, which ensures there is a copy and a
        ' case.
        Dim c = CurrentCase(), made As New List(Of UnitOperationBase)
        For Each ci In _clip
            Dim op = CType(Activator.CreateInstance(ci.Op.GetType()), UnitOperationBase)
            CopyProps(ci.Op, op)
            For Each k In ci.Places.Keys.ToList()
                ' The shift is stored back into the clipboard, so each paste steps further: a node
                ' copied at (100, 100) pastes at (130, 130), then (160, 160). Keys are suffixes
                ' added to the new UID, so "" is the node and ".in" and ".out" are the pipe ends.
                ci.Places(k) += New SizeF(30, 30)
                Place(op.UID & k, ci.Places(k))
            Next
            c.AddUnitOperation(op, Me)
            ' Source data is restored only for scenarios still in the case.
            For Each kv In ci.Data.Where(Function(d) c.ScenManager.Contains(d.Key))
                CopyProps(kv.Value, kv.Key.GetSourceData(op.UID))
            Next
            made.Add(op)
        Next
        ' Connections are made only after every copy exists, because the indices refer to
        ' positions in made.
        For i = 0 To made.Count - 1
            If _clip(i).InIdx >= 0 Then c.Connect(made(_clip(i).InIdx), made(i))
            If _clip(i).OutIdx >= 0 Then c.Connect(made(i), made(_clip(i).OutIdx))
        Next
        ' Pipes are drawn last so that their end nodes already exist, as in DrawCase.
        For Each op In made.OrderBy(Function(o) TypeOf o Is Pipe)
            DrawUnitOperation(op, False)
        Next
        Flow.SelectedItem = Nothing
        For Each i In Flow.Items.Where(Function(k) made.Contains(TryCast(k.Tag, UnitOperationBase)))
            i.Selected = True
        Next
        SaveLayout()
    End Sub

    ''' <summary>Deletes the selected operations from the case and the selected annotations.</summary>
    Public Sub DeleteObjects()
        For Each i In Flow.SelectedItems
            Dim op = TryCast(i.Tag, UnitOperationBase)
            ' Annotations only live on the diagram, so removing their node deletes them.
            ' Operations are deleted from the case and then from the diagram.
            If TypeOf i.Tag Is Annotation Then Flow.Nodes.Remove(DirectCast(i, Node))
            If op Is Nothing Then Continue For
            CurrentCase()?.DeleteUnitOperation(op, Me)
            DeleteNodeForUnitOperation(op)
        Next
        SelectedAnnotation = Nothing
        SaveLayout()
    End Sub
#End Region

#Region "Mouse and keys"
    Private Sub Flow_MouseClick(sender As Object, e As MouseEventArgs) Handles Flow.MouseClick
        SelectedAnnotation = TryCast(Flow.GetItemAt(e.Location)?.Tag, Annotation)
        RaiseEvent PFDSingleClick(SelectedAnnotation, SelectedAnnotation IsNot Nothing)
    End Sub

    ''' <summary>An annotation opens its dialog; an operation asks for the editor of the selected operations of its type.</summary>
    Private Sub Flow_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles Flow.MouseDoubleClick
        Dim tag = Flow.GetItemAt(e.Location)?.Tag
        If TypeOf tag Is Annotation Then ShowAnnotationForm(DirectCast(tag, Annotation), False)
        Dim op = TryCast(tag, UnitOperationBase)
        If op Is Nothing Then Return
        ' The editor gets all selected operations of the clicked one's type. If the clicked
        ' operation is not among them, it gets only that one: with three pipes and a tee selected,
        ' double-clicking one of the pipes passes the three pipes.
        Dim ops = SelectedOps().Where(Function(o) o.GetType() Is op.GetType()).ToList()
        If Not ops.Contains(op) Then ops = New List(Of UnitOperationBase) From {op}
        RaiseEvent PFDDoubleClick(ops)
    End Sub

    Private Sub Flow_KeyDown(sender As Object, e As KeyEventArgs) Handles Flow.KeyDown
        If e.KeyCode = Keys.Delete Then DeleteObjects()
    End Sub

    Private Sub Flow_MouseWheel(sender As Object, e As MouseEventArgs) Handles Flow.MouseWheel
        ' Zooms only when Ctrl alone is held, so Ctrl with Shift scrolls normally. Turning the
        ' wheel towards the user (negative delta) zooms out.
        If ModifierKeys <> Keys.Control Then Return
        Flow.ScrollPosition = New Point(m_PFDManager.Scroll_X, m_PFDManager.Scroll_Y)
        Zooming(e.Delta < 0)
    End Sub

    Private Sub Flow_ZoomChanged(sender As Object, e As EventArgs) Handles Flow.ZoomChanged
        m_PFDManager.ScrollChanged()
        RaiseEvent PFDZoomFactorChanged(Flow.ZoomFactor)
    End Sub

    ''' <summary>A pipe end dropped on a node connects to it.</summary>
    Private Sub Flow_ItemsMoved(sender As Object, e As EventArgs) Handles Flow.ItemsMoved
        For Each d In Flow.SelectedItems.OfType(Of Node).Where(Function(n) TypeOf n.Tag Is PipeEnd).ToList()
            ' The dot's centre, 4 in from its corner, decides the target, namely the first
            ' operation node whose rectangle contains it.
            Dim pe = DirectCast(d.Tag, PipeEnd), mid = New PointF(d.Rect.X + 4, d.Rect.Y + 4)
            Dim target = TryCast(Flow.Nodes.FirstOrDefault(Function(n) TypeOf n.Tag Is UnitOperationBase AndAlso n.Rect.Contains(mid))?.Tag, UnitOperationBase)
            ' An inlet end connects target → pipe and an outlet end pipe → target. The link is
            ' redrawn only when the case accepts it, and a refused drop leaves the dot where it
            ' was dropped.
            If target IsNot Nothing AndAlso If(pe.Inlet, _case.Connect(target, pe.Pipe), _case.Connect(pe.Pipe, target)) Then DrawPipe(pe.Pipe)
        Next
        ' Saved even when nothing connected, so moved nodes keep their new places.
        SaveLayout()
    End Sub

    ''' <summary>A link drawn from one node to another becomes a new pipe between them, if the case accepts both connections.</summary>
    Private Sub Flow_LinkAdded(sender As Object, e As ItemEventArgs) Handles Flow.LinkAdded
        ' The drawn link is always cancelled. When the pipe is accepted, its link comes from
        ' DrawPipe instead.
        e.Cancel = True
        Dim l = DirectCast(e.Item, Link), c = CurrentCase()
        Dim a = TryCast(l.Org.Tag, UnitOperationBase), b = TryCast(l.Dst.Tag, UnitOperationBase)
        If a Is Nothing OrElse b Is Nothing OrElse c Is Nothing Then Return
        Dim p As New Pipe
        c.AddUnitOperation(p, Me)
        ' If either connection is refused, even after the first succeeded, the whole pipe is
        ' deleted from the case and DrawPipe then removes anything drawn for it.
        If c.Connect(a, p) AndAlso c.Connect(p, b) Then
            DrawPipe(p)
            SaveLayout()
        Else
            c.DeleteUnitOperation(p, Me)
            DrawPipe(p)
        End If
    End Sub
#End Region

#Region "View"
    Public Sub ZoomTo(factor As Double)
        ' A factor of zero or less is ignored.
        If factor > 0 Then Flow.ZoomFactor = factor
    End Sub

    Public Sub Zooming(zoomOut As Boolean)
        ' Each step is 25 percent, so from 1.0 one step out gives 0.8 and one step in gives 1.25.
        Flow.ZoomFactor = If(zoomOut, Flow.ZoomFactor / 1.25, Flow.ZoomFactor * 1.25)
    End Sub

    Public Sub ZoomAllClick()
        Flow.ZoomToFit()
    End Sub

    Private Sub SetMode(action As MouseAction)
        Dim wasPan = Flow.MouseAction = MouseAction.Pan
        Flow.MouseAction = action
        ' The event fires only when the pan state flips, with the new state. Switching between
        ' zoom and select raises nothing.
        If wasPan <> (action = MouseAction.Pan) Then RaiseEvent PanModeChanged(Not wasPan)
    End Sub

    ''' <summary>Checked: rubber-band zoom for the next drag; unchecked: back to selection.</summary>
    Public Sub DragZoomClick(dragZoom As Boolean?)
        SetMode(If(dragZoom.GetValueOrDefault(), MouseAction.Zoom, MouseAction.Select))
    End Sub

    Public Sub PanModeClick(panMode As Boolean?)
        SetMode(If(panMode.GetValueOrDefault(), MouseAction.Pan, MouseAction.Select))
    End Sub

    ''' <summary>False: a drag between two nodes draws a new pipe.</summary>
    Public Sub ArrangeConnect(off As Boolean)
        SetMode(If(off, MouseAction.Select, MouseAction.AddLink))
    End Sub

    Public Function ToggleGridDisplay() As Boolean
        Flow.GridDraw = Not Flow.GridDraw
        Return Flow.GridDraw
    End Function

    Public Function Coarser() As Boolean
        ' The grid size doubles up to 64. The result says whether a further step is possible, so
        ' 16 → 32 returns True and 32 → 64 returns False.
        Flow.GridSize = Math.Min(64, Flow.GridSize * 2)
        Return Flow.GridSize < 64
    End Function

    Public Function Finer() As Boolean
        ' Integer halving down to 4, so 6 becomes 4 and returns False. The result says whether the
        ' grid can get finer still.
        Flow.GridSize = Math.Max(4, Flow.GridSize \ 2)
        Return Flow.GridSize > 4
    End Function

    Public Function Snap() As Boolean
        Flow.GridSnap = Not Flow.GridSnap
        Return Flow.GridSnap
    End Function

    Public ReadOnly Property HasNodeSelected As Boolean
        Get
            ' Only operation nodes count, not annotations or free pipe-end dots.
            Return Flow.SelectedItems.OfType(Of Node).Any(Function(n) TypeOf n.Tag Is UnitOperationBase)
        End Get
    End Property

    Private Sub EachSelectedNode(action As Action(Of Node))
        For Each n In Flow.SelectedItems.OfType(Of Node).Where(Function(k) TypeOf k.Tag Is UnitOperationBase)
            action(n)
        Next
        ' Saving afterwards stores each node's new ImageOrientation in the fourth field of its
        ' layout line.
        SaveLayout()
    End Sub

    Public Sub RotateClockwise()
        EachSelectedNode(Sub(n) n.RotateClockwise())
    End Sub

    Public Sub FlipVertical()
        EachSelectedNode(Sub(n) n.FlipVertical())
    End Sub

    Public Sub FlipHorizontal()
        EachSelectedNode(Sub(n) n.FlipHorizontal())
    End Sub

    ''' <summary>Switches the selected pipes (all when none is selected) between right-angled and straight routes.</summary>
    Public Sub RouteOrthogonal()
        Dim links = Flow.SelectedItems.OfType(Of Link).ToList()
        If links.Count = 0 Then links = Flow.Links.ToList()
        ' When every chosen pipe is already orthogonal they all become straight; otherwise they
        ' all become orthogonal.
        Dim ortho = Not links.All(Function(l) l.Orthogonal)
        For Each l In links
            l.Orthogonal = ortho
        Next
        SaveLayout()
    End Sub
#End Region

#Region "Print, image and dialogs"
    ''' <summary>printOption: 0 all on one page, 1 selected, 2 visible, 3 all tiled; the label legend goes in the footer.</summary>
    Public Sub PrintPreview(printOption As Integer, labelText As String, unitText As String)
        ' The footer reads "label [unit]" only when a label is given. Negative print options are
        ' treated as 0.
        Dim footer = If(String.IsNullOrEmpty(labelText), Nothing, labelText & " [" & unitText & "]")
        Using d As New PrintPreviewDialog With {.Document = Flow.CreatePrintDocument(CType(Math.Max(0, printOption), PrintArea), footer), .Width = 800, .Height = 600}
            d.ShowDialog(Me)
        End Using
    End Sub

    Public Sub CopyImage(printOption As Integer)
        Clipboard.SetImage(Flow.GetImage(CType(Math.Max(0, printOption), PrintArea)))
    End Sub

    Public Sub SaveImage()
        Using d As New SaveFileDialog With {.Filter = "PNG image|*.png|JPEG image|*.jpg|Bitmap|*.bmp", .FileName = "Flowsheet"}
            If d.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim formats = {Imaging.ImageFormat.Png, Imaging.ImageFormat.Jpeg, Imaging.ImageFormat.Bmp}
            Using img = Flow.GetImage(PrintArea.All)
                ' FilterIndex counts from 1 and the formats follow the filter order, so the second
                ' filter (JPEG) picks formats(1).
                img.Save(d.FileName, formats(d.FilterIndex - 1))
            End Using
        End Using
    End Sub

    ''' <summary>A small modal dialog around one control, with OK and Cancel (and an extra button when given).</summary>
    Private Function Ask(title As String, body As Control, Optional extra As Control = Nothing) As Boolean
        Using f As New Form With {.Text = title, .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent,
                                  .ClientSize = New Size(320, If(TypeOf body Is TextBox, 140, 60)), .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False}
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}, cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
            Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 32}
            ' With right-to-left flow the first control added sits rightmost: Cancel at the right
            ' edge, OK left of it, and any extra button left of OK.
            bar.Controls.AddRange({cancel, ok})
            If extra IsNot Nothing Then bar.Controls.Add(extra)
            body.Dock = DockStyle.Fill
            f.Controls.AddRange({body, bar})
            f.AcceptButton = ok
            f.CancelButton = cancel
            ' Enter and Esc act through the accept and cancel buttons, and only OK returns True.
            Return f.ShowDialog(Me) = DialogResult.OK
        End Using
    End Function

    ''' <summary>Edits an annotation's text, font and colour; a new one with text is placed in the middle of the view.</summary>
    Public Sub ShowAnnotationForm(ann As Annotation, isNew As Boolean)
        If ann Is Nothing Then Return
        Dim w As New Annotation
        ' Edits go to a working copy, so Cancel or blank text leaves the annotation unchanged,
        ' including any font chosen in the meantime.
        CopyProps(ann, w)
        Dim text As New TextBox With {.Multiline = True, .Text = ann.Text}, font As New Button With {.Text = "Font..."}
        AddHandler font.Click,
            Sub()
                Using d As New FontDialog With {.ShowColor = True, .Font = New Font(w.PfdFontName, Math.Max(1, w.PfdFontSize), w.PfdFontStyle), .Color = w.PfdColor}
                    If d.ShowDialog() <> DialogResult.OK Then Return
                    w.PfdFontName = d.Font.Name
                    w.PfdFontSize = d.Font.Size
                    w.PfdFontStyle = d.Font.Style
                    w.PfdColor = d.Color
                End Using
            End Sub
        If Not Ask("Annotation", text, font) OrElse text.Text.Trim() = "" Then Return
        w.Text = text.Text
        CopyProps(w, ann)
        If isNew Then
            ' A new annotation goes at the centre of the visible area, converted to diagram
            ' coordinates.
            AddAnnotation(ann, Flow.ClientToDiagram(New Point(Flow.Width \ 2, Flow.Height \ 2)))
        Else
            m_PFDManager.UpdateAnnotation(ann)
            RaiseEvent PFDSingleClick(ann, True)
        End If
    End Sub

    ''' <summary>Selects a unit operation chosen by name and scrolls it into the middle of the view.</summary>
    Public Sub PopupLocateObjectDialog()
        If CurrentCase() Is Nothing Then Return
        Dim box As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
        ' The list holds the operations themselves, which the combo box shows by their ToString
        ' text.
        box.Items.AddRange(_case.UnitOperations.OrderBy(Function(o) o.Name).ToArray())
        If box.Items.Count > 0 Then box.SelectedIndex = 0
        If Not Ask("Find Object", box) OrElse box.SelectedItem Is Nothing Then Return
        ' Operations other than pipes are found by their node and pipes by their link.
        Dim it As Item = If(CType(NodeOf(box.SelectedItem), Item), LinkOf(box.SelectedItem))
        If it Is Nothing Then Return
        Flow.SelectedItem = it
        Flow.CenterOn(New PointF(it.Bounds.X + it.Bounds.Width / 2, it.Bounds.Y + it.Bounds.Height / 2))
        m_PFDManager.ScrollChanged()
    End Sub
#End Region

End Class
