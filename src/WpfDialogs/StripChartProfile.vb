Imports System.Windows.Media.Imaging
Imports AspenTech.Visualisation.Controls.Plot
Imports FlarenetFramework.Common
Imports Microsoft.Win32

''' <summary>The profile's plot: the chosen property against the distance from the source; redrawn when the profile changes.</summary>
Public Class StripChartProfile
    Inherits UserControl

    Private ReadOnly _vm As ViewProfileViewModel
    ''' <summary>
    ''' Remembers the last property index drawn, so that a view-model change redraws the same
    ''' property. -1 means none.
    ''' </summary>
    Private _index As Integer = -1
    Public ReadOnly Property ProfilePlot As New PlotCtrl

    Public Sub New(vm As ViewProfileViewModel)
        _vm = vm
        Content = ProfilePlot
        ProfilePlot.Plot.Frames(0).GraphLayout.Graph.DataSeriesCollection.Add(New DataSeries())
        ' Every PropertyChanged of the view model redraws with the stored _index. That includes a
        ' new path from Build or a new SelectedPropertyIndex. The view model's own
        ' SelectedPropertyIndex is not read; the index changes only through InitializePlotUI.
        AddHandler vm.PropertyChanged, Sub() InitializePlotUI(_index)
    End Sub

    ''' <summary>Draws the property of that index (-1: none) along the selected source's profile.</summary>
    Public Sub InitializePlotUI(propertyIndex As Integer)
        _index = propertyIndex
        ' PlotPoints sets unit through ByRef only for a valid index. Otherwise unit stays None and
        ' the point list is empty.
        Dim unit = en_UnitType.None, pts = _vm.PlotPoints(propertyIndex, unit)
        ' An out-of-range index gives an empty name, so the left axis title and the series label
        ' come out blank.
        Dim name = If(propertyIndex >= 0 AndAlso propertyIndex < _vm.Properties.Count, _vm.Properties(propertyIndex), "")
        ShowSeries(ProfilePlot, _vm.Title, name, unit, pts.Select(Function(p) New Point(p(0), p(1))))
    End Sub

    ''' <summary>Puts the points in the plot's one series, labelled with the property and its unit.</summary>
    Friend Shared Sub ShowSeries(plot As PlotCtrl, title As String, name As String, unit As en_UnitType, pts As IEnumerable(Of Point))
        ' Series 0 must already exist; both plots add it in their constructors.
        Dim layout = plot.Plot.Frames(0).GraphLayout, graph = layout.Graph, s = graph.DataSeriesCollection(0)
        ' Example: "Pressure" with a unit becomes "Pressure (unit text)". With en_UnitType.None
        ' only the name is used, so an empty name with None gives an empty label.
        Dim label = name & If(unit = en_UnitType.None, "", " (" & UnitConverter.UnitText(unit) & ")")
        layout.Title = title
        ' The x-axis title is rewritten on every call, so it follows the current display unit of
        ' length.
        graph.Axes.GetAxis(PlotAxisID.XBottom).Title = "Distance (" & UnitConverter.UnitText(en_UnitType.Length) & ")"
        graph.Axes.GetAxis(PlotAxisID.Left).Title = label
        s.Label = label
        s.Points.Clear()
        s.Points.AddRange(pts)
        plot.Refresh()
    End Sub

    ''' <summary>The element drawn as a bitmap (laid out at 800 x 500 when not shown).</summary>
    Friend Shared Function Render(element As FrameworkElement) As BitmapSource
        ' An element that has never been laid out has ActualWidth 0. Measuring and arranging it at
        ' 800 x 500 gives it a size, since RenderTargetBitmap needs a width and height of at least
        ' 1.
        If element.ActualWidth < 1 Then
            element.Measure(New Size(800, 500))
            element.Arrange(New Rect(0, 0, 800, 500))
        End If
        ' At 96 dpi, one bitmap pixel matches one device-independent unit of the element.
        Dim bmp As New RenderTargetBitmap(CInt(element.ActualWidth), CInt(element.ActualHeight), 96, 96, PixelFormats.Pbgra32)
        bmp.Render(element)
        Return bmp
    End Function

    Public Shared Sub SaveImage(element As FrameworkElement)
        Dim dlg As New SaveFileDialog With {.Filter = "PNG image (*.png)|*.png|Bitmap (*.bmp)|*.bmp|JPEG image (*.jpg)|*.jpg", .FileName = "Profile"}
        If Not dlg.ShowDialog().GetValueOrDefault() Then Return
        ' FilterIndex is 1-based: 2 picks BMP, 3 picks JPEG, and anything else picks PNG. The
        ' extension typed in the file name is not consulted.
        Dim enc As BitmapEncoder = If(dlg.FilterIndex = 2, New BmpBitmapEncoder(), If(dlg.FilterIndex = 3, CType(New JpegBitmapEncoder(), BitmapEncoder), New PngBitmapEncoder()))
        enc.Frames.Add(BitmapFrame.Create(Render(element)))
        ' Only IOException is caught and shown as a message. Other exceptions from creating or
        ' writing the file propagate.
        Try
            Using f = File.Create(dlg.FileName)
                enc.Save(f)
            End Using
        Catch ex As IOException
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Public Shared Sub Print(element As FrameworkElement)
        Dim dlg As New PrintDialog()
        If Not dlg.ShowDialog().GetValueOrDefault() Then Return
        ' The bitmap is measured and arranged to the printable area. With the Image's default
        ' Uniform stretch, it fills that area while keeping its aspect ratio.
        Dim img As New Image With {.Source = Render(element)}, area As New Size(dlg.PrintableAreaWidth, dlg.PrintableAreaHeight)
        img.Measure(area)
        img.Arrange(New Rect(area))
        dlg.PrintVisual(img, "Profile")
    End Sub

    ''' <summary>Shows the image as it will be printed, with a button that prints it.</summary>
    Public Shared Sub Preview(element As FrameworkElement)
        Dim btn As New Button With {.Content = "Print...", .Width = 80, .Margin = New Thickness(6), .HorizontalAlignment = HorizontalAlignment.Right}
        Dim panel As New DockPanel()
        DockPanel.SetDock(btn, Dock.Top)
        panel.Children.Add(btn)
        panel.Children.Add(New Border With {.Background = Brushes.Gray, .Padding = New Thickness(20),
            .Child = New Border With {.Background = Brushes.White, .Padding = New Thickness(30), .Child = New Image With {.Source = Render(element)}}})
        Dim w As New Window With {.Title = "Print Preview", .Content = panel, .Width = 900, .Height = 700, .Owner = System.Windows.Application.Current?.MainWindow}
        ' The preview window closes first. Print then renders the element again and shows its own
        ' print dialog, which can still be cancelled.
        AddHandler btn.Click, Sub()
                                    w.Close()
                                    Print(element)
                                End Sub
        w.ShowDialog()
    End Sub

    Public Shared Sub Copy(element As FrameworkElement)
        ' The clipboard gets the same bitmap Render produces, laid out at 800 x 500 if the element
        ' has not been shown.
        Clipboard.SetImage(Render(element))
    End Sub
End Class
