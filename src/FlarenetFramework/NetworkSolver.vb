Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>
    ''' Rates one scenario of a tree network: flows summed from the sources down, pressures from each flare tip's exit
    ''' pressure up through every node and pipe (isothermal compressible flow in segments, Darcy friction, fittings). SI.
    ''' </summary>
    Public Class NetworkSolver
        ''' <summary>
        ''' Each pipe is rated in 10 equal segments. Gravity is in m/s².
        ''' </summary>
        Private Const SegmentCount = 10, Gravity = 9.80665
        ''' <summary>The model holds no liquid phase: KO drum droplets are taken as water.</summary>
        Private Const LiquidDensity = 1000.0

        Private ReadOnly _case As FlarenetCase
        Private ReadOnly _scen As Scenario
        Private ReadOnly _sizes As Dictionary(Of Pipe, PipeSize)
        ''' <summary>
        ''' Memoizes each operation's outflow, so a node reached again during the walk reuses its
        ''' stream instead of summing its inlets again.
        ''' </summary>
        Private ReadOnly _flows As New Dictionary(Of UnitOperationBase, Stream)
        Private _res As ScenarioResults

        ''' <summary>sizes: pipe sizes to rate with instead of the pipes' own (design).</summary>
        Public Sub New(flareCase As FlarenetCase, scen As Scenario, Optional sizes As Dictionary(Of Pipe, PipeSize) = Nothing)
            _case = flareCase
            _scen = scen
            _sizes = sizes
        End Sub

        ''' <summary>Throws DataInvalidException when a flowing source has no composition.</summary>
        Public Function Solve() As ScenarioResults
            ' Each flare tip starts a backward walk at its exit pressure. Results are appended in
            ' visiting order and then re-sorted into the case's UnitOperations order. An operation
            ' that is not in the case gets IndexOf -1 and sorts first.
            _res = New ScenarioResults With {.Scenario = _scen, .Mode = _case.CurrentSolver.CalculationMode}
            For Each tip In _case.GetUnitOperations(Of FlareTip)()
                Back(tip, tip.ExitPressure)
            Next
            Dim order = Function(op As UnitOperationBase) _case.UnitOperations.IndexOf(op)
            _res.Pipes = _res.Pipes.OrderBy(Function(r) order(r.Pipe)).ToList()
            _res.Nodes = _res.Nodes.OrderBy(Function(r) order(r.Node)).ToList()
            _res.Sources = _res.Sources.OrderBy(Function(r) order(r.Source)).ToList()
            _res.KODrums = _res.KODrums.OrderBy(Function(r) order(r.Drum)).ToList()
            Return _res
        End Function

        ''' <summary>A gas flow: kmol/s of each component at one temperature.</summary>
        Private Class Stream
            ''' <summary>
            ''' Keyed by Component object: flows that merge add their amounts per component.
            ''' </summary>
            Public ReadOnly Moles As New Dictionary(Of Component, Double)
            Public Temperature As Double
            Private _fluid As Fluid

            Public Function MassFlow() As Double
                Return Moles.Sum(Function(kv) kv.Value * kv.Key.MolecularWeight)
            End Function

            ''' <summary>Nothing when nothing flows.</summary>
            Public Function Fluid() As Fluid
                ' Built once, on the first call with a positive total, and cached. A later change
                ' to Moles would not reach the fluid; Outflow scales a bled stream before anything
                ' asks for its fluid.
                If _fluid Is Nothing AndAlso Moles.Values.Sum() > 0 Then _fluid = New Fluid(Moles.Keys.ToList(), Moles.Values.ToList())
                Return _fluid
            End Function
        End Class

        Private Function Outflow(op As UnitOperationBase) As Stream
            Dim s As Stream = Nothing
            ' The stream is stored before the inlets are walked. A loop in the connections would
            ' then return the partly filled stream instead of recursing without end.
            If _flows.TryGetValue(op, s) Then Return s
            s = New Stream
            _flows(op) = s
            If TypeOf op Is SourceBase Then
                Dim d = _scen.GetSourceData(op.UID), gas = _case.GetFluid(d)
                s.Temperature = d.OutletTemperature
                ' An ignored source, or one with zero flow, gives an empty stream that still
                ' carries its outlet temperature. Only a flowing source needs a composition.
                If d.Ignored OrElse d.MassFlow <= 0 Then Return s
                If gas Is Nothing Then Throw New Exceptions.DataInvalidException(String.Format("{0} has no composition in scenario {1}.", op.Name, _scen.Name))
                Dim comps = _case.Components.Where(Function(c) d.Composition.ContainsKey(c.Name) AndAlso d.Composition(c.Name) > 0).ToList()
                ' kmol/s = kg/s ÷ kg/kmol. Each positive fraction is divided by their total, so
                ' compositions that do not sum to 1 are normalised: fractions 0.6 and 0.2 give
                ' shares 0.75 and 0.25.
                Dim total = comps.Sum(Function(c) d.Composition(c.Name)), kmol = d.MassFlow / gas.MolecularWeight()
                For Each c In comps
                    s.Moles(c) = kmol * d.Composition(c.Name) / total
                Next
                Return s
            End If
            ' The mixed temperature is the heat-capacity-weighted mean, T = Σ(n·Cp·T)/Σ(n·Cp),
            ' with each Cp taken at its inlet's temperature. Two inlets with equal n·Cp at 300 K
            ' and 400 K give 350 K. When no inlet flows, the plain mean of the inlet temperatures
            ' is used, or 288.15 K when there are no inlets.
            Dim heat = 0.0, capacity = 0.0
            For Each u In op.Inlets
                Dim i = Outflow(u), f = i.Fluid()
                For Each kv In i.Moles
                    Dim n = 0.0
                    s.Moles.TryGetValue(kv.Key, n)
                    s.Moles(kv.Key) = n + kv.Value
                Next
                If f IsNot Nothing Then
                    Dim cp = i.Moles.Values.Sum() * f.Cp(i.Temperature)
                    heat += cp * i.Temperature
                    capacity += cp
                End If
            Next
            s.Temperature = If(capacity > 0, heat / capacity, op.Inlets.Select(Function(u) Outflow(u).Temperature).DefaultIfEmpty(288.15).Average())
            Dim bleed = TryCast(op, FlowBleed), m = s.MassFlow()
            ' Every component is scaled by the kept share, so the composition is unchanged. With
            ' 10 kg/s and 2 kg/s bled, keep = 0.8.
            If bleed IsNot Nothing AndAlso m > 0 Then
                Dim keep = 1 - bleed.BledFlow(m) / m
                For Each c In s.Moles.Keys.ToList()
                    s.Moles(c) *= keep
                Next
            End If
            Return s
        End Function

        Private Sub Warn(source As String, format As String, ParamArray args As Object())
            ' The numbers are formatted with the invariant culture, so the decimal point is always
            ' '.'.
            _res.Warnings.Add(New ErrorMessage(en_ErrorType.MsgWarning, source & ": " & String.Format(Globalization.CultureInfo.InvariantCulture, format, args), Nothing, source))
        End Sub

        ''' <summary>Rates op, whose outlet is at pOut, and everything upstream of it.</summary>
        Private Sub Back(op As UnitOperationBase, pOut As Double)
            ' The outlet pressure flows upstream. A pipe's computed inlet pressure becomes the
            ' outlet pressure of everything feeding it, and a source records it as its back
            ' pressure.
            Dim s = Outflow(op)
            If TypeOf op Is Pipe Then
                Dim p1 = RatePipe(DirectCast(op, Pipe), s, pOut)
                For Each u In op.Inlets
                    Back(u, p1)
                Next
            ElseIf TypeOf op Is SourceBase Then
                Dim d = _scen.GetSourceData(op.UID)
                Dim r As New SourceResult With {.Source = DirectCast(op, SourceBase), .Ignored = d.Ignored, .MassFlow = s.MassFlow(),
                    .Temperature = s.Temperature, .BackPressure = pOut, .AllowableBackPressure = d.AllowableBackPressure}
                _res.Sources.Add(r)
                If r.BackPressureExceeded Then Warn(op.Name, "back pressure {0:0} Pa exceeds the allowable {1:0} Pa", pOut, d.AllowableBackPressure)
            Else
                ' BledFlow is the inlets' total minus the outflow, which is zero except for a flow
                ' bleed.
                Dim r As New NodeResult With {.Node = op, .InletPressure = pOut, .OutletPressure = pOut, .Temperature = s.Temperature, .MassFlow = s.MassFlow(),
                    .BledFlow = op.Inlets.Sum(Function(u) Outflow(u).MassFlow()) - s.MassFlow()}
                For i = 0 To op.Inlets.Count - 1
                    ' Each inlet gets its own pressure, since a tee's branch loses more than its
                    ' run. The node reports the highest of them as its inlet pressure. All losses
                    ' use the outlet stream's density at pOut.
                    Dim pIn = pOut + NodeLoss(op, i, s, pOut)
                    r.InletPressure = Math.Max(r.InletPressure, pIn)
                    Back(op.Inlets(i), pIn)
                Next
                r.PressureDrop = r.InletPressure - pOut
                _res.Nodes.Add(r)
                ' A separator is rated at its outlet pressure with its outlet stream.
                If TypeOf op Is SeparatorBase Then RateDrum(DirectCast(op, SeparatorBase), s, pOut)
            End If
        End Sub

        ''' <summary>Velocity heads lost from inlet i to the outlet: flare tip, tee branch (1 - cos angle) or orifice bore.</summary>
        Private Function NodeLoss(op As UnitOperationBase, i As Integer, s As Stream, p As Double) As Double
            ' The loss is ΔP = K·G²/(2ρ), with G the mass flux in kg/(m²·s). A tee loses only on
            ' inlet 1, its branch, with K = 1 - cos(angle): 90° gives 1 and 45° gives about 0.293,
            ' over the outlet pipe's diameter, design size included. An orifice gives K = 1/Cd²,
            ' so Cd 0.6 gives about 2.78. Every other node gives 0.
            Dim k = 0.0, d = 0.0
            If TypeOf op Is FlareTip Then
                k = DirectCast(op, FlareTip).LossCoefficient
                d = DirectCast(op, FlareTip).Diameter
            ElseIf TypeOf op Is Tee AndAlso i = 1 AndAlso op.Outlets.Count > 0 Then
                k = 1 - Math.Cos(DirectCast(op, Tee).BranchAngle * Math.PI / 180)
                d = Diameter(DirectCast(op.Outlets(0), Pipe))
            ElseIf TypeOf op Is OrificePlate Then
                k = 1 / DirectCast(op, OrificePlate).DischargeCoefficient ^ 2
                d = DirectCast(op, OrificePlate).Diameter
            End If
            Dim f = s.Fluid()
            If k = 0 OrElse d <= 0 OrElse f Is Nothing Then Return 0
            Dim g = s.MassFlow() / (Math.PI * d * d / 4)
            Return k * g * g / (2 * f.Density(s.Temperature, p))
        End Function

        ''' <summary>The size design gave the pipe instead of its own, or Nothing.</summary>
        Private Function Override(p As Pipe) As PipeSize
            Dim s As PipeSize = Nothing
            If _sizes IsNot Nothing Then _sizes.TryGetValue(p, s)
            Return s
        End Function

        Private Function Diameter(p As Pipe) As Double
            Dim s = Override(p)
            Return If(s Is Nothing, p.InternalDiameter, s.InternalDiameter)
        End Function

        ''' <summary>Darcy friction factor: laminar below Re 2000, Swamee–Jain above.</summary>
        Public Shared Function FrictionFactor(re As Double, relativeRoughness As Double) As Double
            ' No flow gives 0. Re 1000 gives 64/1000 = 0.064. From Re 2000 up, the explicit
            ' Swamee–Jain form is used.
            If re <= 0 Then Return 0
            If re < 2000 Then Return 64 / re
            Return 0.25 / Math.Log10(relativeRoughness / 3.7 + 5.74 / re ^ 0.9) ^ 2
        End Function

        ''' <summary>Inlet pressure of isothermal flow: p1² - p2² = c (F + 2 ln(p1/p2)), c = G² Z R T / M, by bisection.</summary>
        Private Shared Function Upstream(p2 As Double, c As Double, resistance As Double) As Double
            ' At p = p2, g equals -c·resistance, which is not positive, so p2 is a lower bracket.
            ' hi doubles until g(hi) ≥ 0. Sixty halvings shrink the bracket by 2⁶⁰, and the upper
            ' end is returned, so the result never falls below the root.
            Dim g = Function(p As Double) p * p - p2 * p2 - c * (resistance + 2 * Math.Log(p / p2))
            Dim lo = p2, hi = p2 * 2
            Do While g(hi) < 0
                hi *= 2
            Loop
            For n = 1 To 60
                Dim mid = (lo + hi) / 2
                If g(mid) < 0 Then lo = mid Else hi = mid
            Next
            Return hi
        End Function

        ''' <summary>Rates a pipe from its outlet pressure; returns its inlet pressure.</summary>
        Private Function RatePipe(pipe As Pipe, s As Stream, p2 As Double) As Double
            ' The result is pre-filled with the outlet values. A pipe with no flow or no diameter
            ' thus reports zero drop, and its inlet pressure equals p2.
            Dim o = Override(pipe), d = Diameter(pipe), t = s.Temperature, f = s.Fluid(), tail = pipe.IsTailpipe
            Dim r As New PipeResult With {.Pipe = pipe, .NominalSize = If(o?.NominalSize, pipe.NominalSize), .Schedule = If(o?.Schedule, pipe.Schedule), .InternalDiameter = d,
                .MassFlow = s.MassFlow(), .UpstreamTemperature = t, .DownstreamTemperature = t, .UpstreamPressure = p2, .DownstreamPressure = p2,
                .MachLimit = If(tail, _scen.MaxMachTailpipe, _scen.MaxMachHeader), .RhoV2Limit = If(tail, _scen.MaxRhoV2Tailpipe, _scen.MaxRhoV2Header)}
            _res.Pipes.Add(r)
            If f Is Nothing OrElse d <= 0 Then Return p2
            ' rt is R·1000/M·T, the specific gas constant times temperature. It is used for both
            ' the ideal-gas density terms and the sound speeds.
            Dim mw = f.MolecularWeight(), rt = Fluid.R * 1000 / mw * t, k = f.CpCv(t), g = r.MassFlow / (Math.PI * d * d / 4)
            r.MolecularWeight = mw
            r.Viscosity = f.Viscosity(t)
            r.Reynolds = g * d / r.Viscosity
            r.FrictionFactor = FrictionFactor(r.Reynolds, pipe.Roughness / d)
            ' The resistance is per segment. For f = 0.015, L = 100 m and D = 0.2 m with no
            ' fittings, it is 0.015·500/10 = 0.75.
            Dim resistance = (r.FrictionFactor * (pipe.Length / d + pipe.FittingsLD) + pipe.FittingsK) / SegmentCount
            ' With ρ = p/(Z·rt), velocity equals √(Z·rt) at p* = G·√(Z·rt). An outlet pressure
            ' below p* is raised to it, and the march and the reported DownstreamPressure start
            ' there.
            Dim pStar = g * Math.Sqrt(f.Z(t, p2) * rt)
            If p2 < pStar Then
                r.Choked = True
                p2 = pStar
                Warn(pipe.Name, "the flow is choked at the outlet")
            End If
            ' Mach uses the adiabatic sound speed √(k·Z·rt) at each point's own pressure.
            Dim point = Function(x As Double, p As Double)
                            Dim rho = f.Density(t, p), v = g / rho
                            Return New PipeSegmentResult With {.Distance = x, .Pressure = p, .Temperature = t, .Density = rho, .Velocity = v,
                                .Mach = v / Math.Sqrt(k * f.Z(t, p) * rt), .RhoV2 = rho * v * v}
                        End Function
            ' The march runs from the outlet upstream, and each new point is inserted at the
            ' front, so pts runs from distance 0 (inlet) to Length. Each segment gets its friction
            ' rise from Upstream with Z at the segment's outlet pressure. The static head
            ' ρ·g·Δz/10 is then added, with density at the mean pressure, so a positive
            ' ElevationChange raises the inlet pressure.
            Dim pts As New List(Of PipeSegmentResult) From {point(pipe.Length, p2)}
            For i = SegmentCount - 1 To 0 Step -1
                Dim pOut = pts(0).Pressure, pIn = Upstream(pOut, g * g * f.Z(t, pOut) * rt, resistance)
                pIn += f.Density(t, (pIn + pOut) / 2) * Gravity * pipe.ElevationChange / SegmentCount
                pts.Insert(0, point(pipe.Length * i / SegmentCount, pIn))
            Next
            ' Velocity, Mach and ρv² are reported at the outlet point. Density is the mean of the
            ' two ends.
            Dim inlet = pts(0), outlet = pts.Last()
            r.UpstreamPressure = inlet.Pressure
            r.DownstreamPressure = outlet.Pressure
            r.PressureDrop = inlet.Pressure - outlet.Pressure
            r.Velocity = outlet.Velocity
            r.Mach = outlet.Mach
            r.RhoV2 = outlet.RhoV2
            r.VolumeFlow = r.MassFlow / outlet.Density
            r.Density = (inlet.Density + outlet.Density) / 2
            ' Mole fractions are n_i/n. Mass fractions are n_i·M_i over the mass flow.
            Dim n = s.Moles.Values.Sum()
            For Each kv In s.Moles
                r.Composition(kv.Key.Name) = kv.Value / n
                r.MassComposition(kv.Key.Name) = kv.Value * kv.Key.MolecularWeight / r.MassFlow
            Next
            ' Segment profiles are kept only for detailed results with a solver engine other than
            ' Basic.
            If _scen.CollectDetailedResults AndAlso _case.CurrentSolver.SolverEngine <> en_SolverOption.Basic Then r.Segments = pts
            If r.Mach > r.MachLimit Then Warn(pipe.Name, "Mach {0:0.000} exceeds the limit {1:0.000}", r.Mach, r.MachLimit)
            If r.RhoV2 > r.RhoV2Limit Then Warn(pipe.Name, "rho v2 {0:0} Pa exceeds the limit {1:0} Pa", r.RhoV2, r.RhoV2Limit)
            Return r.UpstreamPressure
        End Function

        ''' <summary>Gas velocity in the drum against the terminal velocity of its droplet size (drag law iterated).</summary>
        Private Sub RateDrum(drum As SeparatorBase, s As Stream, p As Double)
            Dim f = s.Fluid(), t = s.Temperature
            ' Separates starts True, so a drum with no flow passes.
            Dim r As New KODrumResult With {.Drum = drum, .Pressure = p, .Temperature = t, .MassFlow = s.MassFlow(), .Separates = True}
            _res.KODrums.Add(r)
            If f Is Nothing Then Return
            ' A vertical drum's gas area is the full circle. A horizontal one loses the liquid's
            ' circular segment, r²/2·(θ - sin θ) with θ = 2·acos((r - h)/r). A level of r gives θ
            ' = π and half the area, and level 0 takes nothing. The level is capped at the
            ' diameter.
            Dim rad = drum.Diameter / 2, level = Math.Min(drum.LiquidLevel, drum.Diameter), vertical = TypeOf drum Is VerticalSeparator
            Dim theta = 2 * Math.Acos((rad - level) / rad), area = Math.PI * rad * rad
            If Not vertical Then area -= rad * rad / 2 * (theta - Math.Sin(theta))
            r.GasDensity = f.Density(t, p)
            r.VolumeFlow = r.MassFlow / r.GasDensity
            r.GasVelocity = r.VolumeFlow / area
            ' The terminal velocity starts at 0.1 m/s. Each of 100 steps averages it with √(4gd(ρL
            ' - ρG)/(3·Cd·ρG)), using Cd at the current Reynolds number. Re is floored at 1e-6 so
            ' 24/Re stays finite.
            Dim mu = f.Viscosity(t), dp = drum.DropletSize, vt = 0.1
            For i = 1 To 100
                Dim re = Math.Max(r.GasDensity * vt * dp / mu, 0.000001)
                Dim cd = 24 / re * (1 + 0.15 * re ^ 0.687) + 0.42 / (1 + 42500 * re ^ -1.16)
                vt = (vt + Math.Sqrt(4 * Gravity * dp * (LiquidDensity - r.GasDensity) / (3 * cd * r.GasDensity))) / 2
            Next
            r.SettlingVelocity = vt
            ' A vertical drum separates when the gas is no faster than the droplets settle. A
            ' horizontal one separates when the residence time L/v is at least the fall time over
            ' the gas space, (D - level)/vt.
            r.Separates = If(vertical, r.GasVelocity <= vt, drum.Length / r.GasVelocity >= (drum.Diameter - level) / vt)
            If Not r.Separates Then Warn(drum.Name, "droplets of {0:0.000000} m are carried over", dp)
        End Sub

        ''' <summary>
        ''' Sizes the sizable pipes against every given scenario's limits: design starts each at the smallest available
        ''' size of its class, debottleneck from its present size; each pass enlarges by one size only the pipes that
        ''' break a limit (and, for a source over its back pressure, the pipe of its path with the highest drop).
        ''' </summary>
        Public Class Design
            Private ReadOnly _case As FlarenetCase
            Private ReadOnly _scenarios As List(Of Scenario)
            Private ReadOnly _options As Dictionary(Of Pipe, List(Of PipeSize))

            Public Sub New(flareCase As FlarenetCase, scenarios As List(Of Scenario), debottleneck As Boolean)
                _case = flareCase
                _scenarios = scenarios
                ' Only sizable pipes get options, from the sizes available for their material. In
                ' debottleneck mode Sizes starts empty, so the first pass rates the pipes' own
                ' sizes.
                _options = flareCase.GetUnitOperations(Of Pipe)().Where(Function(p) p.Sizable).ToDictionary(Function(p) p, Function(p) flareCase.PipeSizes.AvailableSizes(p.Material))
                If debottleneck Then Return
                For Each kv In _options.Where(Function(o) o.Value.Count > 0)
                    Sizes(kv.Key) = kv.Value(0)
                Next
            End Sub

            ''' <summary>The sizes chosen for the pipes that change.</summary>
            Public ReadOnly Property Sizes As New Dictionary(Of Pipe, PipeSize)

            Private Function NextSize(p As Pipe) As PipeSize
                ' The current diameter is the chosen size, or else the pipe's own. The 1e-6 m
                ' margin keeps a size equal to the current one from being picked again. NextSize
                ' gives Nothing for a pipe that is not sizable, or when no listed size is wider.
                Dim d = If(Sizes.ContainsKey(p), Sizes(p).InternalDiameter, p.InternalDiameter)
                Return If(_options.ContainsKey(p), _options(p).FirstOrDefault(Function(s) s.InternalDiameter > d + 0.000001), Nothing)
            End Function

            ''' <summary>Runs the passes; progress gets each pass's number and the number of pipes it enlarged.</summary>
            Public Sub Run(progress As Action(Of Integer, Integer))
                ' At most 1000 passes. In each, every scenario is solved with the same Sizes, and
                ' their offending pipes are pooled before any size changes. A source over its back
                ' pressure adds only the highest-drop pipe on its path that can still grow. Pipes
                ' without a larger size are dropped, and a pass that enlarges none ends the run.
                ' Pass 3 enlarging 2 pipes reports (3, 2).
                For pass = 1 To 1000
                    Dim grow As New HashSet(Of Pipe)
                    For Each scen In _scenarios
                        Dim r = New NetworkSolver(_case, scen, Sizes).Solve()
                        grow.UnionWith(r.Pipes.Where(Function(p) p.BreaksLimits).Select(Function(p) p.Pipe))
                        For Each src In r.Sources.Where(Function(s) s.BackPressureExceeded)
                            Dim worst = r.PathFrom(src.Source).Where(Function(p) NextSize(p.Pipe) IsNot Nothing).OrderByDescending(Function(p) p.PressureDrop).FirstOrDefault()
                            If worst IsNot Nothing Then grow.Add(worst.Pipe)
                        Next
                    Next
                    Dim larger = grow.Select(Function(p) New With {p, .s = NextSize(p)}).Where(Function(x) x.s IsNot Nothing).ToList()
                    progress?.Invoke(pass, larger.Count)
                    If larger.Count = 0 Then Return
                    For Each x In larger
                        Sizes(x.p) = x.s
                    Next
                Next
            End Sub

            ''' <summary>Writes the chosen sizes to the pipes.</summary>
            Public Sub WriteBack()
                ' Only pipes in Sizes are written. In design mode that includes every sizable pipe
                ' given a starting size, even one never enlarged. NodesChanged then raises
                ' NodeUpdated for them.
                For Each kv In Sizes
                    kv.Key.NominalSize = kv.Value.NominalSize
                    kv.Key.Schedule = kv.Value.Schedule
                    kv.Key.InternalDiameter = kv.Value.InternalDiameter
                Next
                _case.NodesChanged(Sizes.Keys)
            End Sub
        End Class
    End Class

End Namespace
