''' <summary>Asks a name for the current flowsheet view; ViewName is empty on Cancel.</summary>
Public Class SaveViewport
    Inherits DialogWindow

    Private ReadOnly _allowExisting As Boolean
    Private ReadOnly _name As ComboBox

    ''' <param name="allowExisting">True lets an existing view's name be chosen (its view is overwritten).</param>
    ''' <param name="selectedIndex">The view whose name is offered first, or -1 for none.</param>
    Public Sub New(allowExisting As Boolean, selectedIndex As Integer)
        MyBase.New("Save View")
        _allowExisting = allowExisting
        Dim views = FlarenetApplication.Instance.GetPreferences().ViewPortsList
        _name = AddRow("View name", New ComboBox With {.IsEditable = True, .ItemsSource = views.Select(Function(v) v.Name).ToList(), .SelectedIndex = selectedIndex})
    End Sub

    Public Property ViewName As String = ""

    Public Function FindExistingView(name As String) As ViewPort
        Return FlarenetApplication.Instance.GetPreferences().ViewPortsList.FirstOrDefault(Function(v) String.Equals(v.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function

    Protected Overrides Function Apply() As Boolean
        Dim name = _name.Text.Trim()
        If name = "" Then Return Refuse("Enter a view name.")
        If Not _allowExisting AndAlso FindExistingView(name) IsNot Nothing Then Return Refuse("A view of that name exists.")
        ViewName = name
        Return True
    End Function
End Class
