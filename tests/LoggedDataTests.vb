Imports FlarenetFramework
Imports WpfDialogs

Public Class LoggedDataTests
    <Fact>
    Public Sub AVariableAddedDuringARunIsAlignedWithTheLastSamples()
        Dim logger As New DataLoggerObject With {.Name = "L1"}
        logger.TimeArray.AddRange({0.0, 1, 2})
        Dim early As New VariableHistory, late As New VariableHistory
        early.Histrory.AddRange({10.0, 11, 12})
        late.Histrory.Add(22)
        Assert.Equal({10.0, 11, 12}, Enumerable.Range(0, 3).Select(Function(i) LoggedData.ValueAt(logger, early, i)))
        Assert.True(Double.IsNaN(LoggedData.ValueAt(logger, late, 1)))
        Assert.Equal(22.0, LoggedData.ValueAt(logger, late, 2))
    End Sub
End Class
