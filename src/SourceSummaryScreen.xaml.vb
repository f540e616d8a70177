' Hosts a WpfDialogs.SourceSummary form as the content of a shell screen and keeps it current by
' listening to application events. The injected event aggregator drives the life cycle: assigning
' it subscribes five handlers, replacing it moves the subscriptions to the new aggregator, and
' closing the screen drops them. Every handler ends in the form's RefreshData, and only while the
' screen is presented, so a hidden screen does no refresh work. Message and dynamic-data updates
' are queued on a dispatcher instead of refreshing on the publishing thread.
Imports WpfDialogs
Imports FlarenetInfrastructure
Imports AspenTech.Visualisation.CommonShell

Public Class SourceSummaryScreen
  Inherits ScreenContentControl

  ''' <summary>
  ''' Created once in the constructor and never replaced, so Form always returns the instance the
  ''' screen displays.
  ''' </summary>
  Private _Form As WpfDialogs.SourceSummary = Nothing

  Public Shared ReadOnly Property FactoryKey As String  '.. ReadOnly so specify the key here only
    Get
      Return FlarenetScreenFactoryKeys.SourceSummaryScreenKey
    End Get
  End Property

  Public Sub New()

    ' This call is required by the Windows Form Designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    _Form = New WpfDialogs.SourceSummary()
    Content = _Form

    'This allows the ScreenContentControl to zoom together with the rest.
    ShellHelpers.BindScaleTransformToZoom(Me)

    Header = FnetResources.Resources.Caption_SourceSummary
  End Sub

#Region "Unloading/Unregister"
  ''' <summary>
  ''' The base closing logic runs first, and the subscriptions are then removed so events published
  ''' after closing no longer reach this screen.
  ''' </summary>
  Protected Overrides Sub OnClosed(ByVal eventArgs As EventArgs)
    MyBase.OnClosed(eventArgs)

    If Me._eventAggregator IsNot Nothing Then
      UnregisterEvents(Me._eventAggregator)
    End If

  End Sub

#End Region ' Unloading/Unregister

  Public ReadOnly Property Form As WpfDialogs.SourceSummary
    Get
      Return _Form
    End Get
  End Property

  Private _eventAggregator As Microsoft.Practices.Composite.Events.IEventAggregator

  <Microsoft.Practices.Unity.Dependency()>
  Public Property EventAggregator() As Microsoft.Practices.Composite.Events.IEventAggregator
    Get
      Return Me._eventAggregator
    End Get

    Set(ByVal value As Microsoft.Practices.Composite.Events.IEventAggregator)
      ' The identity check makes reassigning the same aggregator do nothing, which keeps each
      ' handler from being subscribed twice.
      If value IsNot Me._eventAggregator Then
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
  ''' Mirrors RegisterEvents event for event, so an event added there needs a matching Unsubscribe
  ''' line here.
  ''' </summary>
  Private Sub UnregisterEvents(ByVal aggregator As Microsoft.Practices.Composite.Events.IEventAggregator)
    '.. be sure that you use the same Action (or Predicate)
    '.. for the subscribing, unsubscribing and filter

    aggregator.GetEvent(Of UpdateMessagesEvent).Unsubscribe(AddressOf OnUpdateMessages)
    aggregator.GetEvent(Of PreferencesEditedEvent).Unsubscribe(AddressOf OnPreferenceUpdatedEvent)
    aggregator.GetEvent(Of CalcOptionsEditedEvent).Unsubscribe(AddressOf OnCalcOptionsEditedEvent)
    aggregator.GetEvent(Of UpdateDynamicDataEvent).Unsubscribe(AddressOf OnUpdateDynamicDataEvent)
    aggregator.GetEvent(Of CurrentScenarioChangedEvent).Unsubscribe(AddressOf OnCurrentScenarioChangedEvent)

  End Sub

  ' ReSharper disable UnusedParameter.Local
  Private Sub RegisterEvents(ByVal aggregator As Microsoft.Practices.Composite.Events.IEventAggregator)
    aggregator.GetEvent(Of UpdateMessagesEvent).Subscribe(AddressOf OnUpdateMessages)
    aggregator.GetEvent(Of PreferencesEditedEvent).Subscribe(AddressOf OnPreferenceUpdatedEvent)
    aggregator.GetEvent(Of CalcOptionsEditedEvent).Subscribe(AddressOf OnCalcOptionsEditedEvent)
    aggregator.GetEvent(Of UpdateDynamicDataEvent).Subscribe(AddressOf OnUpdateDynamicDataEvent)
    aggregator.GetEvent(Of CurrentScenarioChangedEvent).Subscribe(AddressOf OnCurrentScenarioChangedEvent)
  End Sub
  ' ReSharper restore UnusedParameter.Local

  Private Sub OnUpdateMessages(args As UpdateMessagesEventArgs)
    ' Queues the refresh on the form's dispatcher, so a message published from another thread
    ' updates the form on its UI thread; the presented check runs when the queued call executes.
    Me.Form.Dispatcher.BeginInvoke(New Action(AddressOf Me.RefreshData))
  End Sub

  Private Sub RefreshData()
    ' Scenario changes call this directly, while message updates reach it through the dispatcher.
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

  Public Sub OnCurrentScenarioChangedEvent(args As CurrentScenarioChangedEventArgs)
    RefreshData()
  End Sub

  Public Sub OnUpdateDynamicDataEvent(args As UpdateDynamicDataEventArgs)
    ' ApplicationIdle priority lets input and rendering work pending on the dispatcher run before
    ' the refresh.
    Me.Dispatcher.BeginInvoke(New Action(AddressOf RefreshData), System.Windows.Threading.DispatcherPriority.ApplicationIdle)
  End Sub

End Class
