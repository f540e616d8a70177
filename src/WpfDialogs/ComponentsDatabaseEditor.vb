Imports DataServices
Imports FlarenetFramework.Common

''' <summary>The pure component database; a change is announced as a preference database update.</summary>
Public Class ComponentsDatabaseEditor
    Inherits DatabaseEditorBase(Of FlarenetFramework.Component)

    Public Sub New()
        ' Each tuple pairs a component property name with the unit type its column uses; molecular
        ' weight, acentric factor and the Cp coefficients use no unit type.
        MyBase.New(("Name", en_UnitType.None), ("MolecularWeight", en_UnitType.None), ("CriticalTemperature", en_UnitType.Temperature),
                   ("CriticalPressure", en_UnitType.Pressure), ("AcentricFactor", en_UnitType.None), ("NormalBoilingPoint", en_UnitType.Temperature),
                   ("CpA", en_UnitType.None), ("CpB", en_UnitType.None), ("CpC", en_UnitType.None), ("CpD", en_UnitType.None),
                   ("ReferenceViscosity", en_UnitType.Viscosity))
        ' Fill loads the rows from Database as the editor is built; RefreshData runs it again to
        ' reload them.
        Fill()
    End Sub

    Public Sub RefreshData()
        Fill()
    End Sub

    Protected Overrides ReadOnly Property Database As List(Of FlarenetFramework.Component)
        Get
            ' Rows are read from the component list that ComponentDataService holds, and Save
            ' below stores it through the same service.
            Return ComponentDataService.Components
        End Get
    End Property

    Protected Overrides Sub Save()
        ComponentDataService.Save()
        ' The preference update notice is raised only after the save call.
        FlarenetApplication.Instance.GetPreferences().RaisePreferenceDatabaseUpdated()
    End Sub
End Class
