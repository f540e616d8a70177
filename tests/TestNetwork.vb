Imports FlarenetFramework

''' <summary>Builds the small methane networks that the tests rate.</summary>
Friend Module TestNetwork
    ''' <summary>Adds the operations to the case and connects each to the next, in flow order.</summary>
    Sub AddChain(c As FlarenetCase, ParamArray chain As UnitOperationBase())
        For i = 0 To chain.Length - 1
            c.AddUnitOperation(chain(i))
            If i > 0 Then c.Connect(chain(i - 1), chain(i))
        Next
    End Sub

    ''' <summary>Pure methane at the given flow, with an allowable back pressure of 10 bar.</summary>
    Sub Feed(c As FlarenetCase, source As SourceBase, massFlow As Double)
        Dim d = c.CurrentScenario.GetSourceData(source.UID)
        d.Composition("Methane") = 1
        d.AllowableBackPressure = 1000000
        d.MassFlow = massFlow
    End Sub
End Module
