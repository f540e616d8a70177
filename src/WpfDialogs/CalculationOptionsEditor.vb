Imports FlarenetFramework.Common

''' <summary>The solver's calculation mode and engine; a change publishes CalcOptionsEditedEvent.</summary>
Public Class CalculationOptionsEditor
    Inherits DialogWindow

    Public Event UpdateCalculationModeEvent()
    Private ReadOnly _solver As Solver
    Private ReadOnly _mode, _engine As ComboBox

    Public Sub New(solver As Solver)
        MyBase.New("Calculation Options")
        _solver = solver
        _mode = AddEnumCombo("Calculation mode", solver.CalculationMode)
        ' The engine list leaves out the dynamic option, so only steady-state engines can be
        ' picked here.
        _engine = AddEnumCombo("Steady-state engine", solver.SolverEngine, Function(v) v <> en_SolverOption.Dynamic)
    End Sub

    Protected Overrides Function Apply() As Boolean
        Dim mode = CType(SelectedValue(_mode), en_CalculationMode)
        ' With no engine selected, the solver's current engine is kept, so the engine side never
        ' counts as a change.
        Dim engine = If(_engine.SelectedItem Is Nothing, _solver.SolverEngine, CType(SelectedValue(_engine), en_SolverOption))
        ' If neither value differs, the dialog returns at once without marking the scenario dirty
        ' or raising either notification; Apply returns True on both paths.
        If mode = _solver.CalculationMode AndAlso engine = _solver.SolverEngine Then Return True
        _solver.CalculationMode = mode
        _solver.SolverEngine = engine
        ' Both values are written before the scenario is flagged dirty and listeners are told, so
        ' handlers read the new mode and engine.
        _solver.Owner.ScenManager.SetDirtyStatus(True)
        RaiseEvent UpdateCalculationModeEvent()
        ' When Aggregator is Nothing, only the local event is raised.
        Aggregator?.GetEvent(Of CalcOptionsEditedEvent)().Publish(EventArgs.Empty)
        Return True
    End Function
End Class
