Imports System.Collections.ObjectModel
Imports System.Reflection
Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>A source's data in one scenario.</summary>
    Public Class SourceData
        Inherits ModelObject

        Public Sub New(sourceUID As String)
            ' The UID is fixed at construction, and it is the key under which Scenario stores this
            ' data.
            Me.SourceUID = sourceUID
        End Sub

        Public ReadOnly Property SourceUID As String
        ''' <summary>Mole fractions by component name (normalised when used).</summary>
        Public ReadOnly Property Composition As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)

        <Unit(en_UnitType.MassFlow)> Public Property MassFlow As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property

        ''' <summary>The relief valve's capacity (FlarenetCase.UpdateRatedFlowForAllSourcesAllScenarios).</summary>
        <Unit(en_UnitType.MassFlow)> Public Property RatedFlow As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property

        ''' <summary>Upstream (relieving) pressure, absolute.</summary>
        <Unit(en_UnitType.Pressure)> Public Property Pressure As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property

        ''' <summary>Upstream temperature.</summary>
        <Unit(en_UnitType.Temperature)> Public Property Temperature As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property

        <Unit(en_UnitType.Temperature)> Public Property OutletTemperature As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property

        <Unit(en_UnitType.Pressure)> Public Property AllowableBackPressure As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property

        Public Property RatingCode As en_PSVRatingCode
            Get
                Return GetV(Of en_PSVRatingCode)()
            End Get
            Set(value As en_PSVRatingCode)
                SetV(value)
            End Set
        End Property

        ''' <summary>An ignored source sends no flow in this scenario.</summary>
        Public Property Ignored As Boolean
            Get
                Return GetV(Of Boolean)()
            End Get
            Set(value As Boolean)
                SetV(value)
            End Set
        End Property

        ''' <summary>
        ''' CopyValuesFrom copies the stored property values. Composition is copied entry by entry
        ''' into the clone's own dictionary, which keeps the case-insensitive comparer from its
        ''' initialiser, so editing the copy leaves the original alone.
        ''' </summary>
        Public Function Clone() As SourceData
            Dim c As New SourceData(SourceUID)
            c.CopyValuesFrom(Me)
            For Each kv In Composition
                c.Composition(kv.Key) = kv.Value
            Next
            Return c
        End Function
    End Class

    ''' <summary>A set of source flows and conditions with its design limits. Dirty means its results are out of date.</summary>
    Public Class Scenario
        Inherits ModelObject

        ''' <summary>
        ''' This event fires for every property change on the scenario except Dirty, and from
        ''' RaiseScenarioChangedEvent. Edits to source data only mark the scenario dirty and do not
        ''' raise it.
        ''' </summary>
        Public Event ScenarioChangedEvent()
        ''' <summary>
        ''' The dictionary is keyed by source UID with the default comparer, so keys are
        ''' case-sensitive.
        ''' </summary>
        Private ReadOnly _data As New Dictionary(Of String, SourceData)

        Public Sub New(owner As FlarenetCase, name As String)
            ' Owner is assigned before Name so that the Name change, which reaches
            ' Owner?.MarkModified through DataChanged, already sees the case.
            Me.Owner = owner
            Me.Name = name
        End Sub

        Public ReadOnly Property Owner As FlarenetCase

        Public Property Name As String
            Get
                Return GetV(Of String)()
            End Get
            Set(value As String)
                SetV(value)
            End Set
        End Property

        Public Property Description As String
            Get
                Return GetV(Of String)()
            End Get
            Set(value As String)
                SetV(value)
            End Set
        End Property

        ''' <summary>Whether a run rates this scenario.</summary>
        Public Property DoMe As Boolean
            Get
                Return GetV(Of Boolean)()
            End Get
            Set(value As Boolean)
                SetV(value)
            End Set
        End Property

        ''' <summary>
        ''' Setting Dirty does not recurse, because OnPropertyChanged returns early for it.
        ''' </summary>
        Public Property Dirty As Boolean
            Get
                Return GetV(Of Boolean)()
            End Get
            Set(value As Boolean)
                SetV(value)
            End Set
        End Property

        ''' <summary>Keep the segment results of every pipe.</summary>
        Public Property CollectDetailedResults As Boolean
            Get
                Return GetV(Of Boolean)()
            End Get
            Set(value As Boolean)
                SetV(value)
            End Set
        End Property

        ''' <summary>
        ''' The Mach and rho-v² limits are kept separately for header pipes and tailpipes.
        ''' </summary>
        Public Property MaxMachHeader As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property

        Public Property MaxMachTailpipe As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property

        <Unit(en_UnitType.RhoV2)> Public Property MaxRhoV2Header As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property

        <Unit(en_UnitType.RhoV2)> Public Property MaxRhoV2Tailpipe As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property

        ''' <summary>The source's data in this scenario, created with defaults on first use.</summary>
        Public Function GetSourceData(uid As String) As SourceData
            Dim d As SourceData = Nothing
            ' Looking up an unknown UID has a side effect: it creates and registers a default
            ' entry, so reads can grow the dictionary.
            If Not _data.TryGetValue(uid, d) Then
                d = New SourceData(uid)
                AddData(d)
            End If
            Return d
        End Function

        Private Sub AddData(d As SourceData)
            ' An existing entry under the same UID is replaced. The handler routes every change to
            ' a SourceData into DataChanged, so editing a source's flow marks this scenario dirty.
            _data(d.SourceUID) = d
            AddHandler d.PropertyChanged, Sub(s, e) DataChanged()
        End Sub

        Friend Sub RemoveSourceData(uid As String)
            ' Removing a UID that is not present does nothing.
            _data.Remove(uid)
        End Sub

        Private Sub DataChanged()
            ' Setting Dirty comes back through OnPropertyChanged, which stops at the Dirty check,
            ' so this does not loop. A scenario with no owner only marks itself.
            Dirty = True
            Owner?.MarkModified()
        End Sub

        Protected Overrides Sub OnPropertyChanged(name As String)
            MyBase.OnPropertyChanged(name)
            ' Without this early return, DataChanged would set Dirty and re-enter this method
            ' endlessly.
            If name = NameOf(Dirty) Then Return
            DataChanged()
            RaiseEvent ScenarioChangedEvent()
        End Sub

        Public Sub RaiseScenarioChangedEvent()
            RaiseEvent ScenarioChangedEvent()
        End Sub

        ''' <summary>Ignores every source whose flow is zero; True when one changed.</summary>
        Public Function IgnoreZeroFlowSources() As Boolean
            ' Worked example: with two non-ignored sources at flows 0 and 5, the first call
            ' ignores only the zero-flow source and returns True; a second call finds nothing to
            ' change and returns False.
            Return SetIgnored(False, True)
        End Function

        ''' <summary>Stops ignoring every ignored source whose flow is zero; True when one changed.</summary>
        Public Function RestoreZeroFlowSources() As Boolean
            Return SetIgnored(True, False)
        End Function

        Private Function SetIgnored(from As Boolean, value As Boolean) As Boolean
            Dim changed = False
            ' Every source in the case is visited through GetSourceData, so any source without
            ' data gets a default entry. Each change also fires the data handler and dirties the
            ' scenario. Owner must not be Nothing here.
            For Each src In Owner.GetUnitOperations(Of SourceBase)()
                Dim d = GetSourceData(src.UID)
                ' The flow must equal exactly 0; a tiny non-zero flow is left alone.
                If d.Ignored = from AndAlso d.MassFlow = 0 Then
                    d.Ignored = value
                    changed = True
                End If
            Next
            Return changed
        End Function

        ''' <summary>A reference to a property of this scenario, found by name regardless of case; Nothing when none.</summary>
        Public Function PropertyByName(name As String) As SimVar
            ' Public instance properties are matched ignoring case, so "dome" finds DoMe.
            Dim p = Me.GetType().GetProperty(name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            If p Is Nothing Then Return Nothing
            ' Boolean properties get a BooleanSimVar, which exposes a typed Value; all other
            ' properties get the base SimVar.
            Return If(p.PropertyType Is GetType(Boolean), New BooleanSimVar(Me, p), New SimVar(Me, p))
        End Function

        ''' <summary>A copy with its own source data, under another name.</summary>
        Public Function Clone(newName As String) As Scenario
            ' The copy shares the original's owning case.
            Dim c As New Scenario(Owner, newName)
            c.CopyValuesFrom(Me)
            ' Name is assigned again after CopyValuesFrom so that the new name wins over whatever
            ' the copy brought across.
            c.Name = newName
            For Each d In _data.Values
                ' Each SourceData is cloned and registered through AddData, so later edits dirty
                ' only the copy.
                c.AddData(d.Clone())
            Next
            ' Dirty is set last, after all copying, because the copy has no results of its own
            ' yet.
            c.Dirty = True
            Return c
        End Function

        Public Overrides Function ToString() As String
            ' Lists and combo boxes show the scenario by its name.
            Return Name
        End Function
    End Class

    ''' <summary>The case's scenarios, with the dirty tracking of the whole case.</summary>
    Public Class ScenarioList
        Inherits ObservableCollection(Of Scenario)

        Private ReadOnly _owner As FlarenetCase
        ''' <summary>
        ''' This counts DisableDirty calls that have not yet been matched by EnableDirty.
        ''' </summary>
        Private _suspended As Integer

        Public Sub New(owner As FlarenetCase)
            _owner = owner
        End Sub

        ''' <summary>Marks every scenario's results out of date (True) or current (False); True also marks the case modified.</summary>
        Public Sub SetDirtyStatus(dirty As Boolean)
            For Each s In Me
                ' Passing False clears each scenario's flag but does not mark the case unmodified.
                s.Dirty = dirty
            Next
            If dirty Then _owner.MarkModified()
        End Sub

        ''' <summary>Stops changes from marking the case modified until EnableDirty (calls nest).</summary>
        Public Sub DisableDirty()
            _suspended += 1
        End Sub

        Public Sub EnableDirty()
            ' The count is clamped at zero, so an extra EnableDirty is harmless. Worked example:
            ' Disable, Disable, Enable leaves a count of 1, and IsDirtyDisabled is still True.
            _suspended = Math.Max(0, _suspended - 1)
        End Sub

        Public ReadOnly Property IsDirtyDisabled As Boolean
            Get
                ' This is True while at least one DisableDirty call has not been matched by an
                ' EnableDirty.
                Return _suspended > 0
            End Get
        End Property
    End Class

    ''' <summary>A named property of a model object, read and written by reflection.</summary>
    Public Class SimVar
        ''' <summary>
        ''' The PropertyInfo is bound to Owner, and every read and write goes through it.
        ''' </summary>
        Protected ReadOnly Prop As PropertyInfo

        Public Sub New(owner As Object, prop As PropertyInfo)
            Me.Owner = owner
            Me.Prop = prop
        End Sub

        Public ReadOnly Property Owner As Object

        Public ReadOnly Property Name As String
            Get
                Return Prop.Name
            End Get
        End Property

        Public Property ObjectValue As Object
            Get
                ' The value comes back boxed; value types arrive as Object.
                Return Prop.GetValue(Owner)
            End Get
            Set(value As Object)
                ' Writing goes through the property's own setter, so change handling such as
                ' Scenario.OnPropertyChanged runs just as it would for a direct assignment. A
                ' value of the wrong type makes reflection throw.
                Prop.SetValue(Owner, value)
            End Set
        End Property
    End Class

    Public Class BooleanSimVar
        Inherits SimVar

        Public Sub New(owner As Object, prop As PropertyInfo)
            MyBase.New(owner, prop)
        End Sub

        Public Property Value As Boolean
            Get
                ' CBool converts the boxed value that the base class read.
                Return CBool(ObjectValue)
            End Get
            Set(value As Boolean)
                ' The Boolean is boxed and written through the base setter, so the owner's change
                ' handling still runs.
                ObjectValue = value
            End Set
        End Property
    End Class

End Namespace
