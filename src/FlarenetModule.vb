' Registers the Flarenet application pieces with the composite shell when the module is loaded.
' The constructor only stores the Unity container, view registry and screen factory catalog it is
' given, and Initialize later uses all three. Initialize maps IShellApplication to
' FlarenetShellApplication, places InputAndResultsNavigatorView in the navigator region, and
' registers one factory per screen or panel. Each type-based registration takes its key from that
' type's shared FactoryKey, while the browser screen is registered through a delegate instead.
' Initialize depends on the constructor having run, so the three fields are set before it is
' called.
Imports AspenTech.Visualisation.CommonShell
Imports Microsoft.Practices.Composite.Modularity
Imports Microsoft.Practices.Unity
Imports FlarenetInfrastructure

Public Class FlarenetModule
    Implements IModule

#Region " Private Fields "

    ''' <summary>
    ''' Kept from the constructor so Initialize can register the shell application type; never
    ''' reassigned afterwards.
    ''' </summary>
    Private _container As IUnityContainer
    ''' <summary>
    ''' Receives the navigator view registration in Initialize.
    ''' </summary>
    Private _viewRegistry As ICommonShellViewRegistry
    ''' <summary>
    ''' Receives all the screen and panel factory registrations made in Initialize.
    ''' </summary>
    Private _screenFactoryCatalog As IScreenFactoryCatalog

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Module constructor
    ''' </summary>
    ''' <param name="container">Unity container dependency injection.</param>
    ''' <param name="viewRegistry">View registry service.</param>
    ''' <param name="screenFactoryCatalog">Screen factory catalog service.</param>
    ''' <remarks>The IUnityContainer and ICommonShellViewService instances can be resolved in the Module constructor ONLY if they are added to the dependency injector during bootstrapping in the Shell.</remarks>
    Public Sub New(ByVal container As IUnityContainer, ByVal viewRegistry As ICommonShellViewRegistry, ByVal screenFactoryCatalog As IScreenFactoryCatalog)
        ' Stores the injected services without using them; all registration is deferred to
        ' Initialize.
        _container = container
        _viewRegistry = viewRegistry
        _screenFactoryCatalog = screenFactoryCatalog
    End Sub

#End Region

#Region " IModule Members "

    ''' <summary>
    ''' Registration only: ContainerControlledLifetimeManager makes the container hand back one
    ''' shared FlarenetShellApplication for every IShellApplication resolve, and the view and
    ''' screens are recorded by type or delegate rather than created here.
    ''' </summary>
    Public Sub Initialize() Implements IModule.Initialize
        ' Insert all "registration" code for this module here.  Initialize() is called after module is loaded and again will the Composite environment is initialized.
        'Register the shell application
        _container.RegisterType(Of IShellApplication, FlarenetShellApplication)(New Microsoft.Practices.Unity.ContainerControlledLifetimeManager())
        _viewRegistry.RegisterViewWithRegion(CommonShellRegions.NavigatorRegion, GetType(InputAndResultsNavigatorView))

        'Register screens factories
        _screenFactoryCatalog.RegisterScreenFactory(PFDPalettePanel.FactoryKey, GetType(PFDPalettePanel))
        ' Like the PFD palette above, each panel and screen type is registered under the key
        ' returned by its own shared FactoryKey property.
        _screenFactoryCatalog.RegisterScreenFactory(ErrorListPanel.FactoryKey, GetType(ErrorListPanel))
        _screenFactoryCatalog.RegisterScreenFactory(TracePanel.FactoryKey, GetType(TracePanel))
        _screenFactoryCatalog.RegisterScreenFactory(PFDScreen.FactoryKey, GetType(PFDScreen))
        _screenFactoryCatalog.RegisterScreenFactory(NodesScreen.FactoryKey, GetType(NodesScreen))
        _screenFactoryCatalog.RegisterScreenFactory(ProfileScreen.FactoryKey, GetType(ProfileScreen))
        ' FlowMapScreen.FactoryKey returns FlarenetScreenFactoryKeys.FlowMapScreenKey, so that key
        ' maps to this type.
        _screenFactoryCatalog.RegisterScreenFactory(FlowMapScreen.FactoryKey, GetType(FlowMapScreen))
        _screenFactoryCatalog.RegisterScreenFactory(ComponentsScreen.FactoryKey, GetType(ComponentsScreen))
        _screenFactoryCatalog.RegisterScreenFactory(ScenariosScreen.FactoryKey, GetType(ScenariosScreen))
        _screenFactoryCatalog.RegisterScreenFactory(PipesScreen.FactoryKey, GetType(PipesScreen))
        _screenFactoryCatalog.RegisterScreenFactory(SourcesScreen.FactoryKey, GetType(SourcesScreen))
        _screenFactoryCatalog.RegisterScreenFactory(ComponentsDataBaseScreen.FactoryKey, GetType(ComponentsDataBaseScreen))
        _screenFactoryCatalog.RegisterScreenFactory(PipeScheduleDataBaseScreen.FactoryKey, GetType(PipeScheduleDataBaseScreen))
        _screenFactoryCatalog.RegisterScreenFactory(PipeFittingsDataBaseScreen.FactoryKey, GetType(PipeFittingsDataBaseScreen))
        _screenFactoryCatalog.RegisterScreenFactory(PressureFlowSummaryScreen.FactoryKey, GetType(PressureFlowSummaryScreen))
        _screenFactoryCatalog.RegisterScreenFactory(PhysicalPropertiesScreen.FactoryKey, GetType(PhysicalPropertiesScreen))
        _screenFactoryCatalog.RegisterScreenFactory(CompositionsScreen.FactoryKey, GetType(CompositionsScreen))
        _screenFactoryCatalog.RegisterScreenFactory(ScenarioSummaryScreen.FactoryKey, GetType(ScenarioSummaryScreen))
        _screenFactoryCatalog.RegisterScreenFactory(MessagesScreen.FactoryKey, GetType(MessagesScreen))
        _screenFactoryCatalog.RegisterScreenFactory(PipeDetailResultScreen.FactoryKey, GetType(PipeDetailResultScreen))
        _screenFactoryCatalog.RegisterScreenFactory(DynamicVariablesScreen.FactoryKey, GetType(DynamicVariablesScreen))
        _screenFactoryCatalog.RegisterScreenFactory(DataLoggerScreen.FactoryKey, GetType(DataLoggerScreen))
        _screenFactoryCatalog.RegisterScreenFactory(DataLoggerChildScreen.FactoryKey, GetType(DataLoggerChildScreen))
        _screenFactoryCatalog.RegisterScreenFactory(StripChartScreen.FactoryKey, GetType(StripChartScreen))
        _screenFactoryCatalog.RegisterScreenFactory(HistoricalScreen.FactoryKey, GetType(HistoricalScreen))
        _screenFactoryCatalog.RegisterScreenFactory(DynamicSourcesScreen.FactoryKey, GetType(DynamicSourcesScreen))
        _screenFactoryCatalog.RegisterScreenFactory(KODrumsScreen.FactoryKey, GetType(KODrumsScreen))
        _screenFactoryCatalog.RegisterScreenFactory(SourceSummaryScreen.FactoryKey, GetType(SourceSummaryScreen))
        ' The browser screen is the only one not registered by type: a DelegateScreenFactory binds
        ' FlarenetScreenFactoryKeys.BrowserScreenKey directly to the BrowserScreen.CreateScreen
        ' method.
        _screenFactoryCatalog.RegisterScreenFactory(New DelegateScreenFactory(FlarenetScreenFactoryKeys.BrowserScreenKey, AddressOf BrowserScreen.CreateScreen))
    End Sub

#End Region

End Class
