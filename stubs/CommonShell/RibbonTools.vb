' Stand-in for the CommonShell shell framework: the ribbon tools that zoom the active screen of the shell window.
Imports System.Windows.Controls.Primitives

Namespace AspenTech.Visualisation.CommonShell.RibbonTools

    ' Opens a dialog with a slider bound to the active screen's zoom, and a fit button when the screen has a fit command.
    Public Class ZoomDialogTool
        Inherits ButtonTool

        Friend Shared Function ActiveScreenOf(tool As ButtonTool) As ScreenContentControl
            Return TryCast(Window.GetWindow(tool), CommonShellWindow)?.ActiveScreen
        End Function

        Protected Overrides Sub OnClick()
            MyBase.OnClick()
            Dim screen = ActiveScreenOf(Me)
            If screen Is Nothing Then Return
            Dim panel As New StackPanel With {.Margin = New Thickness(8)}
            Dim percent As New TextBlock()
            percent.SetBinding(TextBlock.TextProperty, New Binding("Zoom") With {.Source = screen, .StringFormat = "{0:P0}"})
            Dim slider As New Slider With {.Minimum = 0.1, .Maximum = 4, .Width = 240}
            slider.SetBinding(RangeBase.ValueProperty, New Binding("Zoom") With {.Source = screen, .Mode = BindingMode.TwoWay})
            panel.Children.Add(percent)
            panel.Children.Add(slider)
            If screen.ZoomToFitCommand IsNot Nothing Then panel.Children.Add(New Button With {.Content = "Fit", .Command = screen.ZoomToFitCommand})
            Call New Window With {.Title = "Zoom", .Content = panel, .SizeToContent = SizeToContent.WidthAndHeight, .ResizeMode = ResizeMode.NoResize,
                .Owner = Window.GetWindow(Me), .WindowStartupLocation = WindowStartupLocation.CenterOwner}.ShowDialog()
        End Sub
    End Class

    Public Class ZoomInTool
        Inherits ButtonTool

        Protected Overrides Sub OnClick()
            MyBase.OnClick()
            Dim screen = ZoomDialogTool.ActiveScreenOf(Me)
            If screen IsNot Nothing Then screen.Zoom *= 1.25
        End Sub
    End Class

    Public Class ZoomOutTool
        Inherits ButtonTool

        Protected Overrides Sub OnClick()
            MyBase.OnClick()
            Dim screen = ZoomDialogTool.ActiveScreenOf(Me)
            If screen IsNot Nothing Then screen.Zoom /= 1.25
        End Sub
    End Class

End Namespace
