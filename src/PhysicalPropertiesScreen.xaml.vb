' A shell screen that shows the physical properties form, keeps it refreshed when other parts of
' the application publish change events, and opens a detail screen for a pipe when one of the
' form's rows is double-clicked. The constructor builds the form, routes its row double-click,
' sets it as content and sets the header. The shell then passes the subject through
' InitializeScreen, and Unity sets EventAggregator, whose setter subscribes the refresh handlers.
' Each refresh path checks GetIsPresented before calling Form.RefreshData, and OnClosed drops the
' subscriptions again.
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Composite.Events
Imports System.ComponentModel
Imports AspenTech.Visualisation.CommonShell
Imports FnetResources
Imports WpfDialogs
Imports FlarenetInfrastructure
Imports FlarenetFramework
Imports System
Imports System.Windows.Media
Imports System.Linq
Imports System.Windows


''' <summary>
''' Interaction logic for PhysicalPropertiesScreen.xaml
''' </summary>
Partial Public Class PhysicalPropertiesScreen
    Inherits ScreenContentControl
#Region "|  Fields  |"
    ''' <summary>
    ''' Set only by InitializeScreen; OnRowDoubleClick reads its GroupKey, so InitializeScreen must
    ''' run before any row is double-clicked.
    ''' </summary>
    Private m_screenSubject As FlarenetInfrastructure.FlarenetScreenSubject
    Private _Form As WpfDialogs.PhysicalProperties = Nothing
    Private _eventAggregator As IEventAggregator
#End Region

#Region "|  Properties  |"

    Public Shared ReadOnly Property FactoryKey() As String
        Get
            Return FlarenetScreenFactoryKeys.PhysicalPropertiesScreenKey
        End Get
    End Property
#End Region

#Region "|  Constructors  |"

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        _Form = New WpfDialogs.PhysicalProperties

        ' The form raises RowDoubleClick with the pipe name and factory key that OnRowDoubleClick
        ' uses to open the detail screen.
        AddHandler _Form.RowDoubleClick, AddressOf Me.OnRowDoubleClick
        
    'Default content of the Screen
    Me.Content = _Form
    ' Bind the Screen ScaleTransform to the Zoom (ViewModel) so zooms are linked;
        ShellHelpers.BindScaleTransformToZoom(Me)

    'Branding of the screen 
    Me.Header = FnetResources.Resources.Caption_Physical_Properties
    End Sub

#End Region

#Region "|  Methods  |"

    ''' <summary>
    ''' The base call runs first, then the subject is cast; CType throws InvalidCastException if the
    ''' shell passes a subject that is not a FlarenetScreenSubject.
    ''' </summary>
    Public Overrides Sub InitializeScreen(ByVal container As Microsoft.Practices.Unity.IUnityContainer, ByVal screenSubject As ScreenSubject, ByVal screenState As ScreenState)
        MyBase.InitializeScreen(container, screenSubject, screenState)
        m_screenSubject = CType(screenSubject, FlarenetScreenSubject)
    End Sub

#End Region

#Region "Overrides"

    ''' <summary>
    ''' The null check covers a screen that closes before Unity has injected an aggregator.
    ''' </summary>
    Protected Overrides Sub OnClosed(ByVal eventArgs As EventArgs)
        MyBase.OnClosed(eventArgs)

        If (Not _eventAggregator Is Nothing) Then
            UnregisterEvents(_eventAggregator)
        End If
    End Sub

#End Region 'Overrides

