' Hosts a pressure and flow summary grid form as a shell screen and keeps its data current. The
' constructor creates the form, makes it the screen content, and hooks the shared GoDoneStatus
' event and the grid's row double-click. Once the event aggregator is injected, the screen
' subscribes to node, scenario, preference, calculation-option and dynamic-data events. Each of
' these notifications ends in the form's RefreshData, but only while the screen is presented. A
' row double-click publishes a request to open a per-pipe detail screen, and closing the screen
' drops all subscriptions.
#Region "Imports"

Imports FlarenetFramework
Imports FlarenetInfrastructure
Imports Microsoft.Practices.Composite.Events
Imports Microsoft.Practices.Composite.Presentation.Events
Imports Microsoft.Practices.Unity
Imports AspenTech.Visualisation.CommonShell
#End Region

Partial Public Class PressureFlowSummaryScreen
    Inherits ScreenContentControl


    ' -- - Factory Key-- -
    Public Shared ReadOnly Property FactoryKey() As String
        Get
            Return FlarenetScreenFactoryKeys.PressureFlowSummaryScreenKey
        End Get
    End Property

    ''' <summary>
    ''' Set in InitializeScreen. OnRowDoubleClick reads its GroupKey, so initialisation must happen
    ''' before any double-click is handled.
    ''' </summary>
    Private m_screenSubject As FlarenetScreenSubject

    Public Overrides Sub InitializeScreen(ByVal container As IUnityContainer, ByVal screenSubject As AspenTech.Visualisation.CommonShell.ScreenSubject, ByVal screenState As AspenTech.Visualisation.CommonShell.ScreenState)
        MyBase.InitializeScreen(container, screenSubject, screenState)
        ' CType throws if the shell passes a subject that is not a FlarenetScreenSubject.
        m_screenSubject = CType(screenSubject, FlarenetScreenSubject)

    End Sub

    Protected Overrides Sub OnClosed(ByVal args As System.EventArgs)
        ' Releases the aggregator subscriptions and the shared GoDoneStatus handler, so the closed
        ' screen is no longer reached by those events.
        If Not _eventAggregator Is Nothing Then Me.UnregisterEvents(_eventAggregator)
    End Sub

    ' -- - Constructor - --
    Private _Form As WpfDialogs.PressureFlowSummary = Nothing
    Public Sub New()
        InitializeComponent()
        ' The form must exist before the next lines, because the Form property only returns this
        ' field.
        _Form = New WpfDialogs.PressureFlowSummary

        ' GoDoneStatus is a shared event, not an aggregator event. The reference it holds to this
        ' screen is released only in UnregisterEvents.
        AddHandler Global.FlarenetFramework.ChangeStatusBar.GoDoneStatus, AddressOf Me.OnGoDoneStatus
        ' Grid events
        AddHandler Form.RowDoubleClick, AddressOf Me.OnRowDoubleClick

        MyBase.Content = Form
        ShellHelpers.BindScaleTransformToZoom(Me)

        MyBase.Header = FnetResources.Resources.Caption_Pressure_Flow_Summary


    End Sub

    Public ReadOnly Property Form() As WpfDialogs.PressureFlowSummary
        Get
            Return _Form
        End Get
    End Property

    Private _eventAggregator As IEventAggregator
    ''' <summary>
    ''' Unity sets this property when it builds up the screen, which triggers the subscriptions in
    ''' the setter.
    ''' </summary>
    <Dependency()>
    Public Property EventAggregator() As IEventAggregator
        Get
            Return _eventAggregator
        End Get
        Set(ByVal value As IEventAggregator)
            ' Assigning the same aggregator again does nothing, so handlers are never subscribed
            ' twice. A different aggregator has its predecessor's subscriptions removed first.
            If Not _eventAggregator Is value Then
                ' remove subscriptions from previous event aggregator if exists
                If Not _eventAggregator Is Nothing Then UnregisterEvents(_eventAggregator)
                _eventAggregator = value
                ' Register any needed events
                If Not _eventAggregator Is Nothing Then RegisterEvents(_eventAggregator)
            End If
        End Set
    End Property

    Private Sub UnregisterEvents(ByVal aggregator As IEventAggregator)
        ' The two OnNodeUpdatedEvent overloads differ only by argument type, and AddressOf picks
        ' the one matching each event's payload.
        aggregator.GetEvent(Of NodeUpdatedFromEditorEvent)().Unsubscribe(AddressOf OnNodeUpdatedEvent)
        aggregator.GetEvent(Of CurrentScenarioChangedEvent)().Unsubscribe(AddressOf OnCurrentScenarioChangedEvent)
        aggregator.GetEvent(Of PreferencesEditedEvent)().Unsubscribe(AddressOf OnPreferenceUpdatedEvent)
        RemoveHandler Global.FlarenetFramework.ChangeStatusBar.GoDoneStatus, AddressOf Me.OnGoDoneStatus
        aggregator.GetEvent(Of CalcOptionsEditedEvent)().Unsubscribe(AddressOf OnCalcOptionsEditedEvent)
        aggregator.GetEvent(Of UpdateDynamicDataEvent)().Unsubscribe(AddressOf OnUpdateDynamicDataEvent)
        aggregator.GetEvent(Of NodeUpdatedFromGridOrManagerEvent)().Unsubscribe(AddressOf OnNodeUpdatedEvent)
    End Sub

    Private Sub RegisterEvents(ByVal aggregator As IEventAggregator)
        aggregator.GetEvent(Of NodeUpdatedFromEditorEvent)().Subscribe(AddressOf OnNodeUpdatedEvent)
        aggregator.GetEvent(Of CurrentScenarioChangedEvent)().Subscribe(AddressOf OnCurrentScenarioChangedEvent)
        aggregator.GetEvent(Of PreferencesEditedEvent)().Subscribe(AddressOf OnPreferenceUpdatedEvent)
        aggregator.GetEvent(Of CalcOptionsEditedEvent)().Subscribe(AddressOf OnCalcOptionsEditedEvent)
        aggregator.GetEvent(Of UpdateDynamicDataEvent)().Subscribe(AddressOf OnUpdateDynamicDataEvent)
        aggregator.GetEvent(Of NodeUpdatedFromGridOrManagerEvent)().Subscribe(AddressOf OnNodeUpdatedEvent)
    End Sub

    Public Sub OnNodeUpdatedEvent(ByVal args As NodeUpdatedFromEditorEventArgs)
        ' Refreshes are skipped while the screen is not presented, so hidden screens do no grid
        ' work.
        If ScreenContentControlExtension.GetIsPresented(Me) Then Me.Form.RefreshData()
    End Sub

    Public Sub OnNodeUpdatedEvent(ByVal args As NodeUpdatedFromGridOrManagerEventArgs)
        If ScreenContentControlExtension.GetIsPresented(Me) Then Me.Form.RefreshData()
    End Sub

    Public Sub OnCurrentScenarioChangedEvent(ByVal args As CurrentScenarioChangedEventArgs)
        If ScreenContentControlExtension.GetIsPresented(Me) Then Me.Form.RefreshData()
    End Sub

    Public Sub OnGoDoneStatus()
        If ScreenContentControlExtension.GetIsPresented(Me) Then Me.Form.RefreshData()
    End Sub

    Public Sub OnPreferenceUpdatedEvent(args As PreferencesEditedEventArgs)
        If ScreenContentControlExtension.GetIsPresented(Me) Then Me.Form.RefreshData()
    End Sub

    Public Sub OnCalcOptionsEditedEvent(args As EventArgs)
        If ScreenContentControlExtension.GetIsPresented(Me) Then Me.Form.RefreshData()
    End Sub

    Public Sub OnRowDoubleClick(ByVal sender As Object, ByVal args As DataGridRowDoubleClickEventArgs)
        ' A detail screen opens only when the current scenario collects detailed results and the
        ' solver engine is not offline. Otherwise the double-click is ignored.
        If FlarenetApplication.Instance.CurrentCase.CurrentScenario.CollectDetailedResults AndAlso Not FlarenetApplication.Instance.GetSolver().SolverEngine = Common.en_SolverOption.SO_OFFLINE Then
            Dim e As New AspenTech.Visualisation.CommonShell.ShowScreenEventArgs
            e.ScreenFactoryKey = args.FactoryKey
            ' Each pipe gets a subject of its own, so it opens its own detail screen and this
            ' screen's subject stays as it is.
            e.ScreenSubject = New FlarenetScreenSubject(m_screenSubject.GroupKey) With {.PipeName = args.PipeName, .ScreenParent = Common.en_ScreenParent.PressureFlowSummary}
            EventAggregator.GetEvent(Of AspenTech.Visualisation.CommonShell.ShowScreenEvent)().Publish(e)
        End If

    End Sub

    Public Sub OnUpdateDynamicDataEvent(args As UpdateDynamicDataEventArgs)
        ' Queues the refresh on this control's dispatcher at ApplicationIdle priority. It
        ' therefore runs on the UI thread after higher-priority pending work, rather than inside
        ' the publisher's call.
        Me.Dispatcher.BeginInvoke(New Action(AddressOf RefreshData),
                                      System.Windows.Threading.DispatcherPriority.ApplicationIdle)

    End Sub

    Private Sub RefreshData()
        ' Presentation is checked when the queued call actually runs, not when the event was
        ' raised.
        If ScreenContentControlExtension.GetIsPresented(Me) Then
            Me.Form.RefreshData()
        End If
    End Sub

End Class
