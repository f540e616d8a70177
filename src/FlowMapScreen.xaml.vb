' Hosts the flow map view as a shell screen and keeps it in step with events published on the
' event aggregator. The constructor builds the WPFFlowMap view, gives it a new FlowMapViewModel as
' its data context and sets the header. Unity then injects the aggregator through EventAggregator,
' whose setter subscribes the handlers; OnClosed unsubscribes them. Each non-empty handler only
' calls RefreshData on the view model, and only while the screen is presented.
Imports AspenTech.Visualisation.CommonShell
Imports WpfDialogs

Imports Microsoft.Practices.Composite.Events
Imports FlarenetInfrastructure
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Composite.Presentation.Events
Imports FnetResources
Partial Public Class FlowMapScreen
    Inherits AspenTech.Visualisation.CommonShell.ScreenContentControl
    ''' <summary>
    ''' Created once in the constructor and shared with the view as its DataContext; every refresh
    ''' in this class goes through it.
    ''' </summary>
    Private _viewmodel As FlowMapViewModel
    Private _Form As WPFFlowMap = Nothing
    Private _eventAggregator As IEventAggregator
#Region "Properties"

    Public Shared ReadOnly Property FactoryKey As String
        Get
            Return FlarenetScreenFactoryKeys.FlowMapScreenKey
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Creates the screen's own view and view model pair; no subscriptions exist yet because the
    ''' event aggregator arrives only through property injection after construction.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me._Form = New WPFFlowMap
        Me._viewmodel = New FlowMapViewModel
        _Form.DataContext = Me._viewmodel
        Me.Content = _Form

        ' These method calls added to the File, New template provided by CSF so hooks are established
        ShellHelpers.BindScaleTransformToZoom(Me)

        Me.Header = FnetResources.Resources.Caption_Flow_Map

    End Sub


    ''' <summary>
    ''' Detaches this screen's handlers so a closed screen stops reacting to published events; the
    ''' field itself is left set.
    ''' </summary>
    Protected Overrides Sub OnClosed(ByVal eventArgs As System.EventArgs)
        MyBase.OnClosed(eventArgs)
        If Not _eventAggregator Is Nothing Then
            UnregisterEvents(_eventAggregator)
        End If
    End Sub

#Region "Public Properties"

    Public ReadOnly Property Form As WPFFlowMap
        Get
            Return _Form
        End Get
    End Property

    ''' <summary>
    ''' Unity sets this after construction because of the Dependency attribute. Assigning the same
    ''' instance does nothing, otherwise subscriptions move from the old aggregator to the new one,
    ''' and assigning Nothing only unsubscribes.
    ''' </summary>
    <Dependency()>
    Public Property EventAggregator As Microsoft.Practices.Composite.Events.IEventAggregator
        Get
            Return _eventAggregator
        End Get
        Set(value As IEventAggregator)
            If Not _eventAggregator Is value Then
                If Not _eventAggregator Is Nothing Then
                    UnregisterEvents(_eventAggregator)
                End If
                _eventAggregator = value
                If Not _eventAggregator Is Nothing Then
                    RegisterEvents(_eventAggregator)
                End If
            End If
        End Set
    End Property

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Must mirror RegisterEvents, passing the same handler methods, so each subscription made
    ''' there is removed; OnSolveMethodEndEvent is detached from OnCurrentScenarioChangedEvent
    ''' because that is the handler it was given.
    ''' </summary>
    Private Sub UnregisterEvents(ByVal aggregator As Microsoft.Practices.Composite.Events.IEventAggregator)
        aggregator.GetEvent(Of NodeUpdatedFromEditorEvent).Unsubscribe(AddressOf OnNodeUpdatedFromEditorEvent)
        aggregator.GetEvent(Of CurrentScenarioChangedEvent).Unsubscribe(AddressOf OnCurrentScenarioChangedEvent)
        aggregator.GetEvent(Of CalcOptionsEditedEvent).Unsubscribe(AddressOf OnCalcOptionsEditedEvent)
        aggregator.GetEvent(Of UpdateDynamicDataEvent).Unsubscribe(AddressOf OnUpdateDynamicDataEvent)
        aggregator.GetEvent(Of NodeUpdatedFromGridOrManagerEvent).Unsubscribe(AddressOf OnNodeUpdatedEvent)
        aggregator.GetEvent(Of OnSolveMethodEndEvent).Unsubscribe(AddressOf OnCurrentScenarioChangedEvent)

    End Sub

    ''' <summary>
    ''' OnSolveMethodEndEvent reuses OnCurrentScenarioChangedEvent, so the end of a solve triggers
    ''' the same refresh as a scenario change.
    ''' </summary>
    Private Sub RegisterEvents(ByVal aggregator As Microsoft.Practices.Composite.Events.IEventAggregator)
        aggregator.GetEvent(Of NodeUpdatedFromEditorEvent).Subscribe(AddressOf OnNodeUpdatedFromEditorEvent)
        aggregator.GetEvent(Of CurrentScenarioChangedEvent).Subscribe(AddressOf OnCurrentScenarioChangedEvent)
        aggregator.GetEvent(Of CalcOptionsEditedEvent).Subscribe(AddressOf OnCalcOptionsEditedEvent)
        aggregator.GetEvent(Of UpdateDynamicDataEvent).Subscribe(AddressOf OnUpdateDynamicDataEvent)
        aggregator.GetEvent(Of NodeUpdatedFromGridOrManagerEvent).Subscribe(AddressOf OnNodeUpdatedEvent)
        aggregator.GetEvent(Of OnSolveMethodEndEvent).Subscribe(AddressOf OnCurrentScenarioChangedEvent)
    End Sub

    ''' <summary>
    ''' Skips the refresh when the screen isn't presented, so a hidden flow map does no work for
    ''' node edits.
    ''' </summary>
    Private Sub OnNodeUpdatedFromEditorEvent(ByVal e As NodeUpdatedFromEditorEventArgs)

        If AspenTech.Visualisation.CommonShell.ScreenContentControlExtension.GetIsPresented(Me) Then
            Me._viewmodel.RefreshData()
        End If
    End Sub
    Private Sub OnNodeUpdatedEvent(ByVal e As NodeUpdatedFromGridOrManagerEventArgs)

        If AspenTech.Visualisation.CommonShell.ScreenContentControlExtension.GetIsPresented(Me) Then
            Me._viewmodel.RefreshData()
        End If
    End Sub
    ''' <summary>
    ''' Serves both scenario changes and solve completion, refreshing the presented map in either
    ''' case.
    ''' </summary>
    Private Sub OnCurrentScenarioChangedEvent(ByVal e As System.EventArgs)
        If AspenTech.Visualisation.CommonShell.ScreenContentControlExtension.GetIsPresented(Me) Then
            Me._viewmodel.RefreshData()
        End If
    End Sub

    Public Sub OnCalcOptionsEditedEvent(args As EventArgs)
        ' Update the graph on the screen
        If AspenTech.Visualisation.CommonShell.ScreenContentControlExtension.GetIsPresented(Me) Then
            Me._viewmodel.RefreshData()
        End If
    End Sub
    Public Sub OnUpdateDynamicDataEvent(args As UpdateDynamicDataEventArgs)
    End Sub
#End Region

End Class
