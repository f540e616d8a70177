''' <summary>A manager dialog: an input grid of the current case with its commands down the right.</summary>
Public MustInherit Class ModelManager
    Inherits Window

    ''' <summary>
    ''' The grid this manager shows. Selected reads its selection and Change reloads it.
    ''' </summary>
    Protected ReadOnly View As ModelGrid
    Private ReadOnly _commands As New StackPanel With {.Margin = New Thickness(4)}

    Protected Sub New(view As ModelGrid, title As String)
        Me.View = view
        Me.Title = title
        Width = 760
        Height = 420
        ShowInTaskbar = False
        Dim panel As New DockPanel()
        ' The dock is set before the commands panel is added. The grid, added last, fills the
        ' remaining space because a DockPanel's last child fills by default.
        DockPanel.SetDock(_commands, Dock.Right)
        panel.Children.Add(_commands)
        panel.Children.Add(view)
        Content = panel
    End Sub

    Protected Sub AddCommand(e As FrameworkElement)
        e.Margin = New Thickness(4)
        e.MinWidth = 110
        _commands.Children.Add(e)
    End Sub

    Protected Sub AddButton(text As String, action As Action)
        Dim b As New Button With {.Content = text}
        ' The sender and event arguments are dropped, so actions take no parameters.
        AddHandler b.Click, Sub() action()
        AddCommand(b)
    End Sub

    ''' <summary>The first object of each selected row, of type T.</summary>
    Protected Function Selected(Of T)() As List(Of T)
        ' Objects(0) is each row's main object. Rows whose main object is not a T are skipped.
        Return View.Table.SelectedItems.OfType(Of ModelRow)().Select(Function(r) r.Objects(0)).OfType(Of T)().ToList()
    End Function

    ''' <summary>Runs a change on the current case (none open: nothing), reloads the grid and reports it.</summary>
    Protected Sub Change(action As Action(Of FlarenetCase))
        Dim c = FlarenetApplication.Instance.CurrentCase
        ' With no case open, the action, the reload and Changed are all skipped.
        If c Is Nothing Then Return
        action(c)
        ' The reload comes after the action so added or deleted rows show. Changed runs last, so
        ' overrides work on the reloaded grid.
        View.RefreshData()
        Changed()
    End Sub

    ''' <summary>
    ''' A hook for subclasses. Here it does nothing.
    ''' </summary>
    Protected Overridable Sub Changed()
    End Sub
End Class

''' <summary>Adds, copies and deletes scenarios, sets the current one; the scenarios are edited in the grid.</summary>
Public Class ScenarioManager
    Inherits ModelManager

    ''' <summary>
    ''' Raised from Changed, so after every command that finds a case open and after every edit made
    ''' in the grid.
    ''' </summary>
    Public Event NodeUpdatedFromManager(sender As Object)
    Private ReadOnly _current As New TextBlock With {.TextWrapping = TextWrapping.Wrap}

    Public Sub New()
        MyBase.New(New Scenarios(), "Scenario Manager")
        ' Grid edits go through the same Changed path as the buttons, which updates the
        ' current-scenario text and raises NodeUpdatedFromManager.
        AddHandler View.NodeUpdatedFromGrid, Sub(s) Changed()
        AddCommand(_current)
        AddButton("Add", Sub() Change(Sub(c) c.AddScenario()))
        ' Each selected scenario is copied under its own name by AddScenario(name, source).
        AddButton("Copy", Sub() Change(Sub(c) Selected(Of Scenario)().ForEach(Sub(s) c.AddScenario(s.Name, s))))
        AddButton("Delete", Sub() Change(Sub(c) Selected(Of Scenario)().ForEach(Sub(s) c.DeleteScenario(s))))
        ' With no row selected, the current scenario is assigned to itself, so nothing changes.
        AddButton("Set Current", Sub() Change(Sub(c) c.CurrentScenario = If(Selected(Of Scenario)().FirstOrDefault(), c.CurrentScenario)))
        AddButton("Close", AddressOf Close)
        ShowCurrent()
    End Sub

    Private Sub ShowCurrent()
        ' With no scenario, the null-conditional gives just "Current: ".
        _current.Text = "Current: " & FlarenetApplication.Instance.GetCurrentScenario()?.Name
    End Sub

    Protected Overrides Sub Changed()
        ShowCurrent()
        RaiseEvent NodeUpdatedFromManager(Me)
    End Sub
End Class

