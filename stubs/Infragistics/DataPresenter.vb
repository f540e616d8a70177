' Stand-in for the Infragistics WPF control suite: the data grid, its field layouts and record filters.
Imports System.Collections.Specialized
Imports Infragistics.Windows.Controls
<Assembly: XmlnsDefinition("http://infragistics.com/DataPresenter", "Infragistics.Windows.DataPresenter")>

Namespace Infragistics.Windows.DataPresenter

    ''' Shows the records of its DataSource that pass the record filters, one column per field.
    Public Class DataPresenterBase
        Inherits DataGrid
        Public Shared ReadOnly DataSourceProperty As DependencyProperty = DependencyProperty.Register("DataSource", GetType(IEnumerable),
            GetType(DataPresenterBase), New PropertyMetadata(Sub(d, e) CType(d, DataPresenterBase).Bind()))

        Public ReadOnly Property FieldLayouts As New ObservableCollection(Of FieldLayout)

        Public Sub New()
            AutoGenerateColumns = False
            CanUserAddRows = False
            AddHandler FieldLayouts.CollectionChanged,
                Sub(s, e)
                    For Each layout As FieldLayout In If(e.NewItems, New ArrayList())
                        layout.Owner = Me
                    Next
                End Sub
        End Sub

        Public Property DataSource As IEnumerable
            Get
                Return CType(GetValue(DataSourceProperty), IEnumerable)
            End Get
            Set(value As IEnumerable)
                SetValue(DataSourceProperty, value)
            End Set
        End Property

        ''' The first field layout, made when there is none.
        Public ReadOnly Property DefaultFieldLayout As FieldLayout
            Get
                If FieldLayouts.Count = 0 Then FieldLayouts.Add(New FieldLayout())
                Return FieldLayouts(0)
            End Get
        End Property

        ''' Adds a field for each property of the records that has none, then shows the records.
        Private Sub Bind()
            Dim fields = DefaultFieldLayout.Fields
            If DataSource IsNot Nothing Then
                For Each prop As PropertyDescriptor In RecordProperties(DataSource)
                    If fields(prop.Name) Is Nothing Then fields.Add(New Field With {.Name = prop.Name})
                Next
            End If
            Columns.Clear()
            For Each f In fields
                Columns.Add(New DataGridTextColumn With {.Header = If(f.Label, f.Name), .Binding = New Data.Binding(f.Name)})
            Next
            ItemsSource = DataSource
            ApplyFilters()
        End Sub

        Private Shared Function RecordProperties(source As IEnumerable) As PropertyDescriptorCollection
            If TypeOf source Is ITypedList Then Return CType(source, ITypedList).GetItemProperties(Nothing)
            Dim first = source.Cast(Of Object)().FirstOrDefault()
            If first IsNot Nothing Then Return TypeDescriptor.GetProperties(first)
            Dim list = source.GetType().GetInterfaces().FirstOrDefault(Function(i) i.IsGenericType AndAlso i.GetGenericTypeDefinition() Is GetType(IEnumerable(Of )))
            Return If(list Is Nothing, PropertyDescriptorCollection.Empty, TypeDescriptor.GetProperties(list.GetGenericArguments()(0)))
        End Function

        Friend Sub ApplyFilters()
            If Items.CanFilter Then Items.Filter = Function(record) DefaultFieldLayout.RecordFilters.All(Function(f) f.Accepts(record))
        End Sub
    End Class

    Public Class XamDataGrid
        Inherits DataPresenterBase
    End Class

    <ContentProperty("Fields")>
    Public Class FieldLayout
        Friend Owner As DataPresenterBase
        Public ReadOnly Property Fields As New FieldCollection
        Public ReadOnly Property RecordFilters As New RecordFilterCollection

        Public Sub New()
            AddHandler RecordFilters.CollectionChanged, Sub() Owner?.ApplyFilters()
        End Sub
    End Class

    ''' A column: the record property Name, headed by Label.
    Public Class Field
        Public Property Name As String
        Public Property Label As String
    End Class

    Public Class FieldCollection
        Inherits ObservableCollection(Of Field)

        ''' The field of that name, or Nothing.
        Default Public Overloads ReadOnly Property Item(name As String) As Field
            Get
                Return Me.FirstOrDefault(Function(f) f.Name = name)
            End Get
        End Property
    End Class

    Public Class RecordFilterCollection
        Inherits ObservableCollection(Of RecordFilter)
    End Class

    ''' Keeps the records whose value in Field meets Conditions.
    Public Class RecordFilter
        Public Sub New()
        End Sub

        Public Sub New(field As Field)
            Me.Field = field
        End Sub

        Public Property Field As Field
        Public ReadOnly Property Conditions As New ConditionGroup

        Friend Function Accepts(record As Object) As Boolean
            Return Field Is Nothing OrElse Conditions.IsMatch(PropValue(record, Field.Name))
        End Function
    End Class

End Namespace

Namespace Infragistics.Windows.Controls

    Public Enum LogicalOperator
        [And]
        [Or]
    End Enum

    ''' <summary>
    ''' This stub defines only Equals and NotEquals. The library's ComparisonOperator also has
    ''' ordering and text operators such as LessThan, GreaterThan, Contains and StartsWith, so a
    ''' filter built against this stub can only test whether a value is equal or not equal.
    ''' </summary>
    Public Enum ComparisonOperator
        Equals
        NotEquals
    End Enum

    Public Interface ICondition
        Function IsMatch(value As Object) As Boolean
    End Interface

    ''' Conditions joined with And or Or; an empty group matches everything.
    Public Class ConditionGroup
        Inherits Collection(Of ICondition)
        Implements ICondition

        Public Property LogicalOperator As LogicalOperator

        Public Function IsMatch(value As Object) As Boolean Implements ICondition.IsMatch
            If Count = 0 Then Return True
            Return If(LogicalOperator = LogicalOperator.Or, Me.Any(Function(c) c.IsMatch(value)), Me.All(Function(c) c.IsMatch(value)))
        End Function
    End Class

    ''' Compares a value with Value; text compares without case, so an enum matches its name.
    Public Class ComparisonCondition
        Implements ICondition

        Public Sub New()
        End Sub

        Public Sub New(op As ComparisonOperator, value As Object)
            [Operator] = op
            Me.Value = value
        End Sub

        Public Property [Operator] As ComparisonOperator
        Public Property Value As Object

        Public Function IsMatch(value As Object) As Boolean Implements ICondition.IsMatch
            Dim same = Equals(value, Me.Value) OrElse (value IsNot Nothing AndAlso Me.Value IsNot Nothing AndAlso
                String.Equals(value.ToString(), Me.Value.ToString(), StringComparison.OrdinalIgnoreCase))
            Return same = ([Operator] = ComparisonOperator.Equals)
        End Function
    End Class

End Namespace