#Region "Properties"

    ''' <summary>
    ''' Local handle to the PhysicalProperties (Form)
    ''' </summary>
    Public ReadOnly Property Form() As WpfDialogs.PhysicalProperties
        Get
            Return _Form
        End Get
    End Property

#End Region

#Region "Event handling"

    ''' <summary>
    ''' Get or set the <see cref="IEventAggregator">event aggregator</see>
    ''' passed to us by Unity.
    ''' </summary>
    <Dependency()> _
    Public Property EventAggregator() As IEventAggregator
        Get
            Return _eventAggregator
        End Get
        Set(ByVal value As IEventAggregator)
            ' Assigning the same aggregator again returns here, so its handlers are not subscribed
            ' a second time.
            If (_eventAggregator Is value) Then
                Return
            End If

            Dim oldValue As IEventAggregator = _eventAggregator

            ' The old aggregator is unsubscribed before the new one is stored, so the handlers are
            ' attached to one aggregator at a time; assigning Nothing only detaches them.
            If (Not oldValue Is Nothing) Then
                UnregisterEvents(oldValue)
            End If

            _eventAggregator = value

            If (Not _eventAggregator Is Nothing) Then
                RegisterEvents(_eventAggregator)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each Subscribe in RegisterEvents has a matching Unsubscribe here with the same handler, so
    ''' an event added to one list must be added to the other.
    ''' </summary>
    Private Sub UnregisterEvents(ByVal aggregator As IEventAggregator)

        aggregator.GetEvent(Of NodeUpdatedFromEditorEvent).Unsubscribe(AddressOf OnNodeUpdatedFromEditorEvent)
        aggregator.GetEvent(Of CurrentScenarioChangedEvent).Unsubscribe(AddressOf OnCurrentScenarioChangedEvent)
        aggregator.GetEvent(Of PreferencesEditedEvent).Unsubscribe(AddressOf OnPreferenceUpdatedEvent)
        aggregator.GetEvent(Of CalcOptionsEditedEvent).Unsubscribe(AddressOf OnCalcOptionsEditedEvent)
        aggregator.GetEvent(Of UpdateDynamicDataEvent).Unsubscribe(AddressOf OnUpdateDynamicDataEvent)
        aggregator.GetEvent(Of NodeUpdatedFromGridOrManagerEvent).Unsubscribe(AddressOf OnNodeUpdatedEvent)
        aggregator.GetEvent(Of OnSolveMethodEndEvent).Unsubscribe(AddressOf OnSolveMethodEnd)

    End Sub

    Private Sub RegisterEvents(ByVal aggregator As IEventAggregator)
        aggregator.GetEvent(Of NodeUpdatedFromEditorEvent).Subscribe(AddressOf OnNodeUpdatedFromEditorEvent)
        aggregator.GetEvent(Of CurrentScenarioChangedEvent).Subscribe(AddressOf OnCurrentScenarioChangedEvent)
        aggregator.GetEvent(Of PreferencesEditedEvent).Subscribe(AddressOf OnPreferenceUpdatedEvent)
        aggregator.GetEvent(Of CalcOptionsEditedEvent).Subscribe(AddressOf OnCalcOptionsEditedEvent)
        ' This handler is the only one that defers its refresh through the dispatcher; the others
        ' refresh on the thread that raised the event.
        aggregator.GetEvent(Of UpdateDynamicDataEvent).Subscribe(AddressOf OnUpdateDynamicDataEvent)
        aggregator.GetEvent(Of NodeUpdatedFromGridOrManagerEvent).Subscribe(AddressOf OnNodeUpdatedEvent)
        aggregator.GetEvent(Of OnSolveMethodEndEvent).Subscribe(AddressOf OnSolveMethodEnd)
    End Sub

    ''' <summary>
    ''' The event arguments are not read, so any node edit reloads the whole form, but only while
    ''' the screen is presented.
    ''' </summary>
    Private Sub OnNodeUpdatedFromEditorEvent(ByVal args As NodeUpdatedFromEditorEventArgs)
        If Me.GetIsPresented() Then
            Form.RefreshData()
        End If
    End Sub

    Private Sub OnNodeUpdatedEvent(ByVal args As NodeUpdatedFromGridOrManagerEventArgs)
        If Me.GetIsPresented() Then
            Form.RefreshData()
        End If
    End Sub

    Private Sub OnCurrentScenarioChangedEvent(ByVal args As CurrentScenarioChangedEventArgs)
        If Me.GetIsPresented() Then
            Form.RefreshData()
        End If
    End Sub

    Public Sub OnPreferenceUpdatedEvent(args As PreferencesEditedEventArgs)

        If Me.GetIsPresented() Then
            Form.RefreshData()
        End If
    End Sub

    Public Sub OnCalcOptionsEditedEvent(args As EventArgs)

        If Me.GetIsPresented() Then
            Form.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' ApplicationIdle places the refresh behind higher-priority dispatcher work, and each event
    ''' queues its own refresh.
    ''' </summary>
    Public Sub OnUpdateDynamicDataEvent(args As UpdateDynamicDataEventArgs)

        'Ensure it gets called from UI thread to avoid 'calling thread cannot access due to different threads' error
        Me.Dispatcher.BeginInvoke(New Action(AddressOf RefreshData), System.Windows.Threading.DispatcherPriority.ApplicationIdle)
    End Sub

    ''' <summary>
    ''' When RefreshData is reached through the dispatcher, GetIsPresented is checked when it runs,
    ''' not when the refresh was queued.
    ''' </summary>
    Private Sub RefreshData()
        If Me.GetIsPresented() Then
            Form.RefreshData()
        End If
    End Sub

    Private Sub OnSolveMethodEnd(ByVal args As EventArgs)
        RefreshData()
    End Sub

    Public Sub OnRowDoubleClick(ByVal sender As Object, ByVal args As DataGridRowDoubleClickEventArgs)
        ' Both conditions must hold for a detail screen to open: the current scenario collects
        ' detailed results and the solver is not HorizonFlare; otherwise the double-click does
        ' nothing.
        If FlarenetFramework.FlarenetApplication.Instance.CurrentCase.CurrentScenario.CollectDetailedResults Then
            If Not FlarenetFramework.FlarenetApplication.Instance.GetSolver.SolverEngine = FlarenetFramework.Common.en_SolverOption.HorizonFlare Then 'hide pipe properties temoprary
                ' Each pipe gets a subject of its own, so it opens its own detail screen and this
                ' screen's subject stays as it is.
                Dim e As New AspenTech.Visualisation.CommonShell.ShowScreenEventArgs()
                e.ScreenFactoryKey = args.FactoryKey
                ' The new subject shares this screen's group key, carries the clicked pipe's name
                ' and records the physical properties screen as its parent.
                e.ScreenSubject = New FlarenetScreenSubject(m_screenSubject.GroupKey) With {.PipeName = args.PipeName, .ScreenParent = FlarenetFramework.Common.en_ScreenParent.PhysicalProperty}
                ' EventAggregator must already be injected here; whatever subscribes to
                ' ShowScreenEvent opens the screen named by the factory key.
                Me.EventAggregator.GetEvent(Of ShowScreenEvent).Publish(e)
            End If
        End If

    End Sub
#End Region 'Event Handling

End Class
