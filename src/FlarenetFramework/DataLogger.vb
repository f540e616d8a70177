Imports System.Collections.ObjectModel
Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>Samples its variables during a dynamic run, keeping the last LoggerSize points.</summary>
    Partial Public Class DataLoggerObject
        ''' <summary>
        ''' Trim treats values below 1 as 1, so at least the latest point is kept.
        ''' </summary>
        Public Property LoggerSize As Integer = 100
        Private _sampleInterval As String = "00:00:01"

        ''' <summary>"hh:mm:ss"; other text throws a FormatException.</summary>
        Public Property SampleInterval As String
            Get
                Return _sampleInterval
            End Get
            Set(value As String)
                ' Hours take two or more digits, while minutes and seconds are 00–59. Nothing is
                ' tested as empty text and rejected.
                If Not Text.RegularExpressions.Regex.IsMatch(If(value, ""), "^\d{2,}:[0-5]\d:[0-5]\d$") Then Throw New FormatException("The sample interval is hh:mm:ss.")
                _sampleInterval = value
            End Set
        End Property

        ''' <summary>"S" strip chart, "H" data view.</summary>
        Public Property SelectedScreen As String = "S"
        ''' <summary>
        ''' Sample appends to TimeArray and to every History together, so the lists stay
        ''' index-aligned for variables present since the last ClearData.
        ''' </summary>
        Public ReadOnly Property VariableHistoryList As New ObservableCollection(Of VariableHistory)
        ''' <summary>Sample times (s).</summary>
        Public ReadOnly Property TimeArray As New List(Of Double)

        Public ReadOnly Property SampleSeconds As Double
            Get
                ' Folds each field as s·60 + part. For example, "01:02:03" gives ((0·60 + 1)·60 +
                ' 2)·60 + 3 = 3723 s.
                Return SampleInterval.Split(":"c).Aggregate(0.0, Function(s, part) s * 60 + Val(part))
            End Get
        End Property

        Friend Function IsDue(t As Double) As Boolean
            ' The first call is always due. The 1e-6 s slack keeps floating-point drift from
            ' skipping a sample: after a sample at 2.0 with a 1 s interval, t = 2.9999995 is due.
            Return TimeArray.Count = 0 OrElse t >= TimeArray.Last() + SampleSeconds - 0.000001
        End Function

        Friend Sub Sample(r As ScenarioResults, t As Double)
            TimeArray.Add(t)
            Trim(TimeArray)
            For Each h In VariableHistoryList
                ' A missing object or result is logged as NaN, which keeps the list aligned with
                ' TimeArray.
                h.History.Add(h.VariableReference.Value(r))
                Trim(h.History)
            Next
        End Sub

        Private Sub Trim(list As List(Of Double))
            ' Drops the oldest points. For example, 101 points with LoggerSize 100 removes one,
            ' and LoggerSize 0 keeps only the newest point.
            list.RemoveRange(0, Math.Max(0, list.Count - Math.Max(1, LoggerSize)))
        End Sub

        Public Sub ClearData()
            TimeArray.Clear()
            For Each h In VariableHistoryList
                h.History.Clear()
            Next
        End Sub
    End Class

    ''' <summary>One logged variable and its values (SI).</summary>
    Public Class VariableHistory
        Public Property VariableReference As VariableReference
        Public ReadOnly Property History As New List(Of Double)
    End Class

    ''' <summary>A result value of a unit operation: a Double property of its pipe, node, source or KO drum result.</summary>
    Public Class VariableReference
        ''' <summary>
        ''' Offered indexes this array by position: 0 pipe, 1 node, 2 source, 3 KO drum.
        ''' </summary>
        Private Shared ReadOnly ResultTypes As Type() = {GetType(PipeResult), GetType(NodeResult), GetType(SourceResult), GetType(KODrumResult)}

        Public Property ObjectUID As String
        Public Property PropertyName As String
        Public Property TagForPlotLegend As String

        Public ReadOnly Property UnitType As en_UnitType
            Get
                ' The unit comes from the first result type that has a property of this name with
                ' a unit; otherwise the result is None.
                Return ResultTypes.Select(Function(t) UnitConverter.UnitTypeOf(t, PropertyName)).FirstOrDefault(Function(u) u <> en_UnitType.None)
            End Get
        End Property

        ''' <summary>The value in the results; NaN when the object or its result is missing.</summary>
        Public Function Value(results As ScenarioResults) As Double
            If results Is Nothing Then Return Double.NaN
            ' Scans every kind of result and returns the first one that has a Double property of
            ' this name and whose operation UID matches.
            For Each o In results.Pipes.Cast(Of Object)().Concat(results.Nodes).Concat(results.Sources).Concat(results.KODrums)
                Dim p = o.GetType().GetProperty(PropertyName)
                If p IsNot Nothing AndAlso p.PropertyType Is GetType(Double) AndAlso OpOf(o)?.UID = ObjectUID Then Return CDbl(p.GetValue(o))
            Next
            Return Double.NaN
        End Function

        Private Shared Function OpOf(result As Object) As UnitOperationBase
            ' Takes the first property whose type is a unit operation. Results without one give
            ' Nothing, so they never match a UID.
            Return result.GetType().GetProperties().Where(Function(p) GetType(UnitOperationBase).IsAssignableFrom(p.PropertyType)).Select(Function(p) DirectCast(p.GetValue(result), UnitOperationBase)).FirstOrDefault()
        End Function

        ''' <summary>The variables an operation offers.</summary>
        Public Shared Function Offered(op As UnitOperationBase) As List(Of VariableReference)
            ' Separators offer both node and KO drum variables, and any other non-pipe, non-source
            ' operation offers node variables.
            Dim types = If(TypeOf op Is Pipe, {ResultTypes(0)}, If(TypeOf op Is SourceBase, {ResultTypes(2)}, If(TypeOf op Is SeparatorBase, {ResultTypes(1), ResultTypes(3)}, {ResultTypes(1)})))
            ' Distinct drops property names shared by both separator result types. The legend tag
            ' is the operation's name plus the property name.
            Return types.SelectMany(Function(t) t.GetProperties()).Where(Function(p) p.PropertyType Is GetType(Double)).Select(Function(p) p.Name).Distinct().
                Select(Function(n) New VariableReference With {.ObjectUID = op.UID, .PropertyName = n, .TagForPlotLegend = op.Name & " " & n}).ToList()
        End Function
    End Class

End Namespace
