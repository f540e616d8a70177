Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>
    ''' A flare network case: components, unit operations and their connections, scenarios with their source data,
    ''' preferences and pipe class. Changes made through it or its objects mark it modified (IsDirty) and the
    ''' scenarios' results out of date (Scenario.Dirty). Case files extend this class in another part.
    ''' </summary>
    Partial Public Class FlarenetCase
        Public Event CurrentScenarioChanged()
        Public Event NodeAdded(sender As Object, node As UnitOperationBase)
        Public Event NodeDeleted(sender As Object, node As UnitOperationBase)
        Public Event NodeUpdated(sender As Object, nodes As List(Of UnitOperationBase))
        Public Event NodeRenamed(node As UnitOperationBase, oldName As String)
        ''' <summary>The current scenario's ScenarioChangedEvent, whichever scenario is current.</summary>
        Public Event ScenarioChangedEvent()

        Private WithEvents _currentScenario As Scenario

        Public Sub New()
            ScenManager = New ScenarioList(Me)
            CurrentSolver = New Solver(Me)
            CurrentScenario = AddScenario()
            IsDirty = False
        End Sub

        Public Property CaseFileName As String = ""
        Public Property Description As String = ""
        ''' <summary>Asked for when the case is opened; empty for none.</summary>
        Public Property Password As String = ""
        ''' <summary>The shell's screen layout, kept with the case.</summary>
        Public Property WorkspaceXaml As String = ""
        Public Property IsDynamicMode As Boolean
        Public Property IsDirty As Boolean
        Public ReadOnly Property Preferences As New Preference()
        Public ReadOnly Property CurrentSolver As Solver
        Public ReadOnly Property ScenManager As ScenarioList
        Public ReadOnly Property ErrorMessageManager As New ErrorMessageManager()
        Public ReadOnly Property Messages As New Messages()
        Public ReadOnly Property PipeSizes As PipeSizeList = PipeSizeList.LoadDefault()
        Public ReadOnly Property Components As New List(Of Component)
        Public ReadOnly Property UnitOperations As New List(Of UnitOperationBase)
        Public ReadOnly Property DataLoggers As New List(Of DataLoggerObject)

        ' Set by the file loader for an older case (Ask*); the update dialog's answers come back in the others.
        Public Property ShowUpdatePrompt As Boolean
        Public Property AskUpdateAPIRatingCode As Boolean
        Public Property AskRecalculateSources As Boolean
        Public Property AskRecalculateNetwork As Boolean
        Public Property AskUpdateComponentDB As Boolean
        Public Property UpdateAPIRatingCode As Boolean
        Public Property UpdateAPILiquidMethod As Boolean
        Public Property RecalculateSources As Boolean
        Public Property RecalculateNetwork As Boolean
        Public Property UpdateComponentDB As Boolean

        ''' <summary>Setting another scenario raises CurrentScenarioChanged.</summary>
        Public Property CurrentScenario As Scenario
            Get
                Return _currentScenario
            End Get
            Set(value As Scenario)
                If value Is _currentScenario Then Return
                _currentScenario = value
                RaiseEvent CurrentScenarioChanged()
            End Set
        End Property

        Private Sub CurrentScenarioDataChanged() Handles _currentScenario.ScenarioChangedEvent
            RaiseEvent ScenarioChangedEvent()
        End Sub

        Public Function GetScenarios() As ScenarioList
            Return ScenManager
        End Function

        Public Function GetCurrentUnit() As en_Units
            Return Preferences.Units
        End Function

        Public Sub SetCurrentUnit(units As en_Units)
            Preferences.Units = units
        End Sub

        ''' <summary>Marks the case modified unless dirty tracking is disabled.</summary>
        Friend Sub MarkModified()
            If Not ScenManager.IsDirtyDisabled Then IsDirty = True
        End Sub

        Private Shared Function UniqueName(prefix As String, taken As IEnumerable(Of String)) As String
            Dim n = 1
            Do While taken.Contains(prefix & " " & n, StringComparer.OrdinalIgnoreCase)
                n += 1
            Loop
            Return prefix & " " & n
        End Function

#Region "Scenarios"
        ''' <summary>Adds a new scenario, or a copy of copyFrom; a missing or taken name is made unique.</summary>
        Public Function AddScenario(Optional name As String = Nothing, Optional copyFrom As Scenario = Nothing) As Scenario
            Dim taken = ScenManager.Select(Function(s) s.Name).ToList()
            If String.IsNullOrEmpty(name) OrElse taken.Contains(name, StringComparer.OrdinalIgnoreCase) Then name = UniqueName(If(name, "Scenario"), taken)
            Dim scen = If(copyFrom Is Nothing, New Scenario(Me, name), copyFrom.Clone(name))
            ScenManager.Add(scen)
            MarkModified()
            Return scen
        End Function

        ''' <summary>Removes a scenario; the last one stays. The first one becomes current if the current one goes.</summary>
        Public Function DeleteScenario(scen As Scenario) As Boolean
            If ScenManager.Count <= 1 OrElse Not ScenManager.Remove(scen) Then Return False
            If scen Is CurrentScenario Then CurrentScenario = ScenManager(0)
            MarkModified()
            Return True
        End Function
#End Region

#Region "Unit operations and connections"
        Public Function GetUnitOperations(Of T As UnitOperationBase)() As List(Of T)
            Return UnitOperations.OfType(Of T)().ToList()
        End Function

        Public Function FindUnitOperation(name As String) As UnitOperationBase
            Return UnitOperations.FirstOrDefault(Function(u) String.Equals(u.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Adds an operation (a missing or taken name is made unique) and raises NodeAdded with sender, or the case.</summary>
        Public Sub AddUnitOperation(op As UnitOperationBase, Optional sender As Object = Nothing)
            If UnitOperations.Contains(op) Then Return
            Dim taken = UnitOperations.Select(Function(u) u.Name).ToList()
            If String.IsNullOrEmpty(op.Name) OrElse taken.Contains(op.Name, StringComparer.OrdinalIgnoreCase) Then
                op.Name = UniqueName(If(String.IsNullOrEmpty(op.Name), op.GetTypeDisplayName(), op.Name), taken)
            End If
            UnitOperations.Add(op)
            AddHandler op.PropertyChanged, AddressOf UnitOperationChanged
            AddHandler op.Renamed, AddressOf UnitOperationRenamed
            ScenManager.SetDirtyStatus(True)
            RaiseEvent NodeAdded(If(sender, Me), op)
        End Sub

        ''' <summary>Removes an operation with its connections and source data and raises NodeDeleted.</summary>
        Public Sub DeleteUnitOperation(op As UnitOperationBase, Optional sender As Object = Nothing)
            If Not UnitOperations.Remove(op) Then Return
            For Each u In op.Inlets
                u.Outlets.Remove(op)
            Next
            For Each u In op.Outlets
                u.Inlets.Remove(op)
            Next
            op.Inlets.Clear()
            op.Outlets.Clear()
            RemoveHandler op.PropertyChanged, AddressOf UnitOperationChanged
            RemoveHandler op.Renamed, AddressOf UnitOperationRenamed
            For Each scen In ScenManager
                scen.RemoveSourceData(op.UID)
            Next
            ScenManager.SetDirtyStatus(True)
            RaiseEvent NodeDeleted(If(sender, Me), op)
        End Sub

        Private Sub UnitOperationChanged(sender As Object, e As PropertyChangedEventArgs)
            ScenManager.SetDirtyStatus(True)
        End Sub

        Private Sub UnitOperationRenamed(node As UnitOperationBase, oldName As String)
            RaiseEvent NodeRenamed(node, oldName)
        End Sub

        ''' <summary>
        ''' Connects upstream's outlet to downstream's inlet and raises NodeUpdated. Refused (False) unless both are in
        ''' the case, exactly one of them is a pipe, both have a free port and they are not yet connected.
        ''' </summary>
        Public Function Connect(upstream As UnitOperationBase, downstream As UnitOperationBase) As Boolean
            If Not UnitOperations.Contains(upstream) OrElse Not UnitOperations.Contains(downstream) Then Return False
            If (TypeOf upstream Is Pipe) = (TypeOf downstream Is Pipe) OrElse upstream.Outlets.Contains(downstream) Then Return False
            If upstream.Outlets.Count >= upstream.MaxOutlets OrElse downstream.Inlets.Count >= downstream.MaxInlets Then Return False
            upstream.Outlets.Add(downstream)
            downstream.Inlets.Add(upstream)
            NetworkChanged(upstream, downstream)
            Return True
        End Function

        Public Sub Disconnect(upstream As UnitOperationBase, downstream As UnitOperationBase)
            If upstream.Outlets.Remove(downstream) AndAlso downstream.Inlets.Remove(upstream) Then NetworkChanged(upstream, downstream)
        End Sub

        Private Sub NetworkChanged(ParamArray nodes As UnitOperationBase())
            ScenManager.SetDirtyStatus(True)
            NodesChanged(nodes)
        End Sub

        ''' <summary>Raises NodeUpdated for operations whose data a tool changed.</summary>
        Friend Sub NodesChanged(nodes As IEnumerable(Of UnitOperationBase))
            RaiseEvent NodeUpdated(Me, nodes.ToList())
        End Sub
#End Region

#Region "Components and sources"
        ''' <summary>Adds a component unless one of that name is there.</summary>
        Public Function AddComponent(comp As Component) As Boolean
            If Components.Any(Function(c) String.Equals(c.Name, comp.Name, StringComparison.OrdinalIgnoreCase)) Then Return False
            Components.Add(comp)
            ScenManager.SetDirtyStatus(True)
            Return True
        End Function

        ''' <summary>Removes a component and its fractions in every source's composition.</summary>
        Public Sub RemoveComponent(comp As Component)
            If Not Components.Remove(comp) Then Return
            For Each scen In ScenManager
                For Each src In GetUnitOperations(Of SourceBase)()
                    scen.GetSourceData(src.UID).Composition.Remove(comp.Name)
                Next
            Next
            ScenManager.SetDirtyStatus(True)
        End Sub

        ''' <summary>The source's gas from its composition and the case's components; Nothing when it has none.</summary>
        Public Function GetFluid(data As SourceData) As Fluid
            Dim comps = Components.Where(Function(c) data.Composition.ContainsKey(c.Name) AndAlso data.Composition(c.Name) > 0).ToList()
            If comps.Count = 0 Then Return Nothing
            Return New Fluid(comps, comps.Select(Function(c) data.Composition(c.Name)).ToList())
        End Function

        Private Sub NoComposition(src As SourceBase, scen As Scenario)
            ErrorMessageManager.AddErrorMessage(New ErrorMessage(en_ErrorType.MsgWarning,
                String.Format("{0} has no composition in scenario {1}.", src.Name, scen.Name), Nothing, src.Name))
        End Sub

        ''' <summary>
        ''' Computes every relief valve's rated flow in every scenario (or the current one only); with setFlowToRated
        ''' the sources' flows become their rated flows.
        ''' </summary>
        Public Sub UpdateRatedFlowForAllSourcesAllScenarios(currentScenarioOnly As Boolean, setFlowToRated As Boolean)
            For Each scen In If(currentScenarioOnly, {CurrentScenario}, ScenManager.ToArray())
                For Each rv In GetUnitOperations(Of ReliefValve)()
                    Dim d = scen.GetSourceData(rv.UID), gas = GetFluid(d)
                    If gas Is Nothing AndAlso d.RatingCode <> en_PSVRatingCode.PSV_RATING_API520_AIR Then
                        NoComposition(rv, scen)
                        Continue For
                    End If
                    d.RatedFlow = rv.RatedFlow(d, gas)
                    If setFlowToRated Then d.MassFlow = d.RatedFlow
                Next
            Next
            NodesChanged(GetUnitOperations(Of ReliefValve)())
        End Sub

        ''' <summary>Every source's outlet temperature: isenthalpic expansion to its allowable back pressure.</summary>
        Public Sub UpdateSrcOutTempForAllSourcesAllScenarios()
            For Each scen In ScenManager
                For Each src In GetUnitOperations(Of SourceBase)()
                    Dim d = scen.GetSourceData(src.UID), gas = GetFluid(d)
                    If gas Is Nothing Then
                        NoComposition(src, scen)
                    Else
                        d.OutletTemperature = gas.OutletTemperature(d.Temperature, d.Pressure, d.AllowableBackPressure)
                    End If
                Next
            Next
            NodesChanged(GetUnitOperations(Of SourceBase)())
        End Sub

        ''' <summary>Applies the update dialog's answers for an older case; clears RecalculateNetwork when there is nothing to solve.</summary>
        Public Sub ProcessUpdateDialogResults()
            If UpdateComponentDB Then
                For i = 0 To Components.Count - 1
                    Dim db = If(Components(i).Hypothetical, Nothing, DataServices.ComponentDataService.Find(Components(i).Name))
                    If db IsNot Nothing Then Components(i) = db
                Next
            End If
            If UpdateAPIRatingCode Then
                For Each scen In ScenManager
                    For Each rv In GetUnitOperations(Of ReliefValve)()
                        scen.GetSourceData(rv.UID).RatingCode = en_PSVRatingCode.PSV_RATING_API520
                    Next
                Next
            End If
            If RecalculateSources Then
                UpdateRatedFlowForAllSourcesAllScenarios(False, False)
                UpdateSrcOutTempForAllSourcesAllScenarios()
            End If
            If UpdateComponentDB OrElse UpdateAPIRatingCode OrElse RecalculateSources Then ScenManager.SetDirtyStatus(True)
            If GetUnitOperations(Of SourceBase)().Count = 0 Then RecalculateNetwork = False
            ShowUpdatePrompt = False
        End Sub
#End Region

    End Class

End Namespace
