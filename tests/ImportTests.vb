Imports FlarenetFramework
Imports WpfDialogs

Public Class ImportTests

    ''' <summary>
    ''' Writes a semicolon-separated source file. The header gives each column with its unit, then
    ''' the component columns, and each following line is one source.
    ''' </summary>
    Private Shared Function TextFile(ParamArray lines As String()) As String
        Dim path = IO.Path.GetTempFileName()
        File.WriteAllLines(path, {"Name;Type;Flow kg/h;Pressure kPa;Temperature C;Methane;Ethane"}.Concat(lines))
        Return path
    End Function

    ''' <summary>
    ''' Returns the named unit operation's source data in the current scenario.
    ''' </summary>
    Private Shared Function Data(c As FlarenetCase, name As String) As SourceData
        Return c.CurrentScenario.GetSourceData(c.FindUnitOperation(name).UID)
    End Function

    <Fact>
    Public Sub TwoSourcesInATextFileGiveTwoReliefValvesWithTheirFlows()
        Dim c As New FlarenetCase(), added As New List(Of String)
        Dim mapper As New ImportSourceMapper()
        ' AddUOToPFD passes a type code and the name. Relief valves arrive here with code 1.
        AddHandler mapper.AddUOToPFD, Sub(t, n) added.Add(t & n)
        ' PSV-2 has an empty Type column and still becomes a relief valve.
        mapper.Import(c, ImportSourceReader.ReadText(TextFile("PSV-1;Relief;3600;1500;40;0.9;0.1", "PSV-2;;7200;1200;60;1;0")), Nothing)
        Assert.Equal({"PSV-1", "PSV-2"}, c.GetUnitOperations(Of ReliefValve)().Select(Function(r) r.Name))
        Assert.Equal({"1PSV-1", "1PSV-2"}, added)
        ' Values are stored in SI. 3600 kg/h becomes 1.0 kg/s and 7200 becomes 2.0. 1500 kPa
        ' becomes 1500000 Pa, and 40 C becomes 313.15 K.
        Assert.Equal(1.0, Data(c, "PSV-1").MassFlow, 6)
        Assert.Equal(2.0, Data(c, "PSV-2").MassFlow, 6)
        Assert.Equal(1500000.0, Data(c, "PSV-1").Pressure, 3)
        Assert.Equal(313.15, Data(c, "PSV-1").Temperature, 6)
        Assert.Equal(0.9, Data(c, "PSV-1").Composition("Methane"), 6)
        ' The component columns become the case's components, in header order.
        Assert.Equal({"Methane", "Ethane"}, c.Components.Select(Function(x) x.Name))
    End Sub

    <Fact>
    Public Sub ALineWithAMissingFlowIsReportedNotImported()
        Dim sources = ImportSourceReader.ReadText(TextFile("PSV-1;Relief;;1500;40;1;0", "PSV-2;Relief;3600;1500;40;1;0"))
        ' A line with an empty flow is kept with a Problem text and starts unselected.
        Assert.Equal("missing flow", sources(0).Problem)
        Assert.False(sources(0).Selected)
        ' Selecting it by hand does not force it in: PSV-1 is still skipped and only PSV-2 is
        ' added.
        sources(0).Selected = True
        Dim c As New FlarenetCase()
        Call New ImportSourceMapper().Import(c, sources, Nothing)
        Assert.Equal({"PSV-2"}, c.UnitOperations.Select(Function(u) u.Name))
    End Sub

    <Fact>
    Public Sub AValveOfTheSameTypeIsUpdatedAndOneOfTheOtherTypeReplaced()
        Dim c As New FlarenetCase()
        Dim rv As New ReliefValve With {.Name = "PSV-1"}, cv As New ControlValve With {.Name = "PSV-2"}
        c.AddUnitOperation(rv)
        c.AddUnitOperation(cv)
        Dim mapper As New ImportSourceMapper(), updated As List(Of UnitOperationBase) = Nothing, deleted As UnitOperationBase = Nothing
        AddHandler mapper.UpdateUOFromImportEvent, Sub(s, n) updated = n
        AddHandler mapper.DeleteUOFromPFD, Sub(u) deleted = u
        mapper.Import(c, ImportSourceReader.ReadText(TextFile("PSV-1;Relief;3600;1500;40;1;0", "PSV-2;Relief;7200;1500;40;1;0")), Nothing)
        Assert.Equal({rv}, updated)
        Assert.Same(cv, deleted)
        Assert.Same(rv, c.FindUnitOperation("PSV-1"))
        Assert.IsType(Of ReliefValve)(c.FindUnitOperation("PSV-2"))
        Assert.Equal(2, c.UnitOperations.Count)
        Assert.Equal(1.0, Data(c, "PSV-1").MassFlow, 6)
    End Sub

    <Fact>
    Public Sub AnUnknownComponentIsAskedForThenLeftOutWithAWarning()
        Dim path = IO.Path.GetTempFileName()
        ' Comma-separated with a header that gives no units. ReadText reads this delimiter as
        ' well.
        File.WriteAllLines(path, {"Name,Flow,Methane,Unobtainium", "PSV-1,3600,0.5,0.5", "PSV-2,3600,0.5,0.5"})
        Dim c As New FlarenetCase(), asked As New List(Of String)
        Dim mapper As New ImportSourceMapper()
        AddHandler mapper.UnrecognizedPureComponent, Sub(n) asked.Add(n)
        mapper.Import(c, ImportSourceReader.ReadText(path), Nothing)
        ' The unknown component is asked about once, although both lines list it.
        Assert.Equal({"Unobtainium"}, asked)
        ' It is left out of the composition, which keeps only Methane.
        Assert.Equal({"Methane"}, Data(c, "PSV-2").Composition.Keys)
        ' One warning is recorded per source that carried the unknown component.
        Assert.Equal(2, c.ErrorMessageManager.ErrorMessages.Where(Function(m) m.ErrorType = en_ErrorType.MsgWarning).Count())
    End Sub

    <Fact>
    Public Sub AnExportedCaseReadsBackFromTheExchangeFile()
        ' CreateOldXML exports the application's current case, so the case is created there.
        FlarenetApplication.Instance.CreateNewCase(False)
        Dim c = FlarenetApplication.Instance.CurrentCase
        Call New ImportSourceMapper().Import(c, ImportSourceReader.ReadText(TextFile("PSV-1;Relief;3600;1500;40;0.9;0.1")), Nothing)
        Dim p As New Pipe With {.Name = "Tail", .Length = 12.5}
        c.AddUnitOperation(p)
        c.Connect(c.FindUnitOperation("PSV-1"), p)
        c.AddScenario("Second")
        Dim path = IO.Path.GetTempFileName()
        FlarenetApplication.Instance.CreateOldXML(path)
        ' The exported file is read back into a new case.
        Dim back = LegacyCaseReader.Read(path)
        Assert.Equal({"PSV-1", "Tail"}, back.UnitOperations.Select(Function(u) u.Name))
        Assert.Equal(12.5, CType(back.FindUnitOperation("Tail"), Pipe).Length, 6)
        Assert.Same(back.FindUnitOperation("PSV-1"), back.FindUnitOperation("Tail").Inlets.Single())
        ' The imported flow of 3600 kg/h comes back as 1.0 kg/s.
        Assert.Equal(1.0, Data(back, "PSV-1").MassFlow, 6)
        Assert.Equal(0.9, Data(back, "PSV-1").Composition("Methane"), 6)
        ' The first scenario keeps its default name "Scenario 1", followed by the added "Second".
        Assert.Equal({"Scenario 1", "Second"}, back.ScenManager.Select(Function(s) s.Name))
    End Sub
End Class
