' Stand-in for the Prism 2 composite application library (Microsoft.Practices.Composite): modules.
Imports System.Reflection
Imports Microsoft.Practices.Unity

Namespace Microsoft.Practices.Composite.Modularity

    Public Interface IModule
        Sub Initialize()
    End Interface

    Public Class ModuleInfo
        Public Sub New(moduleName As String, moduleType As String, ParamArray dependsOn As String())
            Me.ModuleName = moduleName
            Me.ModuleType = moduleType
            Me.DependsOn = New List(Of String)(dependsOn)
        End Sub

        Public Property ModuleName As String
        Public Property ModuleType As String
        Public Property DependsOn As List(Of String)
    End Class

    Public Interface IModuleCatalog
        ReadOnly Property Modules As IEnumerable(Of ModuleInfo)
        Sub Initialize()
    End Interface

    ''' <summary>The modules to load, in the order they were added; loaded once by Initialize.</summary>
    Public Class ModuleCatalog
        Implements IModuleCatalog

        Private ReadOnly _modules As New List(Of ModuleInfo)
        Private _isLoaded As Boolean

        Public ReadOnly Property Modules As IEnumerable(Of ModuleInfo) Implements IModuleCatalog.Modules
            Get
                Return _modules
            End Get
        End Property

        Public Sub Initialize() Implements IModuleCatalog.Initialize
            If Not _isLoaded Then
                _isLoaded = True
                InnerLoad()
            End If
        End Sub

        Protected Overridable Sub InnerLoad()
        End Sub

        Public Function AddModule(moduleInfo As ModuleInfo) As ModuleCatalog
            ' This stub throws InvalidOperationException for a duplicate name as soon as the
            ' module is added. Prism's ModuleCatalog accepts the add and reports duplicate names
            ' with a DuplicateModuleException when the catalog is validated.
            If _modules.Exists(Function(m) m.ModuleName = moduleInfo.ModuleName) Then
                Throw New InvalidOperationException("Duplicate module: " & moduleInfo.ModuleName)
            End If
            _modules.Add(moduleInfo)
            Return Me
        End Function

        Public Function AddModule(moduleName As String, moduleType As String, ParamArray dependsOn As String()) As ModuleCatalog
            Return AddModule(New ModuleInfo(moduleName, moduleType, dependsOn))
        End Function

        ''' <summary>Adds every concrete IModule type of the assembly, named by its full type name.</summary>
        Public Function AddModulesFromAssembly(assembly As Assembly) As ModuleCatalog
            For Each moduleType In assembly.GetTypes()
                If GetType(IModule).IsAssignableFrom(moduleType) AndAlso moduleType.IsClass AndAlso Not moduleType.IsAbstract Then
                    AddModule(moduleType.FullName, moduleType.AssemblyQualifiedName)
                End If
            Next
            Return Me
        End Function
    End Class

    Public Interface IModuleManager
        Sub Run()
    End Interface

    ''' <summary>Creates each module of the catalog through the container, dependencies first, and initializes it.</summary>
    Public Class ModuleManager
        Implements IModuleManager

        Private ReadOnly _container As IUnityContainer
        Private ReadOnly _catalog As IModuleCatalog

        Public Sub New(container As IUnityContainer, catalog As IModuleCatalog)
            _container = container
            _catalog = catalog
        End Sub

        Public Sub Run() Implements IModuleManager.Run
            _catalog.Initialize()
            Dim done As New HashSet(Of String)
            For Each info In _catalog.Modules
                Load(info, done)
            Next
        End Sub

        Private Sub Load(info As ModuleInfo, done As HashSet(Of String))
            ' A module is marked done before its dependencies are loaded, so a cycle of
            ' dependencies loads here without any error. Prism's catalog rejects such a cycle with
            ' a CyclicDependencyFoundException.
            If Not done.Add(info.ModuleName) Then Return
            For Each dependency In info.DependsOn
                Load(_catalog.Modules.First(Function(m) m.ModuleName = dependency), done)
            Next
            Dim moduleType As Type = Type.GetType(info.ModuleType, True)
            DirectCast(_container.Resolve(moduleType), IModule).Initialize()
        End Sub
    End Class

End Namespace
