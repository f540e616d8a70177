Imports System.Threading
Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>The property system the solver uses; components are the steady-state one.</summary>
    Public Enum en_PropertySource
        PS_COMPONENT
    End Enum

    ''' <summary>Steady-state runs: model check, rating, design, debottleneck, results per scenario.</summary>
    Partial Public Class Solver
        ' The status bar's first value: a run's state, or Progressitem2 while a case loads.
        Public Enum en_BackgroundProgressBar
            Undef
            IMA_OK
            IMA_Warning
            Progressitem2
        End Enum

        ''' <summary>
        ''' Last results per scenario, replaced as each scenario is rated; every read and write
        ''' locks the dictionary, since Run fills it on its own thread while GetResults may be
        ''' called from the window.
        ''' </summary>
        Private ReadOnly _results As New Dictionary(Of Scenario, ScenarioResults)
        ''' <summary>
        ''' Set by Abort and read by Status at each progress step, which then throws to end the run,
        ''' so a stop takes effect only at the next Status call.
        ''' </summary>
        Private _abort As Boolean
        ''' <summary>
        ''' The mode of the current run, kept so each Status call can show its description.
        ''' </summary>
        Private _mode As en_CalculationMode

        ''' <summary>The window's context: status bar events and size write-backs go through it.</summary>
        Public Property SynchronizationContext As SynchronizationContext
        Public Property SimulationStatus As en_EngineStatus
        Public Property PropertySource As en_PropertySource

        Public Sub SwitchPropertySystem(source As en_PropertySource)
            PropertySource = source
        End Sub

        ''' <summary>The scenario's last results, or Nothing.</summary>
        Public Function GetResults(scen As Scenario) As ScenarioResults
            SyncLock _results
                Dim r As ScenarioResults = Nothing
                ' TryGetValue leaves r as Nothing for a scenario that has never been rated
                ' successfully, so callers must check for Nothing.
                _results.TryGetValue(scen, r)
                Return r
            End SyncLock
        End Function

        ''' <summary>The results of the case's rated scenarios, in scenario order.</summary>
        Public Function AllResults() As List(Of ScenarioResults)
            ' Walks the case's scenarios in their own order and drops those without results, so
            ' the list can be shorter than the scenario list.
            Return Owner.ScenManager.Select(AddressOf GetResults).Where(Function(r) r IsNot Nothing).ToList()
        End Function

        Public Sub AddMessage(category As Messages.MessageCategory, source As String, text As String)
            ' Goes to the case's message list, which is apart from the error list in
            ' ErrorMessageManager; Run writes warnings and errors to both.
            Owner.Messages.AddMessage(category, source, text)
        End Sub

        ''' <summary>Asks a running run to stop at its next step.</summary>
        Public Sub Abort()
            _abort = True
        End Sub

#Region "Model check"
        Private Function ToRun(scenarios As IEnumerable(Of Scenario)) As List(Of Scenario)
            ' Nothing means the scenarios flagged DoMe; ToList takes a snapshot, so later changes
            ' to the scenario manager don't alter the set being checked or run.
            Return If(scenarios, Owner.ScenManager.Where(Function(s) s.DoMe)).ToList()
        End Function

        ''' <summary>
        ''' What stops a run (errors: no source, no flare tip, an unconnected or unsized pipe, an unconnected node, a source
        ''' with no path to a tip or no composition, no scenario) and what the data checks find (warnings).
        ''' </summary>
        Public Function CheckModel(scenarios As List(Of Scenario)) As List(Of ErrorMessage)
            Dim list As New List(Of ErrorMessage)
            ' Puts the operation's name before the text when there is one, e.g. "P-101: not
            ' connected."; case-wide errors pass Nothing and keep the bare text.
            Dim add = Sub(type As en_ErrorType, source As String, text As String) list.Add(New ErrorMessage(type, If(source Is Nothing, text, source & ": " & text), Nothing, source))
            Dim ops = Owner.UnitOperations, sources = Owner.GetUnitOperations(Of SourceBase)()
            If sources.Count = 0 Then add(en_ErrorType.MsgError, Nothing, "The network has no source.")
            If Not ops.OfType(Of FlareTip)().Any() Then add(en_ErrorType.MsgError, Nothing, "The network has no flare tip.")
            For Each op In ops
                ' Required inlets are none for a source, two for a tee (run and branch), and one
                ' for every other type, including a separator that could take up to four.
                Dim inlets = If(TypeOf op Is SourceBase, 0, If(TypeOf op Is Tee, 2, 1))
                ' Outlets must reach MaxOutlets, so a flare tip (zero) passes with none, while any
                ' other operation needs its one outlet.
                If op.Inlets.Count < inlets OrElse op.Outlets.Count < op.MaxOutlets Then add(en_ErrorType.MsgError, op.Name, "not connected.")
                Dim p = TryCast(op, Pipe)
                ' Only pipes are checked for size; a zero or negative length or internal diameter
                ' stops the run.
                If p IsNot Nothing AndAlso (p.Length <= 0 OrElse p.InternalDiameter <= 0) Then add(en_ErrorType.MsgError, op.Name, "no length or diameter.")
            Next
            For Each src In sources
                Dim op As UnitOperationBase = src
                ' Follows the first outlet from the source; the ops.Count+1 bound ends the walk
                ' even if the outlets form a loop, leaving op on whatever operation was reached.
                For n = 0 To ops.Count
                    If op.Outlets.Count = 0 Then Exit For
                    op = op.Outlets(0)
                Next
                ' Sources with no outlet are skipped here because the connection check already
                ' reports them; a walk that stops anywhere but a flare tip is an error.
                If src.Outlets.Count > 0 AndAlso Not TypeOf op Is FlareTip Then add(en_ErrorType.MsgError, src.Name, "no path to a flare tip.")
            Next
            Dim scens = ToRun(scenarios)
            If scens.Count = 0 Then add(en_ErrorType.MsgError, Nothing, "There is no scenario to run.")
            For Each scen In scens
                For Each src In sources
                    Dim d = scen.GetSourceData(src.UID)
                    ' Ignored sources and those with no positive flow in the scenario need no
                    ' composition or rating check.
                    If d.Ignored OrElse d.MassFlow <= 0 Then Continue For
                    If Owner.GetFluid(d) Is Nothing Then add(en_ErrorType.MsgError, src.Name, "no composition in scenario " & scen.Name & ".")
                    ' Flow above the valve's rated flow is only a warning and does not stop a run;
                    ' a zero rated flow turns the check off.
                    If TypeOf src Is ReliefValve AndAlso d.RatedFlow > 0 AndAlso d.MassFlow > d.RatedFlow Then add(en_ErrorType.MsgWarning, src.Name, "flow above the rated flow in scenario " & scen.Name & ".")
                Next
            Next
            Return list
        End Function

        ''' <summary>False, with the reasons in message, when the network or the scenarios cannot be run.</summary>
        Public Function SensibleToStart(ByRef message As String, scenarios As List(Of Scenario)) As Boolean
            ' Only errors count here; warnings reach the error list through
            ' MustFlagWarningsBeforeSolving instead.
            Dim errors = CheckModel(scenarios).Where(Function(m) m.ErrorType = en_ErrorType.MsgError).Select(Function(m) m.Message).ToList()
            If errors.Count = 0 Then Return True
            ' message is written only on failure and holds one error per line; on success it keeps
            ' whatever the caller passed in.
            message = String.Join(Environment.NewLine, errors)
            Return False
        End Function

        ''' <summary>Puts the data checks' warnings in the error list before a run.</summary>
        Public Sub MustFlagWarningsBeforeSolving()
            ' Nothing selects the DoMe scenarios, the same set a run started with Nothing would
            ' rate.
            For Each m In CheckModel(Nothing).Where(Function(x) x.ErrorType = en_ErrorType.MsgWarning)
                Owner.ErrorMessageManager.AddErrorMessage(m)
            Next
        End Sub
#End Region

#Region "Runs (thread entry points)"
        Public Sub RunRating()
            Run(en_CalculationMode.Rating, Nothing)
        End Sub

        Public Sub RunDesign()
            Run(en_CalculationMode.Design, Nothing)
        End Sub

        Public Sub RunDeBottleneck()
            Run(en_CalculationMode.Debottleneck, Nothing)
        End Sub

        ''' <summary>Rates the scenarios of a List(Of Scenario).</summary>
        Public Sub RunRate(scenarios As Object)
            ' The Object parameter lets this be started with a thread argument; DirectCast throws
            ' if it is not a sequence of scenarios, and Nothing falls back to the DoMe scenarios.
            Run(en_CalculationMode.Rating, DirectCast(scenarios, IEnumerable(Of Scenario)))
        End Sub

        ''' <summary>Runs action on the window's thread (waiting for it with wait), or here when there is no context.</summary>
        Private Sub OnWindow(action As Action, Optional wait As Boolean = False)
            Dim ctx = SynchronizationContext
            If ctx Is Nothing Then
                action()
            ElseIf wait Then
                ' Send blocks until the window thread has run the action, so the caller sees its
                ' effects afterwards; Post queues it and returns at once.
                ctx.Send(Sub(o) action(), Nothing)
            Else
                ctx.Post(Sub(o) action(), Nothing)
            End If
        End Sub

        Private Shared Function ModeText(mode As en_CalculationMode) As String
            ' Looks up the mode's description among the enum's items; First throws if the mode has
            ' no item.
            Return GetEnumItems(GetType(en_CalculationMode)).First(Function(i) i.Value.Equals(mode)).Description
        End Function

        Private Sub Status(action As String, Optional outer As String = "", Optional sizing As String = "")
            ' Every progress report is also a cancellation point: once Abort has been called this
            ' throws, and Run's handler ends the run.
            If _abort Then Throw New OperationCanceledException()
            ' The six status values are the state (Undef during a run), mode text, current action,
            ' an empty slot, scenario progress and sizing pass.
            Dim values As New List(Of String) From {en_BackgroundProgressBar.Undef.ToString(), ModeText(_mode), action, "", outer, sizing}
            OnWindow(Sub() ChangeStatusBar.RaiseGoEditStatus(values))
        End Sub

        Private Sub Trace(text As String)
            Owner.ErrorMessageManager.AddTraceMessage(text)
        End Sub

        Private Sub Run(mode As en_CalculationMode, scenarios As IEnumerable(Of Scenario))
            ' Reset before anything else, so a stop requested during an earlier run does not
            ' cancel this one and the status shows unsolved until the run ends.
            IsRunning = True
            _abort = False
            _mode = mode
            SimulationStatus = en_EngineStatus.NotSolved
            OnWindow(AddressOf ChangeStatusBar.RaiseGoInitialStatus)
            Try
                Dim scens = ToRun(scenarios)
                ' Design and debottleneck size the pipes first (debottleneck flagged by the third
                ' argument), then every scenario is rated with the new sizes.
                If mode <> en_CalculationMode.Rating Then
                    Dim design As New NetworkSolver.Design(Owner, scens, mode = en_CalculationMode.Debottleneck)
                    ' Called after each sizing pass with its number and how many pipes grew; the
                    ' Status call inside lets Abort stop sizing between passes.
                    design.Run(Sub(pass, grown)
                                   Trace(String.Format("{0} pass {1}: {2} pipe(s) enlarged", ModeText(mode), pass, grown))
                                   Status("Sizing", "", "Pass " & pass)
                               End Sub)
                    ' Sizes are written into the model on the window thread, waiting for it so the
                    ' rating below already sees them.
                    OnWindow(AddressOf design.WriteBack, True)
                    For Each kv In design.Sizes
                        AddMessage(Messages.MessageCategory.Information, kv.Key.Name, String.Format("Size {0} schedule {1}", kv.Value.NominalSize, kv.Value.Schedule))
                    Next
                End If
                For i = 0 To scens.Count - 1
                    Dim scen = scens(i)
                    Status("Rating " & scen.Name, String.Format("Scenario {0} of {1}", i + 1, scens.Count))
                    Trace("Rating scenario " & scen.Name)
                    ' A scenario with invalid data is logged and skipped while the others still
                    ' run; any other exception ends the whole run through the outer handler.
                    Try
                        Dim r = New NetworkSolver(Owner, scen).Solve()
                        r.Mode = mode
                        SyncLock _results
                            ' Results are replaced only after a successful solve, so a failed
                            ' scenario keeps its previous results.
                            _results(scen) = r
                        End SyncLock
                        For Each w In r.Warnings
                            Owner.ErrorMessageManager.AddErrorMessage(New ErrorMessage(en_ErrorType.MsgWarning, scen.Name & ": " & w.Message, Nothing, w.Source))
                            AddMessage(Messages.MessageCategory.Warning, w.Source, scen.Name & ": " & w.Message)
                        Next
                        ' Only a successfully rated scenario is marked clean.
                        scen.Dirty = False
                        Trace(String.Format("Scenario {0}: flow {1:0.###} kg/s, max Mach {2:0.###}, {3} warning(s)", scen.Name, r.TotalFlow, r.MaxMach, r.Warnings.Count))
                    Catch ex As Exceptions.DataInvalidException
                        Owner.ErrorMessageManager.AddErrorMessage(New ErrorMessage(en_ErrorType.MsgError, ex.Message, ex, scen.Name))
                        AddMessage(Messages.MessageCategory.Error, scen.Name, ex.Message)
                    End Try
                Next
                ' Judged from every error message the manager holds, so an error from a skipped
                ' scenario marks the whole run Failed even when the others solved.
                SimulationStatus = If(Owner.ErrorMessageManager.ErrorMessages.Any(Function(m) m.ErrorType = en_ErrorType.MsgError), en_EngineStatus.Failed, en_EngineStatus.Solved)
            Catch ex As Exception When TypeOf ex Is OperationCanceledException OrElse TypeOf ex Is ThreadAbortException
                SimulationStatus = en_EngineStatus.NumberOfIterationNotAsk
                Trace("Run stopped by the user.")
                ' ResetAbort cancels the thread abort, so the thread goes on past this handler
                ' instead of having the abort raised again at its end.
                If TypeOf ex Is ThreadAbortException Then Thread.ResetAbort()
            Catch ex As Exception
                SimulationStatus = en_EngineStatus.Failed
                Owner.ErrorMessageManager.AddErrorMessage(New ErrorMessage(en_ErrorType.MsgError, ex.Message, ex, "Solver"))
            Finally
                ' Runs on every outcome, so IsRunning is cleared and the done status is posted
                ' even after a failure or stop.
                IsRunning = False
                OnWindow(AddressOf ChangeStatusBar.RaiseGoDoneStatus)
            End Try
        End Sub
#End Region
    End Class

    ''' <summary>Source tools.</summary>
    Public Class Sizing
        ''' <summary>Rates every relief valve in every scenario of the case (the current one when Nothing); with setFlowToRated their flows become the rated flows.</summary>
        Public Shared Sub RateAllReliefValvesForAllScenarios(setFlowToRated As Boolean, flareCase As FlarenetCase)
            ' Nothing means the application's current case.
            Dim c = If(flareCase, FlarenetApplication.Instance.CurrentCase)
            c.UpdateRatedFlowForAllSourcesAllScenarios(False, setFlowToRated)
        End Sub
    End Class

End Namespace
