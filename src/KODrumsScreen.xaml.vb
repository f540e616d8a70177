' Shows a KODrums form as this screen's content and refreshes it when aggregator events arrive.
' Unity injects the EventAggregator property, and its setter moves the subscriptions from the old
' aggregator to the new one, while OnClosed removes them. Each handler ends in Form.RefreshData
' behind a GetIsPresented check. Some handlers call it directly on the publishing thread, and
' others queue it on a dispatcher.
Imports Microsoft.Practices.Composite.Events
Imports FlarenetInfrastructure
Imports System.Windows
Imports WpfDialogs
Imports System.Windows.Threading

''' <summary>
''' Interaction logic for KODrumsScreen.xaml
''' </summary>
Partial Public Class KODrumsScreen

    Public Shared ReadOnly Property FactoryKey As String
        Get
            Return FlarenetScreenFactoryKeys.KODrumsScreenKey
        End Get
    End Property

#Region "Constructor"
    ''' <summary>
    ''' The form is created once here and never replaced, so Form is set for the screen's whole
    ''' life.
    ''' </summary>
    Sub New()
        ' Note that InitializeComponent must be called.
        InitializeComponent()
        _Form = New KODrums()
        Me.Content = _Form
        ShellHelpers.BindScaleTransformToZoom(Me)
        Me.Header = FnetResources.Resources.Caption_KODrums
    End Sub
#End Region

    Private _Form As KODrums = Nothing
    ''' <summary>
    ''' Unsubscribing on close stops the aggregator from calling into a screen that is no longer
    ''' shown.
    ''' </summary>
    Protected Overrides Sub OnClosed(eventArgs As EventArgs)
        MyBase.OnClosed(eventArgs)
        If Me._eventAggregator IsNot Nothing Then
            UnregisterEvents(Me._eventAggregator)
        End If
    End Sub

    Public ReadOnly Property Form As KODrums
        Get
            Return _Form
        End Get
    End Property

    Private _eventAggregator As IEventAggregator
    ''' <summary>
    ''' Unity sets this after construction, so event handling starts at injection rather than in the
    ''' constructor.
    ''' </summary>
    <Microsoft.Practices.Unity.Dependency>
    Public Property EventAggregator As IEventAggregator
        Get
            Return _eventAggregator
        End Get
        Set(value As IEventAggregator)
            ' Assigning the same aggregator again does not subscribe twice, and assigning Nothing
            ' only unsubscribes.
            If Me._eventAggregator IsNot value Then
                If Me._eventAggregator IsNot Nothing Then
                    UnregisterEvents(Me._eventAggregator)
                End If
                Me._eventAggregator = value
                If Me._eventAggregator IsNot Nothing Then
                    RegisterEvents(Me._eventAggregator)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each Unsubscribe must name the same handler as the matching Subscribe in RegisterEvents, so
    ''' a new event has to be added to both methods.
    ''' </summary>
    Private Sub UnregisterEvents(aggregator As IEventAggregator)
        aggregator.GetEvent(Of UpdateMessagesEvent).Unsubscribe(AddressOf OnUpdateMessages)
        aggregator.GetEvent(Of PreferencesEditedEvent).Unsubscribe(AddressOf OnPreferenceUpdatedEvent)
        aggregator.GetEvent(Of CalcOptionsEditedEvent).Unsubscribe(AddressOf OnCalcOptionsEditedEvent)
        aggregator.GetEvent(Of UpdateDynamicDataEvent).Unsubscribe(AddressOf OnUpdateDynamicDataEvent)
        aggregator.GetEvent(Of CurrentScenarioChangedEvent).Unsubscribe(AddressOf OnCurrentScenarioChangedEvent)
    End Sub

    Private Sub RegisterEvents(aggregator As IEventAggregator)
        aggregator.GetEvent(Of UpdateMessagesEvent).Subscribe(AddressOf OnUpdateMessages)

        aggregator.GetEvent(Of PreferencesEditedEvent).Subscribe(AddressOf OnPreferenceUpdatedEvent)

        aggregator.GetEvent(Of CalcOptionsEditedEvent).Subscribe(AddressOf OnCalcOptionsEditedEvent)

        aggregator.GetEvent(Of UpdateDynamicDataEvent).Subscribe(AddressOf OnUpdateDynamicDataEvent)
        aggregator.GetEvent(Of CurrentScenarioChangedEvent).Subscribe(AddressOf OnCurrentScenarioChangedEvent)
    End Sub

    Private Sub OnUpdateMessages(args As UpdateMessagesEventArgs)
        ' The refresh is posted to the form's dispatcher at default priority, so this event may be
        ' raised from any thread and the refresh still runs on the UI thread.
        Me.Form.Dispatcher.BeginInvoke(New Action(AddressOf Me.RefreshData))
    End Sub

    Private Sub RefreshData()
        ' When GetIsPresented returns False, the refresh is skipped and not retried.
        If Me.GetIsPresented Then
            Me.Form.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' Unlike OnUpdateMessages, this refreshes at once on the thread that published the event.
    ''' </summary>
    Public Sub OnPreferenceUpdatedEvent(args As PreferencesEditedEventArgs)
        If Me.GetIsPresented Then
            Me.Form.RefreshData()
        End If
    End Sub

    Public Sub OnCalcOptionsEditedEvent(args As EventArgs)
        If Me.GetIsPresented Then
            Me.Form.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' This calls RefreshData directly, with no dispatcher, so it runs on the publisher's thread.
    ''' </summary>
    Public Sub OnCurrentScenarioChangedEvent(args As CurrentScenarioChangedEventArgs)
        RefreshData()
    End Sub

    Public Sub OnUpdateDynamicDataEvent(args As UpdateDynamicDataEventArgs)
        ' This uses the screen's own Dispatcher at ApplicationIdle priority, so the refresh waits
        ' until higher-priority dispatcher work has been processed.
        Me.Dispatcher.BeginInvoke(New Action(AddressOf Me.RefreshData), DispatcherPriority.ApplicationIdle)
    End Sub

End Class
