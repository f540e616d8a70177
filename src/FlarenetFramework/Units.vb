Imports System.Reflection
Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>The quantity of a model property, so that grids and editors can show it in display units.</summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public Class UnitAttribute
        Inherits Attribute
        Public Sub New(unitType As en_UnitType)
            Me.UnitType = unitType
        End Sub
        Public ReadOnly Property UnitType As en_UnitType
    End Class

    ''' <summary>
    ''' Converts between engine values (SI base units) and the display units of a unit set (Data\units.csv:
    ''' per quantity and set "unit;factor[;offset]", engine value = display value * factor + offset).
    ''' </summary>
    Public Class UnitConverter
        Private Shared _table As Dictionary(Of String, String())
        Private Shared ReadOnly _sets As String() = {"FNET_UNITS_FLARE_NET", "SI", "Metric", "British", "TcA_Scms"}

        Private Shared Function Cell(q As en_UnitType, units As en_Units) As String()
            If _table Is Nothing Then
                _table = DataFile.Rows("units.csv").ToDictionary(Function(r) r(0), Function(r) r)
            End If
            If units = en_Units.FNET_UNITS_UNDEFINED Then units = FlarenetApplication.Instance.GetPreferences().Units
            Dim row As String() = Nothing
            If q = en_UnitType.None OrElse Not _table.TryGetValue(q.ToString(), row) Then Return {"", "1", "0"}
            Return (row(1 + Array.IndexOf(_sets, units.ToString())) & ";0").Split(";"c)
        End Function

        Public Shared Function ToDisplay(q As en_UnitType, value As Double, Optional units As en_Units = en_Units.FNET_UNITS_UNDEFINED) As Double
            Dim c = Cell(q, units)
            Return (value - DataFile.Num(c(2))) / DataFile.Num(c(1))
        End Function

        Public Shared Function FromDisplay(q As en_UnitType, value As Double, Optional units As en_Units = en_Units.FNET_UNITS_UNDEFINED) As Double
            Dim c = Cell(q, units)
            Return value * DataFile.Num(c(1)) + DataFile.Num(c(2))
        End Function

        Public Shared Function UnitText(q As en_UnitType, Optional units As en_Units = en_Units.FNET_UNITS_UNDEFINED) As String
            Return Cell(q, units)(0)
        End Function

        ''' <summary>The quantity of a property as its Unit attribute gives it, or None.</summary>
        Public Shared Function UnitTypeOf(t As Type, propertyName As String) As en_UnitType
            Dim a = t.GetProperty(propertyName)?.GetCustomAttribute(Of UnitAttribute)()
            Return If(a Is Nothing, en_UnitType.None, a.UnitType)
        End Function
    End Class

End Namespace
