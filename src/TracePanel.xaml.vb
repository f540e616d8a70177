Imports Microsoft.Practices.Composite.Events
Imports Microsoft.Practices.Unity
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Automation
Imports AspenTech.Visualisation.CommonShell
Imports FlarenetFramework
Imports FlarenetInfrastructure

Public Class TracePanel
    Inherits ScreenContentControl

    Public Shared ReadOnly Property FactoryKey As String
        Get
            Return FlarenetScreenFactoryKeys.TracePanelKey
        End Get
    End Property

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Initialise the control variables.
    ''' </summary>
    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)

        ' Initialise the control with the current app settings
        Try
            ' Fills the panel with the messages already present, since only later changes raise
            ' the event. Any exception here is swallowed, so the panel still loads.
            Dim args As New UpdateMessagesEventArgs

            ' Update the results
            OnUpdateMessages(args)
        Catch ex As Exception
            ' Do nothing
        End Try
    End Sub

    <Dependency()> _
    Public Property EventAggregator() As IEventAggregator
        Get
            Return m_EventAggregator
        End Get
        Set(ByVal value As IEventAggregator)
            ' Skipping the same instance avoids a second subscription of OnUpdateMessages.
            If m_EventAggregator IsNot value Then

                ' Unsubscribe from the old aggregator first, so its events no longer update this
                ' panel.
                If m_EventAggregator IsNot Nothing Then
                    ' Unregister my events from the previous IEventAggregator instance
                    UnregisterEvents(m_EventAggregator)
                End If
                m_EventAggregator = value

                If m_EventAggregator IsNot Nothing Then
                    ' Register my events in the new IEventAggregator instance
                    RegisterEvents(m_EventAggregator)
                End If
            End If
        End Set
    End Property
    Private m_EventAggregator As IEventAggregator

    Private Sub UnregisterEvents(ByVal aggregator As IEventAggregator)
        aggregator.GetEvent(Of UpdateMessagesEvent).Unsubscribe(AddressOf OnUpdateMessages)
    End Sub

    Private Sub RegisterEvents(ByVal aggregator As IEventAggregator)
        aggregator.GetEvent(Of UpdateMessagesEvent).Subscribe(AddressOf OnUpdateMessages)
    End Sub

    ''' <summary>
    ''' Builds the text on the calling thread and only the TextBlock assignment goes through the
    ''' Dispatcher, so the event may be raised off the UI thread. Each message gets a trailing CRLF;
    ''' an empty list clears the panel.
    ''' </summary>
    Private Sub OnUpdateMessages(args As UpdateMessagesEventArgs)
        ' Retrieve the messages
        Dim builder As StringBuilder = New StringBuilder

        ' See if there are any messages
        For Each message As String In FlarenetApplication.Instance.CurrentCase.ErrorMessageManager.TraceMessages()
            ' Add the message
            builder.Append(message)

            ' And terminate the line
            builder.Append(vbCrLf)
        Next

        ' Update the trace text in the UI thread
        Dispatcher.BeginInvoke(New Action(Of String)(AddressOf UpdateText), builder.ToString)
    End Sub


    Private Sub UpdateText(ByVal traceMessage As String)
        ' Update the trace messages
        traceTextBlock.Text = traceMessage
    End Sub
End Class
