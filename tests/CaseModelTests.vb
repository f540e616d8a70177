Imports FlarenetFramework
Imports FlarenetFramework.Common

Public Class CaseModelTests

    ''' <summary>
    ''' Replaces the application's current case with a new one and returns it.
    ''' </summary>
    Private Shared Function NewCase() As FlarenetCase
        FlarenetApplication.Instance.CreateNewCase(False)
        Return FlarenetApplication.Instance.CurrentCase
    End Function

    ''' <summary>
    ''' The flow is set only in the current scenario's source data for the valve.
    ''' </summary>
    Private Shared Function AddValve(c As FlarenetCase, name As String, flow As Double) As ReliefValve
        Dim rv As New ReliefValve With {.Name = name}
        c.AddUnitOperation(rv)
        c.CurrentScenario.GetSourceData(rv.UID).MassFlow = flow
        Return rv
    End Function

    <Fact>
    Public Sub NewCaseHasDefaultPreferencesAndOneScenario()
        Dim c = NewCase()
        Assert.Equal(en_Units.SI, c.Preferences.Units)
        ' The application hands out the current case's own preferences object.
        Assert.Same(c.Preferences, FlarenetApplication.Instance.GetPreferences())
        Assert.NotEmpty(c.Preferences.ViewPortsList)
        Assert.NotEmpty(c.Preferences.CustomerLabelList)
        Assert.Single(c.GetScenarios())
        Assert.Same(c.GetScenarios()(0), c.CurrentScenario)
        Assert.False(c.IsDirty)
        Assert.True(FlarenetApplication.Instance.IsNewCase)
    End Sub

    <Fact>
    Public Sub AddingRenamingAndDeletingAUnitOperationRaisesEventsAndMarksTheCaseDirty()
        Dim c = NewCase()
        Dim added As UnitOperationBase = Nothing, deleted As UnitOperationBase = Nothing, oldName As String = Nothing
        ' The handlers are kept in variables so that the same delegates can be removed in Finally.
        ' The events belong to the shared application instance and would otherwise outlive the
        ' test.
        Dim onAdded = Sub(s As Object, n As UnitOperationBase) added = n
        Dim onDeleted = Sub(s As Object, n As UnitOperationBase) deleted = n
        Dim onRenamed = Sub(n As UnitOperationBase, old As String) oldName = old
        AddHandler FlarenetApplication.Instance.NodeAdded, onAdded
        AddHandler FlarenetApplication.Instance.NodeDeleted, onDeleted
        AddHandler FlarenetApplication.Instance.NodeRenamed, onRenamed
        Try
            Dim rv = AddValve(c, "", 1)
            Dim pipe As New Pipe()
            c.AddUnitOperation(pipe)
            Assert.Same(pipe, added)
            ' A pipe added without a name is named "Pipe 1".
            Assert.Equal("Pipe 1", pipe.Name)
            Assert.True(c.IsDirty)
            pipe.Name = "Header"
            ' NodeRenamed passes the name the node had before the change.
            Assert.Equal("Pipe 1", oldName)
            Assert.True(c.Connect(rv, pipe))
            ' The dirty flag is cleared so the next check shows that deleting alone marks the case
            ' dirty.
            c.IsDirty = False
            c.DeleteUnitOperation(pipe)
            Assert.Same(pipe, deleted)
            Assert.True(c.IsDirty)
            ' Deleting the pipe also removes its connection from the valve's outlets.
            Assert.Empty(rv.Outlets)
        Finally
            RemoveHandler FlarenetApplication.Instance.NodeAdded, onAdded
            RemoveHandler FlarenetApplication.Instance.NodeDeleted, onDeleted
            RemoveHandler FlarenetApplication.Instance.NodeRenamed, onRenamed
        End Try
    End Sub

    <Fact>
    Public Sub IgnoringThenRestoringZeroFlowSources()
        Dim c = NewCase()
        Dim idle = AddValve(c, "RV-1", 0), busy = AddValve(c, "RV-2", 5)
        Dim scen = c.CurrentScenario
        ' Each call returns True only if it changed a flag. The first call ignores RV-1, whose
        ' flow is 0, and leaves RV-2 (flow 5). The second call finds nothing left to ignore and
        ' returns False.
        Assert.True(scen.IgnoreZeroFlowSources())
        Assert.True(scen.GetSourceData(idle.UID).Ignored)
        Assert.False(scen.GetSourceData(busy.UID).Ignored)
        Assert.False(scen.IgnoreZeroFlowSources())
        ' Restoring clears the ignore flag set on the zero-flow source.
        Assert.True(scen.RestoreZeroFlowSources())
        Assert.False(scen.GetSourceData(idle.UID).Ignored)
        Dim heard = 0
        AddHandler c.ScenarioChangedEvent, Sub() heard += 1
        c.CurrentScenario = c.AddScenario()
        ' After a new scenario becomes current, the case no longer passes on the old scenario's
        ' event. Of the two raises, only the current scenario's reaches the handler, so the count
        ' is 1.
        scen.RaiseScenarioChangedEvent()
        c.CurrentScenario.RaiseScenarioChangedEvent()
        Assert.Equal(1, heard)
    End Sub

    <Fact>
    Public Sub SingleSourceScenariosOnePerSource()
        Dim c = NewCase()
        Dim rv1 = AddValve(c, "RV-1", 3), rv2 = AddValve(c, "RV-2", 4)
        ' Two sources give two scenarios named "<source> only", added to the existing one for 3 in
        ' total. In each, the other source is ignored and the kept source's flow is carried over.
        FlarenetApplication.Instance.CreateAllPossibleSingleSourceScenarios(False)
        Assert.Equal(3, c.GetScenarios().Count)
        Dim only1 = c.GetScenarios().Single(Function(s) s.Name = "RV-1 only")
        Assert.False(only1.GetSourceData(rv1.UID).Ignored)
        Assert.True(only1.GetSourceData(rv2.UID).Ignored)
        Assert.Equal(3.0, only1.GetSourceData(rv1.UID).MassFlow)
        ' With True, the earlier scenarios are replaced, leaving only the two single-source ones.
        ' The current scenario is moved to one of them.
        FlarenetApplication.Instance.CreateAllPossibleSingleSourceScenarios(True)
        Assert.Equal({"RV-1 only", "RV-2 only"}, c.GetScenarios().Select(Function(s) s.Name))
        Assert.Contains(c.CurrentScenario, c.GetScenarios())
    End Sub

    <Fact>
    Public Sub HypotheticalEstimatesCriticalPropertiesFromMolecularWeightAndBoilingPoint()
        ' n-heptane: Tc 540.2 K, Pc 27.4 bar, acentric factor 0.35
        Dim hypo As New Component With {.Name = "C7*", .Hypothetical = True, .MolecularWeight = 100.2, .NormalBoilingPoint = 371.6}
        ' The estimate starts from only the molecular weight and normal boiling point. Critical
        ' temperature must fall within 5% of 540.2 K (513 to 567). Critical pressure is checked in
        ' Pa, 2.4 to 3.2 million around 2.74 million.
        hypo.EstimateCritical()
        Assert.InRange(hypo.CriticalTemperature, 513, 567)
        Assert.InRange(hypo.CriticalPressure, 2400000, 3200000)
        Assert.InRange(hypo.AcentricFactor, 0.25, 0.45)
        Assert.InRange(hypo.IdealGasCp(298.15), 150, 180)
        Assert.InRange(hypo.Viscosity(298.15), 0.000004, 0.000008)
    End Sub

    <Fact>
    Public Sub DisplayedPressureFollowsTheUnitSet()
        Dim c = NewCase()
        ' British units: 101325 Pa shows as 14.696. 100 °F converts back to 310.928 K, because
        ' (100 − 32) × 5/9 + 273.15 = 310.928.
        Assert.Equal(14.696, UnitConverter.ToDisplay(en_UnitType.Pressure, 101325, en_Units.British), 3)
        Assert.Equal(310.928, UnitConverter.FromDisplay(en_UnitType.Temperature, 100, en_Units.British), 3)
        ' After SetCurrentUnit, calls without a unit set use Metric, where pressure is in bar. So
        ' 101325 Pa shows as 1.01325, and 2.5 bar reads back as 250000 Pa.
        c.SetCurrentUnit(en_Units.Metric)
        Assert.Equal(1.01325, UnitConverter.ToDisplay(en_UnitType.Pressure, 101325), 6)
        Assert.Equal("bar", UnitConverter.UnitText(en_UnitType.Pressure))
        Assert.Equal(250000.0, UnitConverter.FromDisplay(en_UnitType.Pressure, 2.5), 6)
        ' The undefined member is left out of the enum items offered for display.
        Assert.DoesNotContain(GetEnumItems(GetType(en_Units)), Function(i) i.Value.Equals(en_Units.FNET_UNITS_UNDEFINED))
    End Sub

End Class