''' <summary>Lists unit operations of some types; adds, deletes, and asks for the editor of the selected ones.</summary>
Public MustInherit Class OperationManager
    Inherits ModelManager

    ''' <summary>
    ''' Every raise here passes "" as isDynamic.
    ''' </summary>
    Public Event UnitOperationEditorOpening(operations As List(Of UnitOperationBase), isDynamic As String)

    Protected Sub New(view As ModelGrid, title As String, ParamArray types As Type())
        MyBase.New(view, title)
        ' The grid is read-only, so operations are changed only through Add, Delete or the editor
        ' that Edit asks for.
        view.Table.IsReadOnly = True
        AddHandler view.GridDoubleClick, AddressOf Edit
        ' The combo box is shown only when there are several types, but Add always reads it.
        ' PipeManager, which gives only Pipe, therefore always adds a Pipe.
        Dim kinds As New ComboBox With {.ItemsSource = types, .DisplayMemberPath = "Name", .SelectedIndex = 0}
        If types.Length > 1 Then AddCommand(kinds)
        ' Activator creates the chosen type through its parameterless constructor.
        AddButton("Add", Sub() Change(Sub(c) c.AddUnitOperation(CType(Activator.CreateInstance(CType(kinds.SelectedItem, Type)), UnitOperationBase), Me)))
        AddButton("Delete", Sub() Change(Sub(c) Selected(Of UnitOperationBase)().ForEach(Sub(u) c.DeleteUnitOperation(u, Me))))
        AddButton("Edit", Sub() Edit(Selected(Of UnitOperationBase)()))
        AddButton("Close", AddressOf Close)
    End Sub

    Private Sub Edit(ops As List(Of UnitOperationBase))
        ' An empty selection raises nothing.
        If ops.Count = 0 Then Return
        ' Only operations of the first one's type are passed. For example, a tee, a connector and
        ' a second tee, with a tee first, give the two tees.
        RaiseEvent UnitOperationEditorOpening(ops.Where(Function(o) o.GetType() Is ops(0).GetType()).ToList(), "")
        ' Reloads after the handlers return, so changes they made show in the grid.
        View.RefreshData()
    End Sub
End Class

Public Class PipeManager
    Inherits OperationManager
    Public Sub New()
        MyBase.New(New Pipes(), "Pipe Manager", GetType(Pipe))
    End Sub
End Class

Public Class NodeManager
    Inherits OperationManager
    Public Sub New()
        MyBase.New(New Nodes(), "Node Manager", GetType(Connector), GetType(Tee), GetType(OrificePlate), GetType(FlowBleed),
                   GetType(HorizontalSeparator), GetType(VerticalSeparator), GetType(FlareTip))
    End Sub
End Class

''' <summary>Adds database components by name (an unknown name opens the hypothetical editor) and removes components.</summary>
Public Class ComponentManager
    Inherits ModelManager

    Public Event NodeUpdatedFromManager(sender As Object)
    ''' <summary>
    ''' Editable, so a name not in the list can be typed. Such a name leads to the hypothetical
    ''' editor.
    ''' </summary>
    Private ReadOnly _names As New ComboBox With {.IsEditable = True}

    Public Sub New()
        MyBase.New(New Components(), "Component Manager")
        AddHandler View.NodeUpdatedFromGrid, Sub(s) Changed()
        AddCommand(_names)
        AddButton("Add", Sub() Change(Sub(c) AddComponent(c, _names.Text.Trim())))
        AddButton("Remove", Sub() Change(Sub(c) Selected(Of FlarenetFramework.Component)().ForEach(AddressOf c.RemoveComponent)))
        AddButton("Close", AddressOf Close)
        ListNames()
    End Sub

    Private Sub ListNames()
        ' With no components, an empty list is used. Names already in the case are excluded
        ' without regard to case.
        Dim have = If(FlarenetApplication.Instance.GetComponents()?.Select(Function(k) k.Name), {})
        _names.ItemsSource = DataServices.ComponentDataService.Components.Select(Function(k) k.Name).Except(have, StringComparer.OrdinalIgnoreCase).ToList()
    End Sub

    Private Shared Sub AddComponent(c As FlarenetCase, name As String)
        ' A blank name adds nothing. Change still reloads the grid.
        If name = "" Then Return
        Dim comp = DataServices.ComponentDataService.Find(name)
        ' A name the database does not know opens HypoEditor, which adds the component itself on
        ' OK.
        If comp Is Nothing Then HypoEditor(name) Else c.AddComponent(comp)
    End Sub

    Protected Overrides Sub Changed()
        ListNames()
        RaiseEvent NodeUpdatedFromManager(Me)
    End Sub

    ''' <summary>
    ''' Edits a new hypothetical component of that name and adds it to the current case on OK; its critical properties
    ''' are estimated from molecular weight and boiling point when no critical temperature is given.
    ''' </summary>
    Public Shared Sub HypoEditor(componentName As String)
        Dim c = FlarenetApplication.Instance.CurrentCase
        ' With no case open, no editor is shown.
        If c Is Nothing Then Return
        Dim comp As New FlarenetFramework.Component With {.Name = componentName, .Hypothetical = True}
        Dim editor As New FormEditorBase(New List(Of ModelRow) From {New ModelRow(comp)}) With {.Title = "Hypothetical Component", .EnableOkWhenInit = True}
        If editor.ShowDialog() <> True Then Return
        ' A critical temperature of 0 or below triggers the estimate from molecular weight and
        ' boiling point before the component is added.
        If comp.CriticalTemperature <= 0 Then comp.EstimateCritical()
        c.AddComponent(comp)
    End Sub
End Class
