Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>The case's solver. Rating, design, run control and the dynamic run are written in other parts.</summary>
    Partial Public Class Solver
        Public Sub New(owner As FlarenetCase)
            Me.Owner = owner
        End Sub

        Public ReadOnly Property Owner As FlarenetCase
        Public Property CalculationMode As en_CalculationMode
        Public Property SolverEngine As en_SolverOption
        Public Property IsRunning As Boolean
    End Class

    ''' <summary>A data logger stored in the case; what it records is written with the dynamic run.</summary>
    Partial Public Class DataLoggerObject
        Public Property Name As String
    End Class

End Namespace
