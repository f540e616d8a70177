' Stand-in for the CommonShell shell framework: the shell application, its preferences and its bootstrapper.
Imports System.Windows
Imports Microsoft.Practices.Composite.UnityExtensions
Imports Microsoft.Practices.Unity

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

    ''' <summary>A main window of the shell.</summary>
    Public Interface IShellMainWindow
    End Interface

    Public Interface IShellApplication
        ReadOnly Property MainWindows As IList(Of IShellMainWindow)
        ReadOnly Property ActiveWindow As IShellMainWindow
        Sub Run()
    End Interface

    ''' <summary>Opens the main window of ShellMainWindowType, created through the container.</summary>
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
            Dim window = DirectCast(Container.Resolve(ShellMainWindowType), IShellMainWindow)
            Container.RegisterInstance(Of IShellMainWindow)(window)
            _mainWindows.Add(window)
            AddHandler DirectCast(window, Window).Closed, Sub() _mainWindows.Remove(window)
            DirectCast(window, Window).Show()
        End Sub
    End Class

    ''' <summary>
    ''' Runs the composite bootstrapper, then, once the modules have registered the shell application, starts it.
    ''' </summary>
    Public Class CommonShellBootstrapper
        Inherits UnityBootstrapper

        Protected Overrides Function CreateShell() As Object
            ' The shell application is registered by a module, so it is started after the modules load.
            Return Nothing
        End Function

        Protected Overrides Sub InitializeModules()
            MyBase.InitializeModules()
            Container.Resolve(Of IShellApplication)().Run()
        End Sub
    End Class

End Namespace
