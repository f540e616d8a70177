' Hosts the Composition grid as a shell screen and keeps it in step with the rest of the
' application. Unity injects the event aggregator through the EventAggregator property, whose
' setter moves all seven subscriptions from the old aggregator to the new one, and OnClosed
' removes them again. Every subscribed event ends in Form.RefreshData, but only while the screen
' is presented. InitializeScreen stores the screen subject, and its group key is later copied into
' the subject that is published when a grid row is double-clicked to open a pipe's detail screen.
Imports AspenTech.Visualisation.CommonShell
Imports Microsoft.Practices.Composite.Events
Imports Microsoft.Practices.Unity
Imports FlarenetInfrastructure
Imports WpfDialogs
Imports FlarenetFramework
Imports FlarenetFramework.Common


Public Class CompositionsScreen
    Inherits ScreenContentControl
    ''' <summary>
    ''' Set by InitializeScreen. OnRowDoubleClickEvent reads its GroupKey, so initialisation has to
    ''' come before any row double-click.
    ''' </summary>
    Private m_screenSubject As FlarenetInfrastructure.FlarenetScreenSubject

    Public Shared ReadOnly Property FactoryKey() As String
        Get
            Return FlarenetInfrastructure.FlarenetScreenFactoryKeys.CompositionsScreenKey
        End Get
    End Property

    ''' <summary>
    ''' Created once in the constructor and never replaced, so Form always returns the same grid.
    ''' </summary>
    Private _Form As Composition = Nothing

    Public Sub New()
        MyBase.New()

        InitializeComponent()


        _Form = New Composition()
        ' Row double-clicks on the grid go to OnRowDoubleClickEvent, which decides whether a
        ' detail screen opens.
        AddHandler _Form.RowDoubleClick, AddressOf OnRowDoubleClickEvent
        Content = _Form

        ShellHelpers.BindScaleTransformToZoom(Me)
        Me.Header = FnetResources.Resources.Caption_Compositions

    End Sub

    ''' <summary>
    ''' The subject must be a FlarenetScreenSubject. Row double-clicks read its group key.
    ''' </summary>
    Public Overloads Overrides Sub InitializeScreen(ByVal container As IUnityContainer, ByVal screenSubject As ScreenSubject, ByVal screenState As ScreenState)

        MyBase.InitializeScreen(container, screenSubject, screenState)
        m_screenSubject = CType(screenSubject, FlarenetInfrastructure.FlarenetScreenSubject)

    End Sub

    Protected Overrides Sub OnClosed(ByVal eventArgs As System.EventArgs)
        MyBase.OnClosed(eventArgs)

        ' The aggregator is Nothing when Unity never injected one, and this guard keeps
        ' UnregisterEvents from dereferencing it.
        If Not EventAggregator Is Nothing Then
            UnregisterEvents(EventAggregator)
        End If
    End Sub

    Public ReadOnly Property Form() As WpfDialogs.Composition
        Get
            Return _Form
        End Get
    End Property

    ''' <summary>
    ''' Unity fills this through the Dependency attribute on the property below after construction,
    ''' so the subscriptions start only when injection happens, not in the constructor.
    ''' </summary>
    Private _eventAggregator As IEventAggregator
    ''' <summary>
    ''' Gets or sets the IEventAggregator instance for this screen.
    ''' </summary>
    <Dependency()> _
    Public Property EventAggregator() As IEventAggregator
        Get
            Return _eventAggregator
        End Get
        Set(value As IEventAggregator)
            ' Assigning the same aggregator again does nothing, which keeps each handler from
            ' being subscribed twice. A different aggregator first loses the old subscriptions,
            ' and assigning Nothing just clears them.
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
    End Property


    ''' <summary>
    ''' Must name the same events and handlers as RegisterEvents, pair for pair. Otherwise a
    ''' subscription outlives the screen or an unsubscribe misses its target.
    ''' </summary>
    Private Sub UnregisterEvents(ByVal aggregator As IEventAggregator)
        aggregator.GetEvent(Of NodeUpdatedFromEditorEvent)().Unsubscribe(AddressOf OnNodeUpdatedEvent)
        aggregator.GetEvent(Of CurrentScenarioChangedEvent)().Unsubscribe(AddressOf OnCurrentScenarioChangedEvent)
        aggregator.GetEvent(Of PreferencesEditedEvent)().Unsubscribe(AddressOf OnPreferenceUpdatedEvent)
        aggregator.GetEvent(Of CalcOptionsEditedEvent)().Unsubscribe(AddressOf OnCalcOptionsEditedEvent)
        aggregator.GetEvent(Of UpdateDynamicDataEvent)().Unsubscribe(AddressOf OnUpdateDynamicDataEvent)
        aggregator.GetEvent(Of NodeUpdatedFromGridOrManagerEvent)().Unsubscribe(AddressOf OnNodeUpdatedEvent)
        aggregator.GetEvent(Of OnSolveMethodEndEvent)().Unsubscribe(AddressOf OnSolveMethodEnd)
    End Sub

    Private Sub RegisterEvents(ByVal aggregator As IEventAggregator)
        ' Both node-updated events point at OnNodeUpdatedEvent, and VB picks the overload whose
        ' argument type matches each event's payload.
        aggregator.GetEvent(Of NodeUpdatedFromEditorEvent)().Subscribe(AddressOf OnNodeUpdatedEvent)
        aggregator.GetEvent(Of CurrentScenarioChangedEvent)().Subscribe(AddressOf OnCurrentScenarioChangedEvent)
        aggregator.GetEvent(Of PreferencesEditedEvent)().Subscribe(AddressOf OnPreferenceUpdatedEvent)
        aggregator.GetEvent(Of CalcOptionsEditedEvent)().Subscribe(AddressOf OnCalcOptionsEditedEvent)
        aggregator.GetEvent(Of UpdateDynamicDataEvent)().Subscribe(AddressOf OnUpdateDynamicDataEvent)
        aggregator.GetEvent(Of NodeUpdatedFromGridOrManagerEvent)().Subscribe(AddressOf OnNodeUpdatedEvent)
        aggregator.GetEvent(Of OnSolveMethodEndEvent)().Subscribe(AddressOf OnSolveMethodEnd)

    End Sub

    ''' <summary>
    ''' Each handler ignores its arguments and refreshes the whole grid. It skips the refresh while
    ''' the screen is not presented.
    ''' </summary>
    Public Sub OnNodeUpdatedEvent(ByVal args As NodeUpdatedFromEditorEventArgs)
        If ScreenContentControlExtension.GetIsPresented(Me) Then
            Form.RefreshData()
        End If

    End Sub
    Public Sub OnNodeUpdatedEvent(ByVal args As NodeUpdatedFromGridOrManagerEventArgs)
        If ScreenContentControlExtension.GetIsPresented(Me) Then
            Form.RefreshData()
        End If
    End Sub
    Public Sub OnCurrentScenarioChangedEvent(ByVal args As CurrentScenarioChangedEventArgs)
        If ScreenContentControlExtension.GetIsPresented(Me) Then
            Form.RefreshData()
        End If
    End Sub
    Public Sub OnPreferenceUpdatedEvent(args As PreferencesEditedEventArgs)
        If ScreenContentControlExtension.GetIsPresented(Me) Then
            Form.RefreshData()
        End If
    End Sub
    Public Sub OnCalcOptionsEditedEvent(args As EventArgs)
        If ScreenContentControlExtension.GetIsPresented(Me) Then
            Form.RefreshData()
        End If
    End Sub

    Public Sub OnUpdateDynamicDataEvent(args As UpdateDynamicDataEventArgs)
        ' Unlike the other handlers, this one queues the refresh on the screen's dispatcher at
        ' ApplicationIdle priority and returns at once. The refresh then runs on the UI thread
        ' after any pending work of higher priority.
        Dispatcher.BeginInvoke(CType(AddressOf RefreshData, Action), System.Windows.Threading.DispatcherPriority.ApplicationIdle)
    End Sub

    Private Sub RefreshData()
        If ScreenContentControlExtension.GetIsPresented(Me) Then
            Form.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' Calls RefreshData synchronously, so the same presented check applies with no dispatcher hop.
    ''' </summary>
    Public Sub OnSolveMethodEnd(ByVal args As EventArgs)
        RefreshData()
    End Sub

    Public Sub OnRowDoubleClickEvent(ByVal sender As Object, ByVal args As DataGridRowDoubleClickEventArgs)

        ' A detail screen opens only when the current scenario collects detailed results and the
        ' solver engine is anything but Basic. In every other case the double-click is ignored.
        If FlarenetApplication.Instance.CurrentCase.CurrentScenario.CollectDetailedResults AndAlso FlarenetApplication.Instance.GetSolver().SolverEngine <> FlarenetFramework.Common.en_SolverOption.Basic Then
            ' Each pipe gets a subject of its own, so it opens its own detail screen and this
            ' screen's subject stays as it is.
            Dim eventargs As New AspenTech.Visualisation.CommonShell.ShowScreenEventArgs()
            eventargs.ScreenFactoryKey = args.FactoryKey
            eventargs.ScreenSubject = New FlarenetInfrastructure.FlarenetScreenSubject(m_screenSubject.GroupKey) With {.PipeName = args.PipeName, .ScreenParent = en_ScreenParent.Composition}
            EventAggregator.GetEvent(Of AspenTech.Visualisation.CommonShell.ShowScreenEvent)().Publish(eventargs)
        End If

    End Sub

End Class
