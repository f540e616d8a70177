Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>A pure or hypothetical component (SI: K, Pa, kg/kmol; ideal-gas Cp = A + BT + CT² + DT³ in J/mol/K).</summary>
    Public Class Component
        Public Property Name As String
        Public Property MolecularWeight As Double
        <Unit(en_UnitType.Temperature)> Public Property CriticalTemperature As Double
        <Unit(en_UnitType.Pressure)> Public Property CriticalPressure As Double
        Public Property AcentricFactor As Double
        <Unit(en_UnitType.Temperature)> Public Property NormalBoilingPoint As Double
        Public Property CpA As Double
        Public Property CpB As Double
        Public Property CpC As Double
        Public Property CpD As Double
        ''' <summary>Gas viscosity at 298.15 K, Pa·s.</summary>
        <Unit(en_UnitType.Viscosity)> Public Property ReferenceViscosity As Double
        Public Property Hypothetical As Boolean

        ''' <summary>
        ''' Evaluates the cubic in nested (Horner) form, so each power of t is built by repeated
        ''' multiplication. For example, CpA 10, CpB 0.1 and CpC = CpD = 0 at t 300 give 10 +
        ''' 300·0.1 = 40 J/mol/K.
        ''' </summary>
        Public Function IdealGasCp(t As Double) As Double
            Return CpA + t * (CpB + t * (CpC + t * CpD))
        End Function

        ''' <summary>Gas viscosity at t, scaled from the reference value with the Yoon–Thodos temperature function.</summary>
        Public Function Viscosity(t As Double) As Double
            ' The Yoon–Thodos constants cancel in the ratio, so only the shape of its temperature
            ' curve is used and t = 298.15 K returns ReferenceViscosity exactly.
            ' CriticalTemperature must be positive for the result to be finite.
            Return ReferenceViscosity * YoonThodos(t / CriticalTemperature) / YoonThodos(298.15 / CriticalTemperature)
        End Function

        ''' <summary>
        ''' Yoon–Thodos reduced-temperature group. Viscosity uses it as a ratio, and
        ''' EstimateCritical scales it to an absolute value.
        ''' </summary>
        Private Shared Function YoonThodos(tr As Double) As Double
            Return 46.1 * tr ^ 0.618 - 20.4 * Math.Exp(-0.449 * tr) + 19.4 * Math.Exp(-4.058 * tr) + 1
        End Function

        ''' <summary>
        ''' Estimates a hypothetical's critical constants, acentric factor, ideal-gas Cp and viscosity from its
        ''' molecular weight and normal boiling point (Riazi–Daubert 1980, Edmister, alkane Cp per CH2, Yoon–Thodos).
        ''' </summary>
        Public Sub EstimateCritical()
            ' Zero or negative inputs leave every property as it was, rather than feeding
            ' fractional powers and logarithms with them.
            If MolecularWeight <= 0 OrElse NormalBoilingPoint <= 0 Then Return
            ' The Riazi–Daubert correlations work in degrees Rankine, so the boiling point in K is
            ' multiplied by 1.8.
            Dim tb = NormalBoilingPoint * 1.8
            ' Specific gravity is found by inverting the Riazi–Daubert molecular weight
            ' correlation, MW = 4.5673e-5·Tb^2.1962·SG^-1.0164, for SG.
            Dim sg = (0.000045673 * tb ^ 2.1962 / MolecularWeight) ^ (1 / 1.0164)
            ' The correlation gives °R, and dividing by 1.8 returns kelvin.
            CriticalTemperature = 24.2787 * tb ^ 0.58848 * sg ^ 0.3596 / 1.8
            ' The correlation gives psia, and multiplying by 6894.757 Pa/psi stores the pressure
            ' in Pa.
            CriticalPressure = 3122810000.0 * tb ^ -2.3125 * sg ^ 2.3201 * 6894.757
            ' Edmister's rule needs Pc in atm, hence the division by 101325. CriticalTemperature
            ' must exceed NormalBoilingPoint, or the denominator becomes zero or negative.
            AcentricFactor = 3 / 7 * Math.Log10(CriticalPressure / 101325) / (CriticalTemperature / NormalBoilingPoint - 1) - 1
            ' The count of CH2 groups beyond n-heptane (MW 100.204, CH2 14.027). For example, MW
            ' 114.231 gives n ≈ 1.0, and n-heptane itself gives n = 0.
            Dim n = (MolecularWeight - 100.204) / 14.027
            ' Each Cp coefficient is the n-heptane value plus a fixed increment per CH2 group.
            CpA = -5.146 - 0.95 * n
            CpB = 0.6762 + 0.095 * n
            CpC = -0.0003651 - 0.0000544 * n
            CpD = 0.00000007658 + 0.00000001197 * n
            ' The Yoon–Thodos ξ parameter. 2173.4241 equals 101325^(2/3), which lets Pc be used in
            ' Pa where the correlation expects atm.
            Dim xi = 2173.4241 * CriticalTemperature ^ (1 / 6) / (Math.Sqrt(MolecularWeight) * CriticalPressure ^ (2 / 3))
            ' The Yoon–Thodos group divided by ξ and scaled to Pa·s gives the 298.15 K viscosity,
            ' which Viscosity(t) then rescales.
            ReferenceViscosity = YoonThodos(298.15 / CriticalTemperature) * 0.00000001 / xi
        End Sub

        ''' <summary>
        ''' A shallow copy, which is fully independent here because every property is a value type
        ''' or an immutable String. Find relies on it so edits do not reach the shared database
        ''' list.
        ''' </summary>
        Public Function Clone() As Component
            Return DirectCast(MemberwiseClone(), Component)
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>Ideal-gas mixture properties with a second-virial (Pitzer) correction for Z and Joule–Thomson.</summary>
    Public Class Fluid
        ''' <summary>
        ''' In J/mol/K, matching Cp per mole and a virial coefficient in m³/mol.
        ''' </summary>
        Public Const R As Double = 8.314462
        ''' <summary>
        ''' Paired by index with _y.
        ''' </summary>
        Private ReadOnly _c As Component()
        ''' <summary>
        ''' Normalised in the constructor, so the fractions sum to 1.
        ''' </summary>
        Private ReadOnly _y As Double()

        ''' <summary>Mole fractions are normalised; throws when they sum to zero.</summary>
        Public Sub New(components As IList(Of Component), moleFractions As IList(Of Double))
            Dim sum = moleFractions.Sum()
            If sum <= 0 Then Throw New Exceptions.DataInvalidException("The composition is empty.")
            _c = components.ToArray()
            ' For example, fractions 2 and 3 become 0.4 and 0.6.
            _y = moleFractions.Select(Function(x) x / sum).ToArray()
        End Sub

        ''' <summary>
        ''' Mole-fraction-weighted sum over the components. It serves both for mixture properties
        ''' and for Kay's-rule pseudo-critical constants.
        ''' </summary>
        Private Function Mix(f As Func(Of Component, Double)) As Double
            Dim s = 0.0
            For i = 0 To _c.Length - 1
                s += _y(i) * f(_c(i))
            Next
            Return s
        End Function

        ''' <summary>kg/kmol.</summary>
        Public Function MolecularWeight() As Double
            Return Mix(Function(c) c.MolecularWeight)
        End Function

        ''' <summary>Ideal-gas molar Cp, J/mol/K.</summary>
        Public Function Cp(t As Double) As Double
            Return Mix(Function(c) c.IdealGasCp(t))
        End Function

        ''' <summary>
        ''' Uses the ideal-gas Cv = Cp − R. For example, Cp 29.1 gives 29.1 / 20.786 ≈ 1.40.
        ''' </summary>
        Public Function CpCv(t As Double) As Double
            Dim c = Cp(t)
            Return c / (c - R)
        End Function

        ''' <summary>Second virial coefficient (m³/mol) and its temperature derivative, Pitzer–Tsonopoulos with Kay's rule.</summary>
        Private Sub Virial(t As Double, ByRef b As Double, ByRef dbdt As Double)
            ' Kay's rule: the pseudo-critical Tc, Pc and ω are plain mole-fraction averages.
            Dim tc = Mix(Function(c) c.CriticalTemperature), pc = Mix(Function(c) c.CriticalPressure), w = Mix(Function(c) c.AcentricFactor)
            Dim tr = t / tc
            ' B0 = 0.083 − 0.422/Tr^1.6 and B1 = 0.139 − 0.172/Tr^4.2, combined as B·Pc/(R·Tc) =
            ' B0 + ω·B1.
            b = R * tc / pc * (0.083 - 0.422 / tr ^ 1.6 + w * (0.139 - 0.172 / tr ^ 4.2))
            ' The analytic derivative of the line above: 0.422·1.6 = 0.6752 and 0.172·4.2 =
            ' 0.7224, and the 1/Tc from dTr/dT cancels the Tc factor.
            dbdt = R / pc * (0.6752 / tr ^ 2.6 + w * 0.7224 / tr ^ 5.2)
        End Sub

        Public Function Z(t As Double, p As Double) As Double
            Dim b, d As Double
            Virial(t, b, d)
            ' The truncated virial form, with B in m³/mol and p in Pa. For example, B −1e-4, p 1e6
            ' and T 300 give 1 − 100/2494 ≈ 0.96.
            Return 1 + b * p / (R * t)
        End Function

        ''' <summary>kg/m³.</summary>
        Public Function Density(t As Double, p As Double) As Double
            ' MW in kg/kmol divided by 1000 gives kg/mol, so ρ = p·M/(Z·R·T). For example, MW 29
            ' at 101325 Pa and 300 K with Z ≈ 1 gives about 1.18 kg/m³.
            Return p * MolecularWeight() / 1000 / (Z(t, p) * R * t)
        End Function

        ''' <summary>Pa·s (Herning–Zipperer).</summary>
        Public Function Viscosity(t As Double) As Double
            ' Herning–Zipperer weights each component by y·√M, and the denominator normalises
            ' those weights.
            Return Mix(Function(c) c.Viscosity(t) * Math.Sqrt(c.MolecularWeight)) / Mix(Function(c) Math.Sqrt(c.MolecularWeight))
        End Function

        ''' <summary>Temperature after an isenthalpic expansion from (t, p1) to p2.</summary>
        Public Function OutletTemperature(t As Double, p1 As Double, p2 As Double) As Double
            ' The virial Joule–Thomson coefficient (T·dB/dT − B)/Cp, in K/Pa, is integrated by
            ' explicit Euler over 20 equal pressure steps. It is re-evaluated at each new
            ' temperature. For example, 1e6 Pa to 1e5 Pa gives steps of −45000 Pa.
            Const steps = 20
            For i = 1 To steps
                Dim b, d As Double
                Virial(t, b, d)
                t += (t * d - b) / Cp(t) * (p2 - p1) / steps
            Next
            Return t
        End Function
    End Class

End Namespace

Namespace DataServices
    ''' <summary>The shipped component database (Data\components.csv).</summary>
    Public Class ComponentDataService
        ''' <summary>
        ''' Loaded once per process and shared. Edits to the returned list persist in memory until
        ''' Save writes them.
        ''' </summary>
        Private Shared _components As List(Of FlarenetFramework.Component)

        Public Shared ReadOnly Property Components As List(Of FlarenetFramework.Component)
            Get
                If _components Is Nothing Then
                    ' Column order matches the Save header. Pc in kPa becomes Pa (×1000), and
                    ' viscosity in µPa·s becomes Pa·s (×1e-6).
                    _components = FlarenetFramework.DataFile.Rows("components.csv").Select(Function(r) New FlarenetFramework.Component With {
                        .Name = r(0), .MolecularWeight = Num(r(1)), .CriticalTemperature = Num(r(2)), .CriticalPressure = Num(r(3)) * 1000,
                        .AcentricFactor = Num(r(4)), .NormalBoilingPoint = Num(r(5)), .CpA = Num(r(6)), .CpB = Num(r(7)), .CpC = Num(r(8)),
                        .CpD = Num(r(9)), .ReferenceViscosity = Num(r(10)) * 0.000001}).ToList()
                End If
                Return _components
            End Get
        End Property

        Private Shared Function Num(text As String) As Double
            Return FlarenetFramework.DataFile.Num(text)
        End Function

        ''' <summary>A copy of the named database component, or Nothing.</summary>
        Public Shared Function Find(name As String) As FlarenetFramework.Component
            ' Matches names case-insensitively, and the first match wins when names repeat. A
            ' missing name gives Nothing; a found one gives a copy the caller may edit freely.
            Return Components.FirstOrDefault(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))?.Clone()
        End Function

        ''' <summary>Writes the database (edited by the database screen) to the user's copy.</summary>
        Public Shared Sub Save()
            ' Reverses the load conversions, writing Pc in kPa and viscosity in µPa·s, so a later
            ' load restores the same values.
            FlarenetFramework.DataFile.Write("components.csv", "Name,MW,Tc_K,Pc_kPa,Omega,NBP_K,CpA,CpB,CpC,CpD,Visc298_uPas",
                Components.Select(Function(c) String.Join(",", c.Name, Inv(c.MolecularWeight), Inv(c.CriticalTemperature), Inv(c.CriticalPressure / 1000),
                    Inv(c.AcentricFactor), Inv(c.NormalBoilingPoint), Inv(c.CpA), Inv(c.CpB), Inv(c.CpC), Inv(c.CpD), Inv(c.ReferenceViscosity * 1000000))))
        End Sub

        Friend Shared Function Inv(v As Double) As String
            ' The round-trip "R" format with the invariant culture keeps '.' as the decimal mark,
            ' which cannot clash with the comma separators, and reloads the exact Double.
            Return v.ToString("R", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
