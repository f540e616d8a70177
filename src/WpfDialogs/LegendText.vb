Imports AspenTech.Visualisation.CommonShell
Imports AspenTech.Visualisation.Controls.Plot

''' <summary>Edits the legend texts of a plot's series; each rename is published (UpdatePlotLegendEvent) with the old and new text.</summary>
Public Class LegendText
    Inherits DialogWindow

    Private ReadOnly _window As CommonShellWindow
    ''' <summary>
    ''' Keyed by series, so Apply can compare each box with its own series' current label.
    ''' </summary>
    Private ReadOnly _boxes As New Dictionary(Of DataSeries, TextBox)

    Public Sub New(graph As IGraph, window As CommonShellWindow)
        MyBase.New("Edit Legend")
        _window = window
        For i = 0 To graph.DataSeriesCollection.Count - 1
            Dim s = graph.DataSeriesCollection(i)
            _boxes(s) = AddTextBox("Series " & (i + 1), s.Label)
        Next
    End Sub

    Protected Overrides Function Apply() As Boolean
        ' A label of Nothing is compared as "", so an untouched box of an unlabelled series is
        ' neither changed nor published.
        For Each kv In _boxes.Where(Function(b) b.Value.Text <> If(b.Key.Label, ""))
            ' The arguments are built before the assignment so OldValue holds the label as it was.
            Dim args As New UpdatePlotLegendEventArgs With {.OldValue = kv.Key.Label, .NewValue = kv.Value.Text}
            kv.Key.Label = kv.Value.Text
            ' With no window or no aggregator, the label still changes but nothing is published.
            _window?.EventAggregator?.GetEvent(Of UpdatePlotLegendEvent)().Publish(args)
        Next
        Return True
    End Function
End Class
