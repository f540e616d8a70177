Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>Conditions at one point along a pipe (kept when the scenario collects detailed results). SI.</summary>
    Public Class PipeSegmentResult
        ''' <summary>From the pipe's inlet.</summary>
        <Unit(en_UnitType.Length)> Public Property Distance As Double
        <Unit(en_UnitType.Pressure)> Public Property Pressure As Double
        <Unit(en_UnitType.Temperature)> Public Property Temperature As Double
        <Unit(en_UnitType.Velocity)> Public Property Velocity As Double
        Public Property Mach As Double
        <Unit(en_UnitType.Density)> Public Property Density As Double
        <Unit(en_UnitType.RhoV2)> Public Property RhoV2 As Double
    End Class

    ''' <summary>
    ''' A pipe's results in one scenario. Velocity, Mach, rho v2 and volume flow are the outlet's (the highest);
    ''' Density is the mean of inlet and outlet.
    ''' </summary>
    Public Class PipeResult
        Public Property Pipe As Pipe
        Public ReadOnly Property Name As String
            Get
                Return Pipe.Name
            End Get
        End Property
        Public Property NominalSize As String
        Public Property Schedule As String
        <Unit(en_UnitType.Diameter)> Public Property InternalDiameter As Double
        <Unit(en_UnitType.Pressure)> Public Property UpstreamPressure As Double
        <Unit(en_UnitType.Pressure)> Public Property DownstreamPressure As Double
        <Unit(en_UnitType.PressureDrop)> Public Property PressureDrop As Double
        <Unit(en_UnitType.Temperature)> Public Property UpstreamTemperature As Double
        <Unit(en_UnitType.Temperature)> Public Property DownstreamTemperature As Double
        <Unit(en_UnitType.MassFlow)> Public Property MassFlow As Double
        <Unit(en_UnitType.VolumeFlow)> Public Property VolumeFlow As Double
        <Unit(en_UnitType.Velocity)> Public Property Velocity As Double
        Public Property Mach As Double
        <Unit(en_UnitType.RhoV2)> Public Property RhoV2 As Double
        Public Property MolecularWeight As Double
        <Unit(en_UnitType.Density)> Public Property Density As Double
        <Unit(en_UnitType.Viscosity)> Public Property Viscosity As Double
        Public Property Reynolds As Double
        Public Property FrictionFactor As Double
        Public Property MachLimit As Double
        <Unit(en_UnitType.RhoV2)> Public Property RhoV2Limit As Double
        ''' <summary>The outlet pressure was raised to the sonic (choke) pressure.</summary>
        Public Property Choked As Boolean
        ''' <summary>Mole fractions by component name.</summary>
        Public Property Composition As New Dictionary(Of String, Double)
        ''' <summary>Mass fractions by component name.</summary>
        Public Property MassComposition As New Dictionary(Of String, Double)
        ''' <summary>Inlet first; empty unless the scenario collects detailed results.</summary>
        Public Property Segments As New List(Of PipeSegmentResult)

        Public ReadOnly Property BreaksLimits As Boolean
            Get
                Return Mach > MachLimit OrElse RhoV2 > RhoV2Limit OrElse Choked
            End Get
        End Property
    End Class

    ''' <summary>A node's results (connector, tee, orifice, bleed, drum, flare tip).</summary>
    Public Class NodeResult
        Public Property Node As UnitOperationBase
        Public ReadOnly Property Name As String
            Get
                Return Node.Name
            End Get
        End Property
        ''' <summary>The highest inlet pressure.</summary>
        <Unit(en_UnitType.Pressure)> Public Property InletPressure As Double
        <Unit(en_UnitType.Pressure)> Public Property OutletPressure As Double
        <Unit(en_UnitType.PressureDrop)> Public Property PressureDrop As Double
        <Unit(en_UnitType.Temperature)> Public Property Temperature As Double
        <Unit(en_UnitType.MassFlow)> Public Property MassFlow As Double
        ''' <summary>Flow taken out by a flow bleed.</summary>
        <Unit(en_UnitType.MassFlow)> Public Property BledFlow As Double
    End Class

    Public Class SourceResult
        Public Property Source As SourceBase
        Public ReadOnly Property Name As String
            Get
                Return Source.Name
            End Get
        End Property
        Public Property Ignored As Boolean
        <Unit(en_UnitType.MassFlow)> Public Property MassFlow As Double
        <Unit(en_UnitType.Temperature)> Public Property Temperature As Double
        ''' <summary>The pressure at the source's outlet (its tailpipe's inlet).</summary>
        <Unit(en_UnitType.Pressure)> Public Property BackPressure As Double
        <Unit(en_UnitType.Pressure)> Public Property AllowableBackPressure As Double
        Public ReadOnly Property BackPressureExceeded As Boolean
            Get
                Return BackPressure > AllowableBackPressure
            End Get
        End Property
    End Class

    ''' <summary>A knock-out drum's results: gas velocity against the droplet's settling velocity.</summary>
    Public Class KODrumResult
        Public Property Drum As SeparatorBase
        Public ReadOnly Property Name As String
            Get
                Return Drum.Name
            End Get
        End Property
        <Unit(en_UnitType.Pressure)> Public Property Pressure As Double
        <Unit(en_UnitType.Temperature)> Public Property Temperature As Double
        <Unit(en_UnitType.MassFlow)> Public Property MassFlow As Double
        <Unit(en_UnitType.VolumeFlow)> Public Property VolumeFlow As Double
        <Unit(en_UnitType.Density)> Public Property GasDensity As Double
        <Unit(en_UnitType.Velocity)> Public Property GasVelocity As Double
        <Unit(en_UnitType.Velocity)> Public Property SettlingVelocity As Double
        ''' <summary>The droplet settles before the gas leaves (vertical: settling beats gas velocity; horizontal: fall time within residence time).</summary>
        Public Property Separates As Boolean
    End Class

    ''' <summary>One scenario's results: filled by a run, read by the result screens through Solver.GetResults.</summary>
    Public Class ScenarioResults
        Public Property Scenario As Scenario
        Public Property Mode As en_CalculationMode
        Public Property Time As Date = Date.Now
        Public Property Pipes As New List(Of PipeResult)
        Public Property Nodes As New List(Of NodeResult)
        Public Property Sources As New List(Of SourceResult)
        Public Property KODrums As New List(Of KODrumResult)
        ''' <summary>The limits this scenario broke (Source = the pipe, node or source, Message = the text).</summary>
        Public Property Warnings As New List(Of ErrorMessage)

        Public ReadOnly Property ScenarioName As String
            Get
                Return Scenario.Name
            End Get
        End Property

        <Unit(en_UnitType.MassFlow)> Public ReadOnly Property TotalFlow As Double
            Get
                Return Nodes.Where(Function(n) TypeOf n.Node Is FlareTip).Sum(Function(n) n.MassFlow)
            End Get
        End Property

        Public ReadOnly Property MaxMach As Double
            Get
                Return If(Pipes.Count = 0, 0, Pipes.Max(Function(p) p.Mach))
            End Get
        End Property

        <Unit(en_UnitType.RhoV2)> Public ReadOnly Property MaxRhoV2 As Double
            Get
                Return If(Pipes.Count = 0, 0, Pipes.Max(Function(p) p.RhoV2))
            End Get
        End Property

        ''' <summary>The highest ratio of a source's back pressure to its allowable one.</summary>
        Public ReadOnly Property MaxBackPressureRatio As Double
            Get
                Return Sources.Where(Function(s) s.AllowableBackPressure > 0).Select(Function(s) s.BackPressure / s.AllowableBackPressure).DefaultIfEmpty(0).Max()
            End Get
        End Property

        Public Function Pipe(name As String) As PipeResult
            Return Pipes.FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function Node(name As String) As NodeResult
            Return Nodes.FirstOrDefault(Function(n) String.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>The pipes from a source to the flare tip in flow order (for profiles).</summary>
        Public Function PathFrom(source As SourceBase) As List(Of PipeResult)
            Dim path As New List(Of PipeResult)
            Dim op As UnitOperationBase = source
            Do While op.Outlets.Count > 0 AndAlso path.Count <= Pipes.Count
                op = op.Outlets(0)
                Dim r = Pipes.FirstOrDefault(Function(p) p.Pipe Is op)
                If r IsNot Nothing Then path.Add(r)
            Loop
            Return path
        End Function
    End Class

End Namespace
