' Hosts a ScenarioSummary dialog as shell screen content and keeps it current through an injected
' event aggregator. Setting EventAggregator subscribes eight handlers, replacing it moves them to
' the new aggregator, and closing the screen unsubscribes them. Every handler ends in
' Form.RefreshData, and only while the screen is presented in the active shell window. Editor
' updates refresh only when a SourceBase node changed, and dynamic-data updates are queued on the
' dispatcher at idle priority.
#Region "Imports statements"

Imports WpfDialogs
Imports FlarenetInfrastructure
Imports FlarenetFramework
Imports FnetResources

Imports AspenTech.Visualisation.CommonShell
Imports Microsoft.Practices.Composite.Events
Imports Microsoft.Practices.Composite.Presentation.Events
Imports Microsoft.Practices.Unity
Imports System.Windows.Threading

#End Region

Partial Public Class ScenarioSummaryScreen
    Inherits AspenTech.Visualisation.CommonShell.ScreenContentControl

#Region "Public shared constants"

    Public Shared ReadOnly Property FactoryKey As String
        Get
            Return FlarenetScreenFactoryKeys.ScenarioSummaryScreenKey
        End Get
    End Property

#End Region

#Region "Private members"

    ''' <summary>
    ''' Created once in the constructor and never reassigned, so Form is not Nothing after
    ''' construction.
    ''' </summary>
    Private _Form As WpfDialogs.ScenarioSummary = Nothing
    ''' <summary>
    ''' Assigned only through the EventAggregator setter, so the subscriptions always belong to the
    ''' instance held here.
    ''' </summary>
    Private _eventAggregator As IEventAggregator

#End Region

#Region "Constructor and destructor"

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' The form must become Content before the zoom binding, because BindScaleTransformToZoom
        ' casts Content to FrameworkElement.
        Me._Form = New WpfDialogs.ScenarioSummary()
        Me.Content = Me._Form
        ShellHelpers.BindScaleTransformToZoom(Me)
        Me.Header = FnetResources.Resources.Caption_Scenario_Summary

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Protected Overrides Sub OnClosed(ByVal eventArgs As EventArgs)
        ' Unsubscribing here stops aggregator events from refreshing a screen that is no longer
        ' shown.
        MyBase.OnClosed(eventArgs)
        If Me._eventAggregator IsNot Nothing Then
            Me.UnregisterEvents(Me._eventAggregator)
        End If
    End Sub

#End Region

#Region "Public properties"

    Public ReadOnly Property Form As WpfDialogs.ScenarioSummary
        Get
            Return _Form
        End Get
    End Property

#End Region

#Region "Public Interface"

    ''' <summary>
    ''' Unity fills this on build-up. Assigning the instance already held does nothing, so the
    ''' handlers are never subscribed twice.
    ''' </summary>
    <Dependency()>
    Public Property EventAggregator As IEventAggregator
        Get
            Return Me._eventAggregator
        End Get
        Set(ByVal value As IEventAggregator)
            If Me._eventAggregator IsNot value Then

                Dim oldEventAggregator As IEventAggregator = Me._eventAggregator
                ' The old aggregator is detached before the swap, so events from it stop reaching
                ' this screen.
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

#End Region

