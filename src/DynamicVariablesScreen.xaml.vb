' Hosts a DynamicVariables form in a shell screen, giving it the shell's first main window when
' the screen is initialized. The injected aggregator's setter moves three subscriptions between
' aggregators: message updates, preference edits and calculation-option edits. Each of them
' refreshes the form only while the screen is presented. Closing the screen unsubscribes them from
' the current aggregator.
Imports Microsoft.Practices.Unity
Imports AspenTech.Visualisation.CommonShell
Imports AspenTech.Visualisation.CommonShell.Infrastructure.Wpf
Imports WpfDialogs
Imports Microsoft.Practices.Composite.Events
Imports FlarenetInfrastructure

Partial Public Class DynamicVariablesScreen
    Inherits ScreenContentControl

    Private _Form As DynamicVariables = Nothing

    Public Overloads Shared ReadOnly Property FactoryKey() As String
        Get
            Return FlarenetScreenFactoryKeys.DynamicVariablesScreenKey
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        _Form = New DynamicVariables
        Me.Content = _Form
        ShellHelpers.BindScaleTransformToZoom(Me)
        Me.Header = FnetResources.Resources.Caption_Dynamic_Variables
    End Sub

    Public Overrides Sub InitializeScreen(ByVal container As Microsoft.Practices.Unity.IUnityContainer, ByVal screenSubject As ScreenSubject, ByVal screenState As ScreenState)
        MyBase.InitializeScreen(container, screenSubject, screenState)
        ' GetMainWindow uses the container that the base call has just set, so this line must stay
        ' after it.
        _Form.MainWindow = GetMainWindow()
    End Sub

    ' Shouldn't need to do this - we are being destroyed anyway!
    Protected Overrides Sub OnClosed(ByVal eventArgs As EventArgs)
        MyBase.OnClosed(eventArgs)
        ' The field still holds the aggregator after this, so assigning a different one later
        ' would unsubscribe from it a second time.
        If _eventAggregator IsNot Nothing Then
            UnregisterEvents(_eventAggregator)
        End If
    End Sub

    Public ReadOnly Property Form() As DynamicVariables
        Get
            Return _Form
        End Get
    End Property

    Private _eventAggregator As IEventAggregator
    <Dependency()> _
    Public Property EventAggregator() As IEventAggregator
        Set(ByVal value As IEventAggregator)
            ' Assigning the same instance is ignored, so the three handlers are never subscribed
            ' twice. A new instance unsubscribes from the old one first.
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
        Get
            Return _eventAggregator
        End Get
    End Property


    Private Sub UnregisterEvents(ByVal aggregator As IEventAggregator)

        aggregator.GetEvent(Of UpdateMessagesEvent).Unsubscribe(AddressOf OnUpdateMessages)
        aggregator.GetEvent(Of PreferencesEditedEvent).Unsubscribe(AddressOf OnPreferenceUpdatedEvent)
        aggregator.GetEvent(Of CalcOptionsEditedEvent).Unsubscribe(AddressOf OnCalcOptionsEditedEvent)

    End Sub
    Private Sub RegisterEvents(ByVal aggregator As IEventAggregator)
        aggregator.GetEvent(Of UpdateMessagesEvent).Subscribe(AddressOf OnUpdateMessages)
        aggregator.GetEvent(Of PreferencesEditedEvent).Subscribe(AddressOf OnPreferenceUpdatedEvent)
        aggregator.GetEvent(Of CalcOptionsEditedEvent).Subscribe(AddressOf OnCalcOptionsEditedEvent)
    End Sub

    Private Sub OnUpdateMessages(ByVal args As UpdateMessagesEventArgs)
        ' The refresh runs on the form's dispatcher at default priority, and whether the screen is
        ' presented is checked only when the delegate runs.
        Form.Dispatcher.BeginInvoke(New Action(AddressOf RefreshData))
    End Sub

    Private Sub RefreshData()
        If (Me.GetIsPresented()) Then
            Form.RefreshData()
        End If
    End Sub

    Public Sub OnPreferenceUpdatedEvent(args As PreferencesEditedEventArgs)
        If (Me.GetIsPresented()) Then
            Form.RefreshData()
        End If
    End Sub

    Public Sub OnCalcOptionsEditedEvent(args As EventArgs)
        If (Me.GetIsPresented()) Then
            Form.RefreshData()
        End If
    End Sub

    Private Function GetMainWindow() As CommonShellWindow
        Dim container = Me.UnityContainer()
        Dim fnetApp = container.Resolve(Of IShellApplication)()
        ' Index 0 needs at least one main window, and CType throws if it is not a
        ' CommonShellWindow.
        Return CType(fnetApp.MainWindows(0), CommonShellWindow)
    End Function
End Class
