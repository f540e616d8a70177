Imports DataServices
Imports FlarenetFramework.Common
Imports FnetUtilities

''' <summary>
''' The pipe class: one row per nominal size and material of the schedule database, with its schedule and whether
''' design may pick it. OK writes the changed rows to the case's pipe class, marking the case modified and its scenarios
''' out of date; both commands ask to close the window.
''' </summary>
Public Class PipeClassWindowViewModel
    Public Event CloseWindowRequest()

    Private ReadOnly _sizes As PipeSizeList

    Public Sub New(pipeSizes As PipeSizeList)
        _sizes = pipeSizes
        Rows = New List(Of PipeClassRow)
        For Each material As en_Material In [Enum].GetValues(GetType(en_Material))
            For Each nominal In PipeDataService.NominalSizes(material)
                Dim size = pipeSizes.FindSize(nominal, material)
                Rows.Add(New PipeClassRow(nominal, material, If(size?.Schedule, PipeDataService.SchedulesOf(material, nominal)(0)), size IsNot Nothing AndAlso size.Available))
            Next
        Next
        OkCommand = New RelayCommand(Sub(p) Apply())
        CancelCommand = New RelayCommand(Sub(p) RaiseEvent CloseWindowRequest())
    End Sub

    Public ReadOnly Property Rows As List(Of PipeClassRow)
    Public ReadOnly Property OkCommand As ICommand
    Public ReadOnly Property CancelCommand As ICommand

    Public Sub Apply()
        For Each r In Rows.Where(Function(x) x.Changed)
            _sizes.SetSize(r.NominalSize, r.Material, r.Schedule, r.Available)
        Next
        If Rows.Any(Function(x) x.Changed) Then FlarenetApplication.Instance.CurrentCase?.ScenManager.SetDirtyStatus(True)
        RaiseEvent CloseWindowRequest()
    End Sub
End Class

Public Class PipeClassRow
    Private ReadOnly _oldSchedule As String
    Private ReadOnly _oldAvailable As Boolean

    Public Sub New(nominal As String, material As en_Material, schedule As String, available As Boolean)
        NominalSize = nominal
        Me.Material = material
        _oldSchedule = schedule
        _oldAvailable = available
        Me.Schedule = schedule
        Me.Available = available
        Schedules = PipeDataService.SchedulesOf(material, nominal)
    End Sub

    Public ReadOnly Property NominalSize As String
    Public ReadOnly Property Material As en_Material
    Public ReadOnly Property Schedules As List(Of String)
    Public Property Schedule As String
    Public Property Available As Boolean

    Public ReadOnly Property Changed As Boolean
        Get
            Return Schedule <> _oldSchedule OrElse Available <> _oldAvailable
        End Get
    End Property
End Class
