''' <summary>The current scenario's knock-out drums: gas velocity against the droplets' settling velocity.</summary>
Public Class KODrums
    Inherits ResultsGrid

    Public Sub New()
        MyBase.New(GetType(KODrumResult), "Name", "Pressure", "Temperature", "MassFlow", "VolumeFlow", "GasDensity", "GasVelocity",
                   "SettlingVelocity", "Separates")
    End Sub

    Protected Overrides Function Items(c As FlarenetCase) As IEnumerable
        Return Results(c)?.KODrums
    End Function
End Class