#Region "Private or protected Methods"

    ''' <summary>
    ''' Must list the same events and handler methods as RegisterEvents, or a replaced or closed
    ''' screen keeps receiving that event.
    ''' </summary>
    Private Sub UnregisterEvents(ByVal aggregator As IEventAggregator)
        aggregator.GetEvent(Of NodeUpdatedFromEditorEvent)().Unsubscribe(AddressOf OnNodeUpdatedFromEditorEvent)
        aggregator.GetEvent(Of PreferencesEditedEvent)().Unsubscribe(AddressOf OnPreferenceUpdatedEvent)
        aggregator.GetEvent(Of SourceUOIgnoredChangedEvent)().Unsubscribe(AddressOf OnSourceUOIgnoredChanged)
        aggregator.GetEvent(Of CurrentScenarioChangedEvent)().Unsubscribe(AddressOf OnCurrentScenarioChangedEvent)
        aggregator.GetEvent(Of CalcOptionsEditedEvent)().Unsubscribe(AddressOf OnCalcOptionsEditedEvent)
        aggregator.GetEvent(Of UpdateDynamicDataEvent)().Unsubscribe(AddressOf OnUpdateDynamicDataEvent)
        aggregator.GetEvent(Of NodeUpdatedFromGridOrManagerEvent)().Unsubscribe(AddressOf OnNodeUpdatedEvent)
        aggregator.GetEvent(Of OnSolveMethodEndEvent)().Unsubscribe(AddressOf OnSolveMethodEnd)

    End Sub

    Private Sub RegisterEvents(ByVal aggregator As IEventAggregator)
        aggregator.GetEvent(Of NodeUpdatedFromEditorEvent)().Subscribe(AddressOf OnNodeUpdatedFromEditorEvent)
        aggregator.GetEvent(Of PreferencesEditedEvent)().Subscribe(AddressOf OnPreferenceUpdatedEvent)
        aggregator.GetEvent(Of SourceUOIgnoredChangedEvent)().Subscribe(AddressOf OnSourceUOIgnoredChanged)
        aggregator.GetEvent(Of CurrentScenarioChangedEvent)().Subscribe(AddressOf OnCurrentScenarioChangedEvent)
        aggregator.GetEvent(Of CalcOptionsEditedEvent)().Subscribe(AddressOf OnCalcOptionsEditedEvent)
        aggregator.GetEvent(Of UpdateDynamicDataEvent)().Subscribe(AddressOf OnUpdateDynamicDataEvent)
        aggregator.GetEvent(Of NodeUpdatedFromGridOrManagerEvent)().Subscribe(AddressOf OnNodeUpdatedEvent)
        aggregator.GetEvent(Of OnSolveMethodEndEvent)().Subscribe(AddressOf OnSolveMethodEnd)

    End Sub

    Public Sub OnNodeUpdatedFromEditorEvent(args As NodeUpdatedFromEditorEventArgs)

        ' An update whose Nodes list has three entries, none of them SourceBase, leaves the
        ' summary unchanged.
        If args.Nodes.OfType(Of SourceBase).Count > 0 Then
            RefreshData()
        End If
    End Sub

    Public Sub OnNodeUpdatedEvent(args As NodeUpdatedFromGridOrManagerEventArgs)
        RefreshData()
    End Sub

    Public Sub OnPreferenceUpdatedEvent(args As PreferencesEditedEventArgs)
        RefreshData()
    End Sub

    Public Sub OnSolveMethodEnd(args As EventArgs)
        RefreshData()
    End Sub

    ''' <summary>
    ''' GetIsPresented resolves the shell and searches its active window, so a screen that is not in
    ''' that window skips the refresh.
    ''' </summary>
    Private Sub RefreshData()
        If GetIsPresented() Then
            Me.Form.RefreshData()
        End If
    End Sub


    Public Sub OnSourceUOIgnoredChanged(args As SourceUOIgnoredChangedEventArgs)
        If GetIsPresented() Then
            Me.Form.RefreshData()
        End If
    End Sub

    Public Sub OnCurrentScenarioChangedEvent(args As CurrentScenarioChangedEventArgs)
        If GetIsPresented() Then
            Me.Form.RefreshData()
        End If
    End Sub

    Public Sub OnCalcOptionsEditedEvent(args As EventArgs)
        If GetIsPresented() Then
            Me.Form.RefreshData()
        End If
    End Sub

    Public Sub OnUpdateDynamicDataEvent(args As UpdateDynamicDataEventArgs)
        ' BeginInvoke returns at once and runs RefreshData on the UI thread after higher-priority
        ' work, so the presence check happens when the refresh runs rather than when the event
        ' arrives.
        Me.Dispatcher.BeginInvoke(New Action(AddressOf Me.RefreshData), DispatcherPriority.ApplicationIdle)
    End Sub


#End Region

End Class
