''' <summary>Sources from the relief valves of a steady-state simulation case, with their inlet streams' conditions.</summary>
Public Class ImportSimulatorReliefValve
    Inherits ImportSourcesBase

    Public Sub New()
        MyBase.New("Import Simulator Relief Valves", "Simulation cases (*.hsc)|*.hsc", Function(f) ImportSourceReader.ReadSimulator("SteadySimulator.Application", f, "reliefvalve", 1))
    End Sub
End Class
