Imports DataServices
Imports FlarenetFramework.Common

''' <summary>The pipe schedule database of one material; a change raises PipeDataService.ScheduleDataBaseUpdated.</summary>
Public Class PipeScheduleDatabaseEditor
    Inherits DatabaseEditorBase(Of PipeSchedule)

    ''' <summary>
    ''' The combo starts at the first material because the Material property casts SelectedItem to
    ''' EnumItem, and the first Fill runs before the user picks anything.
    ''' </summary>
    Private ReadOnly _material As New ComboBox With {.ItemsSource = GetEnumItems(GetType(en_Material)), .MinWidth = 160, .SelectedIndex = 0}

    Public Sub New()
        ' Each column pairs a PipeSchedule field with its unit type: size and schedule are
        ' unitless text, while diameter and wall thickness are converted as Diameter.
        MyBase.New(("NominalSize", en_UnitType.None), ("Schedule", en_UnitType.None), ("OuterDiameter", en_UnitType.Diameter), ("WallThickness", en_UnitType.Diameter))
        Top.Children.Add(New Label With {.Content = "Material"})
        Top.Children.Add(_material)
        ' Any change of material refills the grid with that material's schedules.
        AddHandler _material.SelectionChanged, Sub() Fill()
        Fill()
    End Sub

    ''' <summary>Shows the database again; selectFirstMaterial goes back to the first material.</summary>
    Public Sub RefreshData(selectFirstMaterial As Boolean)
        If selectFirstMaterial Then _material.SelectedIndex = 0
        Fill()
    End Sub

    Private ReadOnly Property Material As en_Material
        Get
            Return CType(DirectCast(_material.SelectedItem, EnumItem).Value, en_Material)
        End Get
    End Property

    Protected Overrides ReadOnly Property Database As List(Of PipeSchedule)
        Get
            Return PipeDataService.Schedules
        End Get
    End Property

    Protected Overrides Function Shown() As IEnumerable(Of PipeSchedule)
        ' Every material's schedules share one list, so the grid filters it down to the selected
        ' material.
        Return Database.Where(Function(s) s.Material = Material)
    End Function

    Protected Overrides Sub InitNew(item As PipeSchedule)
        ' A new row takes the selected material, so it passes the Shown filter and stays in view.
        item.Material = Material
    End Sub

    Protected Overrides Sub Save()
        PipeDataService.SaveSchedules()
    End Sub
End Class
