' Stands in for the automation server of the steady-state process simulator whose streams, relief valves and
' depressuring utilities ImportHysys, ImportSimulatorReliefValve and ImportHYSYSDepressuringUtility read.
Namespace Simulators
    <ProgId("SteadySimulator.Application")>
    Public Class SteadySimulator
        Inherits SimulatorCase
    End Class
End Namespace
