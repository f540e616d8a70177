' Shows a Messages form as this screen's content and refreshes it in response to four aggregator
' events. The EventAggregator property is injected by Unity, and its setter swaps the
' subscriptions from any previous aggregator, while OnClosed drops them. Every handler leads to
' Form.RefreshData, which runs only while GetIsPresented is True, either immediately or through a
' dispatcher queue.
Imports Microsoft.Practices.Composite.Events
Imports FlarenetInfrastructure
Imports System.Windows
Imports WpfDialogs
Imports System.Windows.Threading

''' <summary>
''' Interaction logic for MessagesScreen.xaml
''' </summary>
Partial Public Class MessagesScreen

    Public Shared ReadOnly Property FactoryKey As String
        Get
            Return FlarenetScreenFactoryKeys.MessagesScreenKey
        End Get
    End Property

#Region "Constructor"
    ''' <summary>
    ''' The Messages form is built once here, after InitializeComponent, and becomes the screen's
    ''' content.
    ''' </summary>
    Sub New()
        ' Note that InitializeComponent must be called.
        InitializeComponent()
        _Form = New Messages()
        Me.Content = _Form
        ShellHelpers.BindScaleTransformToZoom(Me)
        Me.Header = FnetResources.Resources.Caption_Messages
    End Sub
#End Region

    Private _Form As Messages = Nothing
    ''' <summary>
    ''' The base close runs first, then the handlers are detached so later events no longer reach
    ''' this screen.
    ''' </summary>
    Protected Overrides Sub OnClosed(eventArgs As EventArgs)
        MyBase.OnClosed(eventArgs)
        If Me._eventAggregator IsNot Nothing Then
            UnregisterEvents(Me._eventAggregator)
        End If
    End Sub

    Public ReadOnly Property Form As Messages
        Get
            Return _Form
        End Get
    End Property

    Private _eventAggregator As IEventAggregator
    ''' <summary>
    ''' The Dependency attribute makes Unity assign this after construction, which is when the
    ''' handlers get attached.
    ''' </summary>
    <Microsoft.Practices.Unity.Dependency>
    Public Property EventAggregator As IEventAggregator
        Get
            Return _eventAggregator
        End Get
        Set(value As IEventAggregator)
            ' Reassigning the current aggregator is a no-op, and assigning Nothing leaves the
            ' screen unsubscribed.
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
    ''' This list must mirror RegisterEvents handler for handler, or a handler stays attached after
    ''' close.
    ''' </summary>
    Private Sub UnregisterEvents(aggregator As IEventAggregator)
        aggregator.GetEvent(Of UpdateMessagesEvent).Unsubscribe(AddressOf OnUpdateMessages)
        aggregator.GetEvent(Of PreferencesEditedEvent).Unsubscribe(AddressOf OnPreferenceUpdatedEvent)
        aggregator.GetEvent(Of CalcOptionsEditedEvent).Unsubscribe(AddressOf OnCalcOptionsEditedEvent)
        aggregator.GetEvent(Of UpdateDynamicDataEvent).Unsubscribe(AddressOf OnUpdateDynamicDataEvent)
    End Sub

    Private Sub RegisterEvents(aggregator As IEventAggregator)
        aggregator.GetEvent(Of UpdateMessagesEvent).Subscribe(AddressOf OnUpdateMessages)

        aggregator.GetEvent(Of PreferencesEditedEvent).Subscribe(AddressOf OnPreferenceUpdatedEvent)

        aggregator.GetEvent(Of CalcOptionsEditedEvent).Subscribe(AddressOf OnCalcOptionsEditedEvent)

        aggregator.GetEvent(Of UpdateDynamicDataEvent).Subscribe(AddressOf OnUpdateDynamicDataEvent)
    End Sub


    Private Sub OnUpdateMessages(args As UpdateMessagesEventArgs)
        ' Posting through the form's dispatcher lets a publisher on another thread trigger a
        ' refresh that runs on the UI thread.
        Me.Form.Dispatcher.BeginInvoke(New Action(AddressOf Me.RefreshData))
    End Sub


    Private Sub RefreshData()
        If Me.GetIsPresented Then
            Me.Form.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' This runs synchronously on the publishing thread, not through a dispatcher.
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

    Public Sub OnUpdateDynamicDataEvent(args As UpdateDynamicDataEventArgs)
        ' ApplicationIdle defers the refresh until the screen's dispatcher has handled
        ' higher-priority work.
        Me.Dispatcher.BeginInvoke(New Action(AddressOf Me.RefreshData), DispatcherPriority.ApplicationIdle)
    End Sub
End Class
