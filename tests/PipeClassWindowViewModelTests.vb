Imports FlarenetFramework
Imports FlarenetFramework.Common
Imports WpfDialogs

Public Class PipeClassWindowViewModelTests

    <Fact>
    Public Sub OkWritesOnlyTheChangedRowToThePipeClassMarksTheCaseModifiedAndClosesTheWindow()
        FlarenetApplication.Instance.CreateNewCase(False)
        ' before is built by its own LoadDefault call and compared entry by entry, so the new
        ' case's pipe class has to start equal to the default list.
        Dim c = FlarenetApplication.Instance.CurrentCase, sizes = c.PipeSizes, before = PipeSizeList.LoadDefault()
        Dim vm As New PipeClassWindowViewModel(sizes)
        Dim closed = 0
        AddHandler vm.CloseWindowRequest, Sub() closed += 1
        ' The row picked exists in the class and has more than one schedule, so a different
        ' schedule can be chosen.
        Dim row = vm.Rows.First(Function(r) sizes.FindSize(r.NominalSize, r.Material) IsNot Nothing AndAlso r.Schedules.Count > 1)
        Dim other = row.Schedules.First(Function(s) s <> row.Schedule)
        row.Schedule = other
        row.Available = False
        ' OK raises CloseWindowRequest once and writes the rows into sizes.
        vm.OkCommand.Execute(Nothing)
        Assert.Equal(1, closed)
        Assert.True(c.IsDirty AndAlso c.CurrentScenario.Dirty)
        Assert.Equal(before.Count, sizes.Count)
        For Each s In sizes
            Dim b = before.FindSize(s.NominalSize, s.Material)
            Dim changed = s.NominalSize = row.NominalSize AndAlso s.Material = row.Material
            ' Only the edited size gets the new schedule and Available False; every other size
            ' keeps its default schedule and availability, and the count is unchanged.
            Assert.Equal(If(changed, other, b.Schedule), s.Schedule)
            Assert.Equal(Not changed AndAlso b.Available, s.Available)
        Next
    End Sub

    <Fact>
    Public Sub ASizeMissingFromTheClassIsAddedWhenMadeAvailableAndCancelChangesNothing()
        Dim sizes = PipeSizeList.LoadDefault()
        Dim missing = sizes.First()
        ' Removing the first size makes its row start as unavailable.
        sizes.Remove(missing)
        Dim vm As New PipeClassWindowViewModel(sizes)
        Dim row = vm.Rows.Single(Function(r) r.NominalSize = missing.NominalSize AndAlso r.Material = missing.Material)
        Assert.False(row.Available)
        row.Available = True
        ' Cancel leaves the size absent even though its row was made available; the later Apply
        ' adds it back, marked available.
        vm.CancelCommand.Execute(Nothing)
        Assert.Null(sizes.FindSize(missing.NominalSize, missing.Material))
        vm.Apply()
        Assert.True(sizes.FindSize(missing.NominalSize, missing.Material).Available)
    End Sub

End Class
