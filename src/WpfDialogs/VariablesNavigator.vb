Imports AspenTech.Visualisation.CommonShell

''' <summary>
''' Picks a logger's variables: the case's unit operations, the variables the chosen one offers, and the logged ones.
''' Adding is offered when FlagAdd is set; OK applies the list and publishes UpdateDataLoggerUIEvent.
''' </summary>
Public Class VariablesNavigator
    Inherits DialogWindow

    Public Property FlagAdd As Boolean
    Private ReadOnly _data As DataLoggerObject, _window As CommonShellWindow
    ''' <summary>
    ''' The working list the dialog edits. The logger's VariableHistoryList changes only in Apply.
    ''' </summary>
    Private ReadOnly _chosen As ObservableCollection(Of VariableReference)
    Private ReadOnly _ops As New ListBox With {.DisplayMemberPath = "Name"}
    Private ReadOnly _offered As New ListBox With {.DisplayMemberPath = "PropertyName", .SelectionMode = SelectionMode.Extended}
    Private ReadOnly _picked As New ListBox With {.DisplayMemberPath = "TagForPlotLegend", .SelectionMode = SelectionMode.Extended}

    Public Sub New(data As DataLoggerObject, window As CommonShellWindow)
        MyBase.New("Variables of " & data.Name)
        _data = data
        _window = window
        _chosen = New ObservableCollection(Of VariableReference)(data.VariableHistoryList.Select(Function(h) h.VariableReference))
        _picked.ItemsSource = _chosen
        _ops.ItemsSource = FlarenetApplication.Instance.CurrentCase.UnitOperations.OrderBy(Function(u) u.Name).ToList()
        ' Choosing another unit operation replaces the offered variables. Clearing the selection
        ' clears them.
        AddHandler _ops.SelectionChanged, Sub() _offered.ItemsSource = If(_ops.SelectedItem Is Nothing, Nothing, VariableReference.Offered(DirectCast(_ops.SelectedItem, UnitOperationBase)))
        Dim add = DataLogger.NewButton("Add >", AddressOf AddPicked)
        ' FlagAdd is read only when the window loads, so it must be set before the dialog is
        ' shown. Later changes do not reach the button.
        AddHandler Loaded, Sub() add.IsEnabled = FlagAdd
        Dim mid As New StackPanel With {.VerticalAlignment = VerticalAlignment.Center}
        mid.Children.Add(add)
        ' The selected items are copied with ToList before removal, because removing from _chosen
        ' changes the ListBox's SelectedItems during enumeration.
        mid.Children.Add(DataLogger.NewButton("< Remove", Sub() _picked.SelectedItems.Cast(Of VariableReference)().ToList().ForEach(Sub(v) _chosen.Remove(v))))
        Body.Children.Add(DataLogger.Row(Column("Objects", _ops), Column("Variables", _offered), mid, Column("Logged", _picked)))
    End Sub

    Private Shared Function Column(title As String, list As ListBox) As StackPanel
        list.Width = 180
        list.Height = 260
        Dim p As New StackPanel
        p.Children.Add(New Label With {.Content = title})
        p.Children.Add(list)
        Return p
    End Function

    Private Sub AddPicked()
        For Each v In _offered.SelectedItems.Cast(Of VariableReference)()
            ' Duplicates are judged by object UID and property name, not by reference. A variable
            ' already listed is therefore not added again, even as a different VariableReference
            ' object.
            If Not _chosen.Any(Function(c) c.ObjectUID = v.ObjectUID AndAlso c.PropertyName = v.PropertyName) Then _chosen.Add(v)
        Next
    End Sub

    Protected Overrides Function Apply() As Boolean
        Dim list = _data.VariableHistoryList
        ' Uses Contains, so a history is kept only while _chosen holds an equal VariableReference.
        ' Histories whose variable was removed in the dialog are taken off the logger.
        For Each h In list.Where(Function(x) Not _chosen.Contains(x.VariableReference)).ToList()
            list.Remove(h)
        Next
        ' Here the test is reference identity (Is). Only references that no history holds get a
        ' new, empty VariableHistory; kept ones retain their existing history.
        For Each v In _chosen.Where(Function(x) Not list.Any(Function(h) h.VariableReference Is x)).ToList()
            list.Add(New VariableHistory With {.VariableReference = v})
        Next
        ' Runs on every Apply, even when the list did not change: the case is marked dirty and the
        ' update event is published.
        FlarenetApplication.Instance.CurrentCase.IsDirty = True
        _window?.EventAggregator.GetEvent(Of UpdateDataLoggerUIEvent)().Publish(New EventArgs)
        Return True
    End Function
End Class
