Imports System.Drawing
Imports FlarenetFramework
Imports Lassalle.Flow

' The flowsheet form reads FlarenetApplication.Instance.CurrentCase, which other tests replace: no parallel runs.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test builds its network through the shared application before opening a PFDMainForm, and
''' the assertions inspect nodes and links straight after New, so the form draws the current case
''' while it is being constructed.
''' </summary>
Public Class PFDTests

    ' Two relief valves into a tee, the tee into a flare tip.
    Private Shared Function NewNetwork() As FlarenetCase
        FlarenetApplication.Instance.CreateNewCase(False)
        Dim c = FlarenetApplication.Instance.CurrentCase
        Dim tee As New Tee, tip As New FlareTip
        c.AddUnitOperation(tee)
        c.AddUnitOperation(tip)
        ' The loop visits both valves and then the tee, giving each its own pipe; the tee was
        ' already added above, so only the valves are added here, which yields four operations and
        ' three pipes.
        For Each up In New UnitOperationBase() {New ReliefValve, New ReliefValve, tee}
            If up IsNot tee Then c.AddUnitOperation(up)
            Dim p As New Pipe
            c.AddUnitOperation(p)
            Assert.True(c.Connect(up, p))
            ' A valve's pipe runs into the tee and the tee's pipe runs into the tip; CType gives
            ' both branches of If the common base type.
            Assert.True(c.Connect(p, If(up Is tee, CType(tip, UnitOperationBase), tee)))
        Next
        Return c
    End Function

    Private Shared Function OpNodes(f As PFD.PFDMainForm) As List(Of Node)
        ' Only nodes tagged with a unit operation count, so free pipe-end nodes and any other
        ' nodes are excluded.
        Return f.m_PFDManager.AddFlow1.Nodes.Where(Function(n) TypeOf n.Tag Is UnitOperationBase).ToList()
    End Function

    <Fact>
    Public Sub DrawsOneNodePerUnitOperationAndOneLinkPerPipeBetweenItsEnds()
        Dim c = NewNetwork()
        Using f As New PFD.PFDMainForm
            Dim nodes = OpNodes(f), links = f.m_PFDManager.AddFlow1.Links
            ' Pipes are drawn as links, not nodes: the non-pipe operations sorted by name must
            ' equal the node tags sorted by name.
            Assert.Equal(c.UnitOperations.Where(Function(u) TypeOf u IsNot Pipe).OrderBy(Function(u) u.Name), nodes.Select(Function(n) n.Tag).Cast(Of UnitOperationBase).OrderBy(Function(u) u.Name))
            Assert.Equal(3, links.Count)
            For Each l In links
                Dim p = DirectCast(l.Tag, Pipe)
                ' A link's origin node carries the pipe's first inlet and its destination node
                ' carries the pipe's first outlet.
                Assert.Same(p.Inlets(0), l.Org.Tag)
                Assert.Same(p.Outlets(0), l.Dst.Tag)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub LayoutRoundTripsThroughTheCase()
        Dim c = NewNetwork()
        Using f As New PFD.PFDMainForm
            Dim tip = OpNodes(f).First(Function(n) TypeOf n.Tag Is FlareTip)
            tip.Location = New PointF(333.5F, 222)
            ' The tip is selected so that RotateClockwise acts on it; one clockwise turn gives
            ' Rotate90FlipNone.
            tip.Selected = True
            f.RotateClockwise()
            f.RouteOrthogonal()
            Assert.True(c.IsDirty)
        End Using
        ' The layout is read after the first form is disposed; the second form has to restore
        ' position, rotation and orthogonal routing from it, and opening that form must leave
        ' PFDLayout unchanged.
        Dim layout = c.PFDLayout
        Using f As New PFD.PFDMainForm
            Dim tip = OpNodes(f).First(Function(n) TypeOf n.Tag Is FlareTip)
            Assert.Equal(New PointF(333.5F, 222), tip.Location)
            Assert.Equal(RotateFlipType.Rotate90FlipNone, tip.ImageOrientation)
            Assert.True(f.m_PFDManager.AddFlow1.Links.All(Function(l) l.Orthogonal))
            Assert.Equal(layout, c.PFDLayout)
        End Using
    End Sub

    <Fact>
    Public Sub PaletteDropOfATeeAddsItToTheCaseAndDeleteRemovesIt()
        Dim c = NewNetwork()
        Using f As New PFD.PFDMainForm
            Dim offered As List(Of UnitOperationBase) = Nothing
            ' Setting ok to True accepts the drop, and offered records the operations the form
            ' passed to the handler.
            AddHandler f.UnitOperationDraggedIn, Sub(ops As List(Of UnitOperationBase), ByRef ok As Boolean)
                                                     offered = ops
                                                     ok = True
                                                 End Sub
            ' The tee dropped at (400, 300) becomes the network's second tee and the last one
            ' returned by GetUnitOperations.
            f.DropItem(New PFD.DragItem(GetType(Tee), New Bitmap(32, 32), 0), New Point(400, 300))
            Dim tee = c.GetUnitOperations(Of Tee)().Last()
            Assert.Same(tee, offered.Single())
            Assert.Equal(2, c.GetUnitOperations(Of Tee)().Count)
            Dim node = OpNodes(f).Single(Function(n) n.Tag Is tee)
            f.m_PFDManager.AddFlow1.SelectedItem = node
            ' Deleting the selected node removes both the tee from the case and its node from the
            ' diagram.
            f.DeleteObjects()
            Assert.DoesNotContain(tee, c.UnitOperations)
            Assert.DoesNotContain(node, f.m_PFDManager.AddFlow1.Nodes)
        End Using
    End Sub

    <Fact>
    Public Sub DropRefusedByTheEditorLeavesTheCaseAsItWas()
        Dim c = NewNetwork()
        Using f As New PFD.PFDMainForm
            ' No UnitOperationDraggedIn handler is attached here, so the dropped pipe is not
            ' accepted: the case keeps 3 pipes and the diagram 3 links and 4 nodes (two valves,
            ' the tee and the tip).
            f.DropItem(New PFD.DragItem(GetType(Pipe), New Bitmap(32, 32), 0), New Point(10, 10))
            Assert.Equal(3, c.GetUnitOperations(Of Pipe)().Count)
            Assert.Equal(3, f.m_PFDManager.AddFlow1.Links.Count)
            Assert.Equal(4, f.m_PFDManager.AddFlow1.Nodes.Count)
        End Using
    End Sub

    <Fact>
    Public Sub DeletingATeeLeavesItsPipesWithFreeEnds()
        Dim c = NewNetwork()
        Using f As New PFD.PFDMainForm
            f.m_PFDManager.AddFlow1.SelectedItem = OpNodes(f).Single(Function(n) TypeOf n.Tag Is Tee)
            f.DeleteObjects()
            Assert.Equal(3, c.GetUnitOperations(Of Pipe)().Count)
            Assert.Equal(3, f.m_PFDManager.AddFlow1.Links.Count)
            ' With the tee gone, its three pipes keep their links; the nodes are the three
            ' remaining operations plus one free-end node for each pipe end that touched the tee.
            Assert.Equal(3 + 3, f.m_PFDManager.AddFlow1.Nodes.Count)
        End Using
    End Sub

    <Fact>
    Public Sub LabelsShowTheCurrentScenariosResultsWithTheirUnits()
        Dim c = NewNetwork()
        c.AddComponent(DataServices.ComponentDataService.Find("Methane"))
        For Each rv In c.GetUnitOperations(Of ReliefValve)()
            ' Every valve is fed 2 so that the rating has flow in all three pipes.
            Feed(c, rv, 2)
        Next
        c.CurrentSolver.RunRating()
        ' The default label type writes the name and then the label's result items.
        Using f As New PFD.PFDMainForm
            ' The labels ask for Mach and Upstream Pressure, in that order.
            f.RefreshTextForUnitOperationByLabel(New ObjectModel.ObservableCollection(Of String) From {"Mach", "Upstream Pressure"})
            Dim l = f.m_PFDManager.AddFlow1.Links.First()
            Dim r = c.CurrentSolver.GetResults(c.CurrentScenario).Pipes.Single(Function(x) x.Pipe Is l.Tag)
            Dim up = UnitConverter.ToDisplay(Common.en_UnitType.Pressure, r.UpstreamPressure)
            ' The link text splits on line feed into name, Mach in G5, and upstream pressure
            ' converted to display units in G5; only the pressure is converted.
            Assert.Equal({r.Name, r.Mach.ToString("G5"), up.ToString("G5")}, l.Text.Split(CChar(vbLf)))
            Assert.Equal(UnitConverter.UnitText(Common.en_UnitType.Pressure), f.GetUnitStringByLabelName("Upstream Pressure"))
        End Using
    End Sub

    <Fact>
    Public Sub FreeEndsOfAPipeFromAGridLieOnTheDiagramClearOfTheNodes()
        Dim c = NewNetwork()
        Using f As New PFD.PFDMainForm
            ' loose has no connections, while tipPipe is joined only to the new tip, so it keeps a
            ' free inlet.
            Dim loose As New Pipe, tip As New FlareTip, tipPipe As New Pipe
            For Each op In New UnitOperationBase() {loose, tip, tipPipe}
                c.AddUnitOperation(op)
            Next
            Assert.True(c.Connect(tipPipe, tip))
            f.DrawUnitOperation(loose, True)
            f.DrawUnitOperation(tip, True)
            ' End nodes are tagged with something that is not a unit operation; three are
            ' expected, two from loose and one from the free inlet of tipPipe.
            Dim ends = f.m_PFDManager.AddFlow1.Nodes.Where(Function(n) n.Tag IsNot Nothing AndAlso TypeOf n.Tag IsNot UnitOperationBase).ToList()
            Assert.Equal(3, ends.Count)
            For Each e In ends
                Assert.True(e.Location.X >= 0 AndAlso e.Location.Y >= 0, e.Location.ToString())
                ' Each end lies at non-negative coordinates and its rectangle overlaps no
                ' operation node.
                Assert.DoesNotContain(OpNodes(f), Function(n) n.Rect.IntersectsWith(e.Rect))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub DragZoomUncheckedGoesBackToSelection()
        NewNetwork()
        Using f As New PFD.PFDMainForm
            f.DragZoomClick(True)
            Assert.Equal(MouseAction.Zoom, f.m_PFDManager.AddFlow1.MouseAction)
            ' Unchecking drag zoom returns the mouse to Select rather than leaving it in Zoom.
            f.DragZoomClick(False)
            Assert.Equal(MouseAction.Select, f.m_PFDManager.AddFlow1.MouseAction)
        End Using
    End Sub

End Class
