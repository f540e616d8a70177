' Stand-in for the CommonShell shell framework: the shell application, its preferences and its bootstrapper.
Imports Microsoft.Practices.Composite.UnityExtensions
Imports AspenTech.Visualisation.CommonShell.Infrastructure

Namespace AspenTech.Visualisation.CommonShell

    Public Enum ShellNavigationMode
        Tabs
        PseudoTabs
    End Enum

    Public NotInheritable Class CommonShellPreferences
        Private Sub New()
        End Sub

        Public Shared Property MultipleMainWindowsEnabled As Boolean = True
        Public Shared Property NavigationMode As ShellNavigationMode = ShellNavigationMode.Tabs
    End Class

    Public Interface IShellMainWindow
    End Interface

    Public Interface IShellApplication
        ReadOnly Property MainWindows As IList(Of IShellMainWindow)
        ReadOnly Property ActiveWindow As IShellMainWindow
        Sub Run()
    End Interface

    ' Opens the main window of ShellMainWindowType, created through the container.
    Public MustInherit Class CommonShellApplication
        Implements IShellApplication

        Private ReadOnly _mainWindows As New List(Of IShellMainWindow)

        Protected Sub New(container As IUnityContainer)
            Me.Container = container
        End Sub

        Protected ReadOnly Property Container As IUnityContainer

        Protected MustOverride ReadOnly Property ShellMainWindowType As Type

        Public ReadOnly Property MainWindows As IList(Of IShellMainWindow) Implements IShellApplication.MainWindows
            Get
                Return _mainWindows
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As IShellMainWindow Implements IShellApplication.ActiveWindow
            Get
                Dim active = _mainWindows.OfType(Of Window)().FirstOrDefault(Function(w) w.IsActive)
                Return If(TryCast(active, IShellMainWindow), _mainWindows.FirstOrDefault())
            End Get
        End Property

        Public Sub Run() Implements IShellApplication.Run
            If _mainWindows.Count > 0 AndAlso Not CommonShellPreferences.MultipleMainWindowsEnabled Then Return
            Dim window = DirectCast(Container.Resolve(ShellMainWindowType), CommonShellWindow)
            window.Application = Me
            Container.RegisterInstance(Of IShellMainWindow)(window)
            Container.RegisterInstance(ShellMainWindowType, window)
            _mainWindows.Add(window)
            AddHandler window.Closed, Sub() _mainWindows.Remove(window)
            window.Show()
        End Sub

        ' The open screens of the active window (factory key, pane, location, zoom, subject) as one XML string.
        Public Function SaveShellSettings() As String
            Return DirectCast(ActiveWindow, CommonShellWindow).ScreenManager.SaveScreens()
        End Function

        ' Closes the screens of the active window and opens the ones that SaveShellSettings wrote.
        Public Sub RestoreShellSettings(settings As String)
            DirectCast(ActiveWindow, CommonShellWindow).ScreenManager.RestoreScreens(settings)
        End Sub
    End Class

    ' Registers the shell services, loads the modules, then starts the shell application that a module registered.
    Public Class CommonShellBootstrapper
        Inherits UnityBootstrapper

        Protected Overrides Sub ConfigureContainer()
            MyBase.ConfigureContainer()
            Container.RegisterType(Of ICommonShellViewRegistry, CommonShellViewRegistry)(New ContainerControlledLifetimeManager())
            Container.RegisterType(Of IScreenFactoryCatalog, ScreenFactoryCatalog)(New ContainerControlledLifetimeManager())
        End Sub

        Protected Overrides Function CreateShell() As Object
            Return Nothing
        End Function

        Protected Overrides Sub InitializeModules()
            MyBase.InitializeModules()
            Container.Resolve(Of IShellApplication)().Run()
        End Sub
    End Class

End Namespace
