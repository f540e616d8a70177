' Stand-in for the Prism 2 composite application library (Microsoft.Practices.Composite): the Unity bootstrapper.
Imports Microsoft.Practices.Composite.Events
Imports Microsoft.Practices.Composite.Logging
Imports Microsoft.Practices.Composite.Modularity
Imports Microsoft.Practices.Unity

Namespace Microsoft.Practices.Composite.UnityExtensions

    ''' <summary>Creates the container, registers the composite services, creates the shell and loads the modules.</summary>
    Public MustInherit Class UnityBootstrapper

        ''' <summary>
        ''' This stub's default logger drops every message. Prism 2's UnityBootstrapper defaults to
        ''' a TraceLogger, which writes entries to System.Diagnostics.Trace.
        ''' </summary>
        Private ReadOnly _loggerFacade As ILoggerFacade = New EmptyLogger()

        Protected Property Container As IUnityContainer

        Protected Overridable ReadOnly Property LoggerFacade As ILoggerFacade
            Get
                Return _loggerFacade
            End Get
        End Property

        Public Sub Run()
            Container = CreateContainer()
            ConfigureContainer()
            CreateShell()
            InitializeModules()
        End Sub

        Protected Overridable Function CreateContainer() As IUnityContainer
            Return New UnityContainer()
        End Function

        Protected Overridable Sub ConfigureContainer()
            Container.RegisterInstance(Of ILoggerFacade)(LoggerFacade)
            Container.RegisterInstance(Of IModuleCatalog)(GetModuleCatalog())
            Container.RegisterType(Of IEventAggregator, EventAggregator)(New ContainerControlledLifetimeManager())
            Container.RegisterType(Of IModuleManager, ModuleManager)(New ContainerControlledLifetimeManager())
        End Sub

        Protected Overridable Function GetModuleCatalog() As IModuleCatalog
            Return New ModuleCatalog()
        End Function

        Protected MustOverride Function CreateShell() As Object

        Protected Overridable Sub InitializeModules()
            Container.Resolve(Of IModuleManager)().Run()
        End Sub
    End Class

End Namespace
