' Stand-in for the CommonShell shell framework: the ribbon main window with its navigator bar, document tabs and panes.
Imports AspenTech.Visualisation.CommonShell.Infrastructure.Wpf
Imports AspenTech.Visualisation.CommonShell.Wpf

Namespace AspenTech.Visualisation.CommonShell

    ' The window's content: the ribbon on top; its own content (a status bar) is docked below the shell's workspace.
    Public Class CommonShellContentHost
        Inherits RibbonWindowContentHost

        Friend Sub SetWorkspace(workspace As UIElement)
            Dim status = TryCast(Content, UIElement)
            Content = Nothing
            Dim panel As New DockPanel()
            If status IsNot Nothing Then
                DockPanel.SetDock(status, Dock.Bottom)
                panel.Children.Add(status)
            End If
            panel.Children.Add(workspace)
            Content = panel
        End Sub
    End Class

    ' Shows the screens that ShowScreenEvent asks for; the screens of the active document lend their ribbon tabs.
    Public Class CommonShellWindow
        Inherits XamRibbonWindow
        Implements IShellMainWindow

        Private _eventAggregator As IEventAggregator
        Private _loaded As Boolean
        Private ReadOnly _lentTabs As New List(Of KeyValuePair(Of XamRibbon, RibbonTabItem))

        Public Sub New()
            NavigatorBar = New NavigatorBar()
            ScreenManager = New ScreenManager(Me)
            CommandBindings.Add(New CommandBinding(ApplicationCommands.Help, Sub() ExecuteShowHelp()))
            AddHandler Loaded, AddressOf OnLoadedOnce
        End Sub

        <Dependency()> Public Property EventAggregator As IEventAggregator
            Get
                Return _eventAggregator
            End Get
            Set(value As IEventAggregator)
                Dim old = _eventAggregator
                _eventAggregator = value
                OnEventAggregatorChanged(old, value)
            End Set
        End Property

        <Dependency()> Public Property Container As IUnityContainer
        Public Property Application As IShellApplication
        Public ReadOnly Property NavigatorBar As NavigatorBar
        Public ReadOnly Property ScreenManager As ScreenManager

        Public ReadOnly Property Ribbon As XamRibbon
            Get
                Return TryCast(Content, RibbonWindowContentHost)?.Ribbon
            End Get
        End Property

        Public ReadOnly Property ActiveScreen As ScreenContentControl
            Get
                Return ScreenManager.ActiveScreen
            End Get
        End Property

        Public ReadOnly Property ActiveDocumentScreen As ScreenContentControl
            Get
                Return ScreenManager.ActiveDocumentScreen
            End Get
        End Property

        Public Function FindScreen(predicate As Func(Of ScreenContentControl, Boolean)) As ScreenContentControl
            Return ScreenManager.Screens.FirstOrDefault(predicate)
        End Function

        Public Function SelectScreens(predicate As Func(Of ScreenContentControl, Boolean)) As IEnumerable(Of ScreenContentControl)
            Return ScreenManager.Screens.Where(predicate).ToList()
        End Function

        Public Sub CloseScreen(screen As ScreenContentControl)
            ScreenManager.CloseScreen(screen)
        End Sub

        Public Sub CloseScreens(predicate As Func(Of ScreenContentControl, Boolean))
            For Each screen In SelectScreens(predicate)
                CloseScreen(screen)
            Next
        End Sub

        Public Sub CloseAllScreens()
            CloseScreens(Function(s) True)
        End Sub

        ' F1 and the Help command land here.
        Public Overridable Sub ExecuteShowHelp()
        End Sub

        Protected Overridable Sub OnFirstLoad()
        End Sub

        Protected Overridable Sub OnEventAggregatorChanged(oldValue As IEventAggregator, newValue As IEventAggregator)
            If oldValue IsNot Nothing Then oldValue.GetEvent(Of ShowScreenEvent)().Unsubscribe(AddressOf OnShowScreen)
            If newValue IsNot Nothing Then newValue.GetEvent(Of ShowScreenEvent)().Subscribe(AddressOf OnShowScreen)
        End Sub

        Protected Overridable Sub OnActiveDocumentScreenChanged(oldScreen As ScreenContentControl, newScreen As ScreenContentControl)
            For Each lent In _lentTabs
                Ribbon.Tabs.Remove(lent.Value)
                lent.Key.Tabs.Add(lent.Value)
            Next
            _lentTabs.Clear()
            If newScreen Is Nothing OrElse Ribbon Is Nothing Then Return
            For Each contextual In newScreen.ContextualRibbons
                For Each ribbonTab In contextual.Tabs.ToList()
                    contextual.Tabs.Remove(ribbonTab)
                    Ribbon.Tabs.Add(ribbonTab)
                    _lentTabs.Add(New KeyValuePair(Of XamRibbon, RibbonTabItem)(contextual, ribbonTab))
                Next
            Next
        End Sub

        Friend Sub RaiseActiveDocumentScreenChanged(oldScreen As ScreenContentControl, newScreen As ScreenContentControl)
            OnActiveDocumentScreenChanged(oldScreen, newScreen)
        End Sub

        Protected Overrides Sub OnInitialized(e As EventArgs)
            Dim host = TryCast(Content, CommonShellContentHost)
            If host Is Nothing Then
                Dim old = Content
                Content = Nothing
                host = New CommonShellContentHost With {.Ribbon = New XamRibbon(), .Content = old}
                Content = host
            End If
            host.SetWorkspace(ScreenManager.Workspace)
            MyBase.OnInitialized(e)
        End Sub

        Private Sub OnLoadedOnce(sender As Object, e As RoutedEventArgs)
            If _loaded Then Return
            _loaded = True
            NavigatorBar.Fill(Container)
            OnFirstLoad()
        End Sub

        ' With several main windows only the active one opens the screen.
        Private Sub OnShowScreen(args As ShowScreenEventArgs)
            If Application IsNot Nothing AndAlso Application.ActiveWindow IsNot Me Then Return
            ScreenManager.ShowScreen(args.ScreenFactoryKey, args.PaneName, args.ScreenSubject, Nothing, args.InitialLocation, args.InitialSize, args.CreateNewTab)
        End Sub
    End Class

End Namespace

Namespace AspenTech.Visualisation.CommonShell.Wpf

    ' The views registered for the navigator region, one tab each.
    Public Class NavigatorBar
        Inherits TabControl

        Public Sub New()
            TabStripPlacement = Dock.Bottom
            DockPanel.SetDock(Me, Dock.Left)
        End Sub

        Friend Sub Fill(container As IUnityContainer)
            For Each viewType In container.Resolve(Of ICommonShellViewRegistry)().GetViewTypes(CommonShellRegions.NavigatorRegion)
                Dim view = container.Resolve(viewType)
                Dim tree = TryCast(view, TreeNavigatorView)
                Dim header As New StackPanel With {.Orientation = Orientation.Horizontal}
                header.Children.Add(New Image With {.Source = tree?.SmallImage, .Width = 16, .Margin = New Thickness(0, 0, 4, 0)})
                header.Children.Add(New TextBlock With {.Text = CStr(If(tree?.Header, viewType.Name))})
                Items.Add(New TabItem With {.Header = header, .Content = view})
            Next
            SelectedIndex = 0
        End Sub
    End Class

End Namespace
