' Hosts a Historical form for one data logger as a shell screen and keeps it in step with dynamic
' data events. InitializeScreen has to run first: it reads the logger from the screen subject,
' sets the header and creates the form, which Form returns. Update events queue a refresh on the
' dispatcher at the preference priority. Delete events clear the form's data on the raising
' thread. Both act only while the screen is presented.
Imports AspenTech.Visualisation.CommonShell
Imports FlarenetFramework
Imports FlarenetInfrastructure
Imports Microsoft.Practices.Composite.Events
Imports Microsoft.Practices.Unity
Imports WpfDialogs

Public Class HistoricalScreen
   Inherits ScreenContentControl

   Private myData As DataLoggerObject
   Private window As CommonShellWindow
   Public Shared ReadOnly Property FactoryKey As String
      Get
         Return FlarenetScreenFactoryKeys.HistoricalScreenKey
      End Get
   End Property

   Private _Form As Historical = Nothing

   Public Sub New()
      MyBase.New()

      ' This call is required by the Windows Form Designer.
      InitializeComponent()

      ' Add any initialization after the InitializeComponent() call.

   End Sub

   Public Overrides Sub InitializeScreen(
      container As Microsoft.Practices.Unity.IUnityContainer,
      screenSubject As ScreenSubject,
      screenState As AspenTech.Visualisation.CommonShell.ScreenState)

      MyBase.InitializeScreen(container, screenSubject, screenState)

      ' The first main window of the shell is handed to the Historical form along with the logger.
      window = Me.UnityContainer.Resolve(Of IShellApplication).MainWindows(0)
      ' The subject must be a FlarenetScreenSubject; any other type makes DirectCast throw.
      myData = DirectCast(screenSubject, FlarenetScreenSubject).MyDataLogger
      Me.Header = "Historical Data - " & myData.Name
      _Form = New Historical(myData.Name, window, myData)
      Me.Content = _Form


   End Sub

   Public ReadOnly Property Form() As Historical
      Get
         Return _Form
      End Get
   End Property

   Private _eventAggregator As IEventAggregator

   ''' <summary>
   ''' Swapping aggregators moves both subscriptions from the old one to the new one; reassigning
   ''' the same instance leaves them untouched.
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
   Private Sub UnregisterEvents(ByVal aggregator As IEventAggregator)
      aggregator.GetEvent(Of UpdateDynamicDataEvent).Unsubscribe(AddressOf OnUpdateDynamicDataEvent)
      aggregator.GetEvent(Of DeleteDynamicDataEvent).Unsubscribe(AddressOf DeleteDynamicData)

   End Sub

   Private Sub RegisterEvents(ByVal aggregator As IEventAggregator)
      aggregator.GetEvent(Of UpdateDynamicDataEvent).Subscribe(AddressOf OnUpdateDynamicDataEvent)
      aggregator.GetEvent(Of DeleteDynamicDataEvent).Subscribe(AddressOf DeleteDynamicData)

   End Sub

   Public Sub OnUpdateDynamicDataEvent(args As UpdateDynamicDataEventArgs)
      ' RefreshData runs later on this control's dispatcher, at the priority taken from the
      ' application preferences.
      Dispatcher.BeginInvoke(New Action(AddressOf RefreshData), FlarenetApplication.Instance.GetPreferences.Priority)
   End Sub

   Private Sub RefreshData()
      ' A screen that is not presented skips the refresh.
      If ScreenContentControlExtension.GetIsPresented(Me) Then
         Me.Form.RefreshData()
      End If

   End Sub


   Private Sub DeleteDynamicData(args As EventArgs)
      If ScreenContentControlExtension.GetIsPresented(Me) Then
         Me.Form.DeleteData()
      End If

   End Sub

End Class
