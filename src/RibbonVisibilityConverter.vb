' Converts a binding value to a WPF Visibility for one-way bindings: a value that reads as true
' shows the element, and one that reads as false collapses it.
Imports System.Windows
Imports System.Windows.Data

Public Class RibbonVisibilityConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        ' The value's text must parse as a Boolean, such as "True" or "false", or a
        ' FormatException follows; a Nothing value fails on ToString.
        If Boolean.Parse(value.ToString) = True Then
            Return Visibility.Visible
        Else
            Return Visibility.Collapsed
        End If

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function

End Class
