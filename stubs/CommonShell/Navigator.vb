' Stand-in for the CommonShell shell framework: the tree navigator view, its view model and its nodes.
Imports System.Runtime.CompilerServices

Namespace AspenTech.Visualisation.CommonShell

    Public Class NavigatorTreeNodeCollection
        Inherits ObservableCollection(Of NavigatorTreeNode)
    End Class

    Public Class NavigatorTreeNode
        Implements INotifyPropertyChanged

        Private _isExpanded, _isSelected As Boolean
        Private _isEnabled As Boolean = True, _isVisible As Boolean = True

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public ReadOnly Property Children As New NavigatorTreeNodeCollection

        Public Property IsExpanded As Boolean
            Get
                Return _isExpanded
            End Get
            Set(value As Boolean)
                SetField(_isExpanded, value)
            End Set
        End Property

        Public Property IsSelected As Boolean
            Get
                Return _isSelected
            End Get
            Set(value As Boolean)
                SetField(_isSelected, value)
            End Set
        End Property

        Public Property IsEnabled As Boolean
            Get
                Return _isEnabled
            End Get
            Set(value As Boolean)
                SetField(_isEnabled, value)
            End Set
        End Property

        Public Property IsVisible As Boolean
            Get
                Return _isVisible
            End Get
            Set(value As Boolean)
                SetField(_isVisible, value)
            End Set
        End Property

        Protected Sub SetField(Of T)(ByRef field As T, value As T, <CallerMemberName> Optional name As String = Nothing)
            If Equals(field, value) Then Return
            field = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        End Sub
    End Class

    ' A node that opens a screen: a click publishes ShowScreenEvent for its key and subject.
    Public Class SimpleNavigatorTreeNode
        Inherits NavigatorTreeNode

        Private _text As String
        Private _image As ImageSource

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                SetField(_text, value)
            End Set
        End Property

        Public Property Image As ImageSource
            Get
                Return _image
            End Get
            Set(value As ImageSource)
                SetField(_image, value)
            End Set
        End Property

        Public Property EventAggregator As IEventAggregator
        Public Property ScreenFactoryKey As String
        Public Property ScreenSubject As ScreenSubject

        Friend Sub ExecuteShowScreen()
            If Not String.IsNullOrEmpty(ScreenFactoryKey) Then InternalExecuteShowScreen(New ShowScreenOptions())
        End Sub

        Protected Overridable Sub InternalExecuteShowScreen(options As ShowScreenOptions)
            EventAggregator.GetEvent(Of ShowScreenEvent)().Publish(New ShowScreenEventArgs With {
                .ScreenFactoryKey = ScreenFactoryKey, .ScreenSubject = ScreenSubject, .PaneName = options?.PaneName})
        End Sub
    End Class

    Public Class SimpleTreeNavigatorViewModel
        Public ReadOnly Property Children As New NavigatorTreeNodeCollection
    End Class

    ' A navigator group showing the view model's nodes as a tree.
    Public Class TreeNavigatorView
        Inherits ContentControl

        Private ReadOnly _tree As New TreeView()
        Private _viewModel As SimpleTreeNavigatorViewModel

        Public Sub New()
            Dim row As New FrameworkElementFactory(GetType(StackPanel))
            row.SetValue(StackPanel.OrientationProperty, Orientation.Horizontal)
            row.AddHandler(UIElement.MouseLeftButtonUpEvent, New MouseButtonEventHandler(
                Sub(sender, e) TryCast(DirectCast(sender, FrameworkElement).DataContext, SimpleNavigatorTreeNode)?.ExecuteShowScreen()), True)
            Dim icon As New FrameworkElementFactory(GetType(Image))
            icon.SetBinding(Image.SourceProperty, New Binding("Image"))
            icon.SetValue(Image.WidthProperty, 16.0)
            icon.SetValue(Image.MarginProperty, New Thickness(0, 0, 4, 0))
            Dim text As New FrameworkElementFactory(GetType(TextBlock))
            text.SetBinding(TextBlock.TextProperty, New Binding("Text"))
            row.AppendChild(icon)
            row.AppendChild(text)
            _tree.ItemTemplate = New HierarchicalDataTemplate() With {.ItemsSource = New Binding("Children"), .VisualTree = row}
            Dim itemStyle As New Style(GetType(TreeViewItem))
            itemStyle.Setters.Add(New Setter(TreeViewItem.IsExpandedProperty, New Binding("IsExpanded") With {.Mode = BindingMode.TwoWay}))
            itemStyle.Setters.Add(New Setter(TreeViewItem.IsSelectedProperty, New Binding("IsSelected") With {.Mode = BindingMode.TwoWay}))
            itemStyle.Setters.Add(New Setter(IsEnabledProperty, New Binding("IsEnabled")))
            itemStyle.Setters.Add(New Setter(VisibilityProperty, New Binding("IsVisible") With {.Converter = New BooleanToVisibilityConverter()}))
            _tree.ItemContainerStyle = itemStyle
            Content = _tree
        End Sub

        Public Property Header As Object
        Public Property Key As String
        Public Property IsFavoritesAllowed As Boolean
        Public Property SmallImage As ImageSource
        Public Property LargeImage As ImageSource

        Public Property ViewModel As SimpleTreeNavigatorViewModel
            Get
                Return _viewModel
            End Get
            Set(value As SimpleTreeNavigatorViewModel)
                _viewModel = value
                DataContext = value
                _tree.ItemsSource = value?.Children
            End Set
        End Property
    End Class

End Namespace
