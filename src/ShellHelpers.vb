' Makes a screen's content follow the screen's Zoom property by scaling its layout.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Data

Imports AspenTech.Visualisation.CommonShell

Public Class ShellHelpers


    Public Shared Sub BindScaleTransformToZoom(screen As ScreenContentControl)
        Dim trans As ScaleTransform = New ScaleTransform()
        Dim binding As Binding = New Binding() With {
            .Source = screen,
            .Mode = BindingMode.[TwoWay],
            .Path = New PropertyPath("Zoom")
        }

        ' Sharing one binding keeps both axes at the same factor; a Zoom of 1.5 scales width and
        ' height by 1.5.
        BindingOperations.SetBinding(trans, ScaleTransform.ScaleXProperty, binding)
        BindingOperations.SetBinding(trans, ScaleTransform.ScaleYProperty, binding)

        ' Content must already be a FrameworkElement. As a LayoutTransform, the scaling also
        ' resizes the content's layout space.
        DirectCast(screen.Content, FrameworkElement).LayoutTransform = trans
    End Sub


End Class
