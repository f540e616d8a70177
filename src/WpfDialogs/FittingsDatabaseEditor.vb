Imports DataServices
Imports FlarenetFramework.Common

''' <summary>The fittings database (loss as L/D and K); a change is announced as a preference database update.</summary>
Public Class FittingsDatabaseEditor
    Inherits DatabaseEditorBase(Of FittingData)

    Public Sub New()
        MyBase.New(("Name", en_UnitType.None), ("LD", en_UnitType.None), ("K", en_UnitType.None))
        Fill()
    End Sub

    Public Sub RefreshData()
        Fill()
    End Sub

    Protected Overrides ReadOnly Property Database As List(Of FittingData)
        Get
            Return PipeDataService.Fittings
        End Get
    End Property

    Protected Overrides Sub Save()
        PipeDataService.SaveFittings()
        FlarenetApplication.Instance.GetPreferences().RaisePreferenceDatabaseUpdated()
    End Sub
End Class
