Imports FlarenetFramework

Public Class DynamicTests
    ' A relief valve whose flow ramps from 1 to 5 kg/s over 10 s, its tailpipe and a flare tip; a logger of the pipe's inlet pressure.
    Private ReadOnly c As New FlarenetCase()
    ''' <summary>
    ''' The sample interval is hh:mm:ss text, so "00:00:02" means a sample every 2 s.
    ''' </summary>
    Private ReadOnly logger As New DataLoggerObject With {.Name = "L1", .SampleInterval = "00:00:02"}
    Private ReadOnly ig As Integrator

    ''' <summary>
    ''' xUnit builds a new instance per test, so each test starts from this fresh case, logger and
    ''' integrator.
    ''' </summary>
    Public Sub New()
        c.AddComponent(DataServices.ComponentDataService.Find("Methane"))
        Dim rv As New ReliefValve, pipe As New Pipe With {.Length = 100}, tip As New FlareTip
        AddChain(c, rv, pipe, tip)
        Dim d = c.CurrentScenario.GetSourceData(rv.UID)
        d.Composition("Methane") = 1
        d.AllowableBackPressure = 1000000
        rv.DynamicProfile.Add(New ProfilePoint With {.Time = 0, .MassFlow = 1, .Pressure = 1200000, .Temperature = 320})
        rv.DynamicProfile.Add(New ProfilePoint With {.Time = 10, .MassFlow = 5, .Pressure = 1200000, .Temperature = 320})
        ' The logged variable is the pipe's offered "UpstreamPressure".
        logger.VariableHistoryList.Add(New VariableHistory With {.VariableReference = VariableReference.Offered(pipe).Single(Function(v) v.PropertyName = "UpstreamPressure")})
        c.DataLoggers.Add(logger)
        c.CurrentSolver.Dynamic.RealTimeFactor = 0
        ig = c.CurrentSolver.Dynamic.Integrator
    End Sub

    ''' <summary>
    ''' Sets the end time, runs, and requires a Solved status. The list returned is the one the
    ''' logger keeps, so later runs add to it and Reset empties it.
    ''' </summary>
    Private Function Run(endTime As Double) As List(Of Double)
        ig.EndTime.Value = endTime
        c.CurrentSolver.RunDynamics()
        Assert.Equal(Common.en_EngineStatus.Solved, c.CurrentSolver.SimulationStatus)
        Return logger.VariableHistoryList(0).History
    End Function

    <Fact>
    Public Sub RampedFlowIsLoggedAtTheSampleIntervalWithRisingPressure()
        Dim h = Run(10)
        ' With a 2 s interval over 10 s, samples fall at 0, 2, 4, 6, 8 and 10, which is six
        ' points. Each must exceed the previous one as the flow ramps from 1 to 5.
        Assert.Equal({0.0, 2, 4, 6, 8, 10}, logger.TimeArray)
        Assert.Equal(6, h.Count)
        For i = 1 To h.Count - 1
            Assert.True(h(i) > h(i - 1), "pressure does not rise at sample " & i)
        Next
    End Sub

    ''' <summary>
    ''' Runs on each dynamic data update and stops the solver once the time reaches 3.
    ''' </summary>
    Private Sub StopAtThree()
        If ig.CurrentTime.Value >= 3 Then c.CurrentSolver.StopDynamics()
    End Sub

    <Fact>
    Public Sub StopThenResumeContinuesTheTimeAndResetClearsTheData()
        ' DynamicDataUpdated is shared. The handler is removed in Finally so it cannot stop runs
        ' in other tests.
        AddHandler Solver.DynamicDataUpdated, AddressOf StopAtThree
        Try
            Run(0)
        Finally
            RemoveHandler Solver.DynamicDataUpdated, AddressOf StopAtThree
        End Try
        ' The run halts at 3 s with samples taken only at 0 and 2.
        Assert.Equal(3, ig.CurrentTime.Value)
        Assert.Equal({0.0, 2}, logger.TimeArray)
        ' Running on to 6 continues from 3 rather than restarting. It adds samples at 4 and 6 to
        ' the same list, giving 4 points.
        Dim h = Run(6)
        Assert.Equal(6, ig.CurrentTime.Value)
        Assert.Equal({0.0, 2, 4, 6}, logger.TimeArray)
        Assert.Equal(4, h.Count)
        ' Reset returns the time to 0 and empties both the logger's times and the list h.
        ig.Reset()
        Assert.Equal(0, ig.CurrentTime.Value)
        Assert.Empty(logger.TimeArray)
        Assert.Empty(h)
    End Sub

    <Fact>
    Public Sub ALoggerKeepsOnlyItsLastSizePointsAtAnIntervalTakenOnlyAsHhMmSs()
        ' LoggerSize 3 keeps only the newest three samples. At 1 s over 10 s there are 11 samples
        ' (0 to 10), so 8, 9 and 10 remain.
        logger.LoggerSize = 3
        logger.SampleInterval = "00:00:01"
        ' Intervals not written as hh:mm:ss, such as "5" or "1:30", throw FormatException.
        Assert.Throws(Of FormatException)(Sub() logger.SampleInterval = "5")
        Assert.Throws(Of FormatException)(Sub() logger.SampleInterval = "1:30")
        Dim h = Run(10)
        Assert.Equal({8.0, 9, 10}, logger.TimeArray)
        Assert.Equal(3, h.Count)
        Assert.True(h(2) > h(0))
    End Sub
End Class
