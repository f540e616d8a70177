' Stand-in for the CommonShell shell framework: screens, their subjects and state, the show-screen event, the screen factory catalog and the view registry.
Imports Microsoft.Practices.Composite.Presentation.Events

Namespace AspenTech.Visualisation.CommonShell

    Public Enum ScreenLocation
        [Default]
        DockToLeft
        DockToRight
        DockToBottom
    End Enum

    ' What a screen shows; subjects are matched with Equals.
    Public Class ScreenSubject
        Public Sub New()
        End Sub

        Public Sub New(groupKey As String)
            Me.GroupKey = groupKey
        End Sub

        Public Property GroupKey As String
    End Class

    Public Class ScreenState
        Public Property Zoom As Double = 1.0
    End Class

    Public Class ShowScreenOptions
        Public Property PaneName As String
    End Class

    Public Class ShowScreenEventArgs
        Public Property ScreenFactoryKey As String
        Public Property ScreenSubject As ScreenSubject
        Public Property PaneName As String
        Public Property InitialLocation As ScreenLocation
        Public Property CreateNewTab As Boolean
        Public Property InitialSize As Size
    End Class

    Public Class ShowScreenEvent
        Inherits CompositePresentationEvent(Of ShowScreenEventArgs)
    End Class

    Public Interface IClipboardCommands
        Sub Cut()
        Sub Copy()
        Sub Paste()
    End Interface

    ' A screen shown by the shell window as a document tab or in a pane.
    Public Class ScreenContentControl
        Inherits HeaderedContentControl

        Public Shared ReadOnly ZoomProperty As DependencyProperty = DependencyProperty.Register("Zoom", GetType(Double),
            GetType(ScreenContentControl), New FrameworkPropertyMetadata(1.0, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
            Sub(d, e) DirectCast(d, ScreenContentControl).OnZoomChanged(CDbl(e.OldValue), CDbl(e.NewValue))))

        Public Event Closing As EventHandler(Of CancelEventArgs)

        Public Sub New()
            Template = New ControlTemplate(GetType(ScreenContentControl)) With {.VisualTree = New FrameworkElementFactory(GetType(ContentPresenter))}
        End Sub

        Public Property Zoom As Double
            Get
                Return CDbl(GetValue(ZoomProperty))
            End Get
            Set(value As Double)
                SetValue(ZoomProperty, value)
            End Set
        End Property

        Public Property ZoomToFitCommand As ICommand
        <Dependency()> Public Property UnityContainer As IUnityContainer
        Public Property ScreenFactoryKey As String
        Public Property ScreenSubject As ScreenSubject
        Public Property PaneName As String
        Public ReadOnly Property ContextualRibbons As New Collection(Of XamRibbon)
        Friend Location As ScreenLocation

        Public Overridable Sub InitializeScreen(container As IUnityContainer, screenSubject As ScreenSubject, screenState As ScreenState)
            UnityContainer = container
            Me.ScreenSubject = screenSubject
            If screenState IsNot Nothing Then Zoom = screenState.Zoom
        End Sub

        ' Runs a named command of the screen; the base screen knows none.
        Public Overridable Sub RunCommand(commandName As String, parameter As Object)
        End Sub

        Protected Overridable Sub OnZoomChanged(oldValue As Double, newValue As Double)
        End Sub

        Protected Overridable Sub OnClosed(e As EventArgs)
        End Sub

        Friend Function CanClose() As Boolean
            Dim e As New CancelEventArgs()
            RaiseEvent Closing(Me, e)
            Return Not e.Cancel
        End Function

        Friend Sub RaiseClosed()
            OnClosed(EventArgs.Empty)
        End Sub
    End Class

    Public Class DelegateScreenFactory
        Public Sub New(screenFactoryKey As String, createScreen As Func(Of ScreenContentControl))
            Me.ScreenFactoryKey = screenFactoryKey
            Me.CreateScreen = createScreen
        End Sub

        Public ReadOnly Property ScreenFactoryKey As String
        Public ReadOnly Property CreateScreen As Func(Of ScreenContentControl)
    End Class

    Public Interface IScreenFactoryCatalog
        Sub RegisterScreenFactory(screenFactoryKey As String, screenType As Type)
        Sub RegisterScreenFactory(factory As DelegateScreenFactory)
        Function CreateScreen(screenFactoryKey As String) As ScreenContentControl
    End Interface

    Public NotInheritable Class CommonShellRegions
        Private Sub New()
        End Sub

        Public Const NavigatorRegion As String = "NavigatorRegion"
    End Class

    Public Interface ICommonShellViewRegistry
        Sub RegisterViewWithRegion(regionName As String, viewType As Type)
        Function GetViewTypes(regionName As String) As IEnumerable(Of Type)
    End Interface

End Namespace

Namespace AspenTech.Visualisation.CommonShell.Infrastructure

    ' A registered screen type is resolved through the container, so its Dependency properties are set.
    Public Class ScreenFactoryCatalog
        Implements IScreenFactoryCatalog

        Private ReadOnly _container As IUnityContainer
        Private ReadOnly _factories As New Dictionary(Of String, DelegateScreenFactory)

        Public Sub New(container As IUnityContainer)
            _container = container
        End Sub

        Public Sub RegisterScreenFactory(screenFactoryKey As String, screenType As Type) Implements IScreenFactoryCatalog.RegisterScreenFactory
            RegisterScreenFactory(New DelegateScreenFactory(screenFactoryKey, Function() DirectCast(_container.Resolve(screenType), ScreenContentControl)))
        End Sub

        Public Sub RegisterScreenFactory(factory As DelegateScreenFactory) Implements IScreenFactoryCatalog.RegisterScreenFactory
            _factories(factory.ScreenFactoryKey) = factory
        End Sub

        Public Function CreateScreen(screenFactoryKey As String) As ScreenContentControl Implements IScreenFactoryCatalog.CreateScreen
            Return _factories(screenFactoryKey).CreateScreen.Invoke()
        End Function
    End Class

    Public Class CommonShellViewRegistry
        Implements ICommonShellViewRegistry

        Private ReadOnly _views As New List(Of KeyValuePair(Of String, Type))

        Public Sub RegisterViewWithRegion(regionName As String, viewType As Type) Implements ICommonShellViewRegistry.RegisterViewWithRegion
            _views.Add(New KeyValuePair(Of String, Type)(regionName, viewType))
        End Sub

        Public Function GetViewTypes(regionName As String) As IEnumerable(Of Type) Implements ICommonShellViewRegistry.GetViewTypes
            Return _views.Where(Function(v) v.Key = regionName).Select(Function(v) v.Value)
        End Function
    End Class

End Namespace
