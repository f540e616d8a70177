''' <summary>
''' A small modal window of the import and export commands: a prompt, a file chosen with Browse, an optional body and
''' OK/Cancel. OK closes it with DialogResult True when Accept agrees.
''' </summary>
Public MustInherit Class FileWizard
    Inherits Window

    ''' <summary>
    ''' The path is read-only, so it can only be set through Browse.
    ''' </summary>
    Private ReadOnly _path As New TextBox With {.IsReadOnly = True, .Margin = New Thickness(0, 0, 6, 0)}
    Private ReadOnly _body As New ContentControl
    ''' <summary>
    ''' The filter, the save-or-open choice and the start folder are kept for BrowseClick.
    ''' </summary>
    Private ReadOnly _filter As String, _save As Boolean, _folder As String

    Protected Sub New(title As String, prompt As String, okText As String, filter As String, save As Boolean, folder As String)
        Me.Title = title
        _filter = filter
        _save = save
        _folder = folder
        Width = 560
        ' Width is fixed and height follows the content, so a Body set by a subclass makes the
        ' window taller.
        SizeToContent = SizeToContent.Height
        ShowInTaskbar = False
        Dim browse As New Button With {.Content = "Browse...", .Width = 80}
        AddHandler browse.Click, AddressOf BrowseClick
        Dim ok As New Button With {.Content = okText, .Width = 80, .IsDefault = True, .Margin = New Thickness(0, 0, 6, 0)}
        AddHandler ok.Click, AddressOf OkClick
        Dim file As New DockPanel With {.Margin = New Thickness(0, 6, 0, 6)}
        DockPanel.SetDock(browse, Dock.Right)
        file.Children.Add(browse)
        file.Children.Add(_path)
        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 6, 0, 0)}
        buttons.Children.Add(ok)
        buttons.Children.Add(New Button With {.Content = "Cancel", .Width = 80, .IsCancel = True})
        Dim root As New StackPanel With {.Margin = New Thickness(10)}
        root.Children.Add(New TextBlock With {.Text = prompt, .TextWrapping = TextWrapping.Wrap})
        root.Children.Add(file)
        root.Children.Add(_body)
        root.Children.Add(buttons)
        Content = root
    End Sub

    Protected WriteOnly Property Body As UIElement
        Set(value As UIElement)
            ' The Body sits between the file row and the buttons.
            _body.Content = value
        End Set
    End Property

    ''' <summary>Called when the user has chosen a file.</summary>
    Protected Overridable Sub FileChosen(path As String)
    End Sub

    ''' <summary>Does the window's work on OK; False keeps it open.</summary>
    Protected MustOverride Function Accept(path As String) As Boolean

    Private Sub BrowseClick(sender As Object, e As RoutedEventArgs)
        ' _save picks a save dialog for a file to write, otherwise an open dialog for an existing
        ' file.
        Dim dlg As Microsoft.Win32.FileDialog = If(_save, CType(New Microsoft.Win32.SaveFileDialog(), Microsoft.Win32.FileDialog), New Microsoft.Win32.OpenFileDialog())
        dlg.Filter = _filter
        dlg.InitialDirectory = _folder
        ' ShowDialog returns a nullable Boolean, and = True fails for both False and Nothing.
        ' Cancelling therefore keeps the old path and skips FileChosen.
        If dlg.ShowDialog(Me) = True Then
            _path.Text = dlg.FileName
            FileChosen(dlg.FileName)
        End If
    End Sub

    Private Sub OkClick(sender As Object, e As RoutedEventArgs)
        ' An empty path refuses OK without calling Accept.
        If _path.Text = "" Then
            MessageBox.Show(Me, "Choose a file first.", Title)
        ElseIf Accept(_path.Text) Then
            ' Setting DialogResult closes the modal window, so OK stays open while Accept returns
            ' False.
            DialogResult = True
        End If
    End Sub
End Class
