' A shell screen that hosts the pipe schedule database editor form and refreshes it when
' preferences are edited. The constructor builds the form, makes it the content, links its zoom
' and sets the header. When Unity injects EventAggregator, the setter subscribes the single
' preferences handler, and OnClosed removes it, so refreshes happen only while an aggregator is
' set and the screen is presented.
Imports Microsoft.Practices.Unity
Imports Microsoft.Practices.Composite.Events
Imports System.ComponentModel
Imports AspenTech.Visualisation.CommonShell
Imports FnetResources
Imports WpfDialogs
Imports FlarenetInfrastructure

''' <summary>
''' Interaction logic for PipeScheduleDataBaseScreen.xaml
''' </summary>
Partial Public Class PipeScheduleDataBaseScreen
    Inherits ScreenContentControl

#Region "|  Fields  |"

    ''' <summary>
    ''' Created once in the constructor and also set as the screen's content, so Form and Content
    ''' refer to the same editor.
    ''' </summary>
    Private _Form As WpfDialogs.PipeScheduleDatabaseEditor = Nothing
    Private _eventAggregator As IEventAggregator

#End Region

#Region "|  Properties  |"

    Public Shared ReadOnly Property FactoryKey() As String
        Get
            Return FlarenetScreenFactoryKeys.PipeScheduleDataBaseScreenKey
        End Get
    End Property

#End Region

    '  Construction
    Public Sub New()
        'Initialization
        InitializeComponent()
        _Form = New PipeScheduleDatabaseEditor

        'Default content of the Screen
        Me.Content = _Form

        ' Bind the Screen ScaleTransform to the Zoom (ViewModel) so zooms are linked;
        ShellHelpers.BindScaleTransformToZoom(Me)

        'Branding of the screen 
        Me.Header = FnetResources.Resources.Caption_Pipe_Schedule_DataBase_Editor
    End Sub

#Region "Overrides"

    Protected Overrides Sub OnClosed(ByVal eventArgs As EventArgs)
        MyBase.OnClosed(eventArgs)

        If (Not _eventAggregator Is Nothing) Then
            UnregisterEvents(_eventAggregator)
        End If
    End Sub

#End Region 'Overrides

#Region "Properties"

    ''' <summary>
    ''' Local handle to the PipeScheduleDatabaseEditor (Form)
    ''' </summary>
    Public ReadOnly Property Form() As WpfDialogs.PipeScheduleDatabaseEditor
        Get
            Return _Form
        End Get
    End Property

#End Region

#Region "Event handling"

    ''' <summary>
    ''' Get or set the <see cref="IEventAggregator">event aggregator</see>
    ''' passed to us by Unity.
    ''' </summary>
    <Dependency()> _
    Public Property EventAggregator() As IEventAggregator
        Get
            Return _eventAggregator
        End Get
        Set(ByVal value As IEventAggregator)
            ' Assigning the same aggregator again returns here, so the handler is not subscribed
            ' twice.
            If (_eventAggregator Is value) Then
                Return
            End If

            Dim oldValue As IEventAggregator = _eventAggregator

            ' The old aggregator is detached before the new one is stored; assigning Nothing only
            ' detaches.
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
    ''' Unsubscribes the same handler that RegisterEvents subscribes, so both methods must change
    ''' together.
    ''' </summary>
    Private Sub UnregisterEvents(ByVal aggregator As IEventAggregator)

        aggregator.GetEvent(Of PreferencesEditedEvent).Unsubscribe(AddressOf OnPreferenceUpdatedEvent)
    End Sub

    Private Sub RegisterEvents(ByVal aggregator As IEventAggregator)

        aggregator.GetEvent(Of PreferencesEditedEvent).Subscribe(AddressOf OnPreferenceUpdatedEvent)

    End Sub

    Public Sub OnPreferenceUpdatedEvent(args As PreferencesEditedEventArgs)
        If Me.GetIsPresented() Then
            ' The editor's RefreshData is called with False here; what the flag selects is decided
            ' inside PipeScheduleDatabaseEditor.
            Form.RefreshData(False)
        End If
    End Sub

#End Region 'Event Handling

End Class
