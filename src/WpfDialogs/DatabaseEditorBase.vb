Imports System.Data
Imports System.Text.RegularExpressions
Imports System.Windows.Threading
Imports FlarenetFramework.Common

''' <summary>
''' Base of the shipped-database editors: a grid of the database's rows (T) in the preference units. An edited, added
''' (first column filled) or deleted row is written back to the database list, which is then saved.
''' </summary>
Public MustInherit Class DatabaseEditorBase(Of T As New)
    Inherits UserControl

    Protected ReadOnly Top As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(4)}
    Private ReadOnly _grid As New DataGrid With {.CanUserAddRows = True, .CanUserDeleteRows = True}
    Private ReadOnly _columns As (Name As String, Unit As en_UnitType)()
    Private ReadOnly _items As New Dictionary(Of DataRow, T)
    Private _table As DataTable
    Private _pending, _saving As Boolean

    Protected Sub New(ParamArray columns As (Name As String, Unit As en_UnitType)())
        _columns = columns
        AddHandler _grid.AutoGeneratingColumn, Sub(s, e) e.Column.Header = _table.Columns(e.PropertyName).Caption
        Dim panel As New DockPanel()
        DockPanel.SetDock(Top, Dock.Top)
        panel.Children.Add(Top)
        panel.Children.Add(_grid)
        Content = panel
    End Sub

    ''' <summary>The whole database list.</summary>
    Protected MustOverride ReadOnly Property Database As List(Of T)

    ''' <summary>The rows shown (all of the database unless overridden).</summary>
    Protected Overridable Function Shown() As IEnumerable(Of T)
        Return Database
    End Function

    ''' <summary>Sets what a new row takes from the editor beside its columns.</summary>
    Protected Overridable Sub InitNew(item As T)
    End Sub

    ''' <summary>Saves the database and announces the change.</summary>
    Protected MustOverride Sub Save()

    ''' <summary>Shows the database again in the current units (not while this editor's own save announces itself).</summary>
    Protected Sub Fill()
        If _saving Then Return
        _table = New DataTable()
        For Each c In _columns
            Dim col = _table.Columns.Add(c.Name, If(GetType(T).GetProperty(c.Name).PropertyType Is GetType(Double), GetType(Double), GetType(String)))
            col.Caption = Regex.Replace(c.Name, "(?<=[a-z])(?=[A-Z])", " ") & If(c.Unit = en_UnitType.None, "", " (" & UnitConverter.UnitText(c.Unit) & ")")
        Next
        _items.Clear()
        For Each item In Shown()
            _items(_table.Rows.Add(_columns.Select(Function(c) Cell(item, c.Name, c.Unit)).ToArray())) = item
        Next
        AddHandler _table.RowChanged, AddressOf RowChanged
        AddHandler _table.RowDeleting, AddressOf RowDeleting
        _grid.ItemsSource = _table.DefaultView
    End Sub

    Private Shared Function Cell(item As T, name As String, unit As en_UnitType) As Object
        Dim v = GetType(T).GetProperty(name).GetValue(item)
        Return If(TypeOf v Is Double, UnitConverter.ToDisplay(unit, CDbl(v)), v)
    End Function

    Private Sub RowChanged(sender As Object, e As DataRowChangeEventArgs)
        If e.Action <> DataRowAction.Add AndAlso e.Action <> DataRowAction.Change Then Return
        Dim item As T = Nothing
        If Not _items.TryGetValue(e.Row, item) Then
            If String.IsNullOrWhiteSpace(e.Row(0).ToString()) Then Return
            item = New T()
            InitNew(item)
            Database.Add(item)
            _items(e.Row) = item
        End If
        For Each c In _columns
            Dim p = GetType(T).GetProperty(c.Name), v = e.Row(c.Name)
            If p.PropertyType Is GetType(Double) Then
                p.SetValue(item, UnitConverter.FromDisplay(c.Unit, If(IsDBNull(v), 0, CDbl(v))))
            Else
                p.SetValue(item, If(IsDBNull(v), "", CStr(v).Trim()))
            End If
        Next
        SaveLater()
    End Sub

    Private Sub RowDeleting(sender As Object, e As DataRowChangeEventArgs)
        Dim item As T = Nothing
        If Not _items.TryGetValue(e.Row, item) Then Return
        Database.Remove(item)
        _items.Remove(e.Row)
        SaveLater()
    End Sub

    ''' <summary>Saves once the grid has finished its edit.</summary>
    Private Sub SaveLater()
        If _pending Then Return
        _pending = True
        Dispatcher.BeginInvoke(New Action(Sub()
                                              _pending = False
                                              _saving = True
                                              Try
                                                  Save()
                                              Finally
                                                  _saving = False
                                              End Try
                                          End Sub))
    End Sub
End Class
