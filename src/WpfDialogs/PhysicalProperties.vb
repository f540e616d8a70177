''' <summary>The current scenario's pipes: the fluid's physical properties and the flow regime.</summary>
Public Class PhysicalProperties
    Inherits ResultsGrid

    Public Sub New()
        MyBase.New(GetType(PipeResult), "Name", "MolecularWeight", "Density", "Viscosity", "UpstreamTemperature",
                   "DownstreamTemperature", "Reynolds", "FrictionFactor")
    End Sub

    Protected Overrides Function Items(c As FlarenetCase) As IEnumerable
        Return Results(c)?.Pipes
    End Function
End Class
