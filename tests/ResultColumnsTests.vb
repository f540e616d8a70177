Imports FlarenetFramework
Imports FlarenetFramework.Common
Imports WpfDialogs

Public Class ResultColumnsTests
    <Fact>
    Public Sub RowsShowTheRatedPipesInTheChosenUnitSetAndDecimals()
        Dim c As New FlarenetCase()
        c.AddComponent(DataServices.ComponentDataService.Find("Methane"))
        Dim rv As New ReliefValve With {.Name = "RV"}, p1 As New Pipe With {.Name = "P1", .Length = 50}, tee As New Tee,
            p2 As New Pipe With {.Name = "P2", .Length = 80}, tip As New FlareTip
        AddChain(c, rv, p1, tee, p2, tip)
        Feed(c, rv, 3)
        c.CurrentSolver.RunRating()
        Dim r = c.CurrentSolver.GetResults(c.CurrentScenario)
        ' Units and decimals are changed after the run, so headers and cells take them from the
        ' preferences passed in, not from the results.
        c.Preferences.Units = en_Units.British
        c.Preferences.ResultsDecimals = 2

        ' Columns are named by PipeResult properties; the headers add the unit from the British
        ' set to each numeric column.
        Dim cols As New ResultColumns(GetType(PipeResult), "Name", "UpstreamPressure", "MassFlow", "Choked")
        Assert.Equal({"Name", "Upstream Pressure (psia)", "Mass Flow (lb/h)", "Choked"}, cols.Headers(c.Preferences))
        Dim rows = cols.Rows(r.Pipes, c.Preferences)
        ' Rows follow the rated pipes in the order P1, P2, and each row keeps its result object as
        ' Item.
        Assert.Equal({"P1", "P2"}, rows.Select(Function(x) CStr(x.Cells(0))))
        Assert.Same(r.Pipe("P2"), rows(1).Item)
        ' The expected cell is the stored value divided by the fixed factor and rounded to the two
        ' decimals set above; mass flow 3 is checked the same way.
        Assert.Equal(Math.Round(r.Pipe("P1").UpstreamPressure / 6894.757, 2), CDbl(rows(0).Cells(1)), 6)
        Assert.Equal(Math.Round(3 / 0.0001259979, 2), CDbl(rows(1).Cells(2)), 6)
        ' The Boolean cell stays an unformatted False object.
        Assert.Equal(CObj(False), rows(0).Cells(3))
    End Sub
End Class
