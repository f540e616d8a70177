''' <summary>The current scenario's pipes: the mole fraction of each component.</summary>
Public Class Composition
    Inherits ResultsGrid

    Public Sub New()
        MyBase.New(GetType(PipeResult), "Name")
    End Sub

    Protected Overrides Function Items(c As FlarenetCase) As IEnumerable
        ' When the case has no results, Items returns Nothing.
        Return Results(c)?.Pipes
    End Function

    Protected Overrides Function Columns(items As IEnumerable) As ResultColumns
        Dim cols = MyBase.Columns(items)
        ' One column is added for each distinct component in any pipe's composition, in order of
        ' first appearance: pipe A with N2 and CH4, then pipe B with CH4 and H2O, gives N2, CH4,
        ' H2O.
        For Each comp In items.OfType(Of PipeResult)().SelectMany(Function(p) p.Composition.Keys).Distinct().ToList()
            cols.Add(comp, Common.en_UnitType.None, Function(o)
                                                      Dim x As Double
                                                      ' A pipe without that component leaves x at 0, so
                                                      ' its cell shows zero.
                                                      DirectCast(o, PipeResult).Composition.TryGetValue(comp, x)
                                                      Return x
                                                  End Function)
        Next
        Return cols
    End Function
End Class
