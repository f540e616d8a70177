''' <summary>
''' A candidate source read from a text file or a simulation case, in the SI unit set (kg/h, kPa absolute, C);
''' Nothing where the source gave no value. Valve type 0 is a control valve, 1 a relief valve.
''' </summary>
Public Class ImportSource
    Public Property Name As String = ""
    Public Property ValveType As Integer = 1
    Public Property MassFlow As Double?
    Public Property Pressure As Double?
    Public Property Temperature As Double?
    Public Property MolecularWeight As Double?
    ''' <summary>Mole fractions by component name.</summary>
    Public ReadOnly Property Composition As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Whether the user picked it; only sources without a problem can be imported.</summary>
    Public Property Selected As Boolean
    ''' <summary>Why it cannot be imported; empty when it can.</summary>
    Public Property Problem As String = ""

    Public ReadOnly Property CompositionText As String
        Get
            Return String.Join(", ", Composition.Select(Function(c) c.Key & " " & c.Value.ToString("G4")))
        End Get
    End Property

    ''' <summary>Sets Problem for a missing name or flow, and picks the source when it has none.</summary>
    Public Sub Check()
        Problem = If(Name = "", "missing name", If(MassFlow.HasValue, "", "missing flow"))
        Selected = Problem = ""
    End Sub
End Class
