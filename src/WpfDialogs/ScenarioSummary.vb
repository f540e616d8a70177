''' <summary>One row per rated scenario: total flow, highest Mach and rho v2, highest back pressure ratio.</summary>
Public Class ScenarioSummary
    Inherits ResultsGrid

    Public Sub New()
        MyBase.New(GetType(ScenarioResults), "ScenarioName", "Mode", "TotalFlow", "MaxMach", "MaxRhoV2", "MaxBackPressureRatio")
    End Sub

    Protected Overrides Function Items(c As FlarenetCase) As IEnumerable
        Return c.CurrentSolver?.AllResults()
    End Function
End Class
