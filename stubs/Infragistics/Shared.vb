' Stand-in for the Infragistics WPF control suite: helpers shared by its controls.
Imports System.Reflection

Namespace Infragistics

    Friend Module Wpf
        Friend Const OfTemplated As String = ", RelativeSource={RelativeSource TemplatedParent}}"

        ''' Builds a control template from the XAML of its visual tree.
        Friend Function MakeTemplate(body As String) As ControlTemplate
            Return CType(XamlReader.Parse("<ControlTemplate xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation' " &
                "xmlns:x='http://schemas.microsoft.com/winfx/2006/xaml'>" & body & "</ControlTemplate>"), ControlTemplate)
        End Function

        ''' A horizontal row of items.
        Friend Function RowPanel() As ItemsPanelTemplate
            Dim row As New FrameworkElementFactory(GetType(StackPanel))
            row.SetValue(StackPanel.OrientationProperty, Orientation.Horizontal)
            Return New ItemsPanelTemplate(row)
        End Function

        ''' Clicks a button as the user would: it raises its routed Click (a toggle also flips).
        Friend Sub PerformClick(button As ButtonBase)
            GetType(ButtonBase).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(button, Nothing)
        End Sub

        ''' The value of a named property of an item (the item itself when no name is given).
        Friend Function PropValue(item As Object, name As String) As Object
            If item Is Nothing OrElse String.IsNullOrEmpty(name) Then Return item
            Return TypeDescriptor.GetProperties(item)(name)?.GetValue(item)
        End Function

        ''' Shows a tool's caption, under its image when it has one.
        Friend Sub ShowCaption(tool As ContentControl, caption As String, image As ImageSource)
            If image Is Nothing Then
                tool.Content = caption
                Return
            End If
            Dim panel As New StackPanel()
            panel.Children.Add(New Image With {.Source = image, .Width = 32, .Height = 32})
            panel.Children.Add(New TextBlock With {.Text = caption, .HorizontalAlignment = HorizontalAlignment.Center})
            tool.Content = panel
        End Sub
    End Module

End Namespace

Namespace Infragistics.Windows

    Public Class Utilities
        ''' The first element below parent in the visual tree with the given name.
        Public Shared Function GetDescendantFromName(parent As DependencyObject, name As String) As FrameworkElement
            For i = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
                Dim child = VisualTreeHelper.GetChild(parent, i)
                Dim element = TryCast(child, FrameworkElement)
                If element IsNot Nothing AndAlso element.Name = name Then Return element
                element = GetDescendantFromName(child, name)
                If element IsNot Nothing Then Return element
            Next
            Return Nothing
        End Function
    End Class

End Namespace
