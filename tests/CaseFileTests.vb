Imports System.Xml.Linq
Imports FlarenetFramework
Imports FlarenetFramework.Common

Public Class CaseFileTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own new folder, because xUnit builds a class instance per test. Dispose
    ''' deletes the folder with everything in it.
    ''' </summary>
    Private ReadOnly _dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "nrx" & Guid.NewGuid().ToString("N"))).FullName
    ''' <summary>
    ''' App is the shared application instance. Creating, opening or failing to open a case replaces
    ''' its current case.
    ''' </summary>
    Private ReadOnly App As FlarenetApplication = FlarenetApplication.Instance

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_dir, True)
    End Sub

    Private Function FilePath(name As String) As String
        Return Path.Combine(_dir, name)
    End Function

    ''' <summary>Two relief valves through tailpipes into a tee, a header to the flare tip; two scenarios.</summary>
    Private Function NewCase() As FlarenetCase
        App.CreateNewCase(False)
        Dim c = App.CurrentCase
        c.AddComponent(DataServices.ComponentDataService.Find("Methane"))
        c.AddComponent(DataServices.ComponentDataService.Find("Propane"))
        Dim rv1 As New ReliefValve With {.Name = "PSV-1"}, rv2 As New ReliefValve With {.Name = "PSV-2", .SetPressure = 900000}
        Dim p1 As New Pipe With {.Name = "Tail 1"}, p2 As New Pipe With {.Name = "Tail 2", .Length = 25}
        Dim header As New Pipe With {.Name = "Header", .Length = 120, .NominalSize = "12"}, tee As New Tee, tip As New FlareTip With {.Name = "Tip"}
        header.Fittings.Add(New PipeFitting With {.Name = "Elbow 90 standard", .Count = 2})
        For Each u In New UnitOperationBase() {rv1, rv2, p1, p2, header, tee, tip}
            c.AddUnitOperation(u)
        Next
        ' Tail 2 is connected to the tee before Tail 1. The tee's inlet order is therefore Tail 2,
        ' Tail 1, which the round-trip test checks is kept.
        c.Connect(rv1, p1) : c.Connect(rv2, p2) : c.Connect(p2, tee) : c.Connect(p1, tee) : c.Connect(tee, header) : c.Connect(header, tip)
        c.CurrentScenario.Name = "Fire"
        Dim blocked = c.AddScenario("Blocked outlet")
        For Each s In c.ScenManager
            For Each rv In {rv1, rv2}
                Dim d = s.GetSourceData(rv.UID)
                ' Flows per valve: in Fire, PSV-1 gets 5 and PSV-2 gets 10. In Blocked outlet,
                ' PSV-1 gets 8 and PSV-2 gets 16.
                d.MassFlow = If(s Is blocked, 8, 5) * If(rv Is rv1, 1, 2)
                d.Composition("Methane") = 0.8
                d.Composition("Propane") = 0.2
            Next
        Next
        ' PSV-1 is ignored only in the second scenario. Because that scenario becomes current, a
        ' load must restore both the flag and the current-scenario choice.
        blocked.GetSourceData(rv1.UID).Ignored = True
        c.CurrentScenario = blocked
        ' The workspace text uses CRLF line ends and the layout uses LF. Both strings must come
        ' back unchanged.
        c.WorkspaceXaml = "<Workspace>" & vbCrLf & "  <Screen Key=""PFD"" />" & vbCrLf & "</Workspace>"
        c.PFDLayout = "PSV-1 10 20" & vbLf & "Tip 300 20"
        c.DataLoggers.Add(New DataLoggerObject With {.Name = "Logger 1"})
        c.CurrentSolver.CalculationMode = en_CalculationMode.Design
        Dim ig = c.CurrentSolver.Dynamic.Integrator
        ' The current time of 42 is set here, yet the loaded case reports 0 for it. The step size,
        ' display interval and end time come back unchanged.
        ig.StepSize.Value = 0.5 : ig.DisplayInterval.Value = 5 : ig.EndTime.Value = 600 : ig.CurrentTime.Value = 42
        c.CurrentSolver.Dynamic.RealTimeFactor = 0
        c.Preferences.Units = en_Units.British
        Return c
    End Function

    <Fact>
    Public Sub SaveThenOpenGivesTheSameCaseInEachFormat()
        ' The reference is written before any compression setting is changed. Every later save is
        ' compared with it as text.
        Dim c = NewCase(), reference = FilePath("reference.fnwxml"), again = FilePath("again.fnwxml")
        App.SaveToFile(reference)
        Assert.False(c.IsDirty)
        ' Four pairs of file name and expected format. The format depends on both the extension
        ' and the compression preference: .fnwxml gives XML or XMLZ, .fnwx gives Binary, .fnwxz
        ' gives BinaryZ.
        For Each t In {("a.fnwxml", FileFormatOption.XML), ("a.fnwx", FileFormatOption.Binary), ("z.fnwxml", FileFormatOption.XMLZ), ("z.fnwxz", FileFormatOption.BinaryZ)}
            ' OpenFile replaces the current case, so each pass starts by saving the original case
            ' again.
            App.CurrentCase = c
            ' Names starting with "z" are saved with compression on, so each pair covers one
            ' compression state.
            c.Preferences.FileCompression = If(t.Item1.StartsWith("z"), en_FileCompression.True, en_FileCompression.False)
            App.SaveToFile(FilePath(t.Item1))
            Assert.Equal(t.Item2, CaseFileUtility.GetFileFormat(FilePath(t.Item1)))
            App.OpenFile(FilePath(t.Item1))
            Dim loaded = App.CurrentCase
            Assert.NotSame(c, loaded)
            Assert.False(loaded.IsDirty)
            Assert.Equal(FilePath(t.Item1), loaded.CaseFileName)
            Assert.Equal({"Tail 2", "Tail 1"}, loaded.FindUnitOperation("Tee 1").Inlets.Select(Function(u) u.Name))
            ' The second scenario (Blocked outlet) must still be the current one after loading.
            Assert.Same(loaded.ScenManager(1), loaded.CurrentScenario)
            Assert.True(loaded.CurrentScenario.GetSourceData(loaded.FindUnitOperation("PSV-1").UID).Ignored)
            Assert.Equal(2, DirectCast(loaded.FindUnitOperation("Header"), Pipe).Fittings(0).Count)
            Assert.Equal(c.WorkspaceXaml, loaded.WorkspaceXaml)
            Assert.Equal(c.PFDLayout, loaded.PFDLayout)
            Assert.Equal("Logger 1", loaded.DataLoggers.Single().Name)
            Dim dyn = loaded.CurrentSolver.Dynamic
            Assert.Equal({0.5, 5, 600, 0, 0}, {dyn.Integrator.StepSize.Value, dyn.Integrator.DisplayInterval.Value, dyn.Integrator.EndTime.Value, dyn.RealTimeFactor, dyn.Integrator.CurrentTime.Value})
            ' The reloaded case is saved uncompressed and must match the reference file exactly.
            ' This shows each format brings back everything the XML writer puts out.
            loaded.Preferences.FileCompression = en_FileCompression.False
            App.SaveToFile(again)
            Assert.Equal(File.ReadAllText(reference), File.ReadAllText(again))
        Next
    End Sub

    <Fact>
    Public Sub OlderVersionCaseIsRecognisedAndAsksForUpdates()
        NewCase()
        ' A save with the .fnw extension is detected as the Compressed format. On opening, such a
        ' case counts as old.
        App.SaveToFile(FilePath("old.fnw"))
        Assert.Equal(FileFormatOption.Compressed, CaseFileUtility.GetFileFormat(FilePath("old.fnw")))
        App.OpenFile(FilePath("old.fnw"))
        Assert.True(CaseFileUtility.IsOldCase(App.CurrentCase))
        ' All three prompts are switched on for an old case: updating, the rating-code question
        ' and recalculation.
        Assert.True(App.CurrentCase.ShowUpdatePrompt AndAlso App.CurrentCase.AskUpdateAPIRatingCode AndAlso App.CurrentCase.AskRecalculateNetwork)
    End Sub

    <Fact>
    Public Sub UnreadableFilesAreInvalidAndLeaveNoCurrentCase()
        NewCase()
        ' A plain text file with a case extension is detected as Invalid.
        File.WriteAllText(FilePath("notes.fnwx"), "PSV-1 5 kg/s" & vbLf & "<NorneRex>")
        App.SaveToFile(FilePath("cut.fnwx"))
        Dim bytes = File.ReadAllBytes(FilePath("cut.fnwx"))
        ' A valid binary case file cut to its first half.
        File.WriteAllBytes(FilePath("cut.fnwx"), bytes.Take(bytes.Length \ 2).ToArray())
        Assert.Equal(FileFormatOption.Invalid, CaseFileUtility.GetFileFormat(FilePath("notes.fnwx")))
        ' Three ways a file can fail: not a case file, truncated, and missing. A new case is made
        ' before each open, so the null check shows a failed open clears the current case rather
        ' than keeping the old one.
        For Each f In {"notes.fnwx", "cut.fnwx", "missing.fnwx"}
            NewCase()
            App.OpenFile(FilePath(f))
            Assert.Null(App.CurrentCase)
        Next
    End Sub

    <Fact>
    Public Sub LegacyExportWritesPipesInItsUnitSet()
        Dim c = NewCase()
        ' The legacy export writes the current case, which is NewCase's.
        App.CreateOldXML(FilePath("legacy.xml"))
        Dim root = XElement.Load(FilePath("legacy.xml"))
        ' Lengths are written in m and diameters in mm, although the case's unit set is British.
        Assert.Equal({"m", "mm"}, {root.Element("Units").Element("Length").Value, root.Element("Units").Element("Diameter").Value})
        Dim header = root.Element("UnitOperations").Elements("Pipe").Single(Function(p) p.@Name = "Header")
        Assert.Equal(120, Double.Parse(header.@Length, Globalization.CultureInfo.InvariantCulture))
        ' The internal diameter stored on the pipe is multiplied by 1000 to give the exported mm
        ' value, compared to 6 decimals. So the model keeps diameters in metres.
        Assert.Equal(DirectCast(c.FindUnitOperation("Header"), Pipe).InternalDiameter * 1000, Double.Parse(header.@InternalDiameter, Globalization.CultureInfo.InvariantCulture), 6)
        ' Upstream and Downstream name the pipe's neighbours. The tee was auto-named "Tee 1".
        Assert.Equal({"Tee 1", "Tip"}, {header.@Upstream, header.@Downstream})
        ' Tail 1, Tail 2 and Header.
        Assert.Equal(3, root.Element("UnitOperations").Elements("Pipe").Count())
    End Sub
End Class
