Imports AspenTech.Visualisation.CommonShell
Imports FlarenetFramework.Common
Imports Microsoft.Practices.Composite.Events

''' <summary>A modal dialog with OK and Cancel: subclasses add labelled rows to Body and apply their edits in Apply.</summary>
Public Class DialogWindow
    Inherits Window

    Protected ReadOnly Body As New StackPanel With {.Margin = New Thickness(10)}
    Protected ReadOnly OkButton As New Button With {.Content = "OK", .IsDefault = True, .Width = 80, .Margin = New Thickness(4)}
    Protected ReadOnly Buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(6)}

    Public Sub New(title As String)
        Me.Title = title
        SizeToContent = SizeToContent.WidthAndHeight
        ResizeMode = ResizeMode.NoResize
        ShowInTaskbar = False
        AddHandler OkButton.Click, Sub() If Apply() Then DialogResult = True
        Buttons.Children.Add(OkButton)
        Buttons.Children.Add(New Button With {.Content = "Cancel", .IsCancel = True, .Width = 80, .Margin = New Thickness(4)})
        Dim root As New DockPanel()
        DockPanel.SetDock(Buttons, Dock.Bottom)
        root.Children.Add(Buttons)
        root.Children.Add(Body)
        Content = root
    End Sub

    ''' <summary>A button left of OK.</summary>
    Protected Sub AddButton(text As String, click As Action)
        Dim b As New Button With {.Content = text, .Width = 80, .Margin = New Thickness(4)}
        AddHandler b.Click, Sub() click()
        Buttons.Children.Insert(Buttons.Children.IndexOf(OkButton), b)
    End Sub

    ''' <summary>Applies the edits; False keeps the dialog open.</summary>
    Protected Overridable Function Apply() As Boolean
        Return True
    End Function

    ''' <summary>The shell window's event aggregator, when the owner is the shell window.</summary>
    Protected ReadOnly Property Aggregator As IEventAggregator
        Get
            Return TryCast(Owner, CommonShellWindow)?.EventAggregator
        End Get
    End Property

    Protected Function AddRow(Of T As FrameworkElement)(label As String, control As T) As T
        Dim row As New DockPanel With {.Margin = New Thickness(0, 2, 0, 2)}
        row.Children.Add(New Label With {.Content = label, .Width = 170})
        control.MinWidth = 220
        row.Children.Add(control)
        Body.Children.Add(row)
        Return control
    End Function

    Protected Function AddTextBox(label As String, text As String, Optional lines As Integer = 1) As TextBox
        Dim box As New TextBox With {.Text = text}
        If lines > 1 Then
            box.AcceptsReturn = True
            box.TextWrapping = TextWrapping.Wrap
            box.Height = 16 * lines
            box.Width = 360
            box.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        End If
        Return AddRow(label, box)
    End Function

    ''' <summary>A text box editing a property of the list's selected item.</summary>
    Protected Function AddBoundText(label As String, list As ListBox, path As String, Optional lines As Integer = 1) As TextBox
        Dim box = AddTextBox(label, "", lines)
        box.SetBinding(TextBox.TextProperty, New Binding("SelectedItem." & path) With {.Source = list, .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged})
        Return box
    End Function

    Protected Function AddCheck(text As String, value As Boolean) As CheckBox
        Dim box As New CheckBox With {.Content = text, .IsChecked = value, .Margin = New Thickness(4)}
        Body.Children.Add(box)
        Return box
    End Function

    ''' <summary>A combo of an enum's distinct values (those keep accepts) with value selected.</summary>
    Protected Function AddEnumCombo(label As String, value As [Enum], Optional keep As Func(Of Integer, Boolean) = Nothing) As ComboBox
        Dim items = GetEnumItems(value.GetType()).Where(Function(i) keep Is Nothing OrElse keep(Convert.ToInt32(i.Value))).ToList()
        Return AddRow(label, New ComboBox With {.ItemsSource = items, .SelectedItem = items.FirstOrDefault(Function(i) i.Value.Equals(value))})
    End Function

    Protected Shared Function SelectedValue(combo As ComboBox) As Object
        Return DirectCast(combo.SelectedItem, EnumItem).Value
    End Function

    ''' <summary>Shows the message and returns False (for Apply).</summary>
    Protected Function Refuse(message As String) As Boolean
        MessageBox.Show(Me, message, Title, MessageBoxButton.OK, MessageBoxImage.Warning)
        Return False
    End Function

    ''' <summary>A working copy of a named list entry (Original is Nothing for a new one) that a list shows by Name.</summary>
    Protected Class EditItem
        Implements INotifyPropertyChanged
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Private _name As String
        Public Property Original As Object
        Public Property Text As String = ""
        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                _name = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Name)))
            End Set
        End Property
    End Class

    ''' <summary>A list of EditItems with Delete (one item always stays), and a text box renaming the selected one.</summary>
    Protected Function AddItemList(label As String, items As ObservableCollection(Of EditItem)) As ListBox
        Dim list = AddRow(label, New ListBox With {.ItemsSource = items, .DisplayMemberPath = "Name", .Height = 140})
        AddBoundText("Name", list, "Name")
        AddButton("Delete", Sub()
                                If list.SelectedItem IsNot Nothing AndAlso items.Count > 1 Then items.Remove(DirectCast(list.SelectedItem, EditItem))
                            End Sub)
        Return list
    End Function

    ''' <summary>Refuses (False) when a name is empty or two names are the same.</summary>
    Protected Function NamesValid(items As IEnumerable(Of EditItem)) As Boolean
        Dim names = items.Select(Function(i) If(i.Name, "").Trim()).ToList()
        If names.Contains("") Then Return Refuse("Every entry needs a name.")
        If names.Distinct(StringComparer.OrdinalIgnoreCase).Count() < names.Count Then Return Refuse("Two entries have the same name.")
        Return True
    End Function
End Class
