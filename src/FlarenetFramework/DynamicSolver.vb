Imports System.Globalization
Imports System.Threading
Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>The dynamic run: steps time with the integrator, re-rates the network and lets the data loggers sample.</summary>
    Partial Public Class Solver
        ''' <summary>
        ''' Slack used in the display and end-time comparisons so that floating-point drift in
        ''' accumulated steps does not skip them.
        ''' </summary>
        Private Const TimeTolerance = 0.000001

        ''' <summary>Raised on the window's thread at a run's first step and each display interval.</summary>
        Public Shared Event DynamicDataUpdated()

        Private _dynamic As DynamicSolver

        Public ReadOnly Property Dynamic As DynamicSolver
            Get
                ' Created on first use and bound to this solver, so its loggers come from the
                ' owner's case.
                If _dynamic Is Nothing Then _dynamic = New DynamicSolver(Me)
                Return _dynamic
            End Get
        End Property

        Public Sub UpdateDynamicData()
            OnWindow(Sub() RaiseEvent DynamicDataUpdated())
        End Sub

        ''' <summary>Stops the run after its current step; time and logged data stay.</summary>
        Public Sub StopDynamics()
            ' The flag is read only after a step's results and sampling, so the step in progress
            ' finishes and CurrentTime stays where it stopped.
            _abort = True
        End Sub

        ''' <summary>Thread entry: runs from the integrator's current time until its end time or StopDynamics.</summary>
        Public Sub RunDynamics()
            IsRunning = True
            ' Cleared here so a stop from an earlier run does not end this one at once.
            _abort = False
            SimulationStatus = en_EngineStatus.NotSolved
            OnWindow(AddressOf ChangeStatusBar.RaiseGoInitialStatus)
            Try
                StepDynamics()
                SimulationStatus = en_EngineStatus.Solved
            Catch ex As ThreadAbortException
                SimulationStatus = en_EngineStatus.NumberOfIterationNotAsk
                ' Without ResetAbort, the abort would be rethrown at the end of this Catch.
                Thread.ResetAbort()
            Catch ex As Exception
                SimulationStatus = en_EngineStatus.Failed
                Owner.ErrorMessageManager.AddErrorMessage(New ErrorMessage(en_ErrorType.MsgError, ex.Message, ex, "Solver"))
                AddMessage(Messages.MessageCategory.Error, "Solver", ex.Message)
            Finally
                ' Runs on every outcome, so the running flag and the status bar are always
                ' restored.
                IsRunning = False
                OnWindow(AddressOf ChangeStatusBar.RaiseGoDoneStatus)
            End Try
        End Sub

        Private Sub StepDynamics()
            ' Profile values overwrite source data in the clone, not in the user's scenario, and
            ' results are stored under the original scenario.
            Dim ig = Dynamic.Integrator, scen = Owner.CurrentScenario, work = scen.Clone(scen.Name)
            ' A zero or negative step would never advance time toward EndTime.
            If ig.StepSize.Value <= 0 Then Throw New Exceptions.DataInvalidException("The integrator's step must be positive.")
            ' Only sources with profile points are driven; the others keep the scenario's values.
            Dim sources = Owner.GetUnitOperations(Of SourceBase)().Where(Function(s) s.DynamicProfile.Count > 0).ToList()
            ' A negative-infinity last display time makes the first step always shown.
            Dim clock = Stopwatch.StartNew(), start = ig.CurrentTime.Value, shown = Double.NegativeInfinity
            Trace(String.Format(CultureInfo.InvariantCulture, "Dynamic run from {0} s", start))
            Do
                Dim t = ig.CurrentTime.Value
                For Each src In sources
                    ' Interpolates the profile at t. Without a fluid the outlet temperature equals
                    ' the relief temperature; with one it follows an isenthalpic drop from relief
                    ' pressure to the allowable back pressure.
                    Dim p = ProfilePoint.At(src.DynamicProfile, t), d = work.GetSourceData(src.UID), gas = Owner.GetFluid(d)
                    d.MassFlow = p.MassFlow
                    d.Pressure = p.Pressure
                    d.Temperature = p.Temperature
                    d.OutletTemperature = If(gas Is Nothing, p.Temperature, gas.OutletTemperature(p.Temperature, p.Pressure, d.AllowableBackPressure))
                Next
                ' Each step solves the whole network as a steady state at that instant.
                Dim r = New NetworkSolver(Owner, work).Solve()
                r.Scenario = scen
                r.Mode = CalculationMode
                SyncLock _results
                    _results(scen) = r
                End SyncLock
                ' For example, with step 1 s and display interval 5 s from time 0, the screens
                ' update at 0, 5, 10 and so on.
                Dim show = t >= shown + ig.DisplayInterval.Value - TimeTolerance
                ' ToArray snapshots the logger list before filtering, since sampling happens later
                ' on the window thread.
                Dim due = Owner.DataLoggers.ToArray().Where(Function(l) l.IsDue(t)).ToList()
                If show Then shown = t
                If show OrElse due.Count > 0 Then
                    OnWindow(Sub()
                                 For Each l In due
                                     l.Sample(r, t)
                                 Next
                                 If show Then RaiseEvent DynamicDataUpdated()
                             End Sub, True)
                End If
                ' Checked before advancing, so the step at or past EndTime is solved and logged.
                ' For example, EndTime 10 with step 3 solves 0, 3, 6, 9 and 12, then stops.
                ' EndTime 0 runs until stopped.
                If _abort OrElse (ig.EndTime.Value > 0 AndAlso t >= ig.EndTime.Value - TimeTolerance) Then Exit Do
                ' CurrentTime persists after the run, so a later RunDynamics resumes from here.
                ig.CurrentTime.Value = t + ig.StepSize.Value
                If Dynamic.RealTimeFactor > 0 Then
                    ' Keeps simulated time from running ahead of wall time divided by the factor.
                    ' For example, factor 2 with 10 simulated seconds and 3000 ms elapsed waits
                    ' 2000 ms; when the run is behind, it does not sleep.
                    Dim wait = (ig.CurrentTime.Value - start) / Dynamic.RealTimeFactor * 1000 - clock.ElapsedMilliseconds
                    If wait > 0 Then Thread.Sleep(CInt(Math.Min(wait, Integer.MaxValue)))
                End If
            Loop
            Trace(String.Format(CultureInfo.InvariantCulture, "Dynamic run stopped at {0} s", ig.CurrentTime.Value))
        End Sub
    End Class

    ''' <summary>The dynamic run's settings and loggers; a New() instance only carries the status bar's time text.</summary>
    Public Class DynamicSolver
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Nothing when built with the public New(), in which case ListDataLoggerObjects is an
        ''' empty list.
        ''' </summary>
        Private ReadOnly _owner As Solver
        Private _currentTime As String = ""

        Public Sub New()
            ' The integrator keeps this back-reference so Reset can reach the loggers.
            Integrator = New Integrator(Me)
        End Sub

        Friend Sub New(owner As Solver)
            Me.New()
            _owner = owner
        End Sub

        Public ReadOnly Property Integrator As Integrator

        ''' <summary>Simulated seconds per wall-clock second; 0 runs as fast as the network rates.</summary>
        Public Property RealTimeFactor As Double = 1

        ''' <summary>The status bar's text.</summary>
        Public Property CurrentTime As String
            Get
                Return _currentTime
            End Get
            Set(value As String)
                _currentTime = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(CurrentTime)))
            End Set
        End Property

        ''' <summary>The case's data loggers.</summary>
        Public ReadOnly Property ListDataLoggerObjects As List(Of DataLoggerObject)
            Get
                ' Without an owner, each call returns a new empty list, so additions made to it
                ' are not kept.
                Return If(_owner?.Owner.DataLoggers, New List(Of DataLoggerObject))
            End Get
        End Property
    End Class

    ''' <summary>The dynamic run's clock (seconds).</summary>
    Public Class Integrator
        Private ReadOnly _owner As DynamicSolver

        Friend Sub New(owner As DynamicSolver)
            _owner = owner
        End Sub

        Public ReadOnly Property CurrentTime As New DynamicValue
        ''' <summary>
        ''' Defaults: 1 s per step, time starting at 0, and EndTime 0, which means no end.
        ''' </summary>
        Public ReadOnly Property StepSize As New DynamicValue With {.Value = 1}
        ''' <summary>How often the screens are refreshed.</summary>
        Public ReadOnly Property DisplayInterval As New DynamicValue With {.Value = 1}
        ''' <summary>0 runs until stopped.</summary>
        Public ReadOnly Property EndTime As New DynamicValue

        ''' <summary>Back to time 0 with every logger's data cleared.</summary>
        Public Sub Reset()
            ' The time resets first; loggers are cleared only when the DynamicSolver has an owning
            ' solver.
            CurrentTime.Value = 0
            For Each l In _owner.ListDataLoggerObjects
                l.ClearData()
            Next
        End Sub
    End Class

    ''' <summary>A number that dialogs bind to; its text is the invariant number.</summary>
    Public Class DynamicValue
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Private _value As Double

        Public Property Value As Double
            Get
                Return _value
            End Get
            Set(value As Double)
                _value = value
                ' Notifies on every set, even when the value is unchanged.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Value)))
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return _value.ToString(CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>A dynamic source's relieving flow and conditions at a time.</summary>
    Public Class ProfilePoint
        Public Property Time As Double
        <Unit(en_UnitType.MassFlow)> Public Property MassFlow As Double
        <Unit(en_UnitType.Pressure)> Public Property Pressure As Double
        <Unit(en_UnitType.Temperature)> Public Property Temperature As Double

        ''' <summary>Linear between points, held before the first and after the last.</summary>
        Public Shared Function At(points As List(Of ProfilePoint), t As Double) As ProfilePoint
            ' Sorts a copy by time and finds the first point at or after t. An index of 0 means t
            ' is at or before the first point, and −1 means t is past the last. Callers pass a
            ' non-empty list; StepDynamics only includes sources with points.
            Dim s = points.OrderBy(Function(p) p.Time).ToList(), i = s.FindIndex(Function(p) p.Time >= t)
            If i <= 0 Then Return s(If(i = 0, 0, s.Count - 1))
            ' a.Time < t ≤ b.Time, so the divisor is positive. For example, points (0 s, 10 kg/s)
            ' and (10 s, 30 kg/s) at t 4 give f 0.4 and a flow of 18 kg/s.
            Dim a = s(i - 1), b = s(i), f = (t - a.Time) / (b.Time - a.Time)
            Dim mix = Function(x As Double, y As Double) x + (y - x) * f
            Return New ProfilePoint With {.Time = t, .MassFlow = mix(a.MassFlow, b.MassFlow), .Pressure = mix(a.Pressure, b.Pressure), .Temperature = mix(a.Temperature, b.Temperature)}
        End Function
    End Class

End Namespace
