''' <summary>
''' Adds, renames, edits and deletes the flowsheet labels (each a name and the result items it shows, one per line);
''' OK applies them, saves them for new cases and sets CurrentIndex to the selected label.
''' </summary>
Public Class LabelsEditor
    Inherits DialogWindow

    ''' <summary>
    ''' Working copies of the labels. Original points to the stored label, or is Nothing for an
    ''' added one. The stored labels change only in Apply.
    ''' </summary>
    Private ReadOnly _items As New ObservableCollection(Of EditItem)
    Private ReadOnly _list As ListBox

    Public Sub New(selectedIndex As Integer)
        MyBase.New("Flowsheet Labels")
        For Each l In FlarenetApplication.Instance.GetPreferences().CustomerLabelList
            _items.Add(New EditItem With {.Original = l, .Name = l.LabelName, .Text = String.Join(vbCrLf, l.LabelUnitList)})
        Next
        _list = AddItemList("Labels", _items)
        AddBoundText("Items shown (one per line)", _list, "Text", 8)
        AddButton("Add", Sub()
                             _items.Add(New EditItem With {.Name = "Label " & (_items.Count + 1)})
                             _list.SelectedIndex = _items.Count - 1
                         End Sub)
        ' Clamps the requested index. For example, 5 with three labels selects 2. With no labels,
        ' Max(0, -1) gives 0.
        _list.SelectedIndex = Math.Max(0, Math.Min(selectedIndex, _items.Count - 1))
    End Sub

    Public Property CurrentIndex As Integer

    Protected Overrides Function Apply() As Boolean
        If Not NamesValid(_items) Then Return False
        Dim labels = FlarenetApplication.Instance.GetPreferences().CustomerLabelList
        ' Removes the stored labels whose items were deleted. ToList snapshots them first, because
        ' the list is changed inside the loop.
        For Each l In labels.Where(Function(x) Not _items.Any(Function(i) i.Original Is x)).ToList()
            labels.Remove(l)
        Next
        For Each i In _items
            If i.Original Is Nothing Then
                ' An added item gets a new label, appended at the end, and is then filled like an
                ' existing one.
                i.Original = New CustomerLabel()
                labels.Add(DirectCast(i.Original, CustomerLabel))
            End If
            Dim label = DirectCast(i.Original, CustomerLabel)
            label.LabelName = i.Name.Trim()
            label.LabelUnitList.Clear()
            ' Splits on CR and LF separately, so a CRLF pair leaves no empty entry. Lines that are
            ' blank after trimming are dropped.
            For Each u In i.Text.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) x.Trim()).Where(Function(x) x <> "")
                label.LabelUnitList.Add(u)
            Next
        Next
        ' With nothing selected, IndexOf gets Nothing and returns -1, which Max turns into 0.
        CurrentIndex = Math.Max(0, labels.IndexOf(TryCast(TryCast(_list.SelectedItem, EditItem)?.Original, CustomerLabel)))
        FlarenetApplication.Instance.UpdateLabelConfigFile()
        Return True
    End Function
End Class
