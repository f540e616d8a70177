''' <summary>
''' A read-only results grid of the current case, empty with no case or before a run. A form names the result class and
''' its properties to show (ResultColumns) and says which objects. A double-click on a pipe's row raises RowDoubleClick
''' with the pipe and the key of the pipe detail screen.
''' </summary>
Public MustInherit Class ResultsGrid
    Inherits UserControl

    Public Event RowDoubleClick(sender As Object, args As DataGridRowDoubleClickEventArgs)

    Private ReadOnly _table As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .CanUserAddRows = False,
        .SelectionUnit = DataGridSelectionUnit.FullRow}
    Private ReadOnly _type As Type, _names As String()

    Protected Sub New(t As Type, ParamArray names As String())
        _type = t
        _names = names
        Content = _table
        AddHandler _table.MouseDoubleClick, AddressOf OnDoubleClick
        AddHandler Loaded, Sub() RefreshData()
    End Sub

    ''' <summary>The objects to show; Nothing for none.</summary>
    Protected MustOverride Function Items(c As FlarenetCase) As IEnumerable

    Protected Overridable Function Columns(items As IEnumerable) As ResultColumns
        Return New ResultColumns(_type, _names)
    End Function

    ''' <summary>The current scenario's results, or Nothing before a run.</summary>
    Protected Shared Function Results(c As FlarenetCase) As ScenarioResults
        Return If(c.CurrentScenario Is Nothing, Nothing, c.CurrentSolver?.GetResults(c.CurrentScenario))
    End Function

    Public Sub RefreshData()
        Dim c = FlarenetApplication.Instance.CurrentCase, prefs = FlarenetApplication.Instance.GetPreferences()
        Dim list As IEnumerable = If(If(c Is Nothing, Nothing, Items(c)), New Object() {})
        Dim cols = Columns(list), headers = cols.Headers(prefs)
        _table.Columns.Clear()
        For i = 0 To headers.Count - 1
            _table.Columns.Add(New DataGridTextColumn With {.Header = headers(i), .Binding = New Binding("Cells[" & i & "]")})
        Next
        _table.ItemsSource = cols.Rows(list, prefs)
    End Sub

    Private Sub OnDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim row = TryCast(ItemsControl.ContainerFromElement(_table, TryCast(e.OriginalSource, DependencyObject)), DataGridRow)
        Dim pipe = TryCast(TryCast(row?.Item, ResultRow)?.Item, PipeResult)
        If pipe IsNot Nothing Then RaiseEvent RowDoubleClick(Me, New DataGridRowDoubleClickEventArgs With {
            .PipeName = pipe.Name, .FactoryKey = FlarenetScreenFactoryKeys.PipeDetailResultScreenKey})
    End Sub
End Class
