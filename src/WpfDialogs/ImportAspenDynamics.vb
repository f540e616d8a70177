''' <summary>Sources from the streams of a dynamic simulation at its current time.</summary>
Public Class ImportAspenDynamics
    Inherits ImportSourcesBase

    Public Sub New()
        MyBase.New("Import Dynamic Simulation Streams", "Dynamic simulations (*.dynf)|*.dynf", Function(f) ImportSourceReader.ReadSimulator("DynamicSimulator.Application", f, "stream", 1))
    End Sub
End Class
