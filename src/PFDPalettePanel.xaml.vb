' Shows a palette of flowsheet element buttons, each carrying a PFD.DragItem in its Tag that names
' the framework type and palette image to drag. Pressing the left mouse button on any of them
' publishes PFDPaletteButtonMouseDownEvent with that item through the injected event aggregator.
' Apart from the aggregator, the panel keeps no state, and all further handling is left to the
' subscribers of that event.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports FlarenetInfrastructure
Imports Microsoft.Practices.Composite.Events
Imports Microsoft.Practices.Composite.Presentation.Events
Imports Microsoft.Practices.Unity
Imports System.Windows.Input
Imports AspenTech.Visualisation.CommonShell


''' <summary>
''' Interaction logic for PFDPalettePanel
''' </summary>
Partial Public Class PFDPalettePanel : Inherits ScreenContentControl

#Region "Fields"
  ''' <summary>
  ''' Set by injection through EventAggregator; the mouse-down handler publishes through it, so it
  ''' must be assigned before any palette button is pressed.
  ''' </summary>
  Private _eventAggregator As IEventAggregator

#End Region

#Region "Constructors"
  ''' <summary>
  ''' Handlers are added with handledEventsToo set to True because a WPF Button marks its own left
  ''' mouse down as handled, so a normal subscription would never be called.
  ''' </summary>
  Public Sub New()
    InitializeComponent()
    '' Subscribe to mouse down on palette Buttons
    FloatPipe0.AddHandler(UIElement.MouseLeftButtonDownEvent, New MouseButtonEventHandler(AddressOf OnButtonToolbox_MouseDown), True)
    FloatReliefValve.AddHandler(UIElement.MouseLeftButtonDownEvent, New MouseButtonEventHandler(AddressOf OnButtonToolbox_MouseDown), True)
    FloatConnector.AddHandler(UIElement.MouseLeftButtonDownEvent, New MouseButtonEventHandler(AddressOf OnButtonToolbox_MouseDown), True)
    FloatControlValve.AddHandler(UIElement.MouseLeftButtonDownEvent, New MouseButtonEventHandler(AddressOf OnButtonToolbox_MouseDown), True)
    FloatTee.AddHandler(UIElement.MouseLeftButtonDownEvent, New MouseButtonEventHandler(AddressOf OnButtonToolbox_MouseDown), True)
    FloatOrificePlate.AddHandler(UIElement.MouseLeftButtonDownEvent, New MouseButtonEventHandler(AddressOf OnButtonToolbox_MouseDown), True)
    FloatFlowBleed.AddHandler(UIElement.MouseLeftButtonDownEvent, New MouseButtonEventHandler(AddressOf OnButtonToolbox_MouseDown), True)
    FloatHorizontalSeparator.AddHandler(UIElement.MouseLeftButtonDownEvent, New MouseButtonEventHandler(AddressOf OnButtonToolbox_MouseDown), True)
    FloatVerticalSeparator.AddHandler(UIElement.MouseLeftButtonDownEvent, New MouseButtonEventHandler(AddressOf OnButtonToolbox_MouseDown), True)
    FloatFlareTip.AddHandler(UIElement.MouseLeftButtonDownEvent, New MouseButtonEventHandler(AddressOf OnButtonToolbox_MouseDown), True)

    ''Set up the drag Item tags = drag type, images 0 & 1
    FloatPipe0.Tag = New PFD.DragItem(GetType(FlarenetFramework.Pipe), FnetResources.ResourcePFDImages.Pipe0, 0)
    ' Each Tag pairs the element type to create with its first palette image and the value 0. The
    ' mouse-down handler reads the Tag back, so a new palette button needs both a handler above
    ' and a Tag here.
    FloatFlareTip.Tag = New PFD.DragItem(GetType(FlarenetFramework.FlareTip), FnetResources.ResourcePFDImages.FlareTip0, 0)
    FloatReliefValve.Tag = New PFD.DragItem(GetType(FlarenetFramework.ReliefValve), FnetResources.ResourcePFDImages.ReliefValve0, 0)
    FloatConnector.Tag = New PFD.DragItem(GetType(FlarenetFramework.Connector), FnetResources.ResourcePFDImages.Connector0, 0)
    FloatControlValve.Tag = New PFD.DragItem(GetType(FlarenetFramework.ControlValve), FnetResources.ResourcePFDImages.ControlValve0, 0)
    FloatTee.Tag = New PFD.DragItem(GetType(FlarenetFramework.Tee), FnetResources.ResourcePFDImages.Tee0, 0)
    FloatVerticalSeparator.Tag = New PFD.DragItem(GetType(FlarenetFramework.VerticalSeparator), FnetResources.ResourcePFDImages.VerticalSeparator0, 0)
    FloatHorizontalSeparator.Tag = New PFD.DragItem(GetType(FlarenetFramework.HorizontalSeparator), FnetResources.ResourcePFDImages.HorizontalSeparator0, 0)
    FloatOrificePlate.Tag = New PFD.DragItem(GetType(FlarenetFramework.OrificePlate), FnetResources.ResourcePFDImages.OrificePlate0, 0)
    FloatFlowBleed.Tag = New PFD.DragItem(GetType(FlarenetFramework.FlowBleed), FnetResources.ResourcePFDImages.FlowBleed0, 0)
  End Sub
#End Region

#Region "Properties"

  ''' <summary>
  ''' Key to be used to identify this element in XAML and to get screen object from DEF/BootstrapperADS module factory
  ''' </summary>
  Public Shared ReadOnly Property FactoryKey() As String
    Get
      Return FlarenetScreenFactoryKeys.PalettePanelKey
    End Get
  End Property

  <Dependency()> _
  Public Property EventAggregator() As IEventAggregator
    Get
      Return _eventAggregator
    End Get

    Set(value As IEventAggregator)
      ' Changing the aggregator moves the subscriptions: the old instance is unregistered before
      ' the field changes and the new one registered after, so each instance gets matching calls.
      ' Assigning the same instance again does nothing.
      If _eventAggregator IsNot value Then
        If _eventAggregator IsNot Nothing Then
          UnregisterEvents(_eventAggregator)
        End If

        _eventAggregator = value

        If _eventAggregator IsNot Nothing Then
          RegisterEvents(_eventAggregator)
        End If
      End If
    End Set
  End Property

#End Region

#Region "Eventing"

  Private Sub UnregisterEvents(aggregator As IEventAggregator)
  End Sub

  Private Sub RegisterEvents(aggregator As IEventAggregator)
  End Sub

#End Region

  ''' <summary>
  ''' Shared by every palette button; sender is the pressed Button, and its Tag supplies the drag
  ''' item.
  ''' </summary>
  Private Sub OnButtonToolbox_MouseDown(ByVal sender As Object, ByVal e As EventArgs)

    ''raise the event that the DragItem is selected (object type and image)
    Dim args = New PFDPaletteButtonMouseDownEventArgs(
    )
    ' Dropping onto the main window is switched off before the event is published.
    Application.Current.MainWindow.AllowDrop = False

    args.DragItem = DirectCast(sender, Button).Tag
    ' Subscribers receive the pressed button's DragItem; this handler starts no drag operation
    ' itself.
    EventAggregator.GetEvent(Of PFDPaletteButtonMouseDownEvent)().Publish(args)

  End Sub

End Class
