''' <summary>Sources from the streams of a flowsheet simulation case.</summary>
Public Class ImportAspenPlus
    Inherits ImportSourcesBase

    Public Sub New()
        MyBase.New("Import Flowsheet Simulation Streams", "Simulation cases (*.bkp)|*.bkp", Function(f) ImportSourceReader.ReadSimulator("FlowsheetSimulator.Application", f, "stream", 1))
    End Sub
End Class
