' A shell screen that hosts the pipes grid form and connects it to the rest of the application.
' Edits to nodes from other editors and edits to preferences reload the grid, while database and
' pipe class updates reload only its schedule options. The form's own events go the other way: a
' grid double-click is published as a ShowUnitOperationsEditorEvent, and a node updated in the
' grid is passed to the main window. Aggregator subscriptions are made when Unity sets
' EventAggregator, but the form's handlers are attached only in the constructor and removed in
' UnregisterEvents.
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Composite.Events
Imports System.ComponentModel
Imports AspenTech.Visualisation.CommonShell
Imports FnetResources
Imports WpfDialogs
Imports FlarenetInfrastructure
Imports FlarenetFramework
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.Controls
Imports System
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Media
Imports System.Runtime.CompilerServices

''' <summary>
''' Interaction logic for PipesScreen.xaml
''' </summary>
Partial Public Class PipesScreen
    Inherits ScreenContentControl

#Region "|  Fields  |"

    Private _Form As WpfDialogs.Pipes = Nothing
    Private _eventAggregator As IEventAggregator
    ''' <summary>
    ''' Injected by Unity and used only to pass grid node updates to the main window; it may stay
    ''' Nothing.
    ''' </summary>
    Private _shellWindow As IShellMainWindow

#End Region

#Region "|  Properties  |"

    Public Shared ReadOnly Property FactoryKey() As String
        Get
            Return FlarenetScreenFactoryKeys.PipesScreenKey
        End Get
    End Property

#End Region

    '  Construction
    Public Sub New()
        'Initialization
        InitializeComponent()
        _Form = New Pipes()

        'Default content of the Screen
        Me.Content = _Form
        ' Bind the Screen ScaleTransform to the Zoom (ViewModel) so zooms are linked;
        ShellHelpers.BindScaleTransformToZoom(Me)

        ' These handlers are attached only here, while UnregisterEvents removes them, so replacing
        ' or clearing the aggregator also detaches them and nothing attaches them again.
        AddHandler Form.GridDoubleClick, AddressOf OnGridDoubleClick
        AddHandler Form.NodeUpdatedFromGrid, AddressOf OnNodeUpdatedFromGrid


        'Branding of the screen 
        Me.Header = FnetResources.Resources.Caption_Pipes
    End Sub


#Region "Overrides"

    Protected Overrides Sub OnClosed(ByVal args As EventArgs)

        ' The null check covers a screen closed before any aggregator was injected.
        If (Not _eventAggregator Is Nothing) Then
            UnregisterEvents(_eventAggregator)
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Local handle to the Pipes (Form)
    ''' </summary>
    Public ReadOnly Property Form() As WpfDialogs.Pipes
        Get
            Return _Form
        End Get
    End Property

#Region "Event handling"

    ''' <summary>
    ''' Get or set the <see cref="IEventAggregator">event aggregator</see>
    ''' passed to us by Unity.
    ''' </summary>
    <Microsoft.Practices.Unity.Dependency()> _
    Public Property EventAggregator() As IEventAggregator
        Get
            Return _eventAggregator
        End Get
        Set(ByVal value As IEventAggregator)
            ' Assigning the same aggregator again returns here, so the subscriptions are not
            ' doubled and the form handlers are not removed.
            If (_eventAggregator Is value) Then
                Return
            End If

            Dim oldValue As IEventAggregator = _eventAggregator

            ' Unsubscribing the old aggregator also removes the form's double-click and grid
            ' update handlers.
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
    ''' Each aggregator Unsubscribe mirrors a Subscribe in RegisterEvents with the same handler.
    ''' </summary>
    Private Sub UnregisterEvents(ByVal aggregator As IEventAggregator)

        aggregator.GetEvent(Of NodeUpdatedFromEditorEvent).Unsubscribe(AddressOf OnNodeUpdatedFromEditorEvent)
        aggregator.GetEvent(Of PreferencesEditedEvent).Unsubscribe(AddressOf OnPreferenceUpdatedEvent)
        aggregator.GetEvent(Of DataBaseUpdatedEvent).Unsubscribe(AddressOf OnDataBaseUpdated)
        aggregator.GetEvent(Of PipeClassUpdatedEvent).Unsubscribe(AddressOf OnPipeClassUpdated)

        RemoveHandler Form.GridDoubleClick, AddressOf OnGridDoubleClick
        RemoveHandler Form.NodeUpdatedFromGrid, AddressOf OnNodeUpdatedFromGrid

    End Sub

    Private Sub RegisterEvents(ByVal aggregator As IEventAggregator)
        aggregator.GetEvent(Of NodeUpdatedFromEditorEvent).Subscribe(AddressOf OnNodeUpdatedFromEditorEvent)
        aggregator.GetEvent(Of PreferencesEditedEvent).Subscribe(AddressOf OnPreferenceUpdatedEvent)
        aggregator.GetEvent(Of DataBaseUpdatedEvent).Subscribe(AddressOf OnDataBaseUpdated)
        aggregator.GetEvent(Of PipeClassUpdatedEvent).Subscribe(AddressOf OnPipeClassUpdated)
    End Sub

    <Microsoft.Practices.Unity.Dependency()> _
    Public Property ShellWindow() As IShellMainWindow
        Get
            Return _shellWindow
        End Get
        Set(ByVal value As IShellMainWindow)
            _shellWindow = value
        End Set
    End Property

    Public Sub OnNodeUpdatedFromEditorEvent(ByVal args As NodeUpdatedFromEditorEventArgs)
        ' Edits raised by this screen or its own form are skipped so the grid does not reload its
        ' own changes; And evaluates all three operands, so GetIsPresented is called even when an
        ' editor check already fails.
        If Not args.Editor Is Me And Not args.Editor Is Form And Me.GetIsPresented() Then
            Form.RefreshData()
        End If
    End Sub

    Public Sub OnPreferenceUpdatedEvent(args As PreferencesEditedEventArgs)

        If Me.GetIsPresented() Then
            Form.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' Only the schedule options are reloaded here, not the whole grid, and only while the screen
    ''' is presented.
    ''' </summary>
    Public Sub OnDataBaseUpdated(ByVal args As DataBaseUpdatedEventArgs)
        If Me.GetIsPresented() Then
            Form.RefreshScheduleOptions()
        End If
    End Sub

    Public Sub OnPipeClassUpdated(ByVal args As PipeClassUpdatedEventArgs)

        If Me.GetIsPresented() Then
            Form.RefreshScheduleOptions()
        End If
    End Sub

    ''' <summary>
    ''' The operations list from the grid goes into the event unchanged; EventAggregator must be set
    ''' before a double-click, or the publish fails on Nothing.
    ''' </summary>
    Private Sub OnGridDoubleClick(ByVal operations As List(Of UnitOperationBase))
        Dim e As New ShowUnitOperationsEditorEventArgs()
        e.Operations = operations
        EventAggregator.GetEvent(Of ShowUnitOperationsEditorEvent).Publish(e)
    End Sub

    Private Sub OnNodeUpdatedFromGrid(ByVal sender As Object)

        ' With no shell window injected, grid node updates are dropped; a window that is not a
        ' FlarenetMainWindow makes CType throw InvalidCastException.
        If Not ShellWindow Is Nothing Then
            CType(ShellWindow, FlarenetMainWindow).NodeUpdatedFromGridOrManager(sender)
        End If
    End Sub
#End Region 'Event Handling

End Class
