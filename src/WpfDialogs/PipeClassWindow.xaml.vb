''' <summary>The pipe class editor; its DataContext is a PipeClassWindowViewModel, which closes it.</summary>
Partial Public Class PipeClassWindow
    Inherits Window

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
