''' <summary>The current scenario's sources: flow, temperature and back pressure against the allowable one.</summary>
Public Class SourceSummary
    Inherits ResultsGrid

    Public Sub New()
        MyBase.New(GetType(SourceResult), "Name", "Ignored", "MassFlow", "Temperature", "BackPressure", "AllowableBackPressure",
                   "BackPressureExceeded")
    End Sub

    Protected Overrides Function Items(c As FlarenetCase) As IEnumerable
        Return Results(c)?.Sources
    End Function
End Class
