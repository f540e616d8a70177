''' <summary>The flow map: each pipe's route, a bar as long as its share of the largest flow, its flow and the chosen result (red when it breaks a limit). DataContext: a FlowMapViewModel.</summary>
Partial Public Class WPFFlowMap
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
