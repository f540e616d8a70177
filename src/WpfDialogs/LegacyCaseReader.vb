Imports System.Globalization
Imports System.Xml.Linq
Imports FlarenetFramework.Common

''' <summary>
''' Reads the legacy XML exchange file (FlarenetApplication.CreateOldXML) into a new case: components, unit operations
''' with their connections, scenarios with their sources' data and compositions; values in the file's unit set.
''' </summary>
Public NotInheritable Class LegacyCaseReader

    Public Shared Function Read(path As String) As FlarenetCase
        Dim root = XElement.Load(path)
        If root.Element("UnitOperations") Is Nothing Then Throw New InvalidDataException(IO.Path.GetFileName(path) & " is not an XML exchange file.")
        Dim units = CType([Enum].Parse(GetType(en_Units), root.Element("Units").@Set), en_Units)
        Dim c As New FlarenetCase()
        For Each e In root.Element("Components").Elements()
            c.AddComponent(Fill(New FlarenetFramework.Component(), e, units))
        Next
        Dim ops = root.Element("UnitOperations").Elements().ToList()
        For Each e In ops
            c.AddUnitOperation(Fill(CType(Activator.CreateInstance(GetType(UnitOperationBase).Assembly.GetType("FlarenetFramework." & e.Name.LocalName, True)), UnitOperationBase), e, units))
        Next
        ' Upstream lists keep each operation's inlet order (a tee's run before its branch).
        For Each e In ops
            For Each up In e.@Upstream.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                c.Connect(c.FindUnitOperation(up), c.FindUnitOperation(e.@Name))
            Next
        Next
        Dim first = True
        For Each e In root.Element("Scenarios").Elements()
            Dim s = Fill(If(first, c.CurrentScenario, c.AddScenario()), e, units)
            first = False
            For Each d In e.Elements()
                Dim data = Fill(s.GetSourceData(c.FindUnitOperation(d.@Source).UID), d, units)
                For Each f In d.Elements("Fraction")
                    data.Composition(f.@Component) = Double.Parse(f.@Value, CultureInfo.InvariantCulture)
                Next
            Next
        Next
        Return c
    End Function

    ''' <summary>Sets o's writable properties from the element's attributes of the same names.</summary>
    Private Shared Function Fill(Of T)(o As T, e As XElement, units As en_Units) As T
        For Each a In e.Attributes()
            Dim p = o.GetType().GetProperty(a.Name.LocalName)
            If p Is Nothing OrElse Not p.CanWrite Then Continue For
            Dim v = TypeDescriptor.GetConverter(p.PropertyType).ConvertFromInvariantString(a.Value)
            Dim q = UnitConverter.UnitTypeOf(o.GetType(), p.Name)
            If q <> en_UnitType.None Then v = UnitConverter.FromDisplay(q, CDbl(v), units)
            p.SetValue(o, v)
        Next
        Return o
    End Function
End Class
