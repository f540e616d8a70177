' Stand-in for the Infragistics WPF control suite: the ribbon tools.
Imports Infragistics.Windows.Editors

Namespace Infragistics.Windows.Ribbon

    ''' A tool whose caption its ribbon group shows above it.
    Friend Interface ICaptioned
        Property Caption As String
    End Interface

    Public Class ButtonTool
        Inherits Button
        Private _caption As String
        Private _image As ImageSource

        ''' A click leaves the keyboard focus where it was, so commands reach the focused screen.
        Public Sub New()
            Focusable = False
        End Sub

        Public Property Id As String
        Public Property KeyTip As String

        Public Property Caption As String
            Get
                Return _caption
            End Get
            Set(value As String)
                _caption = value
                ShowCaption(Me, value, _image)
            End Set
        End Property

        Public Property LargeImage As ImageSource
            Get
                Return _image
            End Get
            Set(value As ImageSource)
                _image = value
                ShowCaption(Me, _caption, value)
            End Set
        End Property
    End Class

    Public Class ToggleButtonTool
        Inherits ToggleButton
        Private _caption As String
        Private _image As ImageSource

        Public Property Id As String
        Public Property KeyTip As String

        Public Property Caption As String
            Get
                Return _caption
            End Get
            Set(value As String)
                _caption = value
                ShowCaption(Me, value, _image)
            End Set
        End Property

        Public Property LargeImage As ImageSource
            Get
                Return _image
            End Get
            Set(value As ImageSource)
                _image = value
                ShowCaption(Me, _caption, value)
            End Set
        End Property
    End Class

    Public Class RadioButtonTool
        Inherits RadioButton
        Public Property Id As String

        Public Property Caption As String
            Get
                Return TryCast(Content, String)
            End Get
            Set(value As String)
                Content = value
            End Set
        End Property
    End Class

    Public Class CheckBoxTool
        Inherits CheckBox
        Public Property Id As String

        Public Property Caption As String
            Get
                Return TryCast(Content, String)
            End Get
            Set(value As String)
                Content = value
            End Set
        End Property
    End Class

    Public Class LabelTool
        Inherits Label
    End Class

    ''' A combo box whose Value is the selected item's ValuePath property (or the item itself).
    Public Class ComboEditorTool
        Inherits ComboBox
        Implements ICaptioned
        Private _value As Object

        Public Event SelectedItemChanged As RoutedPropertyChangedEventHandler(Of Object)
        Public Event ValueChanged As RoutedPropertyChangedEventHandler(Of Object)

        Public Sub New()
            IsEditable = True
        End Sub

        Public Property Id As String
        Public Property Caption As String Implements ICaptioned.Caption

        Public Property ValuePath As String
            Get
                Return SelectedValuePath
            End Get
            Set(value As String)
                SelectedValuePath = value
            End Set
        End Property

        Public Property IsEditingAllowed As Boolean
            Get
                Return IsEditable
            End Get
            Set(value As Boolean)
                IsEditable = value
            End Set
        End Property

        Public Property EditAreaWidth As Double
            Get
                Return Width
            End Get
            Set(value As Double)
                Width = value
            End Set
        End Property

        ''' Setting it selects the first item whose value matches: equal, equal in number, or equal as text.
        Public Property Value As Object
            Get
                Return If(SelectedItem Is Nothing, Nothing, SelectedValue)
            End Get
            Set(value As Object)
                SelectedIndex = Items.Cast(Of Object)().ToList().FindIndex(Function(i) Matches(PropValue(i, ValuePath), value))
            End Set
        End Property

        Private Shared Function Matches(a As Object, b As Object) As Boolean
            If Equals(a, b) Then Return True
            If a Is Nothing OrElse b Is Nothing Then Return False
            If IsNumber(a) AndAlso IsNumber(b) Then Return Convert.ToDecimal(a) = Convert.ToDecimal(b)
            Return String.Equals(a.ToString(), b.ToString(), StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function IsNumber(a As Object) As Boolean
            Dim code = Type.GetTypeCode(a.GetType())
            Return code >= TypeCode.SByte AndAlso code <= TypeCode.Decimal
        End Function

        Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
            MyBase.OnSelectionChanged(e)
            Dim oldItem = If(e.RemovedItems.Count > 0, e.RemovedItems(0), Nothing)
            RaiseEvent SelectedItemChanged(Me, New RoutedPropertyChangedEventArgs(Of Object)(oldItem, SelectedItem))
            Dim oldValue = _value
            _value = Value
            RaiseEvent ValueChanged(Me, New RoutedPropertyChangedEventArgs(Of Object)(oldValue, _value))
        End Sub
    End Class

    Public Class TextEditorTool
        Inherits ValueEditor
        Implements ICaptioned
        Public Property Id As String
        Public Property Caption As String Implements ICaptioned.Caption
    End Class

    Public Class MaskedEditorTool
        Inherits TextEditorTool
    End Class

End Namespace
