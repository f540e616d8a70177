' Hosts a WpfDialogs.Sources grid form in a shell screen and links it both ways to the rest of the
' application. Aggregator events for scenario, preferences, node edits, database and pipe class
' changes, and ignored-source changes refresh the form's data or its schedule options, but only
' while the screen is presented. Events raised by the form go outward: a grid double-click
' publishes a request to show the unit operations editor, and node or ignored-source changes are
' handed to the main window. Aggregator subscriptions and form handlers are attached together when
' an aggregator is injected and detached together when it is replaced or the screen closes.
Imports FlarenetInfrastructure
Imports System.Windows
Imports WpfDialogs
Imports AspenTech.Visualisation.CommonShell
Imports FlarenetFramework


Public Class SourcesScreen
  Inherits ScreenContentControl

  ''' <summary>
  ''' Unity sets Dependency properties after construction, so this form already exists when
  ''' RegisterEvents attaches handlers to it through Form.
  ''' </summary>
  Private _Form As WpfDialogs.Sources = Nothing

  Public Shared ReadOnly Property FactoryKey As String  '.. ReadOnly so specify the key here only
    Get
      Return FlarenetScreenFactoryKeys.SourcesScreenKey
    End Get
  End Property

  Public Sub New()

    ' This call is required by the Windows Form Designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    _Form = New WpfDialogs.Sources()
    Content = _Form

    'This allows the ScreenContentControl to zoom together with the rest.
    ShellHelpers.BindScaleTransformToZoom(Me)

    Header = FnetResources.Resources.Caption_Sources
  End Sub

#Region "Unloading/Unregister"
  ''' <summary>
  ''' Detaches both the aggregator subscriptions and the form's handlers; if no aggregator was ever
  ''' injected, nothing was attached and nothing is removed.
  ''' </summary>
  Protected Overrides Sub OnClosed(ByVal eventArgs As EventArgs)
    MyBase.OnClosed(eventArgs)

    If _eventAggregator IsNot Nothing Then
      UnregisterEvents(_eventAggregator)
    End If
  End Sub

