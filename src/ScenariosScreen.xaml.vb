' Hosts a Scenarios dialog as a shell screen and refreshes it on preference, current-scenario and
' source-ignored changes, and on node edits made by other editors, but only while the screen is
' presented. The dialog's NodeUpdatedFromGrid event is forwarded to the main window. That grid
' hookup is attached and removed together with the aggregator subscriptions, so it follows the
' EventAggregator setter and OnClosed. ShellWindow is injected separately and is read only when
' forwarding.
#Region "Imports statements"

Imports System.Windows

Imports WpfDialogs
Imports FlarenetInfrastructure

Imports FnetResources
Imports Microsoft.Practices.Composite.Events
Imports Microsoft.Practices.Composite.Presentation.Events
Imports Microsoft.Practices.Unity
Imports AspenTech.Visualisation.CommonShell


#End Region


Partial Public Class ScenariosScreen
    Inherits AspenTech.Visualisation.CommonShell.ScreenContentControl

#Region "Public Shared Constants"

    Public Shared ReadOnly Property FactoryKey As String
        Get
            Return FlarenetScreenFactoryKeys.ScenariosScreenKey
        End Get
    End Property

#End Region

#Region "Private Variables"

    Private _eventAggregator As IEventAggregator
    Private _Form As WpfDialogs.Scenarios = Nothing
    ''' <summary>
    ''' Stays Nothing until Unity injects it, and grid updates are dropped while it is Nothing.
    ''' </summary>
    Private _shellWindow As AspenTech.Visualisation.CommonShell.IShellMainWindow

#End Region

#Region "Constructor and destructor"

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' The form must be Content before the zoom binding, which casts Content to
        ' FrameworkElement.
        Me._Form = New WpfDialogs.Scenarios()

        Me.Content = Me._Form

        ShellHelpers.BindScaleTransformToZoom(Me)
        Me.Header = FnetResources.Resources.Caption_Scenarios

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Protected Overrides Sub OnClosed(eventArgs As System.EventArgs)
        MyBase.OnClosed(eventArgs)
        If Me._eventAggregator IsNot Nothing Then
            Me.UnregisterEvents(Me._eventAggregator)
        End If
    End Sub

#End Region

#Region "Public properties"

    Public ReadOnly Property Form As WpfDialogs.Scenarios
        Get
            Return _Form
        End Get
    End Property

    <Dependency()>
    Public Property EventAggregator As IEventAggregator
        Get
            Return Me._eventAggregator
        End Get
        Set(ByVal value As IEventAggregator)
            ' Skipping an unchanged instance also keeps AddHandler from attaching the grid handler
            ' to Form a second time.
            If Me._eventAggregator IsNot value Then

                Dim oldEventAggregator As IEventAggregator = Me._eventAggregator
                If oldEventAggregator IsNot Nothing Then
                    Me.UnregisterEvents(oldEventAggregator)
                End If

                Me._eventAggregator = value

                If Me._eventAggregator IsNot Nothing Then
                    Me.RegisterEvents(Me._eventAggregator)
                End If

            End If
        End Set
    End Property

    <Dependency()>
    Public Property ShellWindow As AspenTech.Visualisation.CommonShell.IShellMainWindow
        Get
            Return _shellWindow
        End Get

        Set(ByVal value As AspenTech.Visualisation.CommonShell.IShellMainWindow)
            _shellWindow = value
        End Set
    End Property

#End Region

#Region "Private or protected Methods"

    ''' <summary>
    ''' Also detaches the grid handler that RegisterEvents attaches.
    ''' </summary>
    Private Sub UnregisterEvents(ByVal aggregator As IEventAggregator)
        aggregator.GetEvent(Of NodeUpdatedFromEditorEvent)().Unsubscribe(AddressOf OnNodeUpdatedFromEditorEvent)
        aggregator.GetEvent(Of PreferencesEditedEvent)().Unsubscribe(AddressOf OnPreferenceUpdatedEvent)
        aggregator.GetEvent(Of CurrentScenarioChangedEvent).Unsubscribe(AddressOf OnScenarioChangedEvent)
        aggregator.GetEvent(Of SourceUOIgnoredChangedEvent)().Unsubscribe(AddressOf OnSourceUOIgnoredChanged)
        RemoveHandler Form.NodeUpdatedFromGrid, AddressOf OnNodeUpdatedFromGrid
    End Sub

    Private Sub RegisterEvents(ByVal aggregator As IEventAggregator)
        aggregator.GetEvent(Of NodeUpdatedFromEditorEvent)().Subscribe(AddressOf OnNodeUpdatedFromEditorEvent)
        aggregator.GetEvent(Of PreferencesEditedEvent)().Subscribe(AddressOf OnPreferenceUpdatedEvent)
        aggregator.GetEvent(Of CurrentScenarioChangedEvent).Subscribe(AddressOf OnScenarioChangedEvent)
        aggregator.GetEvent(Of SourceUOIgnoredChangedEvent)().Subscribe(AddressOf OnSourceUOIgnoredChanged)
        ' This handler attaches to the form itself, not to the aggregator, but it lives and dies
        ' with the aggregator registration.
        AddHandler Me.Form.NodeUpdatedFromGrid, AddressOf OnNodeUpdatedFromGrid
    End Sub

    Public Sub OnPreferenceUpdatedEvent(args As PreferencesEditedEventArgs)
        If GetIsPresented() Then
            Me.Form.RefreshData()
        End If
    End Sub
    Private Sub OnNodeUpdatedFromGrid(sender As Object)
        If ShellWindow IsNot Nothing Then
            ' The cast throws InvalidCastException when the injected window is not a
            ' FlarenetMainWindow; the sender is passed on as received.
            DirectCast(ShellWindow, FlarenetMainWindow).NodeUpdatedFromGridOrManager(sender)
        End If
    End Sub

    Private Sub OnScenarioChangedEvent(args As CurrentScenarioChangedEventArgs)
        If GetIsPresented() Then
            Me.Form.RefreshData()
        End If
    End Sub

    Private Sub OnNodeUpdatedFromEditorEvent(args As NodeUpdatedFromEditorEventArgs)
        ' Edits raised by this screen or its form are already shown, so they are skipped; a call
        ' with Editor set to Form refreshes nothing. The non-short-circuit And evaluates all three
        ' tests each time.
        If Not args.Editor Is Me And Not args.Editor Is Form And GetIsPresented() Then
            Me.Form.RefreshData()
        End If
    End Sub

    Public Sub OnSourceUOIgnoredChanged(args As SourceUOIgnoredChangedEventArgs)
        If GetIsPresented() Then
            Me.Form.RefreshData()
        End If
    End Sub



#End Region

End Class
