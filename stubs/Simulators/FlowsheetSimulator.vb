' Stands in for the automation servers of the other process simulator: its steady-state flowsheet, whose streams
' ImportAspenPlus reads, and its dynamic run, whose streams at the current time ImportAspenDynamics reads.
Namespace Simulators
    <ProgId("FlowsheetSimulator.Application")>
    Public Class FlowsheetSimulator
        Inherits SimulatorCase
    End Class

    <ProgId("DynamicSimulator.Application")>
    Public Class DynamicSimulator
        Inherits SimulatorCase
    End Class
End Namespace
