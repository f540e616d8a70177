Imports FlarenetFramework
Imports FlarenetFramework.Common
Imports WpfDialogs

''' <summary>
''' xUnit creates a new instance for each test, so the constructor builds a fresh case and network
''' every time.
''' </summary>
Public Class ProfileTests
    ' RV1 -> P1 -> tee (run), RV2 -> P2 -> tee (branch), tee -> P3 -> flare tip; methane, 2 and 3 kg/s.
    Private ReadOnly c As FlarenetCase
    ''' <summary>
    ''' rv2 is kept as a field so the tests can pick it from Sources by reference.
    ''' </summary>
    Private ReadOnly rv2 As New ReliefValve With {.Name = "RV2"}

    Public Sub New()
        FlarenetApplication.Instance.CreateNewCase(False)
        c = FlarenetApplication.Instance.CurrentCase
        c.AddComponent(DataServices.ComponentDataService.Find("Methane"))
        Dim rv1 As New ReliefValve With {.Name = "RV1"}, tee As New Tee With {.Name = "T"}, tip As New FlareTip With {.Name = "Tip"}
        AddChain(c, rv1, New Pipe With {.Name = "P1", .Length = 50}, tee)
        AddChain(c, rv2, New Pipe With {.Name = "P2", .Length = 80}, tee)
        AddChain(c, tee, New Pipe With {.Name = "P3", .Length = 100}, tip)
        Feed(c, rv1, 2)
        Feed(c, rv2, 3)
    End Sub

    <Fact>
    Public Sub TheProfileOfASourceListsItsPipesToTheTipInOrderWithFallingPressure()
        c.CurrentSolver.RunRating()
        Dim vm As New ViewProfileViewModel, enabled = 0
        AddHandler vm.EnableExcelButtonEvent, Sub() enabled += 1
        ' Picking RV2 fills Path with its pipes from source to tip, P2 then P3, skipping P1, and
        ' raises EnableExcelButtonEvent once.
        vm.SelectedSource = vm.Sources.First(Function(s) s Is rv2)
        Assert.Equal({"P2", "P3"}, vm.Path.Select(Function(p) p.Name))
        Assert.Equal(1, enabled)
        For i = 0 To vm.Path.Count - 1
            Assert.True(vm.Path(i).UpstreamPressure > vm.Path(i).DownstreamPressure)
            ' Each pipe loses pressure along its length, and a pipe never starts above the
            ' pressure at which the previous one ends.
            If i > 0 Then Assert.True(vm.Path(i - 1).DownstreamPressure >= vm.Path(i).UpstreamPressure)
        Next
        ' PlotPoints reports its unit through the ByRef argument; the last x is the 80 plus 100 of
        ' P2 and P3, that is 180, converted to display length.
        Dim unit = en_UnitType.None, pts = vm.PlotPoints(0, unit)
        Assert.Equal(en_UnitType.Pressure, unit)
        Assert.Equal(UnitConverter.ToDisplay(en_UnitType.Length, 180), pts.Last()(0), 6)
        For i = 1 To pts.Count - 1
            ' Along the plot, distance never falls and pressure never rises.
            Assert.True(pts(i)(0) >= pts(i - 1)(0) AndAlso pts(i)(1) <= pts(i - 1)(1), "point " & i)
        Next
    End Sub

    <Fact>
    Public Sub BeforeARunThereIsNoProfileAndExcelIsDisabled()
        ' No rating is run here, so selecting a source leaves Path empty and raises the disable
        ' event once.
        Dim vm As New ViewProfileViewModel, disabled = 0
        AddHandler vm.DisableExcelButtonEvent, Sub() disabled += 1
        vm.SelectedSource = vm.Sources(0)
        Assert.Empty(vm.Path)
        Assert.Equal(1, disabled)
    End Sub

    <Fact>
    Public Sub TheFlowMapShowsEachPipesShareOfTheLargestFlow()
        c.CurrentSolver.RunRating()
        Dim vm As New FlowMapViewModel
        Assert.Equal({"P1", "P2", "P3"}, vm.Pipes.Select(Function(p) p.Name))
        ' P1 carries 2, P2 carries 3 and P3 carries 5, so the shares are 2/5 = 0.4, 3/5 = 0.6 and
        ' 5/5 = 1.0.
        Assert.Equal({0.4, 0.6, 1.0}, vm.Pipes.Select(Function(p) Math.Round(p.Share, 6)))
        vm.SelectedResult = "Pressure Drop"
        ' Changing SelectedResult changes what the value text starts with.
        Assert.StartsWith("Pressure Drop ", vm.Pipes(0).ValueText)
    End Sub
End Class
