Imports FlarenetFramework
Imports FlarenetFramework.Common
Imports WpfDialogs

Public Class InputGridTests

    ''' <summary>
    ''' Each test starts from a new case made through the shared application instance and then reads
    ''' it back as CurrentCase, so operations and flags from earlier tests do not carry over.
    ''' </summary>
    Private Shared Function NewCase() As FlarenetCase
        FlarenetApplication.Instance.CreateNewCase(False)
        Return FlarenetApplication.Instance.CurrentCase
    End Function

    <Fact>
    Public Sub AnEditThroughAGridRowChangesTheModelFromDisplayUnitsAndMarksTheCaseDirty()
        Dim c = NewCase()
        Dim p As New Pipe With {.Name = "P1"}
        c.AddUnitOperation(p)
        ' The flag is cleared after AddUnitOperation, so the IsDirty assertion below can only pass
        ' if the grid edit itself sets it.
        c.IsDirty = False
        Dim row As New ModelRow(p), edited As String = Nothing
        AddHandler row.Edited, Sub(r, k) edited = k
        ' The key "Length@" plus the unit type number pairs the field with the unit the text is
        ' typed in; the text is a display value, so the pipe must hold FromDisplay of 12.5.
        row("Length@" & CInt(en_UnitType.Length)) = (12.5).ToString()
        Assert.Equal(UnitConverter.FromDisplay(en_UnitType.Length, 12.5), p.Length, 9)
        ' The plain key reads back the display value, 12.5, and not the stored length.
        Assert.Equal(12.5, CDbl(row("Length")), 9)
        Assert.Equal("Length", edited)
        Assert.True(c.IsDirty)
        ' Asking for Length under the Diameter unit type gives Nothing, so a key whose unit tag
        ' does not match the field's unit is not resolved.
        Assert.Null(row("Length@" & CInt(en_UnitType.Diameter)))
    End Sub

    <Fact>
    Public Sub AMoleFractionEditWritesTheCompositionAndMarksTheScenarioAndCaseDirty()
        Dim c = NewCase()
        c.AddComponent(DataServices.ComponentDataService.Find("Methane"))
        Dim rv As New ReliefValve With {.Name = "PSV"}
        c.AddUnitOperation(rv)
        Dim data = c.CurrentScenario.GetSourceData(rv.UID)
        ' The scenario and case flags are both cleared, so the two dirty assertions at the end
        ' show that the edit sets them.
        c.ScenManager.SetDirtyStatus(False)
        c.IsDirty = False
        Dim row As New ModelRow(rv, data)
        Assert.Contains("x:Methane", ModelFields.Keys(data))
        ' A fraction of 2 is refused with FormatException, while 0.5 is accepted and lands in the
        ' scenario's source data for the valve.
        Assert.Throws(Of FormatException)(Sub() row("x:Methane") = 2)
        row("x:Methane") = 0.5
        Assert.Equal(0.5, data.Composition("Methane"))
        Assert.True(c.CurrentScenario.Dirty)
        Assert.True(c.IsDirty)
    End Sub

    <Fact>
    Public Sub AnEditorBufferShowsCommonValuesRejectsBadInputAndChangesNothingUntilApply()
        Dim c = NewCase()
        Dim a As New Pipe With {.Length = 10, .Sizable = True}, b As New Pipe With {.Length = 20, .Sizable = True}
        c.AddUnitOperation(a)
        c.AddUnitOperation(b)
        Dim buffer As New EditBuffer(New List(Of ModelRow) From {New ModelRow(a), New ModelRow(b)})
        ' Over two pipes the buffer offers no Name key; Length differs (10 and 20), so its common
        ' value is Nothing, while Sizable is True on both and shows as True.
        Assert.DoesNotContain("Name", buffer.Keys())
        Assert.Null(buffer("Length"))
        Assert.Equal(True, buffer("Sizable"))
        ' "abc" is refused, and Length stays in Invalid until a valid value replaces it.
        Assert.Throws(Of FormatException)(Sub() buffer("Length") = "abc")
        Assert.Contains("Length", buffer.Invalid)
        buffer("Length") = (3).ToString()
        Assert.Empty(buffer.Invalid)
        ' Before Apply, pipe a still has 10, so buffered edits reach neither model; after Apply
        ' both pipes hold FromDisplay of 3.
        Assert.Equal(10, a.Length)
        buffer.Apply()
        Dim expected = UnitConverter.FromDisplay(en_UnitType.Length, 3)
        Assert.Equal(expected, a.Length, 9)
        Assert.Equal(expected, b.Length, 9)
    End Sub

    <Fact>
    Public Sub ComponentPropertiesAreShownAndTypedInDisplayUnitsWithNumbersReadAsShownOnAnyCulture()
        NewCase()
        Dim comp = DataServices.ComponentDataService.Find("Methane"), row As New ModelRow(comp), culture = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE writes decimals with a comma, so the edits below must still read "-80.5" as minus
        ' eighty and a half; Finally restores the thread culture even when an edit throws.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            row("CriticalTemperature") = "-80.5"
            row("NormalBoilingPoint") = "-161.5"
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        ' 192.65 is -80.5 plus 273.15 and 111.65 is -161.5 plus 273.15, so typed temperatures are
        ' offset by 273.15 on their way into the component.
        Assert.Equal(192.65, comp.CriticalTemperature, 9)
        Assert.Equal(111.65, comp.NormalBoilingPoint, 9)
        ' The row shows the stored critical pressure divided by 1000 and the stored reference
        ' viscosity multiplied by 1000.
        Assert.Equal(comp.CriticalPressure / 1000, CDbl(row("CriticalPressure")), 9)
        Assert.Equal(comp.ReferenceViscosity * 1000, CDbl(row("ReferenceViscosity")), 12)
    End Sub
End Class
