''' <summary>Below the sources, the time profile of the selected one (a source with points is dynamic), in display units.</summary>
Partial Public Class DynamicSource
    ''' <summary>
    ''' Columns are added by RefreshData rather than generated automatically, so their headers can
    ''' carry the current units.
    ''' </summary>
    Private ReadOnly _profile As New DataGrid With {.AutoGenerateColumns = False, .CanUserAddRows = False, .Height = 180}

    Public Sub New()
        ' Content is cleared before Table is added to the new root, because a WPF element can have
        ' only one logical parent.
        Content = Nothing
        Dim bar = DataLogger.Row(New Label With {.Content = "Time profile of the selected source"},
                                 DataLogger.NewButton("Add Point", AddressOf AddPoint), DataLogger.NewButton("Delete Point", AddressOf DeletePoint))
        Dim root As New DockPanel
        ' Both are docked to the bottom in insertion order: the profile grid at the very bottom,
        ' the bar above it, and Table, added last, fills the rest.
        DockPanel.SetDock(_profile, Dock.Bottom)
        DockPanel.SetDock(bar, Dock.Bottom)
        root.Children.Add(_profile)
        root.Children.Add(bar)
        root.Children.Add(Table)
        Content = root
        ' SelectionChanged bubbles, so the OriginalSource check ignores selection changes from
        ' controls nested inside Table's rows.
        AddHandler Table.SelectionChanged, Sub(s, e) If e.OriginalSource Is Table Then ShowProfile()
    End Sub

    ''' <summary>Reloads the sources, and the profile's columns with the current units in their headers.</summary>
    Public Overrides Sub RefreshData()
        MyBase.RefreshData()
        _profile.Columns.Clear()
        ' A blank point is used only to read the field keys and captions for the headers.
        Dim sample As New ProfilePoint
        For Each k In ModelFields.Keys(sample)
            ' Time is shown in seconds regardless of units, so only its header gets " [s]".
            _profile.Columns.Add(New DataGridTextColumn With {.Header = ModelFields.Caption(sample, k) & If(k = "Time", " [s]", ""),
                .Binding = New Binding(ModelFields.PathOf(k)) With {.ValidatesOnExceptions = True, .StringFormat = "G8"}})
        Next
    End Sub

    Private Function Selected() As SourceBase
        ' Returns Nothing when no row is selected or when the row's first object is not a source.
        Return TryCast(TryCast(Table.SelectedItem, ModelRow)?.Objects(0), SourceBase)
    End Function

    Private Sub ShowProfile()
        ' Rows are shown sorted by Time, but the profile list itself is not reordered. With no
        ' source selected, the grid shows an empty list.
        Dim rows = If(Selected()?.DynamicProfile.OrderBy(Function(p) p.Time).Select(Function(p) New ModelRow(p)).ToList(), New List(Of ModelRow))
        ' Any cell edit marks the case dirty.
        rows.ForEach(Sub(r) AddHandler r.Edited, Sub() FlarenetApplication.Instance.CurrentCase.IsDirty = True)
        _profile.ItemsSource = rows
    End Sub

    ''' <summary>The first point takes the source's current data, a later one repeats the last point a minute on.</summary>
    Private Sub AddPoint()
        Dim s = Selected()
        If s Is Nothing Then Return
        ' The new point copies the last point by Time. For example, if the last point is at Time
        ' 120, the new one is at 180 with the same flow, pressure and temperature.
        Dim last = s.DynamicProfile.OrderBy(Function(p) p.Time).LastOrDefault(), d = FlarenetApplication.Instance.CurrentCase.CurrentScenario.GetSourceData(s.UID)
        s.DynamicProfile.Add(If(last Is Nothing, New ProfilePoint With {.MassFlow = d.MassFlow, .Pressure = d.Pressure, .Temperature = d.Temperature},
            New ProfilePoint With {.Time = last.Time + 60, .MassFlow = last.MassFlow, .Pressure = last.Pressure, .Temperature = last.Temperature}))
        FlarenetApplication.Instance.CurrentCase.IsDirty = True
        ShowProfile()
    End Sub

    Private Sub DeletePoint()
        ' The selected row's point is removed by reference from the selected source's profile.
        Dim p = TryCast(TryCast(_profile.SelectedItem, ModelRow)?.Objects(0), ProfilePoint)
        If p Is Nothing OrElse Selected() Is Nothing Then Return
        Selected().DynamicProfile.Remove(p)
        FlarenetApplication.Instance.CurrentCase.IsDirty = True
        ShowProfile()
    End Sub
End Class
