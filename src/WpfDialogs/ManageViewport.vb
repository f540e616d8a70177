''' <summary>Renames and deletes the saved flowsheet views; OK applies, one view always stays.</summary>
Public Class ManageViewport
    Inherits DialogWindow

    ''' <summary>
    ''' Original points to the stored view. An item deleted from this list removes its view on OK.
    ''' </summary>
    Private ReadOnly _items As New ObservableCollection(Of EditItem)

    Public Sub New()
        MyBase.New("Manage Views")
        For Each v In FlarenetApplication.Instance.GetPreferences().ViewPortsList
            _items.Add(New EditItem With {.Original = v, .Name = v.Name})
        Next
        AddItemList("Views", _items).SelectedIndex = 0
    End Sub

    Protected Overrides Function Apply() As Boolean
        If Not NamesValid(_items) Then Return False
        Dim views = FlarenetApplication.Instance.GetPreferences().ViewPortsList
        ' Loops over a copy, because views are removed inside the loop. A view without an item is
        ' removed, and any other view takes its item's trimmed name.
        For Each v In views.ToList()
            Dim item = _items.FirstOrDefault(Function(i) i.Original Is v)
            If item Is Nothing Then views.Remove(v) Else v.Name = item.Name.Trim()
        Next
        Return True
    End Function
End Class