#End Region ' Unloading/Unregister

  Public ReadOnly Property Form As WpfDialogs.Sources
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
      ' Reassigning the same aggregator does nothing, so neither the subscriptions nor the form
      ' handlers are added twice.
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
  ''' Unsubscribe and RemoveHandler only match the same method that was attached, so every line here
  ''' must pair with one in RegisterEvents.
  ''' </summary>
  Private Sub UnregisterEvents(ByVal aggregator As Microsoft.Practices.Composite.Events.IEventAggregator)

    aggregator.GetEvent(Of NodeUpdatedFromEditorEvent).Unsubscribe(AddressOf OnNodeUpdatedFromEditorEvent)
    aggregator.GetEvent(Of CurrentScenarioChangedEvent).Unsubscribe(AddressOf OnCurrentScenarioChangedEvent)
    aggregator.GetEvent(Of PreferencesEditedEvent).Unsubscribe(AddressOf OnPreferenceUpdatedEvent)
    aggregator.GetEvent(Of DataBaseUpdatedEvent).Unsubscribe(AddressOf OnDataBaseUpdated)
    aggregator.GetEvent(Of PipeClassUpdatedEvent).Unsubscribe(AddressOf OnPipeClassUpdated)
    aggregator.GetEvent(Of SourceUOIgnoredChangedEvent).Unsubscribe(AddressOf OnSourceUOIgnoredChanged)

    '.. controls events
    RemoveHandler Form.GridDoubleClick, AddressOf OnGridDoubleClick
    RemoveHandler Form.NodeUpdatedFromGrid, AddressOf OnNodeUpdatedFromGrid
    RemoveHandler Form.UOIgnoredSelectionValueChanged, AddressOf OnSourceUOIgnoredSelectionChanged

  End Sub

  ' ReSharper disable UnusedParameter.Local
  Private Sub RegisterEvents(ByVal aggregator As Microsoft.Practices.Composite.Events.IEventAggregator)
    aggregator.GetEvent(Of NodeUpdatedFromEditorEvent).Subscribe(AddressOf OnNodeUpdatedFromEditorEvent)
    aggregator.GetEvent(Of CurrentScenarioChangedEvent).Subscribe(AddressOf OnCurrentScenarioChangedEvent)
    aggregator.GetEvent(Of PreferencesEditedEvent).Subscribe(AddressOf OnPreferenceUpdatedEvent)
    aggregator.GetEvent(Of DataBaseUpdatedEvent).Subscribe(AddressOf OnDataBaseUpdated)
    aggregator.GetEvent(Of PipeClassUpdatedEvent).Subscribe(AddressOf OnPipeClassUpdated)
    aggregator.GetEvent(Of SourceUOIgnoredChangedEvent).Subscribe(AddressOf OnSourceUOIgnoredChanged)

    ' UnregisterEvents removes these three handlers again, so a replaced aggregator adds them back
    ' here and a closed screen no longer gets grid events.
    AddHandler Form.GridDoubleClick, AddressOf OnGridDoubleClick
    AddHandler Form.NodeUpdatedFromGrid, AddressOf OnNodeUpdatedFromGrid
    AddHandler Form.UOIgnoredSelectionValueChanged, AddressOf OnSourceUOIgnoredSelectionChanged
  End Sub
  ' ReSharper restore UnusedParameter.Local

  Private _shellWindow As IShellMainWindow
  ''' <summary>
  ''' May remain Nothing, and the two handlers that forward to the main window then do nothing.
  ''' </summary>
  <Microsoft.Practices.Unity.Dependency()>
  Public Property ShellWindow() As IShellMainWindow
    Get
      Return _shellWindow
    End Get
    Set(ByVal value As IShellMainWindow)
      _shellWindow = value
    End Set
  End Property

  Public Sub OnCurrentScenarioChangedEvent(args As CurrentScenarioChangedEventArgs)

    '.. this should invoke OnLoaded
    '.. BUT because the tabcontrol with a lot of linkages has been copied with Clone... it does NOT AND SO WE MUST MANUALLY call the form's RefreshData
    If ScreenContentControlExtension.GetIsPresented(Me) Then
      Form.RefreshData()
    End If
  End Sub

  Public Sub OnNodeUpdatedFromEditorEvent(args As NodeUpdatedFromEditorEventArgs)
    ' The raising editor is compared with both this screen and its form, so an edit made in this
    ' screen's own grid does not refresh it again; only edits from other editors refresh it, and
    ' only while it is presented.
    If Not args.Editor Is Me And Not args.Editor Is Form And ScreenContentControlExtension.GetIsPresented(Me) Then Form.RefreshData()
  End Sub

  Public Sub OnPreferenceUpdatedEvent(args As PreferencesEditedEventArgs)
    If ScreenContentControlExtension.GetIsPresented(Me) Then
      Form.RefreshData()
    End If
  End Sub

  Public Sub OnDataBaseUpdated(args As DataBaseUpdatedEventArgs)
    ' Database changes refresh only the schedule choices offered by the form, not its whole data
    ' set.
    If ScreenContentControlExtension.GetIsPresented(Me) Then Form.RefreshScheduleOptions()
  End Sub

  Public Sub OnPipeClassUpdated(args As PipeClassUpdatedEventArgs)
    If ScreenContentControlExtension.GetIsPresented(Me) Then Form.RefreshScheduleOptions()
  End Sub

  Private Sub OnGridDoubleClick(ByVal operations As List(Of UnitOperationBase))

    Dim args As New ShowUnitOperationsEditorEventArgs() With {.Operations = operations}
    ' Double-clicks arrive only while the form handlers are attached, and that happens only after
    ' a non-Nothing aggregator was set, so EventAggregator is available here.
    EventAggregator.GetEvent(Of ShowUnitOperationsEditorEvent).Publish(args)
  End Sub

  Private Sub OnNodeUpdatedFromGrid(ByVal sender As Object)
    If Not ShellWindow Is Nothing Then '.. if not preview for graphics window
      ' The assignment converts the interface to FlarenetMainWindow, so the injected shell window
      ' must be that type for this call to succeed.
      Dim win As FlarenetMainWindow = ShellWindow
      win.NodeUpdatedFromGridOrManager(sender)
    End If
  End Sub

  Private Sub OnSourceUOIgnoredSelectionChanged(sender As Object)
    If Not ShellWindow Is Nothing Then
      Dim win As FlarenetMainWindow = ShellWindow
      ' The screen does not refresh here; its own refresh happens in OnSourceUOIgnoredChanged when
      ' a SourceUOIgnoredChangedEvent arrives.
      win.SourceIgnoredChanged(sender)
    End If
  End Sub

  Private Sub OnSourceUOIgnoredChanged(args As SourceUOIgnoredChangedEventArgs)
    ' An ignored-source change reloads the whole form rather than only the schedule options.
    If ScreenContentControlExtension.GetIsPresented(Me) Then
      Form.RefreshData()
    End If
  End Sub

End Class
