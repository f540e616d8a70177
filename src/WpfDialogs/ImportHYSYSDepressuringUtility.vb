''' <summary>Sources from the depressuring utilities of a steady-state simulation case, at each one's peak flow.</summary>
Public Class ImportHYSYSDepressuringUtility
    Inherits ImportSourcesBase

    Public Sub New()
        MyBase.New("Import Depressuring Results", "Simulation cases (*.hsc)|*.hsc", Function(f) ImportSourceReader.ReadSimulator("SteadySimulator.Application", f, "depressuring", 0))
    End Sub
End Class
