''' <summary>The solver's messages of the last run (status, sizes chosen, warnings, errors).</summary>
Public Class Messages
    Inherits ResultsGrid

    Public Sub New()
        MyBase.New(GetType(Message), "Time", "Category", "Source", "Text")
    End Sub

    Protected Overrides Function Items(c As FlarenetCase) As IEnumerable
        SyncLock c.Messages
            Return c.Messages.ToList()
        End SyncLock
    End Function
End Class
