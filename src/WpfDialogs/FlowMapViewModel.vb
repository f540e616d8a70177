Imports System.Text.RegularExpressions
Imports FlarenetFramework.Common

''' <summary>
''' The flow map of the current scenario: each pipe with its route, its mass flow (also as a share of the largest) and a
''' chosen result, in display units; pipes breaking a limit are marked.
''' </summary>
Public Class FlowMapViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private _result As String = "Mach"

    Public Sub New()
        RefreshData()
    End Sub

    Public ReadOnly Property Results As List(Of String) = {"Mach", "Velocity", "RhoV2", "PressureDrop", "UpstreamPressure", "DownstreamPressure",
        "DownstreamTemperature", "VolumeFlow", "Density"}.Select(Function(n) Regex.Replace(n, "(?<=[a-z])(?=[A-Z])", " ")).ToList()
    Public ReadOnly Property Pipes As List(Of FlowMapPipe)
    Public ReadOnly Property Caption As String

    Public Property SelectedResult As String
        Get
            Return _result
        End Get
        Set(value As String)
            _result = value
            RefreshData()
        End Set
    End Property

    Public Sub RefreshData()
        Dim r = ViewProfileViewModel.CurrentResults(), prefs = FlarenetApplication.Instance.GetPreferences()
        _Pipes = New List(Of FlowMapPipe)
        If r IsNot Nothing Then
            Dim name = _result.Replace(" ", ""), cols As New ResultColumns(GetType(PipeResult), "MassFlow", name)
            Dim units = {en_UnitType.MassFlow, UnitConverter.UnitTypeOf(GetType(PipeResult), name)}.Select(Function(u) UnitConverter.UnitText(u, prefs.Units)).ToArray()
            Dim max = r.Pipes.Select(Function(p) p.MassFlow).DefaultIfEmpty(0).Max()
            For Each row In cols.Rows(r.Pipes, prefs)
                Dim p = DirectCast(row.Item, PipeResult)
                Pipes.Add(New FlowMapPipe With {.Name = p.Name, .Route = String.Join(", ", p.Pipe.Inlets) & " → " & String.Join(", ", p.Pipe.Outlets),
                    .Share = If(max > 0, p.MassFlow / max, 0), .FlowText = String.Format("{0} {1}", row.Cells(0), units(0)), .ValueText = String.Format("{0} {1} {2}", _result, row.Cells(1), units(1)),
                    .BreaksLimits = p.BreaksLimits})
            Next
        End If
        _Caption = If(r Is Nothing, "No results: rate the network first", String.Format("Scenario {0}: {1} pipe(s)", r.ScenarioName, Pipes.Count))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(""))
    End Sub
End Class

''' <summary>One pipe of the flow map; Share is its flow over the largest pipe flow (0 to 1).</summary>
Public Class FlowMapPipe
    Public Property Name As String
    Public Property Route As String
    Public Property Share As Double
    Public Property FlowText As String
    Public Property ValueText As String
    Public Property BreaksLimits As Boolean
End Class
