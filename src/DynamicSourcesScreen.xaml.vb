' Hosts a DynamicSource form in a shell screen and keeps it in step with application events. When
' the container injects the event aggregator, the setter moves every subscription, together with
' the form's two grid handlers, from the old aggregator to the new one. Most incoming events
' refresh the form only while the screen is presented, while the delete event resets the table
' regardless. Grid double-clicks are republished as an editor request, and grid node updates are
' passed on to the main window.
Imports System.Windows.Threading

Imports Microsoft.Practices.Unity
Imports AspenTech.Visualisation.CommonShell
Imports AspenTech.Visualisation.CommonShell.Infrastructure.Wpf
Imports WpfDialogs
Imports Microsoft.Practices.Composite.Events
Imports FlarenetInfrastructure
Imports FlarenetFramework

Partial Public Class DynamicSourcesScreen
    Inherits ScreenContentControl


    Private _Form As DynamicSource = Nothing

    Public Overloads Shared ReadOnly Property FactoryKey() As String
        Get
            Return FlarenetScreenFactoryKeys.DynamicSourcesScreenKey
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        _Form = New WpfDialogs.DynamicSource
        Me.Content = _Form
        ShellHelpers.BindScaleTransformToZoom(Me)
        Me.Header = FnetResources.Resources.Caption_Sources
    End Sub

    Public ReadOnly Property Form() As DynamicSource
        Get
            Return _Form
        End Get
    End Property

    Private _eventAggregator As IEventAggregator
    <Dependency()> _
    Public Property EventAggregator() As IEventAggregator
        Set(ByVal value As IEventAggregator)
            ' Assigning the same instance does nothing, so handlers are never attached twice. A
            ' new instance detaches everything from the old one first, and assigning Nothing just
            ' detaches, grid handlers included.
            If _eventAggregator IsNot value Then
                If _eventAggregator IsNot Nothing Then
                    UnregisterEvents(_eventAggregator)
                End If

                _eventAggregator = value

                If _eventAggregator IsNot Nothing Then
                    RegisterEvents(_eventAggregator)
                End If

            End If
        End Set
        Get
            Return _eventAggregator
        End Get
    End Property


    Private Sub UnregisterEvents(ByVal aggregator As IEventAggregator)

        aggregator.GetEvent(Of NodeUpdatedFromEditorEvent).Unsubscribe(AddressOf OnNodeUpdatedFromEditorEvent)
        aggregator.GetEvent(Of CurrentScenarioChangedEvent).Unsubscribe(AddressOf OnCurrentScenarioChangedEvent)
        aggregator.GetEvent(Of PreferencesEditedEvent).Unsubscribe(AddressOf OnPreferenceUpdatedEvent)
        aggregator.GetEvent(Of SourceUOIgnoredChangedEvent).Unsubscribe(AddressOf OnSourceUOIgnoredChanged)
        aggregator.GetEvent(Of UpdateDynamicDataEvent).Unsubscribe(AddressOf OnUpdateDynamicDataEvent)
        aggregator.GetEvent(Of DeleteDynamicDataEvent).Unsubscribe(AddressOf DeleteDynamicData)
        RemoveHandler Form.GridDoubleClick, AddressOf OnGridDoubleClick
        RemoveHandler Form.NodeUpdatedFromGrid, AddressOf OnNodeUpdatedFromGrid
    End Sub
    Private Sub RegisterEvents(ByVal aggregator As IEventAggregator)
        aggregator.GetEvent(Of NodeUpdatedFromEditorEvent).Subscribe(AddressOf OnNodeUpdatedFromEditorEvent)
        aggregator.GetEvent(Of CurrentScenarioChangedEvent).Subscribe(AddressOf OnCurrentScenarioChangedEvent)
        aggregator.GetEvent(Of PreferencesEditedEvent).Subscribe(AddressOf OnPreferenceUpdatedEvent)
        aggregator.GetEvent(Of SourceUOIgnoredChangedEvent).Subscribe(AddressOf OnSourceUOIgnoredChanged)
        aggregator.GetEvent(Of UpdateDynamicDataEvent).Subscribe(AddressOf OnUpdateDynamicDataEvent)
        aggregator.GetEvent(Of DeleteDynamicDataEvent).Subscribe(AddressOf DeleteDynamicData)
        ' Grid events come and go with the aggregator, as UnregisterEvents removes them.
        AddHandler Form.GridDoubleClick, AddressOf OnGridDoubleClick
        AddHandler Form.NodeUpdatedFromGrid, AddressOf OnNodeUpdatedFromGrid
    End Sub

    ''' <summary>
    ''' Injected by the container and may stay Nothing, which the grid and ignore handlers check
    ''' before using it.
    ''' </summary>
    Private _shellWindow As IShellMainWindow

    <Dependency()> _
    Public Property ShellWindow() As IShellMainWindow
        Set(ByVal value As IShellMainWindow)
            _shellWindow = value
        End Set
        Get
            Return _shellWindow
        End Get
    End Property

    ''' <summary>
    ''' A hidden screen is not refreshed, so it can show stale data until another refreshing event
    ''' arrives while it is presented.
    ''' </summary>
    Public Sub OnCurrentScenarioChangedEvent(ByVal args As CurrentScenarioChangedEventArgs)
        If (Me.GetIsPresented()) Then
            Form.RefreshData()
        End If
    End Sub

    Public Sub OnNodeUpdatedFromEditorEvent(ByVal args As NodeUpdatedFromEditorEventArgs)
        ' Skips the refresh when this screen or its form made the edit, because the form already
        ' shows it. Because VB And does not short-circuit, GetIsPresented is called even when an
        ' editor test already fails.
        If Not (args.Editor Is Me) And Not (args.Editor Is Form) And Me.GetIsPresented() Then
            Form.RefreshData()
        End If
    End Sub

    Public Sub OnPreferenceUpdatedEvent(args As PreferencesEditedEventArgs)
        If (Me.GetIsPresented()) Then
            Form.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' Attached only inside RegisterEvents, which runs only with a non-Nothing aggregator, so
    ''' EventAggregator is set whenever this runs.
    ''' </summary>
    Private Sub OnGridDoubleClick(ByVal operations As List(Of UnitOperationBase))
        Dim args = New ShowUnitOperationsEditorEventArgs

        args.Operations = operations
        ' Tags the request with a fixed string so receivers can tell it came from the dynamic
        ' sources grid.
        args.IsDynamicSource = "DynamicSource"
        Me.EventAggregator.GetEvent(Of ShowUnitOperationsEditorEvent).Publish(args)

    End Sub

    Private Sub OnNodeUpdatedFromGrid(ByVal sender As Object)
        ' Without a shell window the update is dropped, and the CType cast throws if the window is
        ' not a FlarenetMainWindow.
        If Not (ShellWindow Is Nothing) Then
            Dim mainWindow = CType(ShellWindow, FlarenetMainWindow)
            mainWindow.NodeUpdatedFromGridOrManager(sender)
        End If
    End Sub

    ''' <summary>
    ''' Hands an ignore-selection change to the main window in the same way as
    ''' OnNodeUpdatedFromGrid, with the same Nothing check and cast.
    ''' </summary>
    Private Sub OnSourceUOIgnoredSelectionChanged(ByVal sender As Object)
        If Not (ShellWindow Is Nothing) Then
            Dim mainWindow = CType(ShellWindow, FlarenetMainWindow)
            mainWindow.SourceIgnoredChanged(sender)
        End If
    End Sub

    Private Sub OnSourceUOIgnoredChanged(args As SourceUOIgnoredChangedEventArgs)
        If (Me.GetIsPresented()) Then
            Form.RefreshData()
        End If
    End Sub

    Private Sub OnUpdateDynamicDataEvent(args As UpdateDynamicDataEventArgs)
        ' Queues the refresh on the screen's dispatcher at ApplicationIdle priority, so it runs
        ' after pending higher-priority work, and whether the screen is presented is checked when
        ' the delegate runs, not when the event arrives.
        Dispatcher.BeginInvoke(New Action(AddressOf RefreshData), DispatcherPriority.ApplicationIdle)
    End Sub

    Private Sub RefreshData()
        If (Me.GetIsPresented()) Then
            Form.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' This reloads the table even when the screen is not presented, unlike every refresh
    ''' handler here.
    ''' </summary>
    Private Sub DeleteDynamicData(args As EventArgs)
        Form.ResetDataTable()
    End Sub
End Class
