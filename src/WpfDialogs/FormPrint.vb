Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Reflection
Imports FlarenetFramework.Common

''' <summary>Prints the chosen parts of the current case's input and results, in the preference units, on Printer.</summary>
Public Class FormPrint
    Inherits DialogWindow

    ''' <summary>The printer and its settings, shared with Printer Setup.</summary>
    Public Shared ReadOnly Property Printer As New PrintDocument()

    ''' <summary>
    ''' One check box per part, keyed by the caption BuildText tests for.
    ''' </summary>
    Private ReadOnly _parts As New Dictionary(Of String, CheckBox)
    Private _lines As List(Of String)
    ''' <summary>
    ''' The index of the first line not yet printed; PrintPage advances it across pages.
    ''' </summary>
    Private _next As Integer

    Public Sub New()
        MyBase.New("Print")
        OkButton.Content = "Print"
        For Each part In {"Description", "Components", "Unit operations", "Scenarios", "Results", "Messages"}
            ' Every part starts checked.
            _parts(part) = AddCheck(part, True)
        Next
    End Sub

    Protected Overrides Function Apply() As Boolean
        ' The whole text is built before printing; PrintPage only pages through it.
        _lines = BuildText(_parts.Where(Function(p) p.Value.IsChecked.GetValueOrDefault()).Select(Function(p) p.Key).ToList())
        ' Reset so each print starts at the first line.
        _next = 0
        Printer.DocumentName = IO.Path.GetFileName(FlarenetApplication.Instance.GetCaseName())
        ' The handler is added only for this print and removed in Finally, so the shared Printer
        ' gathers no handlers over repeated prints, even when printing fails.
        AddHandler Printer.PrintPage, AddressOf PrintPage
        Try
            Printer.Print()
        Catch ex As Exception
            ' A printing failure is passed to Refuse with its message instead of propagating.
            Return Refuse(ex.Message)
        Finally
            RemoveHandler Printer.PrintPage, AddressOf PrintPage
        End Try
        Return True
    End Function

    Private Sub PrintPage(sender As Object, e As PrintPageEventArgs)
        Using font As New Font("Courier New", 9)
            Dim y As Single = e.MarginBounds.Top
            ' Lines are drawn while the next one still fits above the bottom margin; e.g. with
            ' margins 900 units tall and a line height of 15, 60 lines fit on a page.
            Do While _next < _lines.Count AndAlso y + font.GetHeight(e.Graphics) <= e.MarginBounds.Bottom
                e.Graphics.DrawString(_lines(_next), font, Brushes.Black, e.MarginBounds.Left, y)
                y += font.GetHeight(e.Graphics)
                _next += 1
            Loop
        End Using
        ' While lines remain the PrintDocument asks for another page; lines are drawn at a point,
        ' so long ones are not wrapped.
        e.HasMorePages = _next < _lines.Count
    End Sub

    Private Shared Function BuildText(parts As List(Of String)) As List(Of String)
        Dim c = FlarenetApplication.Instance.CurrentCase
        ' The text always starts with the case file name and a blank line, whatever parts are
        ' chosen.
        Dim lines As New List(Of String) From {"Case: " & c.CaseFileName, ""}
        If parts.Contains("Description") Then lines.AddRange({"DESCRIPTION", c.Description, ""})
        If parts.Contains("Components") Then
            lines.Add("COMPONENTS")
            lines.AddRange(c.Components.Select(Function(k) String.Format("  {0,-30} MW {1:0.###}", k.Name, k.MolecularWeight)))
            lines.Add("")
        End If
        If parts.Contains("Unit operations") Then
            For Each op In c.UnitOperations
                lines.Add(op.GetTypeDisplayName().ToUpper() & ": " & op.Name)
                lines.Add("  From: " & String.Join(", ", op.Inlets) & "   To: " & String.Join(", ", op.Outlets))
                Describe(op, lines)
            Next
        End If
        If parts.Contains("Scenarios") Then
            For Each scen In c.ScenManager
                lines.Add("SCENARIO: " & scen.Name)
                Describe(scen, lines)
                For Each src In c.GetUnitOperations(Of SourceBase)()
                    lines.Add("  Source " & src.Name)
                    Dim d = scen.GetSourceData(src.UID)
                    Describe(d, lines)
                    ' Fractions show four significant digits, e.g. 0.123456 becomes 0.1235.
                    lines.Add("    Composition " & String.Join(", ", d.Composition.Select(Function(kv) kv.Key & " " & kv.Value.ToString("G4"))))
                Next
            Next
        End If
        If parts.Contains("Results") Then
            For Each r In c.CurrentSolver.AllResults()
                lines.Add(String.Format("RESULTS: {0} ({1}, {2:g})", r.ScenarioName, r.Mode, r.Time))
                Describe(r, lines)
                ' The four result lists are joined as Object, so item.Name is resolved at run
                ' time.
                For Each item In r.Pipes.Cast(Of Object)().Concat(r.Nodes).Concat(r.Sources).Concat(r.KODrums)
                    lines.Add("  " & item.Name)
                    Describe(item, lines)
                Next
                lines.AddRange(r.Warnings.Select(Function(m) "  Warning: " & m.Message))
            Next
        End If
        If parts.Contains("Messages") Then
            lines.Add("MESSAGES")
            lines.AddRange(c.ErrorMessageManager.ErrorMessages.Select(Function(m) String.Format("  {0}: {1} {2}", m.ErrorType, m.Source, m.Message)))
            lines.AddRange(c.Messages.Select(Function(m) String.Format("  {0:t} {1}: {2}", m.Time, m.Source, m.Text)))
        End If
        Return lines
    End Function

    ''' <summary>One line per readable number, text, flag or choice of the object, numbers in display units.</summary>
    Private Shared Sub Describe(obj As Object, lines As List(Of String))
        For Each p In obj.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)
            Dim t = p.PropertyType
            ' Skips indexers, every type that is not primitive, enum or string (so Decimal,
            ' DateTime, nullables and objects), and UID and Name, which the headings already give.
            If p.GetIndexParameters().Length > 0 OrElse Not (t.IsPrimitive OrElse t.IsEnum OrElse t Is GetType(String)) OrElse p.Name = "UID" OrElse p.Name = "Name" Then Continue For
            Dim v = p.GetValue(obj)
            Dim unit = UnitConverter.UnitTypeOf(obj.GetType(), p.Name)
            ' Values with a unit type are converted to display units and shown with six
            ' significant digits and the unit text.
            If unit <> en_UnitType.None Then v = String.Format("{0:G6} {1}", UnitConverter.ToDisplay(unit, CDbl(v)), UnitConverter.UnitText(unit))
            ' The property name is padded to 28 characters after a four-space indent, so values
            ' line up in the fixed-width font.
            lines.Add(String.Format("    {0,-28} {1}", p.Name, v))
        Next
    End Sub
End Class
