#Region "Imports"
Imports FlarenetInfrastructure
Imports Microsoft.Practices.Composite.Events
Imports Microsoft.Practices.Composite.Presentation.Events
Imports Microsoft.Practices.Unity
Imports AspenTech.Visualisation.CommonShell
Imports System.Windows.Controls.Primitives

#End Region


''' <summary>
''' Interaction logic for NodesScreen.xaml
''' </summary>
Partial Public Class NodesScreen : Inherits ScreenContentControl

#Region "Fields"

  Private _shellWindow As IShellMainWindow
  Private _Form As WpfDialogs.Nodes = Nothing
  Private _eventAggregator As IEventAggregator

#End Region

#Region "Constructors"

  ''' <summary>
  ''' Hosts a WpfDialogs.Nodes form as the content and forwards its grid double-click and grid
  ''' edits. The grid double-click handler is added by RegisterEvents and removed by UnregisterEvents.
  ''' </summary>
  Public Sub New()
    InitializeComponent()
    _Form = New WpfDialogs.Nodes
    Content = _Form
    ShellHelpers.BindScaleTransformToZoom(Me)
    AddHandler _Form.NodeUpdatedFromGrid, AddressOf OnNodeUpdatedFromGrid
    Header = FnetResources.Resources.Caption_Nodes
  End Sub

  ''' <summary>
  ''' Drops the aggregator subscriptions so a closed screen no longer refreshes on node, preference
  ''' or scenario events.
  ''' </summary>
  Protected Overrides Sub OnClosed(ByVal eventArgs As EventArgs)
    MyBase.OnClosed(eventArgs)
    If _eventAggregator IsNot Nothing Then
      UnregisterEvents(_eventAggregator)
    End If
  End Sub

#End Region
#Region "Properties"

  ''' <summary>
  ''' Key to be used to identify this element in XAML and to get screen object from DEF/BootstrapperADS module factory
  ''' </summary>
  Public Shared ReadOnly Property FactoryKey() As String
    Get
      Return FlarenetScreenFactoryKeys.NodesScreenKey
    End Get
  End Property

  ''' <summary>
  ''' Reference to the single instance of the main shell.
  ''' </summary>
  ''' <value>The single instance of the main shell.</value>
  <Dependency()> _
   Public Property ShellWindow() As IShellMainWindow
    Get
      Return _shellWindow
    End Get
    Set(ByVal value As IShellMainWindow)
      _shellWindow = value
    End Set
  End Property


  ''' <summary>
  ''' Bind to the content element.
  ''' </summary>
  Public ReadOnly Property Form() As WpfDialogs.Nodes
    Get
      Return _Form
    End Get
  End Property

  ''' <summary>
  ''' Unity sets this through the Dependency attribute. Assigning the same instance again does
  ''' nothing, so subscriptions are never doubled. Assigning a new one moves the subscriptions from
  ''' the old aggregator to the new one.
  ''' </summary>
  <Dependency()> _
  Public Property EventAggregator() As IEventAggregator
    Get
      Return _eventAggregator
    End Get

    Set(value As IEventAggregator)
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

#End Region

#Region "Methods"

  ''' <summary>
  ''' Unregister events used in this window
  ''' </summary>
  Private Sub UnregisterEvents(aggregator As IEventAggregator)
    ' Also detaches the grid double-click handler, so after this a double-click no longer
    ' publishes an editor request.
    RemoveHandler _Form.GridDoubleClick, AddressOf OnGridDoubleClick
    aggregator.GetEvent(Of NodeUpdatedFromEditorEvent).Unsubscribe(AddressOf OnNodeUpdatedFromEditorEvent)
    aggregator.GetEvent(Of PreferencesEditedEvent).Unsubscribe(AddressOf OnPreferenceUpdatedEvent)
    aggregator.GetEvent(Of CurrentScenarioChangedEvent).Unsubscribe(AddressOf OnCurrentScenarioChanged)
  End Sub

  ''' <summary>
  ''' Register events used in this window
  ''' </summary>
  Private Sub RegisterEvents(aggregator As IEventAggregator)
    aggregator.GetEvent(Of NodeUpdatedFromEditorEvent).Subscribe(AddressOf OnNodeUpdatedFromEditorEvent)
    aggregator.GetEvent(Of PreferencesEditedEvent).Subscribe(AddressOf OnPreferenceUpdatedEvent)
    aggregator.GetEvent(Of CurrentScenarioChangedEvent).Subscribe(AddressOf OnCurrentScenarioChanged)
    AddHandler _Form.GridDoubleClick, AddressOf OnGridDoubleClick
  End Sub


  ''' <summary>
  ''' OnNodeUpdatedFromEditorEvent  handles when a node has been edited and published so that views showing the node list can updated
  ''' </summary>
  ''' <param name="args"></param>
  ''' <remarks></remarks>
  Public Sub OnNodeUpdatedFromEditorEvent(args As NodeUpdatedFromEditorEventArgs)
    ' Skips the refresh when the edit came from this screen or its own form, since that grid
    ' already shows it. Hidden screens also skip it.
    If (args.Editor IsNot Me) And (args.Editor IsNot Me.Form) And GetIsPresented() Then
      Form.RefreshData()
    End If
  End Sub

  Public Sub OnPreferenceUpdatedEvent(args As PreferencesEditedEventArgs)
    ' Only a presented screen reloads, so hidden screens do no work on each preference edit.
    If GetIsPresented() Then
      Form.RefreshData()
    End If
  End Sub

  Public Sub OnCurrentScenarioChanged(args As CurrentScenarioChangedEventArgs)
    If GetIsPresented() Then
      Form.RefreshData()
    End If
  End Sub

  Private Sub OnNodeUpdatedFromGrid(ByVal sender As Object)
    If ShellWindow IsNot Nothing Then
      ' Assumes the injected shell is a FlarenetMainWindow. Any other IShellMainWindow makes this
      ' cast throw InvalidCastException.
      CType(ShellWindow, FlarenetMainWindow).NodeUpdatedFromGridOrManager(sender)
    End If
  End Sub

  Private Sub OnGridDoubleClick(ByVal operations As List(Of FlarenetFramework.UnitOperationBase))
    Dim e As New ShowUnitOperationsEditorEventArgs With {.Operations = operations}
    ' Needs the aggregator to be injected before the user can double-click. If it is Nothing, this
    ' throws NullReferenceException.
    EventAggregator.GetEvent(Of ShowUnitOperationsEditorEvent)().Publish(e)
  End Sub

#End Region

End Class
