''' <summary>The profile's table: one row per pipe from the source to the flare tip; follows the view model.</summary>
Public Class WPFViewProfile
    Inherits UserControl

    Private _vm As ViewProfileViewModel
    Public ReadOnly Property ProfileDataGrid As New ResultGrid

    Public Sub New()
        Content = ProfileDataGrid
    End Sub

    Public Sub SetGridDataSource(vm As ViewProfileViewModel)
        If _vm IsNot vm Then
            If _vm IsNot Nothing Then RemoveHandler _vm.PropertyChanged, AddressOf OnChanged
            _vm = vm
            AddHandler vm.PropertyChanged, AddressOf OnChanged
        End If
        ProfileDataGrid.Show(vm.Columns, vm.Path)
    End Sub

    Private Sub OnChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = NameOf(ViewProfileViewModel.Path) Then ProfileDataGrid.Show(_vm.Columns, _vm.Path)
    End Sub
End Class
