''' <summary>
''' The modal editor of one or several unit operations of one type, with a source's data in the current scenario. One line
''' per field; edits are kept until OK, which writes them to every operation and raises NodeUpdated; Cancel drops them.
''' OK is enabled once something changed or is being typed (or at once with EnableOkWhenInit) and while no entry is bad.
''' </summary>
Public Class FormEditorBase
    Inherits Window

    ''' <summary>
    ''' Raised once per accepted OK, after Buffer.Apply has written the edits, with the operations
    ''' given to the constructor (an empty list for the row-only constructor); PipeEditor hooks it
    ''' to write its fittings.
    ''' </summary>
    Public Event NodeUpdated(sender As Object, nodes As List(Of UnitOperationBase))

    Private ReadOnly _ops As List(Of UnitOperationBase)
    Private _enableOkWhenInit As Boolean
    Protected ReadOnly Buffer As EditBuffer
    ''' <summary>
    ''' OK starts disabled; UpdateOk and the typing handler below enable it.
    ''' </summary>
    Private ReadOnly _ok As New Button With {.Content = "OK", .IsDefault = True, .IsEnabled = False, .Width = 75, .Margin = New Thickness(4)}

    Public Sub New(operations As List(Of UnitOperationBase))
        ' Each operation becomes one ModelRow (a source also carries its current-scenario data,
        ' see RowOf), so one buffer edits all the operations together.
        Me.New(operations.Select(Function(o) RowOf(o)).ToList(), operations)
    End Sub

    ''' <summary>An editor of other model objects (a hypothetical component): OK raises NodeUpdated with no nodes.</summary>
    Public Sub New(rows As List(Of ModelRow), Optional operations As List(Of UnitOperationBase) = Nothing)
        ' A missing list becomes empty, so NodeUpdated never passes Nothing.
        _ops = If(operations, New List(Of UnitOperationBase))
        Buffer = New EditBuffer(rows)
        AddHandler Buffer.Changed, AddressOf UpdateOk
        Dim fields As New Grid With {.Margin = New Thickness(8)}
        For i = 0 To 2
            fields.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
        Next
        ' The first row decides the fields, captions, units and controls for all rows; rows must
        ' hold at least one row, as rows(0) throws on an empty list.
        Dim sample = rows(0)
        For Each key In Buffer.Keys()
            ' o is the object that owns the field in the first row; it decides caption, unit and
            ' control type.
            Dim k = key, o = sample.Owner(k)
            fields.RowDefinitions.Add(New RowDefinition())
            AddCell(fields, 0, New TextBlock With {.Text = ModelFields.Caption(o, k, False)})
            AddCell(fields, 1, FieldControl(o, k))
            AddCell(fields, 2, New TextBlock With {.Text = ModelFields.UnitText(o, k)})
        Next
        ' Control bindings use paths relative to Buffer, so they read and write the buffer, not
        ' the operations.
        fields.DataContext = Buffer
        ' Typing in a focused box enables OK at once, before the binding commits to the buffer;
        ' text set by the binding itself (box not focused) is ignored. OnOk checks again after the
        ' commit.
        fields.AddHandler(TextBox.TextChangedEvent, New TextChangedEventHandler(Sub(s, e) If DirectCast(e.OriginalSource, UIElement).IsKeyboardFocused Then _ok.IsEnabled = True))
        AddHandler _ok.Click, AddressOf OnOk
        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        buttons.Children.Add(_ok)
        buttons.Children.Add(New Button With {.Content = "Cancel", .IsCancel = True, .Width = 75, .Margin = New Thickness(4)})
        Dim panel As New DockPanel()
        DockPanel.SetDock(buttons, Dock.Bottom)
        panel.Children.Add(buttons)
        panel.Children.Add(New ScrollViewer With {.Content = fields, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto})
        Content = panel
        ' Sized to the fields but capped at 700 high; the ScrollViewer scrolls longer lists.
        SizeToContent = SizeToContent.WidthAndHeight
        MaxHeight = 700
        ShowInTaskbar = False
    End Sub

    Private Shared Function RowOf(op As UnitOperationBase) As ModelRow
        Dim c = FlarenetApplication.Instance.CurrentCase
        ' A source gets its current scenario's data so the editor shows per-scenario values; with
        ' no case open, or for other operations, the row holds only the operation.
        Return If(TypeOf op Is SourceBase AndAlso c IsNot Nothing, New ModelRow(op, c.CurrentScenario.GetSourceData(op.UID)), New ModelRow(op))
    End Function

    Private Shared Sub AddCell(g As Grid, column As Integer, e As FrameworkElement)
        e.Margin = New Thickness(4, 2, 4, 2)
        e.VerticalAlignment = VerticalAlignment.Center
        ' Uses the last row definition, so the row must be added before its cells.
        Grid.SetRow(e, g.RowDefinitions.Count - 1)
        Grid.SetColumn(e, column)
        g.Children.Add(e)
    End Sub

    Private Shared Function FieldControl(o As Object, key As String) As FrameworkElement
        Dim path = ModelFields.PathOf(key)
        ' Boolean fields get a check box, fields with options a combo box, all others a text box.
        If ModelFields.ValueType(o, key) Is GetType(Boolean) Then
            Dim box As New CheckBox()
            box.SetBinding(CheckBox.IsCheckedProperty, New Binding(path))
            Return box
        End If
        If ModelFields.Options(o, key) IsNot Nothing Then
            Dim combo As New ComboBox With {.SelectedValuePath = "Value", .DisplayMemberPath = "Description", .MinWidth = 120}
            ' The choices come from the key with "?" appended and are bound OneTime, so they are
            ' read once when the editor opens; items show Description and select by Value.
            combo.SetBinding(ItemsControl.ItemsSourceProperty, New Binding(ModelFields.PathOf(key & "?")) With {.Mode = BindingMode.OneTime})
            combo.SetBinding(Primitives.Selector.SelectedValueProperty, New Binding(path))
            Return combo
        End If
        Return New FlarenetEditBox(path)
    End Function

    Public Property EnableOkWhenInit As Boolean
        Get
            Return _enableOkWhenInit
        End Get
        Set(value As Boolean)
            _enableOkWhenInit = value
            ' Re-evaluates OK at once, so a subclass can open OK after the base constructor has
            ' run.
            UpdateOk()
        End Set
    End Property

    Private Sub UpdateOk()
        ' Needs no bad entry and either EnableOkWhenInit or a pending edit; e.g. one pending edit
        ' plus one invalid entry leaves OK disabled.
        _ok.IsEnabled = Buffer.Invalid.Count = 0 AndAlso (_enableOkWhenInit OrElse Buffer.Pending.Count > 0)
    End Sub

    Private Sub OnOk(sender As Object, e As RoutedEventArgs)
        ' The commit can change the buffer's pending and invalid entries, so IsEnabled is read
        ' only after it.
        _ok.Focus() ' commits the entry being typed
        If Not _ok.IsEnabled Then Return
        ' The operations get the edits before NodeUpdated, so handlers see the new values.
        Buffer.Apply()
        RaiseEvent NodeUpdated(Me, _ops)
        ' Closes the modal window with True; Cancel, as IsCancel, closes it without writing
        ' anything.
        DialogResult = True
    End Sub
