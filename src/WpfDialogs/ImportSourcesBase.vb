Imports FlarenetFramework.Common

''' <summary>
''' A modal window listing the candidate sources a file or simulation case gives (name, valve type, flow, pressure,
''' temperature, MW, composition); the user picks those to import and their valve type. After OK the caller runs
''' ImportSourceData, which creates or updates the case's relief and control valves; after Cancel, ImportCancel.
''' </summary>
Public MustInherit Class ImportSourcesBase
    Inherits FileWizard

    ''' <summary>
    ''' Each of these four events is raised again unchanged from the mapper's event of the same
    ''' name, so callers subscribe to the dialog and never reach the private mapper.
    ''' </summary>
    Public Event AddUOToPFD(type As Integer, valveName As String)
    Public Event DeleteUOFromPFD(uo As UnitOperationBase)
    Public Event UpdateUOFromImportEvent(sender As Object, nodes As List(Of UnitOperationBase))
    Public Event UnrecognizedPureComponent(componentName As String)

    ''' <summary>
    ''' The reader a subclass passes in. FileChosen calls it with the picked path, and any exception
    ''' it throws is caught and shown there.
    ''' </summary>
    Private ReadOnly _read As Func(Of String, List(Of ImportSource))
    ''' <summary>
    ''' This is the grid's ItemsSource, so adding or clearing changes the rows at once. FileChosen,
    ''' Accept, ImportSourceData and ImportCancel all share it.
    ''' </summary>
    Private ReadOnly _sources As New ObservableCollection(Of ImportSource)
    ''' <summary>
    ''' WithEvents is needed for the Handles clauses below, which forward the mapper's events.
    ''' </summary>
    Private WithEvents _mapper As New ImportSourceMapper()

    ''' <summary>read gives the candidate sources of the file the user picks.</summary>
    Protected Sub New(title As String, filter As String, read As Func(Of String, List(Of ImportSource)))
        MyBase.New(title, "Choose the file, then tick the sources to import and their valve type.", "Import",
                   filter & "|All files (*.*)|*.*", False, FnetResources.ResourceHelper.ExampleCasesFolder)
        _read = read
        Width = 820
        Dim grid As New DataGrid With {.ItemsSource = _sources, .AutoGenerateColumns = False, .CanUserAddRows = False, .Height = 260}
        grid.Columns.Add(New DataGridCheckBoxColumn With {.Header = "Import", .Binding = New Binding("Selected")})
        grid.Columns.Add(New DataGridTextColumn With {.Header = "Name", .Binding = New Binding("Name"), .IsReadOnly = True})
        ' The integer ValveType binds through the Key: 0 shows as control valve and 1 as relief
        ' valve.
        grid.Columns.Add(New DataGridComboBoxColumn With {.Header = "Valve type", .SelectedValuePath = "Key", .DisplayMemberPath = "Value",
            .ItemsSource = New Dictionary(Of Integer, String) From {{0, "Control valve"}, {1, "Relief valve"}}, .SelectedValueBinding = New Binding("ValveType")})
        ' Builds the header suffix from the SI unit text, so the Flow, Pressure and Temperature
        ' headers name the unit the values are shown in.
        Dim unit = Function(q As en_UnitType) " (" & UnitConverter.UnitText(q, en_Units.SI) & ")"
        ' Each entry is "property|header". For example, "MolecularWeight|MW" splits into a
        ' read-only column bound to MolecularWeight with the header MW. Only the first three
        ' entries carry a unit suffix.
        For Each c In {"MassFlow|Flow" & unit(en_UnitType.MassFlow), "Pressure|Pressure" & unit(en_UnitType.Pressure),
                       "Temperature|Temperature" & unit(en_UnitType.Temperature), "MolecularWeight|MW", "CompositionText|Composition", "Problem|Problem"}
            Dim p = c.Split("|"c)
            grid.Columns.Add(New DataGridTextColumn With {.Header = p(1), .Binding = New Binding(p(0)), .IsReadOnly = True})
        Next
        Body = grid
    End Sub

    Protected Overrides Sub FileChosen(path As String)
        ' Clearing first means a failed read leaves the grid empty, not showing the previous
        ' file's sources.
        _sources.Clear()
        Try
            For Each s In _read(path)
                _sources.Add(s)
            Next
        Catch ex As Exception
            ' The error text is shown, and the grid stays empty for this file.
            MessageBox.Show(Me, ex.Message, Title)
        End Try
    End Sub

    Protected Overrides Function Accept(path As String) As Boolean
        ' OK needs at least one ticked source whose Problem is empty. A ticked source that has a
        ' problem text does not count.
        If _sources.Any(Function(s) s.Selected AndAlso s.Problem = "") Then Return True
        MessageBox.Show(Me, "Tick at least one source without a problem.", Title)
        Return False
    End Function

    ''' <summary>Puts the picked sources into the current case.</summary>
    Public Sub ImportSourceData()
        ' The whole collection goes to the mapper, ticked rows and unticked rows alike.
        _mapper.Import(FlarenetApplication.Instance.CurrentCase, _sources, Me)
    End Sub

    Public Sub ImportCancel()
        ' Drops the sources that were read. Nothing is written to the case.
        _sources.Clear()
    End Sub

    Private Sub OnAdd(type As Integer, valveName As String) Handles _mapper.AddUOToPFD
        RaiseEvent AddUOToPFD(type, valveName)
    End Sub

    Private Sub OnDelete(uo As UnitOperationBase) Handles _mapper.DeleteUOFromPFD
        RaiseEvent DeleteUOFromPFD(uo)
    End Sub

    Private Sub OnUpdate(sender As Object, nodes As List(Of UnitOperationBase)) Handles _mapper.UpdateUOFromImportEvent
        RaiseEvent UpdateUOFromImportEvent(sender, nodes)
    End Sub

    Private Sub OnUnrecognized(componentName As String) Handles _mapper.UnrecognizedPureComponent
        RaiseEvent UnrecognizedPureComponent(componentName)
    End Sub
End Class
