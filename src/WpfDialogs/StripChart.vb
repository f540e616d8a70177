Imports AspenTech.Visualisation.CommonShell
Imports AspenTech.Visualisation.Controls.Plot

''' <summary>A logger's variables against time (s), in display units, one series each; the series follow the logger's variables.</summary>
Public Class StripChart
    Inherits UserControl

    Public plotObj As New PlotCtrl
    Private ReadOnly _data As DataLoggerObject
    ''' <summary>
    ''' Maps each logged variable's history to the series drawn for it. RefreshData keeps the keys
    ''' equal to the logger's current list.
    ''' </summary>
    Private ReadOnly _series As New Dictionary(Of VariableHistory, DataSeries)

    Public Sub New(name As String, window As CommonShellWindow, data As DataLoggerObject)
        _data = data
        Content = plotObj
        plotObj.Plot.Frames(0).GraphLayout.Title = name
        plotObj.Plot.Frames(0).GraphLayout.LegendPosition = GraphElementPosition.Left
        ' The handler ignores what changed and rebuilds every series, so additions, removals and
        ' reorderings all go through RefreshData.
        AddHandler data.VariableHistoryList.CollectionChanged, Sub() RefreshData()
        RefreshData()
    End Sub

    Public Sub RefreshData()
        Dim col = plotObj.Plot.Frames(0).GraphLayout.Graph.DataSeriesCollection
        ' The stale histories are collected with ToList first, because removing entries from
        ' _series while enumerating its keys would throw.
        For Each h In _series.Keys.Except(_data.VariableHistoryList).ToList()
            col.Remove(_series(h))
            _series.Remove(h)
        Next
        For Each h In _data.VariableHistoryList
            If Not _series.ContainsKey(h) Then
                _series(h) = New DataSeries
                col.Add(_series(h))
            End If
            Dim s = _series(h)
            s.Label = h.VariableReference.TagForPlotLegend
            s.Points.Clear()
            ' Each index of TimeArray gives one point: x is the time at index i and y is the value
            ' logged at that index, converted to display units. Every series shares the logger's
            ' time axis.
            s.Points.AddRange(Enumerable.Range(0, _data.TimeArray.Count).Select(Function(i) New Point(_data.TimeArray(i),
                UnitConverter.ToDisplay(h.VariableReference.UnitType, LoggedData.ValueAt(_data, h, i)))))
        Next
        plotObj.Refresh()
    End Sub

    ''' <summary>
    ''' Empties the points but keeps the series and their labels. The next RefreshData refills them
    ''' from the logger.
    ''' </summary>
    Public Sub DeleteData()
        For Each s In _series.Values
            s.Points.Clear()
        Next
        plotObj.Refresh()
    End Sub
End Class
