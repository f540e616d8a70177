Imports System.Globalization

''' <summary>Reads candidate sources from a delimited text file or, through its automation server, a simulation case.</summary>
Public NotInheritable Class ImportSourceReader

    Private Shared Function Num(text As String) As Double?
        Dim v As Double
        If Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, v) Then Return v
        Return Nothing
    End Function

    Private Shared Function Opt(value As Object) As Double?
        If value Is Nothing Then Return Nothing
        Return CDbl(value)
    End Function

    ''' <summary>
    ''' A header row, then one source a row, separated by tabs, semicolons or commas; lines starting with # are skipped.
    ''' Columns (by the header's first word): Name, Type (Control or Relief), Flow, Pressure, Temperature, MW; any other
    ''' column is a component's mole fraction.
    ''' </summary>
    Public Shared Function ReadText(path As String) As List(Of ImportSource)
        Dim lines = File.ReadAllLines(path).Where(Function(l) l.Trim() <> "" AndAlso Not l.StartsWith("#")).ToList()
        Dim result As New List(Of ImportSource)
        If lines.Count = 0 Then Return result
        Dim sep = {ControlChars.Tab, ";"c, ","c}.OrderByDescending(Function(c) lines(0).Count(Function(x) x = c)).First()
        Dim head = lines(0).Split(sep).Select(Function(h) h.Trim().Split(" "c)(0)).ToArray()
        For Each line In lines.Skip(1)
            Dim cells = line.Split(sep).Select(Function(c) c.Trim()).ToArray()
            Dim s As New ImportSource
            For i = 0 To Math.Min(head.Length, cells.Length) - 1
                Select Case head(i).ToLowerInvariant()
                    Case "name" : s.Name = cells(i)
                    Case "type" : s.ValveType = If(cells(i).StartsWith("c", StringComparison.OrdinalIgnoreCase), 0, 1)
                    Case "flow" : s.MassFlow = Num(cells(i))
                    Case "pressure" : s.Pressure = Num(cells(i))
                    Case "temperature" : s.Temperature = Num(cells(i))
                    Case "mw" : s.MolecularWeight = Num(cells(i))
                    Case Else
                        Dim x = Num(cells(i))
                        If x > 0 Then s.Composition(head(i)) = x.Value
                End Select
            Next
            s.Check()
            result.Add(s)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Opens a case in the simulator registered as progId and reads its objects of a kind: "stream" (the stream's
    ''' conditions), "reliefvalve" (the conditions of the valve's inlet stream) or "depressuring" (the results at the
    ''' peak flow). valveType is the valve the sources become unless the user picks another.
    ''' </summary>
    Public Shared Function ReadSimulator(progId As String, path As String, kind As String, valveType As Integer) As List(Of ImportSource)
        Dim sim = CreateObject(progId)
        sim.Open(path)
        Dim result As New List(Of ImportSource)
        For Each o In sim.Items(kind)
            Dim s As New ImportSource With {.Name = o.Name, .ValveType = valveType}
            Dim src = If(kind = "reliefvalve", sim.Item("stream", o.Text("inlet")), o)
            If kind = "depressuring" Then
                Dim peak = CType(o.Results, Double()()).OrderByDescending(Function(r) r(1)).FirstOrDefault()
                If peak IsNot Nothing Then
                    s.MassFlow = peak(1)
                    s.Pressure = peak(2)
                    s.Temperature = peak(3)
                End If
            ElseIf src IsNot Nothing Then
                s.MassFlow = Opt(src.Value("flow"))
                s.Pressure = Opt(src.Value("pressure"))
                s.Temperature = Opt(src.Value("temperature"))
            End If
            If src IsNot Nothing Then
                s.MolecularWeight = Opt(src.Value("mw"))
                Dim names As String() = src.ComponentNames, fractions As Double() = src.MoleFractions
                For i = 0 To names.Length - 1
                    s.Composition(names(i)) = fractions(i)
                Next
            End If
            s.Check()
            result.Add(s)
        Next
        Return result
    End Function
End Class
