Imports AspenTech.Visualisation.CommonShell
Imports FlarenetFramework.Common

''' <summary>A logger's data: one row per sample, its time and each variable in display units; exports to a workbook.</summary>
Public Class Historical
    Inherits UserControl

    Private ReadOnly _data As DataLoggerObject
    Private ReadOnly _grid As New ResultGrid

    Public Sub New(name As String, window As CommonShellWindow, data As DataLoggerObject)
        _data = data
        Content = _grid
        RefreshData()
    End Sub

    Public Sub RefreshData()
        _grid.Show(Columns(), Enumerable.Range(0, _data.TimeArray.Count).ToList())
    End Sub

    Public Sub DeleteData()
        _grid.Show(Columns(), Nothing)
    End Sub

    ''' <summary>Saves the table to a workbook the user names.</summary>
    Public Sub ExportDynamicData()
        _grid.SaveAs()
    End Sub

    Private Function Columns() As ResultColumns
        Dim cols As New ResultColumns(GetType(Object))
        cols.Add("Time", en_UnitType.Time, Function(i) _data.TimeArray(CInt(i)))
        For Each h In _data.VariableHistoryList
            Dim v = h
            cols.Add(h.VariableReference.TagForPlotLegend, h.VariableReference.UnitType, Function(i) LoggedData.ValueAt(_data, v, CInt(i)))
        Next
        Return cols
    End Function
End Class

''' <summary>The logged values matched to the logger's sample times.</summary>
Public NotInheritable Class LoggedData
    ''' <summary>
    ''' The variable's value (SI) at sample i; NaN where it has none. A history is aligned at the end, since a variable added
    ''' during a run lacks the first samples.
    ''' </summary>
    Public Shared Function ValueAt(data As DataLoggerObject, h As VariableHistory, i As Integer) As Double
        Dim k = i - (data.TimeArray.Count - h.History.Count)
        Return If(k < 0 OrElse k >= h.History.Count, Double.NaN, h.History(k))
    End Function
End Class
