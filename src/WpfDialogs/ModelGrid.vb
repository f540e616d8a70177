''' <summary>
''' An input grid of the current case: one row per model object (with its data in the current scenario where it has some),
''' one column per editable field of the objects shown. An edit changes the model at once and raises NodeUpdatedFromGrid
''' (and UOIgnoredSelectionValueChanged for a source's Ignored flag); a double-click raises GridDoubleClick with the selected
''' unit operations of the clicked one's type.
''' </summary>
Public MustInherit Class ModelGrid
    Inherits UserControl

    Public Event GridDoubleClick(operations As List(Of UnitOperationBase))
    Public Event NodeUpdatedFromGrid(sender As Object)
    Public Event UOIgnoredSelectionValueChanged(sender As Object)

    Public ReadOnly Table As New DataGrid With {.AutoGenerateColumns = False, .CanUserAddRows = False, .CanUserDeleteRows = False,
        .SelectionUnit = DataGridSelectionUnit.FullRow, .HeadersVisibility = DataGridHeadersVisibility.All}

    Protected Sub New()
        Content = Table
        AddHandler Table.MouseDoubleClick, AddressOf OnDoubleClick
        AddHandler Loaded, Sub() RefreshData()
    End Sub

    Protected MustOverride Function LoadRows(c As FlarenetCase) As IEnumerable(Of ModelRow)

    Protected Overridable Function ShowsField(row As ModelRow, key As String) As Boolean
        Return True
    End Function

    Protected Overridable Function IsReadOnlyField(key As String) As Boolean
        Return False
    End Function

    Public ReadOnly Property Rows As List(Of ModelRow)
        Get
            Return If(TryCast(Table.ItemsSource, List(Of ModelRow)), New List(Of ModelRow))
        End Get
    End Property

    ''' <summary>Reloads rows and columns (units may have changed) from the current case.</summary>
    Public Overridable Sub RefreshData()
        Dim c = FlarenetApplication.Instance.CurrentCase
        Dim list = If(c Is Nothing, New List(Of ModelRow), LoadRows(c).ToList())
        Table.CancelEdit(DataGridEditingUnit.Row) ' an open edit is already in the model, or is dropped
        Table.Columns.Clear()
        Dim seen As New HashSet(Of String)
        For Each r In list
            AddHandler r.Edited, AddressOf OnEdited
            For Each o In r.Objects
                For Each k In ModelFields.Keys(o).Where(Function(x) ShowsField(r, x))
                    Dim key = k & "@" & CInt(ModelFields.UnitType(o, k))
                    If Not seen.Add(key) Then Continue For
                    Dim col = MakeColumn(o, k, key)
                    col.IsReadOnly = IsReadOnlyField(k)
                    Table.Columns.Add(col)
                Next
            Next
        Next
        Table.ItemsSource = list
    End Sub

    ''' <summary>Re-reads the size and schedule choices (after a database or pipe class change).</summary>
    Public Sub RefreshScheduleOptions()
        Rows.ForEach(Sub(r) r.Refresh())
    End Sub

    Public Sub ResetDataTable()
        RefreshData()
    End Sub

    Private Shared Function MakeColumn(sample As Object, k As String, key As String) As DataGridColumn
        Dim path = ModelFields.PathOf(key), header = ModelFields.Caption(sample, k)
        If ModelFields.ValueType(sample, k) Is GetType(Boolean) Then
            Return New DataGridCheckBoxColumn With {.Header = header, .Binding = New Binding(path) With {.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged}}
        End If
        If ModelFields.Options(sample, k) IsNot Nothing Then
            Dim style As New Style(GetType(ComboBox))
            style.Setters.Add(New Setter(ItemsControl.ItemsSourceProperty, New Binding(ModelFields.PathOf(key & "?"))))
            Return New DataGridComboBoxColumn With {.Header = header, .SelectedValuePath = "Value", .DisplayMemberPath = "Description",
                .SelectedValueBinding = New Binding(path), .ElementStyle = style, .EditingElementStyle = style}
        End If
        Return New DataGridTextColumn With {.Header = header, .Binding = New Binding(path) With {.ValidatesOnExceptions = True, .StringFormat = "G8"}}
    End Function

    ''' <summary>Reports the edit once the grid has finished committing it, since the listeners may reload this grid.</summary>
    Protected Overridable Sub OnEdited(row As ModelRow, key As String)
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, New Action(Of String)(AddressOf Notify), key)
    End Sub

    Private Sub Notify(key As String)
        RaiseEvent NodeUpdatedFromGrid(Me)
        If key = "Ignored" Then RaiseEvent UOIgnoredSelectionValueChanged(Me)
    End Sub

    Private Sub OnDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim clicked = TryCast(ItemsControl.ContainerFromElement(Table, TryCast(e.OriginalSource, DependencyObject)), DataGridRow)
        Dim op = TryCast(TryCast(clicked?.Item, ModelRow)?.Objects(0), UnitOperationBase)
        If op Is Nothing Then Return
        Dim ops = Table.SelectedItems.OfType(Of ModelRow)().Select(Function(r) TryCast(r.Objects(0), UnitOperationBase)).
            Where(Function(o) o IsNot Nothing AndAlso o.GetType() Is op.GetType()).ToList()
        If Not ops.Contains(op) Then ops = New List(Of UnitOperationBase) From {op}
        RaiseEvent GridDoubleClick(ops)
    End Sub
End Class

''' <summary>The sources with their data in the current scenario.</summary>
Public Class Sources
    Inherits ModelGrid
    Protected Overrides Function LoadRows(c As FlarenetCase) As IEnumerable(Of ModelRow)
        Return c.GetUnitOperations(Of SourceBase)().Select(Function(s) New ModelRow(s, c.CurrentScenario.GetSourceData(s.UID)))
    End Function
End Class

''' <summary>The sources' flows and conditions that a dynamic run takes (the current scenario's data), without the valve data.</summary>
Public Class DynamicSource
    Inherits Sources
    Protected Overrides Function ShowsField(row As ModelRow, key As String) As Boolean
        Return key = "Name" OrElse ModelFields.ValueType(row.Objects(1), key) IsNot Nothing
    End Function
End Class

Public Class Pipes
    Inherits ModelGrid
    Protected Overrides Function LoadRows(c As FlarenetCase) As IEnumerable(Of ModelRow)
        Return c.GetUnitOperations(Of Pipe)().Select(Function(p) New ModelRow(p))
    End Function
End Class

''' <summary>The nodes: every unit operation that is neither a pipe nor a source, grouped by type.</summary>
Public Class Nodes
    Inherits ModelGrid
    Protected Overrides Function LoadRows(c As FlarenetCase) As IEnumerable(Of ModelRow)
        Return c.UnitOperations.Where(Function(u) Not TypeOf u Is Pipe AndAlso Not TypeOf u Is SourceBase).
            OrderBy(Function(u) u.GetType().Name).Select(Function(u) New ModelRow(u))
    End Function
End Class

Public Class Scenarios
    Inherits ModelGrid
    Protected Overrides Function LoadRows(c As FlarenetCase) As IEnumerable(Of ModelRow)
        Return c.GetScenarios().Select(Function(s) New ModelRow(s))
    End Function
End Class

''' <summary>The case's components; an edit makes every scenario's results out of date.</summary>
Public Class Components
    Inherits ModelGrid
    Protected Overrides Function LoadRows(c As FlarenetCase) As IEnumerable(Of ModelRow)
        Return c.Components.Select(Function(k) New ModelRow(k))
    End Function

    ''' <summary>Compositions refer to components by name.</summary>
    Protected Overrides Function IsReadOnlyField(key As String) As Boolean
        Return key = "Name"
    End Function

    Protected Overrides Sub OnEdited(row As ModelRow, key As String)
        FlarenetApplication.Instance.CurrentCase?.ScenManager.SetDirtyStatus(True)
        MyBase.OnEdited(row, key)
    End Sub
End Class
