Imports System.Text.RegularExpressions
Imports FlarenetFramework.Common

''' <summary>One row of a results grid: the result object and its cells in display units.</summary>
Public Class ResultRow
    Public Property Item As Object
    Public Property Cells As Object()
End Class

''' <summary>
''' The columns of a results grid, made from properties of a result class: a number is shown in the preferences' unit set
''' (the unit of its Unit attribute in the header) and rounded to the results decimals.
''' </summary>
Public Class ResultColumns
    Private ReadOnly _cols As New List(Of Tuple(Of String, en_UnitType, Func(Of Object, Object)))

    Public Sub New(t As Type, ParamArray names As String())
        For Each n In names
            Dim p = t.GetProperty(n)
            Add(Regex.Replace(n, "(?<=[a-z])(?=[A-Z])", " "), UnitConverter.UnitTypeOf(t, n), Function(o) p.GetValue(o))
        Next
    End Sub

    Public Sub Add(header As String, unit As en_UnitType, value As Func(Of Object, Object))
        _cols.Add(Tuple.Create(header, unit, value))
    End Sub

    Public Function Headers(prefs As Preference) As List(Of String)
        Return _cols.Select(Function(c) If(c.Item2 = en_UnitType.None, c.Item1, c.Item1 & " (" & UnitConverter.UnitText(c.Item2, prefs.Units) & ")")).ToList()
    End Function

    Public Function Rows(items As IEnumerable, prefs As Preference) As List(Of ResultRow)
        Return items.Cast(Of Object)().Select(Function(o) New ResultRow With {.Item = o, .Cells = _cols.Select(Function(c)
            Dim v = c.Item3(o)
            Return If(TypeOf v Is Double, Math.Round(UnitConverter.ToDisplay(c.Item2, CDbl(v), prefs.Units), prefs.ResultsDecimals), v)
        End Function).ToArray()}).ToList()
    End Function
End Class
