' Shows the open case's error, warning and note messages in a filterable grid, with one toggle per
' kind whose caption carries its count. Whenever the injected event aggregator publishes an update
' event, and once when the panel initializes, OnUpdateMessages gathers the current case's messages
' and counts them by kind. It then queues RefreshUI on the panel's dispatcher to write the
' captions and the grid source. Clicking a toggle rebuilds the grid's record filter from the
' states of all three toggles.
Imports System.Windows
Imports FlarenetFramework
Imports FlarenetFramework.FlarenetApplication
Imports FlarenetInfrastructure
Imports FnetResources.Resources
Imports Infragistics.Windows.Ribbon
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.Controls
Imports Microsoft.Practices.Composite.Events
Imports Microsoft.Practices.Unity


Public Class ErrorListPanel

   Private _eventAggregator As IEventAggregator

   Public Shared ReadOnly Property FactoryKey As String
      Get
         Return FlarenetScreenFactoryKeys.ErrorListPanelKey
      End Get
   End Property

   Protected Overrides Sub OnInitialized(e As EventArgs)
      MyBase.OnInitialized(e)
      ' Fills the captions and grid on first load without waiting for an event; any exception from
      ' this first fill is caught and ignored, so initialization still completes.
      Try
         Dim args As UpdateMessagesEventArgs = New UpdateMessagesEventArgs

         OnUpdateMessages(args)
      Catch ex As Exception
      End Try

   End Sub

   ''' <summary>
   ''' Unity injects this property when it builds the panel. Assigning a different aggregator
   ''' unsubscribes the handler from the old one before subscribing it to the new one. Assigning the
   ''' same instance does nothing, so the handler is never subscribed twice.
   ''' </summary>
   <Dependency>
   Public Property EventAggregator As IEventAggregator
      Get
         Return Me._eventAggregator
      End Get
      Set(value As IEventAggregator)
         If Me._eventAggregator IsNot value Then
            Dim eventAggregator As IEventAggregator = Me._eventAggregator
            If eventAggregator IsNot Nothing Then
               UnregisterEvents(eventAggregator)
            End If
            Me._eventAggregator = value
            eventAggregator = Me._eventAggregator
            If eventAggregator IsNot Nothing Then
               RegisterEvents(eventAggregator)
            End If
         End If
      End Set
   End Property


   ''' <summary>
   ''' Unregisters the events.
   ''' </summary>
   Private Sub UnregisterEvents(aggregator As IEventAggregator)
      aggregator.GetEvent(Of UpdateMessagesEvent).Unsubscribe(AddressOf OnUpdateMessages)
   End Sub

   ''' <summary>
   ''' Registers the events.
   ''' </summary>
   Private Sub RegisterEvents(aggregator As IEventAggregator)
      aggregator.GetEvent(Of UpdateMessagesEvent).Subscribe(AddressOf OnUpdateMessages)
   End Sub


   Private Sub OnUpdateMessages(args As UpdateMessagesEventArgs)

      Dim iError As Integer = 0
      Dim iWarning As Integer = 0
      Dim iMessage As Integer = 0

      Dim errorMessageList As List(Of ErrorMessage) = New List(Of ErrorMessage)
      ' With no case open there is nothing to count, and the counts show 0.
      If Instance IsNot Nothing AndAlso Instance.CurrentCase IsNot Nothing AndAlso Instance.CurrentCase.ErrorMessageManager IsNot Nothing Then
         ' Every compatibility message counts as a warning whatever its ErrorType, and these
         ' messages come before the case's other messages in the grid.
         For Each msg As ErrorMessage In Instance.CurrentCase.ErrorMessageManager.CompatibilityErrorMessages
            errorMessageList.Add(msg)
            iWarning += 1
         Next

         For Each msg As ErrorMessage In Instance.CurrentCase.ErrorMessageManager.ErrorMessages
            ' A message whose type is none of the three listed is still added to the grid but
            ' raises no count. For example, two compatibility messages plus one MsgError and one
            ' MsgWarning give 1 error, 3 warnings and 0 notes.
            Select Case msg.ErrorType
               Case en_ErrorType.MsgError
                  iError += 1
               Case en_ErrorType.MsgNote
                  iMessage += 1
               Case en_ErrorType.MsgWarning
                  iWarning += 1
            End Select
            errorMessageList.Add(msg)
         Next
      End If

      ' The counts are computed on the thread that raised the event; the captions and grid source
      ' are set later, on the panel's dispatcher thread.
      Dispatcher.BeginInvoke(New Action(Of Integer, Integer, Integer, List(Of ErrorMessage))(AddressOf RefreshUI), iError, iWarning, iMessage, errorMessageList)
   End Sub

   Private Sub errorListToggle_Click(sender As Object, e As RoutedEventArgs)
      Dim toggle As ToggleButtonTool = e.OriginalSource

      'Change Filter action on every click
      Dim fieldLayout = errorXamDataGrid.DefaultFieldLayout

      Dim recordFilters As Infragistics.Windows.DataPresenter.RecordFilterCollection = fieldLayout.RecordFilters
      ' Clearing first means the filter always reflects only the current toggle states, never a
      ' filter left from an earlier click.
      recordFilters.Clear()

      Dim recordFilter As RecordFilter = New RecordFilter(fieldLayout.Fields("ErrorType"))
      ' Conditions are joined with Or, so checking errors and warnings keeps rows whose ErrorType
      ' equals either enum name, for example "MsgError" or "MsgWarning".
      recordFilter.Conditions.LogicalOperator = LogicalOperator.Or
      If errorListToggle.IsChecked Then
         recordFilter.Conditions.Add(New ComparisonCondition(ComparisonOperator.Equals, en_ErrorType.MsgError.ToString))
      End If
      If warningListToggle.IsChecked Then
         recordFilter.Conditions.Add(New ComparisonCondition(ComparisonOperator.Equals, en_ErrorType.MsgWarning.ToString))
      End If
      If messageListToggle.IsChecked Then
         recordFilter.Conditions.Add(New ComparisonCondition(ComparisonOperator.Equals, en_ErrorType.MsgNote.ToString))
      End If
      ' With every toggle off, one default condition is added in place of the per-kind conditions.
      If Not errorListToggle.IsChecked AndAlso Not warningListToggle.IsChecked AndAlso Not messageListToggle.IsChecked Then
         recordFilter.Conditions.Add(New ComparisonCondition())
      End If

      recordFilters.Add(recordFilter)


   End Sub

   Private Sub RefreshUI(iError As Integer, iWarning As Integer, iMessage As Integer, list As List(Of ErrorMessage))
      ' Each caption is the count followed by a resource string, so a count of 3 gives "3" &
      ' Warnings.
      Me.errorListToggle.Content = iError.ToString & Errors
      Me.warningListToggle.Content = iWarning.ToString & Warnings
      Me.messageListToggle.Content = iMessage.ToString & Notes

      ' With no case open, the captions still update, to zero, but the grid keeps whatever data
      ' source it had.
      If Instance IsNot Nothing AndAlso Instance.CurrentCase IsNot Nothing AndAlso Instance.CurrentCase.ErrorMessageManager IsNot Nothing Then
         Me.errorXamDataGrid.DataSource = list
      End If


   End Sub
End Class
