' Stands in for the automation servers of the process simulators the source importers read from (they cannot run here).
' A "case" is a small text file: an object starts at the line's left edge with its kind and name ("stream Feed Gas"),
' indented lines below give its values ("flow 12000", "composition Methane=0.9 Ethane=0.1", "result 0 8000 2500 30").
Namespace Simulators

    Public MustInherit Class SimulatorCase
        Private ReadOnly _objects As New List(Of SimulatorObject)

        Public Sub Open(fileName As String)
            _objects.Clear()
            Dim current As SimulatorObject = Nothing
            For Each raw In File.ReadAllLines(fileName)
                Dim line = raw.Trim()
                If line = "" OrElse line.StartsWith("#") Then Continue For
                Dim word = line.Split(" "c)(0), rest = line.Substring(word.Length).Trim()
                If Not Char.IsWhiteSpace(raw(0)) Then
                    current = New SimulatorObject(word.ToLowerInvariant(), rest)
                    _objects.Add(current)
                ElseIf current IsNot Nothing Then
                    current.Add(word.ToLowerInvariant(), rest)
                End If
            Next
        End Sub

        ''' <summary>The objects of a kind: "stream", "reliefvalve" or "depressuring".</summary>
        Public Function Items(kind As String) As SimulatorObject()
            Return _objects.Where(Function(o) o.Kind = kind).ToArray()
        End Function

        ''' <summary>The named object of a kind, or Nothing.</summary>
        Public Function Item(kind As String, name As String) As SimulatorObject
            Return _objects.FirstOrDefault(Function(o) o.Kind = kind AndAlso String.Equals(o.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    ''' <summary>A stream, relief valve or depressuring utility of the case: flow kg/h, pressure kPa, temperature C.</summary>
    Public Class SimulatorObject
        Private ReadOnly _values As New Dictionary(Of String, String)
        Private ReadOnly _results As New List(Of Double())

        Friend Sub New(kind As String, name As String)
            Me.Kind = kind
            Me.Name = name
        End Sub

        Public ReadOnly Property Kind As String
        Public ReadOnly Property Name As String

        Friend Sub Add(key As String, text As String)
            If key = "result" Then
                _results.Add(text.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(AddressOf Num).ToArray())
            Else
                _values(key) = text
            End If
        End Sub

        Private Shared Function Num(text As String) As Double
            Return Double.Parse(text, CultureInfo.InvariantCulture)
        End Function

        Public Function Text(key As String) As String
            Dim t As String = Nothing
            Return If(_values.TryGetValue(key, t), t, Nothing)
        End Function

        ''' <summary>The number given for key ("flow", "pressure", "temperature", "mw"), or Nothing.</summary>
        Public Function Value(key As String) As Object
            Dim t = Text(key)
            Return If(t Is Nothing, Nothing, CObj(Num(t)))
        End Function

        Private ReadOnly Property Pairs As String()()
            Get
                Return (If(Text("composition"), "")).Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(p) p.Split("="c)).ToArray()
            End Get
        End Property

        Public ReadOnly Property ComponentNames As String()
            Get
                Return Pairs.Select(Function(p) p(0)).ToArray()
            End Get
        End Property

        Public ReadOnly Property MoleFractions As Double()
            Get
                Return Pairs.Select(Function(p) Num(p(1))).ToArray()
            End Get
        End Property

        ''' <summary>Depressuring results, one row per time: time s, flow kg/h, pressure kPa, temperature C.</summary>
        Public ReadOnly Property Results As Double()()
            Get
                Return _results.ToArray()
            End Get
        End Property
    End Class

End Namespace
