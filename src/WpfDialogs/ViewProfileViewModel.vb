Imports FnetUtilities
Imports FlarenetFramework.Common

''' <summary>
''' The profile of the current scenario from a chosen source down to the flare tip: the pipes on the way (a table) and a
''' chosen property along the way (a plot); the Excel button follows whether there is a profile to show.
''' </summary>
Public Class ViewProfileViewModel
    Implements INotifyPropertyChanged

    Public Event DisableExcelButtonEvent()
    Public Event EnableExcelButtonEvent()
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _source As SourceBase
    Private _index As Integer

    Public Sub New()
        Columns = New ResultColumns(GetType(PipeResult), "Name", "NominalSize", "UpstreamPressure", "DownstreamPressure",
                                    "UpstreamTemperature", "DownstreamTemperature", "MassFlow", "Velocity", "Mach", "RhoV2")
        Columns.Add("Distance", en_UnitType.Length, Function(o) Path.TakeWhile(Function(p) p IsNot o).Sum(Function(p) p.Pipe.Length) + DirectCast(o, PipeResult).Pipe.Length)
        SaveGridCommand = New RelayCommand(Sub(p) DirectCast(p, ResultGrid).SaveAs())
        SaveMetaFileCommand = New RelayCommand(Sub(p) StripChartProfile.SaveImage(p))
        PrintCommand = New RelayCommand(Sub(p) StripChartProfile.Print(p))
        PrintPreviewCommand = New RelayCommand(Sub(p) StripChartProfile.Preview(p))
        CopyCommand = New RelayCommand(Sub(p) StripChartProfile.Copy(p))
        RefreshData()
    End Sub

    Public ReadOnly Property Sources As New ObservableCollection(Of SourceBase)
    ''' <summary>The plottable properties; an index picks one.</summary>
    Public ReadOnly Property Properties As New List(Of String) From {"Pressure", "Temperature", "Velocity", "Mach", "Density", "Rho V2"}
    ''' <summary>The pipes from the selected source to the flare tip, in flow order (the table's rows).</summary>
    Public ReadOnly Property Path As New List(Of PipeResult)
    ''' <summary>The table's columns (distance = at the pipe's outlet).</summary>
    Public ReadOnly Property Columns As ResultColumns
    Public ReadOnly Property Title As String = ""
    Public ReadOnly Property SaveGridCommand As ICommand
    Public ReadOnly Property SaveMetaFileCommand As ICommand
    Public ReadOnly Property PrintCommand As ICommand
    Public ReadOnly Property PrintPreviewCommand As ICommand
    Public ReadOnly Property CopyCommand As ICommand

    Public Property SelectedSource As SourceBase
        Get
            Return _source
        End Get
        Set(value As SourceBase)
            _source = value
            Build()
        End Set
    End Property

    Public Property SelectedPropertyIndex As Integer
        Get
            Return _index
        End Get
        Set(value As Integer)
            _index = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(SelectedPropertyIndex)))
        End Set
    End Property

    ''' <summary>The current scenario's results, or Nothing (no case, or not rated).</summary>
    Friend Shared Function CurrentResults() As ScenarioResults
        Dim c = FlarenetApplication.Instance.CurrentCase
        Return If(c?.CurrentScenario Is Nothing, Nothing, c.CurrentSolver?.GetResults(c.CurrentScenario))
    End Function

    ''' <summary>The points along a pipe: its segments, or else its inlet and outlet (unknown values NaN).</summary>
    Friend Shared Function PointsOf(p As PipeResult) As List(Of PipeSegmentResult)
        If p.Segments.Count > 0 Then Return p.Segments
        Return New List(Of PipeSegmentResult) From {
            New PipeSegmentResult With {.Pressure = p.UpstreamPressure, .Temperature = p.UpstreamTemperature, .Velocity = Double.NaN, .Mach = Double.NaN, .Density = Double.NaN, .RhoV2 = Double.NaN},
            New PipeSegmentResult With {.Distance = p.Pipe.Length, .Pressure = p.DownstreamPressure, .Temperature = p.DownstreamTemperature, .Velocity = p.Velocity, .Mach = p.Mach, .Density = Double.NaN, .RhoV2 = p.RhoV2}}
    End Function

    ''' <summary>Reloads the sources and the profile of the current scenario.</summary>
    Public Sub RefreshData()
        Dim now = If(FlarenetApplication.Instance.CurrentCase?.GetUnitOperations(Of SourceBase)(), New List(Of SourceBase))
        If Not Sources.SequenceEqual(now) Then
            Sources.Clear()
            now.ForEach(AddressOf Sources.Add)
        End If
        Build()
    End Sub

    Private Sub Build()
        Dim r = CurrentResults()
        Path.Clear()
        If r IsNot Nothing AndAlso _source IsNot Nothing AndAlso Sources.Contains(_source) Then Path.AddRange(r.PathFrom(_source))
        _Title = If(Path.Count = 0, "No profile: rate the network first", String.Format("{0} to the flare tip, scenario {1}", _source.Name, r.ScenarioName))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Path)))
        If Path.Count = 0 Then RaiseEvent DisableExcelButtonEvent() Else RaiseEvent EnableExcelButtonEvent()
    End Sub

    ''' <summary>The chosen property along the profile as {distance, value} in display units; unit gets its unit.</summary>
    Public Function PlotPoints(index As Integer, ByRef unit As en_UnitType) As List(Of Double())
        Dim list As New List(Of Double())
        If index < 0 OrElse index >= Properties.Count Then Return list
        Dim prop = GetType(PipeSegmentResult).GetProperty(Properties(index).Replace(" ", ""))
        unit = UnitConverter.UnitTypeOf(GetType(PipeSegmentResult), prop.Name)
        Dim start = 0.0
        For Each p In Path
            For Each pt In PointsOf(p)
                list.Add({UnitConverter.ToDisplay(en_UnitType.Length, start + pt.Distance), UnitConverter.ToDisplay(unit, CDbl(prop.GetValue(pt)))})
            Next
            start += p.Pipe.Length
        Next
        Return list
    End Function
End Class
