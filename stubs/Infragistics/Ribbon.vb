' Stand-in for the Infragistics WPF control suite: the ribbon, its window, tabs, groups, menus and quick access toolbar.
<Assembly: XmlnsDefinition("http://infragistics.com/Ribbon", "Infragistics.Windows.Ribbon")>

Namespace Infragistics.Windows.Ribbon

    ''' <summary>
    ''' In this stub this is a plain window with the standard frame. The library's ribbon window
    ''' draws its own frame and places the ribbon's application menu and quick access toolbar in the
    ''' title bar.
    ''' </summary>
    Public Class XamRibbonWindow
        Inherits Window
    End Class

    ''' Shows its ribbon above its content.
    Public Class RibbonWindowContentHost
        Inherits ContentControl
        Private Shared ReadOnly HostTemplate As ControlTemplate = MakeTemplate("<DockPanel><ContentPresenter DockPanel.Dock='Top' " &
            "Content='{Binding Ribbon" & OfTemplated & "'/><ContentPresenter Content='{Binding Content" & OfTemplated & "'/></DockPanel>")
        Public Shared ReadOnly RibbonProperty As DependencyProperty = DependencyProperty.Register("Ribbon", GetType(XamRibbon),
            GetType(RibbonWindowContentHost), New PropertyMetadata(Sub(d, e)
                                                                      Dim host = CType(d, RibbonWindowContentHost)
                                                                      host.RemoveLogicalChild(e.OldValue)
                                                                      host.AddLogicalChild(e.NewValue)
                                                                  End Sub))

        Public Sub New()
            Template = HostTemplate
        End Sub

        Public Property Ribbon As XamRibbon
            Get
                Return CType(GetValue(RibbonProperty), XamRibbon)
            End Get
            Set(value As XamRibbon)
                SetValue(RibbonProperty, value)
            End Set
        End Property

        Protected Overrides ReadOnly Property LogicalChildren As IEnumerator
            Get
                Return {Content, Ribbon}.Where(Function(c) c IsNot Nothing).GetEnumerator()
            End Get
        End Property
    End Class

    ''' The ribbon: its own tabs and the tabs of its contextual groups, with the application menu and
    ''' quick access toolbar above them.
    <ContentProperty("Tabs")>
    Public Class XamRibbon
        Inherits TabControl
        Private Shared ReadOnly RibbonTemplate As ControlTemplate = MakeTemplate("<DockPanel><StackPanel DockPanel.Dock='Top' Orientation='Horizontal'>" &
            "<ContentPresenter Content='{Binding ApplicationMenu" & OfTemplated & "'/><ContentPresenter Content='{Binding QuickAccessToolbar" & OfTemplated & "'/>" &
            "</StackPanel><TabPanel DockPanel.Dock='Top' IsItemsHost='True'/><Border BorderBrush='Gray' BorderThickness='1'>" &
            "<ContentPresenter Content='{Binding SelectedContent" & OfTemplated & "'/></Border></DockPanel>")
        Public Shared ReadOnly ApplicationMenuProperty As DependencyProperty =
            DependencyProperty.Register("ApplicationMenu", GetType(ApplicationMenu), GetType(XamRibbon))
        Public Shared ReadOnly QuickAccessToolbarProperty As DependencyProperty =
            DependencyProperty.Register("QuickAccessToolbar", GetType(QuickAccessToolbar), GetType(XamRibbon),
                New PropertyMetadata(Sub(d, e) If e.NewValue IsNot Nothing Then CType(e.NewValue, QuickAccessToolbar).Owner = CType(d, XamRibbon)))

        Public ReadOnly Property Tabs As New ObservableCollection(Of RibbonTabItem)
        Public ReadOnly Property ContextualTabGroups As New ObservableCollection(Of ContextualTabGroup)

        Public Sub New()
            Template = RibbonTemplate
            QuickAccessToolbar = New QuickAccessToolbar()
            AddHandler Tabs.CollectionChanged, AddressOf SyncTabs
            AddHandler ContextualTabGroups.CollectionChanged,
                Sub(s, e)
                    For Each group As ContextualTabGroup In If(e.NewItems, New ArrayList())
                        AddHandler group.Tabs.CollectionChanged, AddressOf SyncTabs
                    Next
                    SyncTabs(s, e)
                End Sub
        End Sub

        Public Property ApplicationMenu As ApplicationMenu
            Get
                Return CType(GetValue(ApplicationMenuProperty), ApplicationMenu)
            End Get
            Set(value As ApplicationMenu)
                SetValue(ApplicationMenuProperty, value)
            End Set
        End Property

        Public Property QuickAccessToolbar As QuickAccessToolbar
            Get
                Return CType(GetValue(QuickAccessToolbarProperty), QuickAccessToolbar)
            End Get
            Set(value As QuickAccessToolbar)
                SetValue(QuickAccessToolbarProperty, value)
            End Set
        End Property

        Public Property SelectedTab As RibbonTabItem
            Get
                Return TryCast(SelectedItem, RibbonTabItem)
            End Get
            Set(value As RibbonTabItem)
                SelectedItem = value
            End Set
        End Property

        ''' The shown tabs, own tabs first, then contextual ones.
        Public ReadOnly Property TabsInView As ReadOnlyCollection(Of RibbonTabItem)
            Get
                Return Items.OfType(Of RibbonTabItem)().Where(Function(t) t.Visibility = Visibility.Visible).ToList().AsReadOnly()
            End Get
        End Property

        Private Sub SyncTabs(sender As Object, e As EventArgs)
            Dim all = Tabs.Concat(ContextualTabGroups.SelectMany(Function(g) g.Tabs)).ToList()
            Dim selected = SelectedTab
            Items.Clear()
            all.ForEach(Sub(t) Items.Add(t))
            SelectedItem = If(all.Contains(selected), selected, all.FirstOrDefault(Function(t) t.Visibility = Visibility.Visible))
        End Sub

        ''' The tool in this ribbon or its application menu whose Id (or else Name) is id.
        Friend Function FindTool(id As String) As FrameworkElement
            Return New FrameworkElement() {Me, ApplicationMenu}.Select(Function(root) Find(root, id)).FirstOrDefault(Function(t) t IsNot Nothing)
        End Function

        Private Shared Function Find(node As DependencyObject, id As String) As FrameworkElement
            Dim element = TryCast(node, FrameworkElement)
            If element Is Nothing Then Return Nothing
            If Equals(element.GetType().GetProperty("Id")?.GetValue(element), id) OrElse element.Name = id Then Return element
            Return LogicalTreeHelper.GetChildren(element).OfType(Of DependencyObject)().
                Select(Function(c) Find(c, id)).FirstOrDefault(Function(t) t IsNot Nothing)
        End Function
    End Class

    <ContentProperty("Tabs")>
    Public Class ContextualTabGroup
        Public Property Key As String
        Public Property Caption As String
        Public ReadOnly Property Tabs As New ObservableCollection(Of RibbonTabItem)
    End Class

    ''' A ribbon tab: its groups side by side.
    <ContentProperty("RibbonGroups")>
    Public Class RibbonTabItem
        Inherits TabItem
        Private ReadOnly _panel As New StackPanel With {.Orientation = Orientation.Horizontal}

        Public ReadOnly Property RibbonGroups As New ObservableCollection(Of RibbonGroup)
        ''' <summary>
        ''' The key tip is only stored and never shown here. The library's ribbon shows key tips
        ''' over tabs and tools when Alt is pressed.
        ''' </summary>
        Public Property KeyTip As String

        Public Sub New()
            Content = _panel
            AddHandler RibbonGroups.CollectionChanged,
                Sub()
                    _panel.Children.Clear()
                    For Each group In RibbonGroups
                        _panel.Children.Add(group)
                    Next
                End Sub
        End Sub
    End Class

    ''' A group of tools in a row with its caption below; an editor tool shows its caption above it.
    Public Class RibbonGroup
        Inherits HeaderedItemsControl
        Private Shared ReadOnly GroupTemplate As ControlTemplate = MakeTemplate("<Border BorderBrush='LightGray' BorderThickness='0,0,1,0' Padding='3'>" &
            "<DockPanel><ContentPresenter DockPanel.Dock='Bottom' HorizontalAlignment='Center' Content='{Binding Header" & OfTemplated & "'/>" &
            "<ItemsPresenter/></DockPanel></Border>")
        Private Shared ReadOnly CaptionedTemplate As ControlTemplate = MakeTemplate("<StackPanel Margin='2'><ContentPresenter " &
            "Content='{Binding Header" & OfTemplated & "'/><ContentPresenter Content='{Binding Content" & OfTemplated & "'/></StackPanel>")

        ''' <summary>
        ''' Tools here always sit in one row at full size. In the library, a ribbon group shrinks
        ''' its tools to smaller layouts, and finally collapses to a single drop-down button, when
        ''' the ribbon runs short of width.
        ''' </summary>
        Public Sub New()
            Template = GroupTemplate
            ItemsPanel = RowPanel()
        End Sub

        Public Property Caption As String
            Get
                Return TryCast(Header, String)
            End Get
            Set(value As String)
                Header = value
            End Set
        End Property

        Protected Overrides Function IsItemItsOwnContainerOverride(item As Object) As Boolean
            Return Not TypeOf item Is ICaptioned AndAlso MyBase.IsItemItsOwnContainerOverride(item)
        End Function

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New HeaderedContentControl With {.Template = CaptionedTemplate}
        End Function

        Protected Overrides Sub PrepareContainerForItemOverride(element As DependencyObject, item As Object)
            MyBase.PrepareContainerForItemOverride(element, item)
            Dim captioned = TryCast(item, ICaptioned)
            If captioned IsNot Nothing Then
                Dim container = CType(element, HeaderedContentControl)
                container.Header = captioned.Caption
                container.Content = item
            End If
        End Sub
    End Class

    ''' The quick access toolbar: a row of tools, usually placeholders for ribbon tools.
    Public Class QuickAccessToolbar
        Inherits ItemsControl
        Friend Owner As XamRibbon

        Public Sub New()
            ItemsPanel = RowPanel()
        End Sub
    End Class

    ''' Stands in the quick access toolbar for the ribbon tool whose Id is TargetId; a click clicks that tool when it is enabled.
    Public Class QatPlaceholderTool
        Inherits Button

        Public Sub New()
            AddHandler Loaded, Sub() Content = If(PropValue(Target, "Caption"), TargetId)
        End Sub

        Public Sub New(targetId As String)
            Me.New()
            Me.TargetId = targetId
        End Sub

        Public Property TargetId As String

        Public ReadOnly Property Target As FrameworkElement
            Get
                Return TryCast(LogicalTreeHelper.GetParent(Me), QuickAccessToolbar)?.Owner?.FindTool(TargetId)
            End Get
        End Property

        Protected Overrides Sub OnClick()
            MyBase.OnClick()
            Dim tool = TryCast(Target, ButtonBase)
            If tool IsNot Nothing AndAlso tool.IsEnabled Then PerformClick(tool)
        End Sub
    End Class

    ''' A drop-down button whose items show in a popup; a click on an item closes it.
    Public Class MenuToolBase
        Inherits HeaderedItemsControl
        Private Shared ReadOnly MenuTemplate As ControlTemplate = MakeTemplate(MenuXaml(""))

        Friend Shared Function MenuXaml(besideItems As String) As String
            Return "<Grid><ToggleButton x:Name='PART_Toggle' Content='{Binding Header" & OfTemplated & "'/><Popup StaysOpen='False' " &
                "IsOpen='{Binding IsChecked, ElementName=PART_Toggle}' PlacementTarget='{Binding ElementName=PART_Toggle}'>" &
                "<Border Background='White' BorderBrush='Gray' BorderThickness='1' Padding='2'><DockPanel>" & besideItems &
                "<ItemsPresenter/></DockPanel></Border></Popup></Grid>"
        End Function

        Public Sub New()
            Template = MenuTemplate
            [AddHandler](ButtonBase.ClickEvent, New RoutedEventHandler(AddressOf CloseOnClick))
            [AddHandler](MenuItem.ClickEvent, New RoutedEventHandler(AddressOf CloseOnClick))
        End Sub

        Public Property Id As String
        ''' <summary>
        ''' As with tabs, the key tip is only stored. This stub has no key-tip navigation, unlike
        ''' the library's ribbon.
        ''' </summary>
        Public Property KeyTip As String

        Public Property Caption As String
            Get
                Return TryCast(Header, String)
            End Get
            Set(value As String)
                Header = value
            End Set
        End Property

        Private Sub CloseOnClick(sender As Object, e As RoutedEventArgs)
            Dim toggle = TryCast(GetTemplateChild("PART_Toggle"), ToggleButton)
            If toggle IsNot Nothing AndAlso e.OriginalSource IsNot toggle Then toggle.IsChecked = False
        End Sub
    End Class

    Public Class MenuTool
        Inherits MenuToolBase
    End Class

    ''' The application menu: its items, with the recent items beside them.
    Public Class ApplicationMenu
        Inherits MenuToolBase
        Private Shared ReadOnly AppMenuTemplate As ControlTemplate = MakeTemplate(MenuXaml("<ItemsControl DockPanel.Dock='Right' MinWidth='150' " &
            "ItemsSource='{Binding RecentItems" & OfTemplated & "'/>"))

        Public ReadOnly Property RecentItems As New ObservableCollection(Of Object)

        Public Sub New()
            Template = AppMenuTemplate
        End Sub
    End Class

    Public Class ToolMenuItem
        Inherits MenuItem
    End Class

    Public Class ToolVerticalWrapPanel
        Inherits WrapPanel

        Public Sub New()
            Orientation = Orientation.Vertical
        End Sub
    End Class

    Public Class XamRibbonScreenTip
        Inherits ToolTip
    End Class

    Public Class GalleryItem
        Public Property Key As String
    End Class

End Namespace

Namespace Infragistics.Windows.Ribbon.Events

    Public Class GalleryItemEventArgs
        Inherits RoutedEventArgs
        Public Property Item As GalleryItem
    End Class

End Namespace
