''' <summary>The current scenario's pipes: pressures, temperatures, flows, velocities and Mach numbers.</summary>
Public Class PressureFlowSummary
    Inherits ResultsGrid

    Public Sub New()
        MyBase.New(GetType(PipeResult), "Name", "NominalSize", "Schedule", "UpstreamPressure", "DownstreamPressure", "PressureDrop",
                   "UpstreamTemperature", "DownstreamTemperature", "MassFlow", "VolumeFlow", "Velocity", "Mach", "RhoV2", "Choked")
    End Sub

    Protected Overrides Function Items(c As FlarenetCase) As IEnumerable
        Return Results(c)?.Pipes
    End Function
End Class
