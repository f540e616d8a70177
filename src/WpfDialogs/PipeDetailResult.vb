Imports AspenTech.Visualisation.CommonShell
Imports FlarenetFramework.Common

''' <summary>
''' The detailed results of one pipe in the current scenario, one row per point along it (inlet first): pressure and
''' flow, physical properties or composition (CompositionNo 0 molar, 1 mass), as the screen it came from. Phases
''' grouped shows the fluid; extended splits each phase property into vapour and liquid (the engine's fluid is all
''' vapour, so the liquid columns stay empty). The switch is taken from SwitchPhasesClicked while the table is shown.
''' </summary>
Public Class PipeDetailResult
    Inherits UserControl

    Private Shared ReadOnly PhaseFree As String() = {"Distance", "Pressure", "Temperature", "Mass Flow"}
    Private ReadOnly _pipeName As String, _parent As en_ScreenParent
    Private ReadOnly _grid As New ResultGrid
    Private _extended As Boolean

    Public Property CompositionNo As Integer

    Public Sub New(pipeName As String, parent As en_ScreenParent, window As CommonShellWindow)
        _pipeName = pipeName
        _parent = parent
        Content = _grid
        Dim ev = window?.EventAggregator?.GetEvent(Of SwitchPhasesClicked)()
        Dim onSwitch As Action(Of String) = Sub(s)
                                                _extended = s = "Extend"
                                                RefreshData()
                                            End Sub
        AddHandler Loaded, Sub() ev?.Subscribe(onSwitch)
        AddHandler Unloaded, Sub() ev?.Unsubscribe(onSwitch)
        RefreshData()
    End Sub

    ''' <summary>The pipe's results in the current scenario, or Nothing.</summary>
    Friend Shared Function Result(pipeName As String) As PipeResult
        Return ViewProfileViewModel.CurrentResults()?.Pipe(pipeName)
    End Function

    ''' <summary>
    ''' The unit of a named property of a pipe and its value at a point (a PipeSegmentResult), or Nothing when the engine
    ''' gives no such value. A component name gives its fraction (basis 0 molar, 1 mass).
    ''' </summary>
    Friend Shared Function Quantity(name As String, p As PipeResult, basis As Integer) As Tuple(Of en_UnitType, Func(Of Object, Object))
        Dim seg = GetType(PipeSegmentResult).GetProperty(name.Replace(" ", ""))
        If seg IsNot Nothing Then Return New Tuple(Of en_UnitType, Func(Of Object, Object))(UnitConverter.UnitTypeOf(seg.DeclaringType, seg.Name), AddressOf seg.GetValue)
        Dim fixedValue = Function(unit As en_UnitType, v As Double) New Tuple(Of en_UnitType, Func(Of Object, Object))(unit, Function(o) v)
        Select Case name
            Case "Mass Flow" : Return fixedValue(en_UnitType.MassFlow, p.MassFlow)
            Case "Mol Wt" : Return fixedValue(en_UnitType.None, p.MolecularWeight)
            Case "Viscosity" : Return fixedValue(en_UnitType.Viscosity, p.Viscosity)
            Case "Fraction" : Return fixedValue(en_UnitType.None, 1) ' the vapour fraction: the engine has no liquid phase
            Case "Hold Up" : Return fixedValue(en_UnitType.None, 0)
        End Select
        Dim f = If(basis = 0, p.Composition, p.MassComposition).Where(Function(kv) kv.Key.Trim() = name.Trim()).ToList()
        Return If(f.Count = 0, Nothing, fixedValue(en_UnitType.None, f(0).Value))
    End Function

    Public Sub RefreshData()
        Dim p = Result(_pipeName), cols As New ResultColumns(GetType(PipeSegmentResult))
        Dim names As New List(Of String) From {"Distance", "Pressure", "Temperature"}
        Select Case _parent
            Case en_ScreenParent.pipes_screen : names.AddRange({"Velocity", "Mach", "Density", "Rho V2", "Mass Flow"})
            Case en_ScreenParent.properties_screen : names.AddRange({"Density", "Mol Wt", "Viscosity", "Fraction"})
            Case Else : If p IsNot Nothing Then names.AddRange(p.Composition.Keys)
        End Select
        If p IsNot Nothing Then
            For Each n In names
                Dim q = Quantity(n, p, CompositionNo)
                If Not _extended OrElse PhaseFree.Contains(n) Then
                    cols.Add(n, q.Item1, q.Item2)
                Else
                    cols.Add(n & " Vapour", q.Item1, q.Item2)
                    cols.Add(n & " Liquid", q.Item1, Function(o) Nothing)
                End If
            Next
        End If
        _grid.Show(cols, If(p Is Nothing, Nothing, ViewProfileViewModel.PointsOf(p)))
    End Sub

    Public Sub ExportToExcel()
        _grid.ExportToExcel()
    End Sub
End Class
