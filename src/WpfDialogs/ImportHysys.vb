''' <summary>Sources from the streams of a steady-state simulation case.</summary>
Public Class ImportHysys
    Inherits ImportSourcesBase

    Public Sub New()
        MyBase.New("Import Simulator Streams", "Simulation cases (*.hsc)|*.hsc", Function(f) ImportSourceReader.ReadSimulator("SteadySimulator.Application", f, "stream", 1))
    End Sub
End Class
