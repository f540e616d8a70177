' Shows one data logger's child form and turns the form's events into shell screen requests.
' InitializeScreen does all the setup: it takes the logger from the screen subject, grabs the
' first main shell window, builds the form and wires four form events to handlers here. The
' strip-chart and historical handlers publish ShowScreen requests through that window's
' aggregator, using pane names built from logger names. OnRefreshScreen uses the same names to
' find those screens, close them and open them again.
Imports Microsoft.Practices.Composite
Imports Microsoft.Practices.Unity
Imports AspenTech.Visualisation.CommonShell
Imports FlarenetInfrastructure.FlarenetScreenSubject
Imports FlarenetFramework
Imports WpfDialogs

Public Class DataLoggerChildScreen
    Inherits ScreenContentControl

    Public Shared ReadOnly Property FactoryKey() As String
        Get
            Return FlarenetInfrastructure.FlarenetScreenFactoryKeys.DataLoggerChildScreenKey
        End Get
    End Property

    ''' <summary>
    ''' Both fields are set only in InitializeScreen, and every handler below depends on them.
    ''' </summary>
    Dim myData As DataLoggerObject
    Dim window As CommonShellWindow

    ''' <summary>
    ''' Stays Nothing until InitializeScreen runs, because the form is built from the logger's name.
    ''' </summary>
    Private _Form As DataLoggerChild = Nothing


    Public Sub New()
        MyBase.New()

        InitializeComponent()
    End Sub

    Public Overloads Overrides Sub InitializeScreen(ByVal container As IUnityContainer, ByVal screenSubject As ScreenSubject, ByVal screenState As ScreenState)

        MyBase.InitializeScreen(container, screenSubject, screenState)
        ' Takes index 0 of MainWindows. When there are several main windows, every request from
        ' this screen goes through the first one's aggregator and screen manager.
        window = _
          CType( _
         MyBase.UnityContainer.Resolve(Of AspenTech.Visualisation.CommonShell.IShellApplication)().MainWindows(0), CommonShellWindow)
        ' The cast fails unless the subject is a FlarenetScreenSubject. MyDataLogger must also be
        ' set, because its Name is read next.
        myData = CType(screenSubject, FlarenetInfrastructure.FlarenetScreenSubject).MyDataLogger
        Header = myData.Name

        _Form = New DataLoggerChild(myData.Name)
        _Form.MainWindow = window
        Content = _Form
        ShellHelpers.BindScaleTransformToZoom(Me)

        AddHandler _Form.ButtonDeleteClick, AddressOf OnButtonDeleteClick
        AddHandler _Form.ShowStripChartScreen, AddressOf OnShowStripChartScreen
        AddHandler _Form.ShowHistoricalScreen, AddressOf OnShowHistoricalScreen
        AddHandler _Form.RefreshScreen, AddressOf OnRefreshScreen
    End Sub

    Public ReadOnly Property Form() As WpfDialogs.DataLoggerChild
        Get
            Return _Form
        End Get
    End Property

    ''' <summary>
    ''' Publishes a request for the data logger screen in the input-and-results group. Nothing is
    ''' removed here.
    ''' </summary>
    Private Sub OnButtonDeleteClick()

        Dim args As New ShowScreenEventArgs()
        args.ScreenFactoryKey = FlarenetInfrastructure.FlarenetScreenFactoryKeys.DataLoggerScreenKey
        args.ScreenSubject = New FlarenetInfrastructure.FlarenetScreenSubject(FlarenetInfrastructure.FlarenetNavigationGroupKeys.InputAndResultsGroup)
        window.EventAggregator.GetEvent(Of ShowScreenEvent)().Publish(args)

    End Sub

    Public Sub OnShowStripChartScreen()
        Dim args As New ShowScreenEventArgs()
        args.ScreenFactoryKey = FlarenetInfrastructure.FlarenetScreenFactoryKeys.StripChartScreenKey


        ' The pane name is the prefix plus the logger name with its spaces removed and then
        ' trimmed, so a logger named "Flow Log 2" gives "StripChartFlowLog2". OnRefreshScreen must
        ' build the same string to find this pane.
        args.PaneName = "StripChart" & myData.Name.Replace(" ", "").Trim
        args.InitialLocation = AspenTech.Visualisation.CommonShell.ScreenLocation.DockToLeft
        args.CreateNewTab = True
        args.InitialSize = New System.Windows.Size(300, 300)
        Dim subject As New FlarenetInfrastructure.FlarenetScreenSubject
        subject.MyDataLogger = myData
        args.ScreenSubject = subject
        window.EventAggregator.GetEvent(Of ShowScreenEvent)().Publish(args)

    End Sub
    Public Sub OnShowHistoricalScreen(ByVal logger As DataLoggerObject)

        Dim args As New ShowScreenEventArgs()
        args.ScreenFactoryKey = FlarenetInfrastructure.FlarenetScreenFactoryKeys.HistoricalScreenKey
        args.CreateNewTab = True
        args.InitialLocation = AspenTech.Visualisation.CommonShell.ScreenLocation.DockToLeft
        args.PaneName = "Historical" & logger.Name.Replace(" ", "").Trim
        args.InitialSize = New System.Windows.Size(300, 300)
        Dim subject As New FlarenetInfrastructure.FlarenetScreenSubject
        ' Unlike the strip chart request, this subject also carries the logger's name as PipeName.
        subject.PipeName = logger.Name
        subject.MyDataLogger = logger
        args.ScreenSubject = subject
        window.EventAggregator.GetEvent(Of ShowScreenEvent)().Publish(args)

    End Sub
    Public Sub OnRefreshScreen(ByVal logger As DataLoggerObject)
        ' find screen
        Dim historicalScreen As ScreenContentControl = window.ScreenManager.FindScreenByPaneName("Historical" & logger.Name.Replace(" ", "").Trim, False)
        Dim stripChartScreen As ScreenContentControl = window.ScreenManager.FindScreenByPaneName("StripChart" & myData.Name.Replace(" ", "").Trim, False)

        If Not historicalScreen Is Nothing Then
            ' Closing the screen and then publishing a fresh request rebuilds it with a new
            ' subject instead of reusing the old one. A screen that is not open stays closed.
            window.CloseScreen(historicalScreen)
            Dim args As New ShowScreenEventArgs()
            args.ScreenFactoryKey = FlarenetInfrastructure.FlarenetScreenFactoryKeys.HistoricalScreenKey
            args.CreateNewTab = True
            args.PaneName = "Historical" & logger.Name.Replace(" ", "").Trim
            args.InitialLocation = AspenTech.Visualisation.CommonShell.ScreenLocation.DockToLeft
            args.InitialSize = New System.Windows.Size(300, 300)
            Dim subject As New FlarenetInfrastructure.FlarenetScreenSubject
            subject.MyDataLogger = logger

            args.ScreenSubject = subject
            window.EventAggregator.GetEvent(Of ShowScreenEvent)().Publish(args)

        End If
        If Not stripChartScreen Is Nothing Then
            window.CloseScreen(stripChartScreen)
            Dim args As New ShowScreenEventArgs()
            args.ScreenFactoryKey = FlarenetInfrastructure.FlarenetScreenFactoryKeys.StripChartScreenKey
            args.InitialLocation = AspenTech.Visualisation.CommonShell.ScreenLocation.DockToLeft
            args.CreateNewTab = True
            args.PaneName = "StripChart" & myData.Name.Replace(" ", "").Trim
            args.InitialSize = New System.Windows.Size(300, 300)
            Dim subject As New FlarenetInfrastructure.FlarenetScreenSubject
            subject.MyDataLogger = myData
            args.ScreenSubject = subject
            window.EventAggregator.GetEvent(Of ShowScreenEvent)().Publish(args)

        End If

    End Sub

    Protected Overrides Sub OnClosed(ByVal eventArgs As System.EventArgs)
        MyBase.OnClosed(eventArgs)

    End Sub

    Public Sub OnButtonTestClick()
        ' Calls the solver directly instead of publishing anything from this screen.
        FlarenetApplication.Instance.GetSolver().UpdateDynamicData()

    End Sub


End Class
