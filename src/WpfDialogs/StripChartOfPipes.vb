Imports AspenTech.Visualisation.CommonShell
Imports AspenTech.Visualisation.Controls.Plot
Imports FlarenetFramework.Common

''' <summary>
''' One pipe's chosen property along its length in the current scenario (the plot of PipeDetailResult). It replots when
''' ChangeTheSeriesOfPlot carries its own MyArgs; Composition 0 plots mole, 1 mass fractions.
''' </summary>
Public Class StripChartOfPipes
    Inherits UserControl

    Public plotObj As New PlotCtrl
    ''' <summary>
    ''' When _header is given, it replaces the pipe name as the plot title.
    ''' </summary>
    Private ReadOnly _pipeName As String, _header As Object
    Private ReadOnly _event As ChangeTheSeriesOfPlot

    Public Property MyArgs As ChangeTheSeriesOfPlotEventArgs
    Public Property Composition As Integer

    Public Sub New(pipeName As String, parent As en_ScreenParent, window As CommonShellWindow, args As ChangeTheSeriesOfPlotEventArgs, header As Object)
        _pipeName = pipeName
        _header = header
        MyArgs = args
        Content = plotObj
        ' Exactly one series is created here. StripChartProfile.ShowSeries always writes into
        ' series 0, so it must exist before the first RefreshData.
        plotObj.Plot.Frames(0).GraphLayout.Graph.DataSeriesCollection.Add(New DataSeries())
        ' Without a window or event aggregator, _event stays Nothing, so the plot is drawn once
        ' here and the event never replots it.
        _event = window?.EventAggregator?.GetEvent(Of ChangeTheSeriesOfPlot)()
        _event?.Subscribe(AddressOf OnChangeSeries)
        RefreshData()
    End Sub

    Private Sub OnChangeSeries(args As ChangeTheSeriesOfPlotEventArgs)
        ' This is a reference comparison. Only the args object that MyArgs holds at the time
        ' triggers a replot; events carrying other plots' args are ignored.
        If args Is MyArgs Then RefreshData()
    End Sub

    ''' <summary>Called when the screen closes: ends this plot's subscription.</summary>
    Public Sub SubscribeEvents()
        ' The screen's closing is expected to call this. Until then, every matching event replots.
        _event?.Unsubscribe(AddressOf OnChangeSeries)
    End Sub

    Public Sub RefreshData()
        ' With no selected property, name is "". That skips the lookup and leaves the series
        ' empty.
        Dim name = If(MyArgs?.SelectedProperty, ""), p = PipeDetailResult.Result(_pipeName)
        ' When found, q pairs the property's unit type (Item1) with something that reads the value
        ' at a profile point (Item2), as its use below shows.
        Dim q = If(p Is Nothing OrElse name = "", Nothing, PipeDetailResult.Quantity(name, p, Composition))
        Dim pts As New List(Of Point)
        If q IsNot Nothing Then
            For Each pt In ViewProfileViewModel.PointsOf(p)
                pts.Add(New Point(UnitConverter.ToDisplay(en_UnitType.Length, pt.Distance), UnitConverter.ToDisplay(q.Item1, CDbl(q.Item2(pt)))))
            Next
        End If
        ' Title examples: with no results for pipe P1 it is "P1 (no results)". With results that
        ' lack the chosen property "Density" it is "P1 (Density not calculated)". Otherwise it is
        ' just the header or pipe name.
        Dim title = If(_header, _pipeName).ToString() & If(p Is Nothing, " (no results)", If(q Is Nothing AndAlso name <> "", " (" & name & " not calculated)", ""))
        StripChartProfile.ShowSeries(plotObj, title, name, If(q Is Nothing, en_UnitType.None, q.Item1), pts)
    End Sub
End Class
