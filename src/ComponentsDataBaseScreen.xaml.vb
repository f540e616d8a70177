Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Composite.Events
Imports AspenTech.Visualisation.CommonShell
Imports FnetResources
Imports WpfDialogs
Imports FlarenetInfrastructure

''' <summary>
''' Interaction logic for ComponentsDataBaseScreen.xaml
''' </summary>
Partial Public Class ComponentsDataBaseScreen
    Inherits ScreenContentControl

    ''' <summary>
    ''' Created once in the constructor and set as the screen's content; the Form property hands out
    ''' this same instance.
    ''' </summary>
    Private _Form As WpfDialogs.ComponentsDatabaseEditor = Nothing
    Private _eventAggregator As IEventAggregator

    Public Shared ReadOnly Property FactoryKey() As String
        Get
            Return FlarenetScreenFactoryKeys.ComponentsDataBaseScreenKey
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        _Form = New ComponentsDatabaseEditor
        Me.Content = _Form
        ShellHelpers.BindScaleTransformToZoom(Me)
        Me.Header = FnetResources.Resources.Caption_Components_DataBase_Editor
    End Sub

    ''' <summary>
    ''' Closing drops the preference subscription, so the aggregator no longer calls back into a
    ''' closed screen.
    ''' </summary>
    Protected Overrides Sub OnClosed(ByVal eventArgs As EventArgs)
        MyBase.OnClosed(eventArgs)
        If (Not _eventAggregator Is Nothing) Then
            _eventAggregator.GetEvent(Of PreferencesEditedEvent).Unsubscribe(AddressOf OnPreferenceUpdatedEvent)
        End If
    End Sub

    Public ReadOnly Property Form() As WpfDialogs.ComponentsDatabaseEditor
        Get
            Return _Form
        End Get
    End Property

    ''' <summary>The aggregator passed by Unity; preference edits (and database updates) refresh the editor.</summary>
    <Dependency()> _
    Public Property EventAggregator() As IEventAggregator
        Get
            Return _eventAggregator
        End Get
        Set(ByVal value As IEventAggregator)
            ' Setting the same aggregator again returns early, so the handler is never subscribed
            ' twice. A new aggregator first unsubscribes from the old one, so at most one
            ' aggregator calls OnPreferenceUpdatedEvent; setting Nothing only unsubscribes.
            If (_eventAggregator Is value) Then
                Return
            End If
            If (Not _eventAggregator Is Nothing) Then
                _eventAggregator.GetEvent(Of PreferencesEditedEvent).Unsubscribe(AddressOf OnPreferenceUpdatedEvent)
            End If
            _eventAggregator = value
            If (Not _eventAggregator Is Nothing) Then
                _eventAggregator.GetEvent(Of PreferencesEditedEvent).Subscribe(AddressOf OnPreferenceUpdatedEvent)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Edits made while the screen is not presented are ignored; the editor refreshes only while it
    ''' is shown.
    ''' </summary>
    Public Sub OnPreferenceUpdatedEvent(args As PreferencesEditedEventArgs)
        If Me.GetIsPresented() Then
            Form.RefreshData()
        End If
    End Sub

End Class