End Class

''' <summary>The text box of an editor field, bound to the field; a bad entry is marked and keeps OK disabled.</summary>
Public Class FlarenetEditBox
    Inherits TextBox

    Public Sub New(path As String)
        MinWidth = 120
        ' ValidatesOnExceptions marks the box when the bound setter throws on a bad entry; G8
        ' shows up to eight significant digits, e.g. 0.123456789 shows as 0.12345679.
        SetBinding(TextProperty, New Binding(path) With {.ValidatesOnExceptions = True, .StringFormat = "G8"})
    End Sub
End Class

Public Class ReliefValveEditor : Inherits FormEditorBase
    Public Sub New(operations As List(Of UnitOperationBase))
        MyBase.New(operations)
    End Sub
End Class

Public Class ControlValveEditor : Inherits FormEditorBase
    Public Sub New(operations As List(Of UnitOperationBase))
        MyBase.New(operations)
    End Sub
End Class

''' <summary>
''' The pipe editor, with the first pipe's fittings below its fields: each a fitting of the database and its count. OK (open
''' at once, as the fittings are not staged) gives an edited list to every pipe edited.
''' </summary>
Public Class PipeEditor : Inherits FormEditorBase
    Public Sub New(operations As List(Of UnitOperationBase))
        MyBase.New(operations)
        ' Only the first pipe's fittings are shown, but OK gives the edited list to every pipe
        ' edited.
        Dim first = DirectCast(operations(0), Pipe)
        ' Copies keep grid edits off the pipe until OK and keep pipes from sharing fitting
        ' objects.
        Dim copy = Function(f As PipeFitting) New PipeFitting With {.Name = f.Name, .Count = f.Count}
        ' Turns a list into text to compare before and after; e.g. fittings A twice and B once
        ' give "A*2;B*1".
        Dim text = Function(l As IEnumerable(Of PipeFitting)) String.Join(";", l.Select(Function(f) f.Name & "*" & f.Count))
        Dim fittings = first.Fittings.Select(copy).ToList()
        Dim grid As New DataGrid With {.AutoGenerateColumns = False, .ItemsSource = fittings, .Height = 140, .Margin = New Thickness(8, 0, 8, 0)}
        grid.Columns.Add(New DataGridComboBoxColumn With {.Header = "Fitting", .ItemsSource = DataServices.PipeDataService.Fittings.Select(Function(f) f.Name).ToList(),
            .SelectedItemBinding = New Binding("Name")})
        grid.Columns.Add(New DataGridTextColumn With {.Header = "Count", .Binding = New Binding("Count")})
        DockPanel.SetDock(grid, Dock.Bottom)
        ' Index 1 puts the grid after the bottom-docked buttons, so it docks just above them, and
        ' the ScrollViewer, last child, fills the rest.
        DirectCast(Content, DockPanel).Children.Insert(1, grid)
        ' Fitting edits bypass the buffer, so OK must be enabled from the start.
        EnableOkWhenInit = True
        AddHandler NodeUpdated, Sub(s, ops)
                                    ' Commits the row being edited so the last typed fitting is in
                                    ' the list.
                                    grid.CommitEdit(DataGridEditingUnit.Row, True)
                                    ' Rows with no fitting chosen, such as a new blank row, are
                                    ' dropped.
                                    Dim list = fittings.Where(Function(f) Not String.IsNullOrEmpty(f.Name)).ToList()
                                    ' When the list equals the first pipe's, nothing is written,
                                    ' so other pipes keep their own fittings even where they
                                    ' differ.
                                    If text(list) = text(first.Fittings) Then Return
                                    For Each p In ops.OfType(Of Pipe)()
                                        p.Fittings.Clear()
                                        p.Fittings.AddRange(list.Select(copy))
                                    Next
                                    ' The case is marked changed only when fittings were written;
                                    ' with no case open this is skipped.
                                    FlarenetApplication.Instance.CurrentCase?.ScenManager.SetDirtyStatus(True)
                                End Sub
    End Sub
End Class

Public Class ConnectorEditor : Inherits FormEditorBase
    Public Sub New(operations As List(Of UnitOperationBase))
        MyBase.New(operations)
    End Sub
End Class

Public Class TeeEditor : Inherits FormEditorBase
    Public Sub New(operations As List(Of UnitOperationBase))
        MyBase.New(operations)
    End Sub
End Class

Public Class OrificePlateEditor : Inherits FormEditorBase
    Public Sub New(operations As List(Of UnitOperationBase))
        MyBase.New(operations)
    End Sub
End Class

Public Class FlowBleedEditor : Inherits FormEditorBase
    Public Sub New(operations As List(Of UnitOperationBase))
        MyBase.New(operations)
    End Sub
End Class

Public Class HorizontalSeparatorEditor : Inherits FormEditorBase
    Public Sub New(operations As List(Of UnitOperationBase))
        MyBase.New(operations)
    End Sub
End Class

Public Class VerticalSeparatorEditor : Inherits FormEditorBase
    Public Sub New(operations As List(Of UnitOperationBase))
        MyBase.New(operations)
    End Sub
End Class

Public Class FlareTipEditor : Inherits FormEditorBase
    Public Sub New(operations As List(Of UnitOperationBase))
        MyBase.New(operations)
    End Sub
End Class
