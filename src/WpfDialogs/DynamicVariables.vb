Imports AspenTech.Visualisation.CommonShell
Imports FlarenetFramework.Common

''' <summary>Every data logger's variables with their values in the current results, in display units.</summary>
Public Class DynamicVariables
    Inherits ResultsGrid

    Public Property MainWindow As CommonShellWindow

    Public Sub New()
        ' Rows are tuples, so the grid is built for Object rather than one model type.
        MyBase.New(GetType(Object))
    End Sub

    Protected Overrides Function Items(c As FlarenetCase) As IEnumerable
        ' One row per variable of every logger, paired with that logger's name. A logger with no
        ' variables adds no rows.
        Return c.CurrentSolver.Dynamic.ListDataLoggerObjects.SelectMany(Function(l) l.VariableHistoryList.Select(Function(h) Tuple.Create(l.Name, h.VariableReference))).ToList()
    End Function

    Protected Overrides Function Columns(items As IEnumerable) As ResultColumns
        ' The results are read once, when the columns are built. Every Value cell reads from that
        ' same r.
        Dim r = Results(FlarenetApplication.Instance.CurrentCase), cols As New ResultColumns(GetType(Object))
        Dim row = Function(o As Object) DirectCast(o, Tuple(Of String, VariableReference))
        cols.Add("Data Logger", en_UnitType.None, Function(o) row(o).Item1)
        cols.Add("Variable", en_UnitType.None, Function(o) row(o).Item2.TagForPlotLegend)
        Dim value = Function(o As Object) As Object
                        Dim v = row(o).Item2.Value(r)
                        ' A NaN value shows as an empty cell. Other values are converted to each
                        ' variable's own unit, so the Value column itself has no unit and the Unit
                        ' column names it per row.
                        Return If(Double.IsNaN(v), Nothing, CObj(UnitConverter.ToDisplay(row(o).Item2.UnitType, v)))
                    End Function
        cols.Add("Value", en_UnitType.None, value)
        cols.Add("Unit", en_UnitType.None, Function(o) UnitConverter.UnitText(row(o).Item2.UnitType))
        Return cols
    End Function
End Class
