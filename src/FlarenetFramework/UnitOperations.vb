Imports System.Text.RegularExpressions
Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>
    ''' A unit operation of the network. Pipes join the other operations: every connection links a pipe with a
    ''' source or node (see FlarenetCase.Connect). Inlets/Outlets hold the connected operations in flow direction;
    ''' a tee's Inlets(0) is the run and Inlets(1) the branch. Values are SI.
    ''' </summary>
    Public MustInherit Class UnitOperationBase
        Inherits ModelObject

        ''' <summary>
        ''' Each type fixes its limits in its constructor; CheckModel requires Outlets to reach
        ''' MaxOutlets but does not itself enforce MaxInlets.
        ''' </summary>
        Protected Sub New(maxInlets As Integer, maxOutlets As Integer)
            Me.MaxInlets = maxInlets
            Me.MaxOutlets = maxOutlets
        End Sub

        ''' <summary>
        ''' Each instance gets a new 32-hex-digit GUID without hyphens; scenarios key per-source
        ''' data by it, so it must stay the same once data is attached.
        ''' </summary>
        Public Property UID As String = Guid.NewGuid().ToString("N")
        Public ReadOnly Property MaxInlets As Integer
        Public ReadOnly Property MaxOutlets As Integer
        ''' <summary>
        ''' Filled by connecting; CheckModel and IsTailpipe read these lists, and their order
        ''' matters for a tee.
        ''' </summary>
        Public ReadOnly Property Inlets As New List(Of UnitOperationBase)
        Public ReadOnly Property Outlets As New List(Of UnitOperationBase)

        Public Property Name As String
            Get
                Return GetV(Of String)()
            End Get
            Set(value As String)
                ' The old name is read before SetV so the event can report it.
                Dim oldName = Name
                SetV(value)
                ' VB string comparison treats Nothing and "" as equal, so setting an empty name
                ' over Nothing raises no event, and neither does setting the same name again.
                If oldName <> value Then RaiseEvent Renamed(Me, oldName)
            End Set
        End Property

        Public Event Renamed(node As UnitOperationBase, oldName As String)

        ''' <summary>"ReliefValve" gives "Relief Valve".</summary>
        Public Function GetTypeDisplayName() As String
            ' The regex inserts a space at each lowercase-to-uppercase boundary, so "FlowBleed"
            ' gives "Flow Bleed"; consecutive capitals are not split.
            Return Regex.Replace(Me.GetType().Name, "(?<=[a-z])(?=[A-Z])", " ")
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>A relief source; its flow, conditions and composition are per scenario (Scenario.GetSourceData).</summary>
    Public MustInherit Class SourceBase
        Inherits UnitOperationBase

        Protected Sub New()
            ' Sources take no inlets and one outlet, which is why CheckModel expects zero inlets
            ' for them.
            MyBase.New(0, 1)
        End Sub

        ''' <summary>The time profile of a dynamic source (empty: not dynamic).</summary>
        Public ReadOnly Property DynamicProfile As New List(Of ProfilePoint)
    End Class

    ''' <summary>
    ''' A source whose capacity follows from its orifice; CheckModel compares the scenario flow with
    ''' this rated flow to warn of overflow.
    ''' </summary>
    Public Class ReliefValve
        Inherits SourceBase

        ''' <summary>Absolute.</summary>
        <Unit(en_UnitType.Pressure)> Public Property SetPressure As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property

        <Unit(en_UnitType.Area)> Public Property OrificeArea As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property

        Public Property DischargeCoefficient As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property

        ''' <summary>
        ''' Mass flow (kg/s) through the orifice at the scenario's relieving pressure and temperature, isentropic nozzle
        ''' flow against the allowable back pressure (critical when that is lower); air properties for the air code.
        ''' </summary>
        Public Function RatedFlow(data As SourceData, gas As Fluid) As Double
            Dim p1 = data.Pressure, t = data.Temperature
            ' Air defaults are molecular weight 28.96, heat capacity ratio 1.4 and compressibility
            ' 1; the gas's own values replace them unless the rating code is the air one, in which
            ' case gas is not read at all.
            Dim mw = 28.96, k = 1.4, z = 1.0
            If data.RatingCode <> en_PSVRatingCode.PSV_RATING_API520_AIR Then
                mw = gas.MolecularWeight()
                k = gas.CpCv(t)
                z = gas.Z(t, p1)
            End If
            ' The pressure ratio is floored at the critical ratio (2/(k+1))^(k/(k-1)), about 0.528
            ' for k = 1.4: with p1 = 1,000,000 Pa and a back pressure of 200,000 Pa, the ratio 0.2
            ' is raised to 0.528 and the flow is choked.
            Dim r = Math.Max(data.AllowableBackPressure / p1, (2 / (k + 1)) ^ (k / (k - 1)))
            ' A back pressure at or above the relieving pressure gives no flow, rather than a zero
            ' or negative term under the square root.
            If r >= 1 Then Return 0
            ' Real-gas density p·M/(zRT), with the molecular weight divided by 1000 to put it in
            ' per-mol form.
            Dim rho = p1 * mw / 1000 / (z * Fluid.R * t)
            ' Isentropic nozzle mass flux at ratio r, sqrt(2ρp1·k/(k−1)·(r^(2/k) − r^((k+1)/k))),
            ' times orifice area and discharge coefficient.
            Return OrificeArea * DischargeCoefficient * Math.Sqrt(2 * rho * p1 * k / (k - 1) * (r ^ (2 / k) - r ^ ((k + 1) / k)))
        End Function
    End Class

    ''' <summary>
    ''' Has no members of its own; it inherits SourceBase's single outlet and its per-scenario data.
    ''' </summary>
    Public Class ControlValve
        Inherits SourceBase
    End Class

    Public Class Pipe
        Inherits UnitOperationBase

        Public Sub New()
            ' One inlet and one outlet; the connection check needs both.
            MyBase.New(1, 1)
        End Sub

        Public ReadOnly Property Fittings As New List(Of PipeFitting)

        ''' <summary>
        ''' CheckModel refuses a pipe whose length is zero or negative.
        ''' </summary>
        <Unit(en_UnitType.Length)> Public Property Length As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property

        ''' <summary>Outlet minus inlet elevation.</summary>
        <Unit(en_UnitType.Length)> Public Property ElevationChange As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property

        ''' <summary>Nominal size in inches, as in the schedule database.</summary>
        Public Property NominalSize As String
            Get
                Return GetV(Of String)()
            End Get
            Set(value As String)
                SetV(value)
            End Set
        End Property

        Public Property Schedule As String
            Get
                Return GetV(Of String)()
            End Get
            Set(value As String)
                SetV(value)
            End Set
        End Property

        ''' <summary>
        ''' One of the three keys, with NominalSize and Schedule, of the schedule lookup in
        ''' OnPropertyChanged.
        ''' </summary>
        Public Property Material As en_Material
            Get
                Return GetV(Of en_Material)()
            End Get
            Set(value As en_Material)
                SetV(value)
            End Set
        End Property

        ''' <summary>Set from the schedule database when size, schedule or material change.</summary>
        <Unit(en_UnitType.Diameter)> Public Property InternalDiameter As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property

        <Unit(en_UnitType.Diameter)> Public Property Roughness As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property

        ''' <summary>Whether design and debottleneck may change the size.</summary>
        Public Property Sizable As Boolean
            Get
                Return GetV(Of Boolean)()
            End Get
            Set(value As Boolean)
                SetV(value)
            End Set
        End Property

        ''' <summary>The fittings' equivalent length as a multiple of the diameter.</summary>
        Public ReadOnly Property FittingsLD As Double
            Get
                ' Each fitting adds its count times the L/D of its database entry, and an unknown
                ' name adds 0; for example, two fittings of L/D 30 give 60.
                Return Fittings.Sum(Function(f) f.Count * If(DataServices.PipeDataService.FindFitting(f.Name)?.LD, 0))
            End Get
        End Property

        ''' <summary>The fittings' fixed loss coefficients.</summary>
        Public ReadOnly Property FittingsK As Double
            Get
                ' Summed like FittingsLD, but from each entry's K; an unknown fitting adds
                ' nothing.
                Return Fittings.Sum(Function(f) f.Count * If(DataServices.PipeDataService.FindFitting(f.Name)?.K, 0))
            End Get
        End Property

        ''' <summary>A pipe fed directly by a source.</summary>
        Public ReadOnly Property IsTailpipe As Boolean
            Get
                ' Checks only the first inlet, which for a pipe is its single one.
                Return Inlets.Count > 0 AndAlso TypeOf Inlets(0) Is SourceBase
            End Get
        End Property

        Protected Overrides Sub OnPropertyChanged(name As String)
            MyBase.OnPropertyChanged(name)
            ' Only the three lookup keys trigger a refresh; a change to InternalDiameter itself
            ' does not, so setting it below does not recurse.
            If name = NameOf(NominalSize) OrElse name = NameOf(Schedule) OrElse name = NameOf(Material) Then
                Dim s = DataServices.PipeDataService.Find(Material, NominalSize, Schedule)
                ' When the combination is not in the database, the diameter keeps its previous
                ' value.
                If s IsNot Nothing Then InternalDiameter = s.InternalDiameter
            End If
        End Sub
    End Class

    Public Class Connector
        Inherits UnitOperationBase

        ''' <summary>
        ''' A plain joint with one inlet and one outlet.
        ''' </summary>
        Public Sub New()
            MyBase.New(1, 1)
        End Sub
    End Class

    Public Class Tee
        Inherits UnitOperationBase

        Public Sub New()
            ' Two inlets, Inlets(0) the run and Inlets(1) the branch; CheckModel requires both to
            ' be connected.
            MyBase.New(2, 1)
        End Sub

        ''' <summary>Degrees.</summary>
        Public Property BranchAngle As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property
    End Class

    Public Class OrificePlate
        Inherits UnitOperationBase

        Public Sub New()
            MyBase.New(1, 1)
        End Sub

        ''' <summary>Bore.</summary>
        <Unit(en_UnitType.Diameter)> Public Property Diameter As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property

        Public Property DischargeCoefficient As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property
    End Class

    ''' <summary>Takes flow out of the network: a fixed flow plus a fraction of the inflow.</summary>
    Public Class FlowBleed
        Inherits UnitOperationBase

        ''' <summary>
        ''' One inlet and one outlet; the bled flow leaves the network rather than going through a
        ''' connection.
        ''' </summary>
        Public Sub New()
            MyBase.New(1, 1)
        End Sub

        <Unit(en_UnitType.MassFlow)> Public Property FixedBleed As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property

        ''' <summary>
        ''' Fraction of the inflow, added to FixedBleed in BledFlow.
        ''' </summary>
        Public Property BleedFraction As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property

        Public Function BledFlow(inflow As Double) As Double
            ' The bleed never exceeds the inflow: with FixedBleed 1 and BleedFraction 0.2, an
            ' inflow of 10 bleeds 3, while an inflow of 1 bleeds 1 instead of 1.2.
            Return Math.Min(inflow, FixedBleed + BleedFraction * inflow)
        End Function
    End Class

    ''' <summary>A knock-out drum.</summary>
    Public MustInherit Class SeparatorBase
        Inherits UnitOperationBase

        ''' <summary>
        ''' Up to four inlets and one outlet; CheckModel requires only one inlet to be connected.
        ''' </summary>
        Protected Sub New()
            MyBase.New(4, 1)
        End Sub

        <Unit(en_UnitType.Length)> Public Property Diameter As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property

        ''' <summary>Tangent length; the height of a vertical drum.</summary>
        <Unit(en_UnitType.Length)> Public Property Length As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property

        <Unit(en_UnitType.Length)> Public Property LiquidLevel As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property

        ''' <summary>The droplet diameter the drum must separate.</summary>
        <Unit(en_UnitType.Diameter)> Public Property DropletSize As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Orientation only; all the drum data sits in SeparatorBase.
    ''' </summary>
    Public Class HorizontalSeparator
        Inherits SeparatorBase
    End Class

    ''' <summary>
    ''' Orientation only, like HorizontalSeparator.
    ''' </summary>
    Public Class VerticalSeparator
        Inherits SeparatorBase
    End Class

    Public Class FlareTip
        Inherits UnitOperationBase

        Public Sub New()
            ' One inlet and no outlet, so the path walk in CheckModel stops here and the outlet
            ' check passes with none.
            MyBase.New(1, 0)
        End Sub

        <Unit(en_UnitType.Diameter)> Public Property Diameter As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property

        <Unit(en_UnitType.Pressure)> Public Property ExitPressure As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property

        ''' <summary>Tip pressure drop in velocity heads.</summary>
        Public Property LossCoefficient As Double
            Get
                Return GetV(Of Double)()
            End Get
            Set(value As Double)
                SetV(value)
            End Set
        End Property
    End Class

End Namespace
