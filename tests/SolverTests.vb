Imports FlarenetFramework
Imports FlarenetFramework.Common

''' <summary>
''' xUnit builds a new instance for each test, so every test starts from this network with flows of
''' 2 and 3.
''' </summary>
Public Class SolverTests
    ' Two relief valves, tailpipes p1 (tee run) and p2 (tee branch), header p3 to the flare tip; methane.
    Private ReadOnly c As New FlarenetCase()
    Private ReadOnly rv1 As New ReliefValve With {.Name = "RV1"}, rv2 As New ReliefValve With {.Name = "RV2"}
    Private ReadOnly p1 As New Pipe With {.Name = "P1", .Length = 50}, p2 As New Pipe With {.Name = "P2", .Length = 50}, p3 As New Pipe With {.Name = "P3", .Length = 100}

    Public Sub New()
        c.AddComponent(DataServices.ComponentDataService.Find("Methane"))
        Dim tee As New Tee, tip As New FlareTip
        AddChain(c, rv1, p1, tee)
        AddChain(c, rv2, p2, tee)
        AddChain(c, tee, p3, tip)
        SetFlows(2, 3)
    End Sub

    ''' <summary>
    ''' Feed writes into the current scenario's source data, so calling this again replaces the
    ''' earlier flows.
    ''' </summary>
    Private Sub SetFlows(f1 As Double, f2 As Double)
        Feed(c, rv1, f1)
        Feed(c, rv2, f2)
    End Sub

    ''' <summary>
    ''' Every call runs a fresh rating and reads the results for the current scenario only.
    ''' </summary>
    Private Function Rate() As ScenarioResults
        c.CurrentSolver.RunRating()
        Return c.CurrentSolver.GetResults(c.CurrentScenario)
    End Function

    <Fact>
    Public Sub RatingSumsFlowsAndPressuresFallTowardTheTipAndRiseWithFlow()
        Dim r = Rate()
        ' The header P3 carries 2 + 3 = 5, which equals the total flow.
        Assert.Equal(5, r.Pipe("P3").MassFlow, 6)
        Assert.Equal(5, r.TotalFlow, 6)
        Dim bp2 = r.Sources.First(Function(s) s.Source Is rv2).BackPressure
        ' The path runs from RV2's back pressure through P2 and P3 to the fixed end value of
        ' 101325; each step must be strictly lower than the one before.
        Dim path = {bp2, r.Pipe("P2").DownstreamPressure, r.Pipe("P3").UpstreamPressure, r.Pipe("P3").DownstreamPressure, 101325}
        Assert.Equal(bp2, r.Pipe("P2").UpstreamPressure)
        For i = 0 To path.Length - 2
            Assert.True(path(i) > path(i + 1), "pressure does not fall at step " & i)
        Next
        ' A rating leaves the scenario not dirty.
        Assert.False(c.CurrentScenario.Dirty)
        SetFlows(4, 6)
        Dim r2 = Rate()
        ' Doubling both flows to 4 and 6 raises both the header inlet pressure and RV2's back
        ' pressure.
        Assert.True(r2.Pipe("P3").UpstreamPressure > r.Pipe("P3").UpstreamPressure)
        Assert.True(r2.Sources.First(Function(s) s.Source Is rv2).BackPressure > bp2)
    End Sub

    <Fact>
    Public Sub DesignEnlargesAPipeBreakingMachAndKeepsOneThatMeetsIt()
        ' RV2 gets almost no flow, so with both tailpipes at "0.5" only P1, carrying 3, breaks its
        ' Mach limit; P3 is not sizable, so only the tailpipes can change.
        SetFlows(3, 0.001)
        p1.NominalSize = "0.5"
        p2.NominalSize = "0.5"
        p3.Sizable = False
        c.CurrentSolver.CalculationMode = en_CalculationMode.Design
        Dim updated As New List(Of UnitOperationBase)
        ' NodeUpdated collects every operation that the design run changes, and P1 has to be among
        ' them.
        AddHandler c.NodeUpdated, Sub(s, nodes) updated.AddRange(nodes)
        c.CurrentSolver.RunDesign()
        Assert.NotEqual("0.5", p1.NominalSize)
        Assert.Contains(p1, updated)
        Assert.Equal("0.5", p2.NominalSize)
        Dim r = c.CurrentSolver.GetResults(c.CurrentScenario)
        ' After design, no rated pipe breaks its limits.
        Assert.All(r.Pipes, Sub(p) Assert.False(p.BreaksLimits, p.Name))
    End Sub

    <Fact>
    Public Sub DebottleneckLeavesCompliantPipesUnchanged()
        p1.NominalSize = "1"
        p2.NominalSize = "10"
        p3.NominalSize = "12"
        ' Only P1 at "1" has to grow; P2 at "10" and P3 at "12" stay as they are.
        c.CurrentSolver.RunDeBottleneck()
        Assert.NotEqual("1", p1.NominalSize)
        Assert.Equal("10", p2.NominalSize)
        Assert.Equal("12", p3.NominalSize)
    End Sub

    <Fact>
    Public Sub SourceToolsAnnounceTheSourcesTheyChange()
        Dim updated As New List(Of UnitOperationBase)
        AddHandler c.NodeUpdated, Sub(s, nodes) updated.AddRange(nodes)
        c.UpdateRatedFlowForAllSourcesAllScenarios(False, True)
        ' Both tools raise NodeUpdated for RV1 and then RV2, in that order.
        Assert.Equal({rv1, rv2}, updated)
        updated.Clear()
        c.UpdateSrcOutTempForAllSourcesAllScenarios()
        Assert.Equal({rv1, rv2}, updated)
    End Sub

    <Fact>
    Public Sub SensibleToStartRefusesAnUnconnectedPipe()
        Dim message = ""
        ' The network built in the constructor passes; adding an unconnected pipe makes the check
        ' fail with a message that names that pipe.
        Assert.True(c.CurrentSolver.SensibleToStart(message, Nothing))
        c.AddUnitOperation(New Pipe With {.Name = "Loose"})
        Assert.False(c.CurrentSolver.SensibleToStart(message, Nothing))
        Assert.Contains("Loose", message)
    End Sub

    <Fact>
    Public Sub ARunReportsDoneAndItsWarnings()
        Dim done = False
        Dim onDone = Sub() done = True
        ' GoDoneStatus is shared, so the handler is removed in Finally to keep it from firing in
        ' other tests.
        AddHandler ChangeStatusBar.GoDoneStatus, onDone
        Try
            ' A header Mach limit of 0.01 is exceeded in P3, which has to yield a warning sourced
            ' to P3 that mentions Mach.
            c.CurrentScenario.MaxMachHeader = 0.01
            Rate()
        Finally
            RemoveHandler ChangeStatusBar.GoDoneStatus, onDone
        End Try
        Assert.True(done)
        Assert.False(c.CurrentSolver.IsRunning)
        Assert.Contains(c.ErrorMessageManager.ErrorMessages, Function(m) m.ErrorType = en_ErrorType.Warning AndAlso m.Source = "P3" AndAlso m.Message.Contains("Mach"))
    End Sub
End Class
