Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>One pipe schedule row (metres).</summary>
    Public Class PipeSchedule
        ''' <summary>
        ''' Material, nominal size and schedule together identify a row; PipeDataService.Find
        ''' matches on all three.
        ''' </summary>
        Public Property Material As en_Material
        Public Property NominalSize As String
        Public Property Schedule As String
        ''' <summary>
        ''' OuterDiameter and WallThickness are held in metres; PipeDataService divides the
        ''' millimetre values in schedules.csv by 1000 when it loads them.
        ''' </summary>
        Public Property OuterDiameter As Double
        Public Property WallThickness As Double
        Public ReadOnly Property InternalDiameter As Double
            Get
                ' Worked example: an outer diameter of 0.1143 m with a 0.00602 m wall gives 0.1143
                ' - 2 × 0.00602 = 0.10226 m.
                Return OuterDiameter - 2 * WallThickness
            End Get
        End Property
    End Class

    ''' <summary>One fitting type: loss as an equivalent length (L/D) plus a fixed K.</summary>
    Public Class FittingData
        Public Property Name As String
        Public Property LD As Double
        Public Property K As Double
    End Class

    ''' <summary>A fitting on a pipe.</summary>
    Public Class PipeFitting
        Public Property Name As String
        ''' <summary>
        ''' Count defaults to 1, so a fitting added without a count stands for a single fitting.
        ''' </summary>
        Public Property Count As Integer = 1
    End Class

    ''' <summary>A pipe class entry: the schedule used for a nominal size and material, and whether design may pick it.</summary>
    Public Class PipeSize
        Public Property NominalSize As String
        Public Property Material As en_Material
        Public Property Schedule As String
        ''' <summary>
        ''' Available defaults to True, so an entry that SetSize adds, or that is built without the
        ''' flag, is offered to design until it is switched off.
        ''' </summary>
        Public Property Available As Boolean = True

        ''' <summary>From the schedule database; 0 when the schedule is not there.</summary>
        Public ReadOnly Property InternalDiameter As Double
            Get
                ' The lookup runs on every read and nothing is cached, so the bore follows edits
                ' to the schedule database. Material and nominal size must match exactly, but the
                ' schedule is matched ignoring case.
                Dim s = DataServices.PipeDataService.Find(Material, NominalSize, Schedule)
                Return If(s Is Nothing, 0, s.InternalDiameter)
            End Get
        End Property
    End Class

    ''' <summary>The case's pipe class (Data\pipeclass.csv when new).</summary>
    Public Class PipeSizeList
        Inherits List(Of PipeSize)

        ''' <summary>
        ''' This event is Shared, so SetSize raises it on every PipeSizeList instance and handlers
        ''' hear changes to all lists, not only the case's own.
        ''' </summary>
        Public Shared Event PipeSizeListUpdatedEvent(nominal As String, material As en_Material)

        ''' <summary>
        ''' Each row of pipeclass.csv gives the material's enum name in column 0 (Enum.Parse throws
        ''' on an unknown name), then the nominal size, then the schedule, then the availability as
        ''' text that CBool accepts, such as True or False.
        ''' </summary>
        Public Shared Function LoadDefault() As PipeSizeList
            Dim list As New PipeSizeList()
            list.AddRange(DataFile.Rows("pipeclass.csv").Select(Function(r) New PipeSize With {
                .Material = CType([Enum].Parse(GetType(en_Material), r(0)), en_Material), .NominalSize = r(1), .Schedule = r(2), .Available = CBool(r(3))}))
            Return list
        End Function

        ''' <summary>
        ''' The nominal text is compared case-sensitively. When entries are duplicated only the
        ''' first one is returned, and Nothing is returned when there is no match.
        ''' </summary>
        Public Function FindSize(nominal As String, material As en_Material) As PipeSize
            Return Me.FirstOrDefault(Function(s) s.NominalSize = nominal AndAlso s.Material = material)
        End Function

        ''' <summary>Sets the schedule and availability of a size (adding it when missing) and announces the change.</summary>
        Public Sub SetSize(nominal As String, material As en_Material, schedule As String, available As Boolean)
            ' SetSize updates an existing entry in place, so it never adds a second entry for the
            ' same nominal size and material.
            Dim s = FindSize(nominal, material)
            If s Is Nothing Then
                s = New PipeSize With {.NominalSize = nominal, .Material = material}
                Add(s)
            End If
            s.Schedule = schedule
            s.Available = available
            ' The event is raised even when the schedule and availability did not actually change.
            RaiseEvent PipeSizeListUpdatedEvent(nominal, material)
        End Sub

        ''' <summary>The available sizes of a material, smallest bore first (the sizes design may choose).</summary>
        Public Function AvailableSizes(material As en_Material) As List(Of PipeSize)
            ' A size whose schedule is missing from the database has an InternalDiameter of 0 and
            ' is dropped here. Each InternalDiameter read repeats the database lookup, once in the
            ' filter and once for the sort key.
            Return Me.Where(Function(s) s.Available AndAlso s.Material = material AndAlso s.InternalDiameter > 0).OrderBy(Function(s) s.InternalDiameter).ToList()
        End Function
    End Class

End Namespace

Namespace DataServices
    ''' <summary>The shipped pipe schedule (Data\schedules.csv, mm) and fittings (Data\fittings.csv) databases.</summary>
    Public Class PipeDataService
        ''' <summary>
        ''' Only SaveSchedules raises this event; editing the Schedules list in memory does not.
        ''' </summary>
        Public Shared Event ScheduleDataBaseUpdated()
        ''' <summary>
        ''' Both lists are loaded on first read and then kept for the life of the process, shared by
        ''' every case.
        ''' </summary>
        Private Shared _schedules As List(Of FlarenetFramework.PipeSchedule)
        Private Shared _fittings As List(Of FlarenetFramework.FittingData)

        Public Shared ReadOnly Property Schedules As List(Of FlarenetFramework.PipeSchedule)
            Get
                If _schedules Is Nothing Then
                    ' Worked example of the unit change: an OD of "114.3" in the file becomes
                    ' 0.1143 m. An unknown material name makes Enum.Parse throw.
                    _schedules = FlarenetFramework.DataFile.Rows("schedules.csv").Select(Function(r) New FlarenetFramework.PipeSchedule With {
                        .Material = CType([Enum].Parse(GetType(FlarenetFramework.Common.en_Material), r(0)), FlarenetFramework.Common.en_Material),
                        .NominalSize = r(1), .Schedule = r(2), .OuterDiameter = Num(r(3)) / 1000, .WallThickness = Num(r(4)) / 1000}).ToList()
                End If
                Return _schedules
            End Get
        End Property

        Public Shared ReadOnly Property Fittings As List(Of FlarenetFramework.FittingData)
            Get
                If _fittings Is Nothing Then
                    ' LD and K are stored exactly as read, with no unit conversion.
                    _fittings = FlarenetFramework.DataFile.Rows("fittings.csv").Select(Function(r) New FlarenetFramework.FittingData With {
                        .Name = r(0), .LD = Num(r(1)), .K = Num(r(2))}).ToList()
                End If
                Return _fittings
            End Get
        End Property

        ''' <summary>
        ''' Number parsing goes through DataFile.Num, and NominalSizes uses the same routine to
        ''' order sizes.
        ''' </summary>
        Private Shared Function Num(text As String) As Double
            Return FlarenetFramework.DataFile.Num(text)
        End Function

        Public Shared Function Find(material As FlarenetFramework.Common.en_Material, nominal As String, schedule As String) As FlarenetFramework.PipeSchedule
            Return Schedules.FirstOrDefault(Function(s) s.Material = material AndAlso s.NominalSize = nominal AndAlso String.Equals(s.Schedule, schedule, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Shared Function NominalSizes(material As FlarenetFramework.Common.en_Material) As List(Of String)
            ' Sizes are ordered by numeric value rather than as text, so "10" comes after "2".
            Return Schedules.Where(Function(s) s.Material = material).Select(Function(s) s.NominalSize).Distinct().OrderBy(Function(n) Num(n)).ToList()
        End Function

        Public Shared Function SchedulesOf(material As FlarenetFramework.Common.en_Material, nominal As String) As List(Of String)
            ' Schedules are returned in file order, and duplicates are kept.
            Return Schedules.Where(Function(s) s.Material = material AndAlso s.NominalSize = nominal).Select(Function(s) s.Schedule).ToList()
        End Function

        Public Shared Function FindFitting(name As String) As FlarenetFramework.FittingData
            ' Fitting names are matched ignoring case, and the first match wins.
            Return Fittings.FirstOrDefault(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Writes the edited schedules to the user's copy and announces the change.</summary>
        Public Shared Sub SaveSchedules()
            ' Diameters are multiplied by 1000 to turn metres back into the millimetres the file
            ' holds, which reverses the division done at load. Each number is formatted through
            ' ComponentDataService.Inv.
            FlarenetFramework.DataFile.Write("schedules.csv", "Material,Nominal,Schedule,OD_mm,Wall_mm", Schedules.Select(Function(s) String.Join(",",
                s.Material, s.NominalSize, s.Schedule, ComponentDataService.Inv(s.OuterDiameter * 1000), ComponentDataService.Inv(s.WallThickness * 1000))))
            ' The event is raised only after the write has returned.
            RaiseEvent ScheduleDataBaseUpdated()
        End Sub

        Public Shared Sub SaveFittings()
            ' Unlike SaveSchedules, this raises no event after writing.
            FlarenetFramework.DataFile.Write("fittings.csv", "Name,LD,K", Fittings.Select(Function(f) String.Join(",", f.Name, ComponentDataService.Inv(f.LD), ComponentDataService.Inv(f.K))))
        End Sub
    End Class
End Namespace
