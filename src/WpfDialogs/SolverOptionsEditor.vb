''' <summary>The dynamic run's speed: simulated seconds per wall-clock second (0 runs as fast as the network rates).</summary>
Public Class SolverOptionsEditor
    Inherits DialogWindow

    Private ReadOnly _dynamic As DynamicSolver
    Private ReadOnly _factor As TextBox

    Public Sub New(dynamic As DynamicSolver)
        MyBase.New("Dynamic Solver Options")
        _dynamic = dynamic
        _factor = AddTextBox("Real-time factor", CStr(dynamic.RealTimeFactor))
        _factor.ToolTip = "Simulated seconds per second; 0 runs as fast as the network rates."
    End Sub

    Protected Overrides Function Apply() As Boolean
        Dim f As Double
        If Not Double.TryParse(_factor.Text, f) OrElse f < 0 Then Return Refuse("The real-time factor is a number of 0 or more.")
        _dynamic.RealTimeFactor = f
        Return True
    End Function
End Class
