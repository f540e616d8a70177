Imports AspenTech.Visualisation.CommonShell

''' <summary>
''' The case's data loggers: add and delete one (the navigator follows through AddDataLoggerChildNodeEvent and
''' DeleteDataLoggerChildNodeEvent), open one's screen, or open the dynamic variables.
''' </summary>
Public Class DataLogger
    Inherits UserControl

    ''' <summary>
    ''' The list shows each logger by its Name. Reload replaces its ItemsSource with a fresh copy
    ''' each time, so the list never holds the solver's own list.
    ''' </summary>
    Private ReadOnly _list As New ListBox With {.DisplayMemberPath = "Name", .MinHeight = 150}
    Public Property MainWindow As CommonShellWindow

    Public Sub New()
        ' Open and Variables both go through ShowScreen, which does nothing while MainWindow is
        ' Nothing. Variables passes no logger because that screen covers every logger.
        Dim bar = Row(NewButton("Add", AddressOf AddLogger), NewButton("Delete", AddressOf DeleteLogger), NewButton("Open", Sub() Open()),
                      NewButton("Variables", Sub() ShowScreen(MainWindow, FlarenetScreenFactoryKeys.DynamicVariablesScreenKey, Nothing)))
        Dim root As New DockPanel With {.Margin = New Thickness(8)}
        DockPanel.SetDock(bar, Dock.Top)
        root.Children.Add(bar)
        root.Children.Add(_list)
        Content = root
        ' Double-clicking the list does the same as the Open button: it opens the selected
        ' logger's screen, or does nothing when no item is selected.
        AddHandler _list.MouseDoubleClick, Sub() Open()
        ' The list is refilled from the solver each time the control is loaded, so it shows
        ' loggers added or removed while the control was not displayed.
        AddHandler Loaded, Sub() Reload()
    End Sub

    ''' <summary>
    ''' This is the solver's own list, so adding to or removing from it changes the case directly.
    ''' </summary>
    Private Shared ReadOnly Property Loggers As List(Of DataLoggerObject)
        Get
            Return FlarenetApplication.Instance.GetSolver().Dynamic.ListDataLoggerObjects
        End Get
    End Property

    Private Sub Reload()
        ' List(Of T) raises no change notifications, so assigning a new snapshot is what makes the
        ' ListBox show additions and removals.
        _list.ItemsSource = Loggers.ToList()
    End Sub

    Private Sub AddLogger()
        ' Takes the lowest free number. With DataLogger1 and DataLogger3 present, n stops at 2 and
        ' the new logger is DataLogger2.
        Dim n = 1
        Do While Loggers.Any(Function(l) l.Name = "DataLogger" & n)
            n += 1
        Loop
        Dim logger As New DataLoggerObject With {.Name = "DataLogger" & n}
        Loggers.Add(logger)
        FlarenetApplication.Instance.CurrentCase.IsDirty = True
        ' The navigator is told about the new logger before the list is refreshed. When MainWindow
        ' is Nothing the logger is still added, but no event is published.
        MainWindow?.EventAggregator.GetEvent(Of AddDataLoggerChildNodeEvent)().Publish(New AddDataLoggerChildNodeEventArgs With {.MyDataLogger = logger})
        Reload()
        ' The logger is selected after Reload because Reload replaces the items, which would drop
        ' an earlier selection.
        _list.SelectedItem = logger
    End Sub

    Private Sub DeleteLogger()
        ' With nothing selected, nothing is deleted, but the list is still reloaded.
        Dim logger = TryCast(_list.SelectedItem, DataLoggerObject)
        If logger IsNot Nothing Then Delete(logger, MainWindow)
        Reload()
    End Sub

    Private Sub Open()
        If _list.SelectedItem IsNot Nothing Then ShowScreen(MainWindow, FlarenetScreenFactoryKeys.DataLoggerChildScreenKey, DirectCast(_list.SelectedItem, DataLoggerObject))
    End Sub

    ''' <summary>Removes the logger from the case, its navigator node and the screens showing it.</summary>
    Friend Shared Sub Delete(logger As DataLoggerObject, window As CommonShellWindow)
        ' Steps run in order: remove from the solver's list, mark the case dirty, delete the
        ' navigator node by name, then close every screen whose subject is this same object
        ' (compared by reference).
        Loggers.Remove(logger)
        FlarenetApplication.Instance.CurrentCase.IsDirty = True
        window?.EventAggregator.GetEvent(Of DeleteDataLoggerChildNodeEvent)().Publish(logger.Name)
        window?.CloseScreens(Function(s) TryCast(s.ScreenSubject, FlarenetScreenSubject)?.MyDataLogger Is logger)
    End Sub

    Friend Shared Sub ShowScreen(window As CommonShellWindow, key As String, logger As DataLoggerObject)
        ' Each screen subject is put in the input-and-results navigation group. A Nothing logger
        ' is used for screens that are not about one logger.
        window?.EventAggregator.GetEvent(Of ShowScreenEvent)().Publish(New ShowScreenEventArgs With {.ScreenFactoryKey = key,
            .ScreenSubject = New FlarenetScreenSubject(FlarenetNavigationGroupKeys.InputAndResultsGroup) With {.MyDataLogger = logger}})
    End Sub

    Friend Shared Function NewButton(text As String, click As Action) As Button
        Dim b As New Button With {.Content = text, .MinWidth = 80, .Margin = New Thickness(4)}
        ' The handler ignores the sender and event arguments and just runs the given action.
        AddHandler b.Click, Sub() click()
        Return b
    End Function

    ''' <summary>
    ''' Lays the elements out left to right in argument order. The other dialogs here use it for
    ''' their button bars.
    ''' </summary>
    Friend Shared Function Row(ParamArray items As UIElement()) As StackPanel
        Dim p As New StackPanel With {.Orientation = Orientation.Horizontal}
        For Each i In items
            p.Children.Add(i)
        Next
        Return p
    End Function
End Class
