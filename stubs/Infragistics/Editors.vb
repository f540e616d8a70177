' Stand-in for the Infragistics WPF control suite: value editors and the colour picker.
Imports System.Globalization
<Assembly: XmlnsDefinition("http://infragistics.com/Editors", "Infragistics.Windows.Editors")>
<Assembly: XmlnsDefinition("http://schemas.infragistics.com/xaml", "Infragistics.Controls.Editors")>

Namespace Infragistics.Windows.Editors

    ''' A text box editing a Value: typed text becomes a value of ValueType (or of the current value's type).
    Public Class ValueEditor
        Inherits Control
        Private Shared ReadOnly BoxTemplate As ControlTemplate =
            MakeTemplate("<TextBox MinWidth='50' Text='{Binding Text, UpdateSourceTrigger=PropertyChanged" & OfTemplated & "'/>")
        Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Object), GetType(ValueEditor),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, Sub(d, e) CType(d, ValueEditor).OnValueChanged(e)))
        Public Shared ReadOnly TextProperty As DependencyProperty = DependencyProperty.Register("Text", GetType(String), GetType(ValueEditor),
            New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, Sub(d, e) CType(d, ValueEditor).OnTextChanged(e)))
        Private _syncing As Boolean
        Private _original As Object
        Private _valid As Boolean = True

        Public Event ValueChanged As RoutedPropertyChangedEventHandler(Of Object)
        Public Event TextChanged As RoutedPropertyChangedEventHandler(Of String)

        Public Sub New()
            Template = BoxTemplate
        End Sub

        Public Property ValueType As Type

        Public Property Value As Object
            Get
                Return GetValue(ValueProperty)
            End Get
            Set(value As Object)
                SetValue(ValueProperty, value)
            End Set
        End Property

        Public Property Text As String
            Get
                Return CStr(GetValue(TextProperty))
            End Get
            Set(value As String)
                SetValue(TextProperty, value)
            End Set
        End Property

        ''' The value when editing began.
        Public ReadOnly Property OriginalValue As Object
            Get
                Return _original
            End Get
        End Property

        ''' Whether the text converts to a value.
        Public ReadOnly Property IsValueValid As Boolean
            Get
                Return _valid
            End Get
        End Property

        Private Sub OnValueChanged(e As DependencyPropertyChangedEventArgs)
            If Not IsKeyboardFocusWithin Then _original = e.NewValue
            _valid = True
            If Not _syncing Then Sync(Sub() Text = Convert.ToString(e.NewValue, CultureInfo.CurrentCulture))
            RaiseEvent ValueChanged(Me, New RoutedPropertyChangedEventArgs(Of Object)(e.OldValue, e.NewValue))
        End Sub

        Private Sub OnTextChanged(e As DependencyPropertyChangedEventArgs)
            If Not _syncing Then
                Dim text = CStr(e.NewValue)
                Try
                    Dim converted = If(String.IsNullOrEmpty(text), Nothing,
                        Convert.ChangeType(text, If(ValueType, If(Value?.GetType(), GetType(String))), CultureInfo.CurrentCulture))
                    Sync(Sub() Value = converted)
                Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                    _valid = False
                End Try
            End If
            RaiseEvent TextChanged(Me, New RoutedPropertyChangedEventArgs(Of String)(CStr(e.OldValue), CStr(e.NewValue)))
        End Sub

        Private Sub Sync(change As Action)
            _syncing = True
            Try
                change()
            Finally
                _syncing = False
            End Try
        End Sub

        Protected Overrides Sub OnIsKeyboardFocusWithinChanged(e As DependencyPropertyChangedEventArgs)
            MyBase.OnIsKeyboardFocusWithinChanged(e)
            If IsKeyboardFocusWithin Then _original = Value
        End Sub
    End Class

    ''' <summary>
    ''' Here this is a plain text box that takes any typed text and converts it to Double when that
    ''' succeeds. In the library, the numeric editor derives from the masked editor, which only lets
    ''' digits, signs and separators be typed.
    ''' </summary>
    Public Class XamNumericEditor
        Inherits ValueEditor

        Public Sub New()
            ValueType = GetType(Double)
        End Sub
    End Class

End Namespace

Namespace Infragistics.Controls.Editors

    ''' A drop-down of colour swatches: the named colours and any colour set from code.
    Public Class XamColorPicker
        Inherits ComboBox
        Private Shared ReadOnly Swatch As DataTemplate = CType(XamlReader.Parse("<DataTemplate xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation'>" &
            "<Border Width='40' Height='14' BorderBrush='Gray' BorderThickness='1'><Border.Background><SolidColorBrush Color='{Binding}'/>" &
            "</Border.Background></Border></DataTemplate>"), DataTemplate)
        Public Shared ReadOnly SelectedColorProperty As DependencyProperty = DependencyProperty.Register("SelectedColor", GetType(Nullable(Of Color)),
            GetType(XamColorPicker), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                                                   Sub(d, e) CType(d, XamColorPicker).OnSelectedColorChanged(e)))
        Private ReadOnly _colors As New ObservableCollection(Of Color)(
            GetType(Colors).GetProperties().Select(Function(p) CType(p.GetValue(Nothing), Color)).Distinct())

        Public Event SelectedColorChanged As EventHandler(Of SelectedColorChangedEventArgs)

        Public Sub New()
            ItemsSource = _colors
            ItemTemplate = Swatch
        End Sub

        Public Property SelectedColor As Color?
            Get
                Return CType(GetValue(SelectedColorProperty), Color?)
            End Get
            Set(value As Color?)
                SetValue(SelectedColorProperty, value)
            End Set
        End Property

        Private Sub OnSelectedColorChanged(e As DependencyPropertyChangedEventArgs)
            Dim color = CType(e.NewValue, Color?)
            If color.HasValue AndAlso Not _colors.Contains(color.Value) Then _colors.Add(color.Value)
            SelectedItem = If(color.HasValue, CObj(color.Value), Nothing)
            RaiseEvent SelectedColorChanged(Me, New SelectedColorChangedEventArgs With {.OldColor = CType(e.OldValue, Color?), .NewColor = color})
        End Sub

        Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
            MyBase.OnSelectionChanged(e)
            If SelectedItem IsNot Nothing Then SelectedColor = CType(SelectedItem, Color)
        End Sub
    End Class

    Public Class SelectedColorChangedEventArgs
        Inherits EventArgs
        Public Property OldColor As Color?
        Public Property NewColor As Color?
    End Class

End Namespace
