Imports System.IO.Compression
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>
    ''' Case file formats, found from the content (GetFileFormat). Compressed is an older version's case (*.fnw, in one of
    ''' the other formats); FlarenetAutomation, FlarenetExchange and FlarenetNativeFile are other callers' names.
    ''' </summary>
    Public Enum FileFormatOption
        ''' <summary>
        ''' Invalid is the first member (0); it is returned when neither the content nor the
        ''' extension matches a case format.
        ''' </summary>
        Invalid
        ''' <summary>*.fnwxml</summary>
        XML
        ''' <summary>*.fnwx</summary>
        Binary
        ''' <summary>*.fnwxml saved with the FileCompression preference: GZip-compressed XML.</summary>
        XMLZ
        ''' <summary>*.fnwxz, or *.fnwx saved with the FileCompression preference: GZip-compressed binary.</summary>
        BinaryZ
        Compressed
        ''' <summary>
        ''' These aliases share values with XML, Binary and Compressed, so a value compares equal
        ''' under either name.
        ''' </summary>
        FlarenetAutomation = XML
        FlarenetExchange = Binary
        FlarenetNativeFile = Compressed
    End Enum

    Partial Class ModelObject
        ''' <summary>A copy of the stored values (the values set or read so far; the others are defaults).</summary>
        Friend Function StoredValues() As Dictionary(Of String, Object)
            ' The lock matches Store's, so the copy is never taken halfway through a write;
            ' callers get a snapshot they can enumerate without holding the lock.
            SyncLock _values
                Return New Dictionary(Of String, Object)(_values)
            End SyncLock
        End Function

        ''' <summary>Stores a value without events or side effects (file loading).</summary>
        Friend Sub Store(name As String, value As Object)
            ' Under the same lock as StoredValues, an existing name is overwritten and a new one
            ' is added.
            SyncLock _values
                _values(name) = value
            End SyncLock
        End Sub
    End Class

    Partial Public Class FlarenetApplication
        Private Shared ReadOnly Property FormatFile As String
            Get
                ' UpdateFormatFile writes this file in the settings folder, and ApplyFormatConfig
                ' reads it.
                Return Path.Combine(SettingsFolder, "format.xml")
            End Get
        End Property

        ''' <summary>Opens a case file as the current case; on failure no case is current and the error goes to the progress.</summary>
        Public Sub OpenFile(filePath As String)
            ' Clearing first means a failed load leaves no case current rather than the previous
            ' one. The error is reported as progress 100 instead of being thrown.
            CurrentCase = Nothing
            Try
                CurrentCase = CaseFileUtility.Load(filePath)
            Catch ex As Exception
                BackgroundWorkerMessageTransmitter.Report(100, "Loading failed", ex.Message)
            End Try
        End Sub

        ''' <summary>Writes the current case: XML for *.fnwxml, else binary; compressed for *.fnwxz or by the FileCompression preference.</summary>
        Public Sub SaveToFile(filePath As String)
            ' The format comes from the extension and the preference (see WriteFormat). The file
            ' name and clean flag are set only after Save returns, so a failed write leaves the
            ' case dirty and under its old name.
            CaseFileUtility.Save(CurrentCase, filePath, GetPreferences().FileCompression = en_FileCompression.True)
            CurrentCase.CaseFileName = filePath
            CurrentCase.IsDirty = False
        End Sub

        ''' <summary>Keeps the preferences' settings (units, compression, fonts, ...) for new cases.</summary>
        Public Sub UpdateFormatFile()
            ' CreateDirectory does nothing when the folder exists. Only the attributes of ObjXml's
            ' element are kept, which are the preferences' text-valued values; child elements and
            ' the throwaway name "x" are dropped.
            Directory.CreateDirectory(SettingsFolder)
            Dim prefs As New XElement("Preferences", CaseFileUtility.ObjXml("x", GetPreferences()).Attributes())
            prefs.Save(FormatFile)
        End Sub

        Friend Shared Sub ApplyFormatConfig(prefs As Preference)
            ' Without a format file the preferences keep their defaults; with one, ReadInto sets
            ' each property that matches one of its attributes.
            If File.Exists(FormatFile) Then CaseFileUtility.ReadInto(prefs, XElement.Load(FormatFile))
        End Sub

        ''' <summary>
        ''' The legacy XML export: the unit set's units, components, unit operations (every value property, connections by
        ''' name) and scenarios with their sources' data, values in the TcA_Scms unit set.
        ''' </summary>
        Public Sub CreateOldXML(filePath As String)
            ' Every unit value is converted to this one set, which is named in the Units element's
            ' Set attribute.
            Const u = en_Units.TcA_Scms
            If _case Is Nothing Then Throw New Exceptions.DataInvalidException("No case is open.")
            ' Joins operation names with commas: inlets A and B give "A,B", and an operation with
            ' no inlets gives "".
            Dim names = Function(ops As List(Of UnitOperationBase)) String.Join(",", ops.Select(Function(o) o.Name))
            Dim sources = _case.GetUnitOperations(Of SourceBase)()
            ' Skip(1) drops en_UnitType.None, so each real quantity gets its unit text in the
            ' legacy set.
            Dim doc As New XElement("NorneRexLegacyCase",
                New XElement("Units", New XAttribute("Set", u), [Enum].GetValues(GetType(en_UnitType)).Cast(Of en_UnitType)().Skip(1).
                    Select(Function(q) New XElement(q.ToString(), UnitConverter.UnitText(q, u)))),
                New XElement("Components", _case.Components.Select(Function(c) Legacy(c))),
                New XElement("UnitOperations", _case.UnitOperations.Select(Function(o) Legacy(o,
                    New XAttribute("Upstream", names(o.Inlets)), New XAttribute("Downstream", names(o.Outlets))))),
                New XElement("Scenarios", _case.ScenManager.Select(Function(s) Legacy(s, sources.Select(Function(src)
                    ' Each scenario writes one SourceData per source, tagged with the source's
                    ' name; the composition becomes Fraction elements of component key and value.
                    Dim d = s.GetSourceData(src.UID)
                    Return Legacy(d, New XAttribute("Source", src.Name), d.Composition.Select(Function(kv) New XElement("Fraction",
                         New XAttribute("Component", kv.Key), New XAttribute("Value", CaseFileUtility.ToText(kv.Value)))))
                End Function)))))
            doc.Save(filePath)
        End Sub

        ''' <summary>An element with every text-valued property of o, unit values in the legacy unit set.</summary>
        Private Shared Function Legacy(o As Object, ParamArray extra As Object()) As XElement
            ' Only non-indexed properties whose type converts from a string are written, after the
            ' extra attributes and elements.
            Return New XElement(o.GetType().Name, extra, o.GetType().GetProperties().
                Where(Function(p) p.GetIndexParameters().Length = 0 AndAlso CaseFileUtility.IsText(p.PropertyType)).Select(Function(p)
                    ' A Double is converted only when UnitConverter gives a unit type for this
                    ' type and property name; otherwise the value is written unchanged as
                    ' invariant text.
                    Dim v = p.GetValue(o), q = UnitConverter.UnitTypeOf(o.GetType(), p.Name)
                    If TypeOf v Is Double AndAlso q <> en_UnitType.None Then v = UnitConverter.ToDisplay(q, CDbl(v), en_Units.TcA_Scms)
                    Return New XAttribute(p.Name, CaseFileUtility.ToText(v))
                End Function))
        End Function
    End Class

    ''' <summary>
    ''' Case files. The case becomes an element tree (ObjXml: a model object's stored values, a plain object's writable
    ''' properties, nested plain objects and collections), written as XML or in a binary form of the same tree.
    ''' </summary>
    Public Class CaseFileUtility
        ''' <summary>
        ''' RootName is the XML root element. Magic is the ASCII header of the binary form:
        ''' ContentFormat checks it and Load skips it.
        ''' </summary>
        Private Const RootName = "NorneRexCase", Magic = "NRXB"
        ''' <summary>
        ''' Case-level properties stored as root attributes. ToXml skips any that FlarenetCase lacks
        ''' or that are Nothing, and FromXml reads back only these names.
        ''' </summary>
        Private Shared ReadOnly CaseFields As String() = {"Description", "Password", "WorkspaceXaml", "IsDynamicMode", "PFDLayout"}

        Public Shared Function GetFileFormat(filePath As String) As FileFormatOption
            ' If(filePath, "") keeps GetExtension away from a null path.
            Dim ext = IO.Path.GetExtension(If(filePath, "")).ToLowerInvariant()
            ' An existing file is judged by its content, whatever its extension. A missing file is
            ' judged by its extension alone, as the uncompressed format that would be written; any
            ' other extension gives Invalid.
            Dim f = If(File.Exists(filePath), ContentFormat(filePath),
                If({".fnw", ".fnwx", ".fnwxz", ".fnwxml"}.Contains(ext), WriteFormat(filePath, False), FileFormatOption.Invalid))
            ' A readable *.fnw is reported as Compressed whatever its content, which is what
            ' IsOldCase tests. For example, old.fnw holding gzipped XML gives XMLZ from
            ' ContentFormat, then Compressed.
            Return If(ext = ".fnw" AndAlso f <> FileFormatOption.Invalid, FileFormatOption.Compressed, f)
        End Function

        ''' <summary>True for an older version's case file (*.fnw), which is opened but saved under a new name.</summary>
        Public Shared Function IsOldCase(filePath As String) As Boolean
            Return GetFileFormat(filePath) = FileFormatOption.Compressed
        End Function

        Public Shared Function IsOldCase([case] As FlarenetCase) As Boolean
            ' A null case is never old; otherwise the test goes by its file name, as above.
            Return [case] IsNot Nothing AndAlso IsOldCase([case].CaseFileName)
        End Function

        Private Shared Function IsZip(f As FileFormatOption) As Boolean
            Return f = FileFormatOption.XMLZ OrElse f = FileFormatOption.BinaryZ
        End Function

        Private Shared Function IsXml(f As FileFormatOption) As Boolean
            Return f = FileFormatOption.XML OrElse f = FileFormatOption.XMLZ
        End Function

        Private Shared Function WriteFormat(filePath As String, compress As Boolean) As FileFormatOption
            Dim ext = IO.Path.GetExtension(filePath).ToLowerInvariant()
            ' a.fnwxml with compress gives XMLZ. a.fnwxz gives BinaryZ even without compress, and
            ' a.fnwx gives Binary. Any other extension, such as .fnw, is written as binary.
            If compress OrElse ext = ".fnwxz" Then Return If(ext = ".fnwxml", FileFormatOption.XMLZ, FileFormatOption.BinaryZ)
            Return If(ext = ".fnwxml", FileFormatOption.XML, FileFormatOption.Binary)
        End Function

        ''' <summary>The file's data stream, decompressed when it starts with the GZip signature.</summary>
        Private Shared Function OpenData(filePath As String) As Stream
            ' The caller owns the returned stream and disposes it; disposing the GZipStream also
            ' closes the file.
            Dim fs = File.OpenRead(filePath)
            ' AndAlso stops after the first byte when it differs. A file shorter than two bytes
            ' reads -1 and counts as plain.
            Dim zipped = fs.ReadByte() = &H1F AndAlso fs.ReadByte() = &H8B
            ' Rewinds so the reader or the decompressor starts at the first byte.
            fs.Position = 0
            Return If(zipped, New GZipStream(fs, CompressionMode.Decompress), CType(fs, Stream))
        End Function

        Private Shared Function ContentFormat(filePath As String) As FileFormatOption
            Dim head As Byte()
            Try
                Using s = OpenData(filePath)
                    ' Reads up to 256 bytes of the decompressed data. A shorter file gives fewer,
                    ' and an empty one gives none and matches neither test.
                    head = New BinaryReader(s).ReadBytes(256)
                    Dim text = Encoding.UTF8.GetString(head)
                    Dim zip = TypeOf s Is GZipStream
                    If text.StartsWith(Magic) Then Return If(zip, FileFormatOption.BinaryZ, FileFormatOption.Binary)
                    ' The root element is matched after an optional byte-order mark, whitespace
                    ' and XML declaration. It must be followed by whitespace, "/" or ">", so a
                    ' longer tag name that starts the same does not match.
                    If Regex.IsMatch(text, "^\uFEFF?\s*(<\?xml[^>]*>\s*)?<" & RootName & "[\s/>]") Then Return If(zip, FileFormatOption.XMLZ, FileFormatOption.XML)
                End Using
            Catch ex As Exception
            End Try
            ' Also reached when reading or decompressing throws, for example on a corrupt GZip
            ' header, because the Catch swallows the error.
            Return FileFormatOption.Invalid
        End Function

        Friend Shared Sub Save(c As FlarenetCase, filePath As String, compress As Boolean)
            ' The tree is built before File.Create, so an error in ToXml leaves an existing file
            ' untouched.
            Dim f = WriteFormat(filePath, compress), root = ToXml(c)
            ' Using disposes in reverse order, so the GZipStream writes its compressed tail before
            ' the file closes.
            Using fs = File.Create(filePath), s = If(IsZip(f), New GZipStream(fs, CompressionMode.Compress), CType(fs, Stream))
                If IsXml(f) Then
                    root.Save(s)
                Else
                    Dim w As New BinaryWriter(s)
                    ' Binary layout: the Magic bytes, then WriteNode's recursive tree.
                    w.Write(Encoding.ASCII.GetBytes(Magic))
                    WriteNode(w, root)
                    ' Flush pushes buffered bytes into s before Using disposes it; the writer
                    ' itself is not disposed.
                    w.Flush()
                End If
            End Using
        End Sub

        Friend Shared Function Load(filePath As String) As FlarenetCase
            ' The content decides the format, not the extension, so a renamed case still opens.
            Dim f = ContentFormat(filePath)
            If f = FileFormatOption.Invalid Then Throw New InvalidDataException(IO.Path.GetFileName(filePath) & " is not a NorneRex case file.")
            ' Progress steps are 10 for reading and 50 for building, and FromXml adds 60 and 80.
            BackgroundWorkerMessageTransmitter.Report(10, "Loading", "Reading " & IO.Path.GetFileName(filePath))
            Dim root As XElement
            Using s = OpenData(filePath)
                If IsXml(f) Then
                    root = XElement.Load(s)
                Else
                    Dim r As New BinaryReader(s)
                    ' Skips the header ContentFormat already checked.
                    r.ReadBytes(Magic.Length)
                    root = ReadNode(r)
                End If
            End Using
            BackgroundWorkerMessageTransmitter.Report(50, "Loading", "Building the case")
            Dim c = FromXml(root)
            c.CaseFileName = filePath
            ' *.fnw cases raise update prompts. The API rating prompt appears only with relief
            ' valves, and source and network recalculation only with sources. The component
            ' database prompt appears when any component is not hypothetical.
            If IsOldCase(c) Then
                c.ShowUpdatePrompt = True
                c.AskUpdateAPIRatingCode = c.GetUnitOperations(Of ReliefValve)().Count > 0
                c.AskRecalculateSources = c.GetUnitOperations(Of SourceBase)().Count > 0
                c.AskRecalculateNetwork = c.AskRecalculateSources
                c.AskUpdateComponentDB = c.Components.Any(Function(x) Not x.Hypothetical)
            End If
            Return c
        End Function

#Region "Case and element tree"
        Private Shared Function ToXml(c As FlarenetCase) As XElement
            Dim sources = c.GetUnitOperations(Of SourceBase)(), ig = c.CurrentSolver.Dynamic.Integrator
            ' Elements come in this order: case attributes, Solver, Preferences, the three lists,
            ' UnitOperations, Scenarios. FromXml finds them by name.
            Return New XElement(RootName,
                CaseFields.Select(Function(n) GetType(FlarenetCase).GetProperty(n)).Where(Function(p) p?.GetValue(c) IsNot Nothing).
                    Select(Function(p) New XAttribute(p.Name, ToText(p.GetValue(c)))),
                New XElement("Solver", New XAttribute("CalculationMode", c.CurrentSolver.CalculationMode), New XAttribute("SolverEngine", c.CurrentSolver.SolverEngine),
                    New XAttribute("StepSize", ig.StepSize.Value), New XAttribute("DisplayInterval", ig.DisplayInterval.Value), New XAttribute("EndTime", ig.EndTime.Value), New XAttribute("RealTimeFactor", c.CurrentSolver.Dynamic.RealTimeFactor)),
                ObjXml("Preferences", c.Preferences),
                ListXml("Components", c.Components), ListXml("PipeSizes", c.PipeSizes), ListXml("DataLoggers", c.DataLoggers),
                New XElement("UnitOperations", c.UnitOperations.Select(Function(u) ObjXml(u.GetType().Name, u,
                    New XElement("UID", u.UID), u.Inlets.Select(Function(i) New XElement("Inlet", i.UID))))),
                New XElement("Scenarios", New XAttribute("Current", c.ScenManager.IndexOf(c.CurrentScenario)),
                    c.ScenManager.Select(Function(s) ObjXml("Scenario", s, sources.Select(Function(src) ObjXml("SourceData",
                         s.GetSourceData(src.UID), New XElement("UID", src.UID)))))))
        End Function

        Private Shared Function FromXml(root As XElement) As FlarenetCase
            Dim c As New FlarenetCase()
            ' Dirty tracking stays off while the case is built, so loading records no changes; it
            ' is switched back on at the end.
            c.ScenManager.DisableDirty()
            For Each a In root.Attributes().Where(Function(x) CaseFields.Contains(x.Name.LocalName))
                Dim p = GetType(FlarenetCase).GetProperty(a.Name.LocalName)
                p?.SetValue(c, FromText(p.PropertyType, a.Value))
            Next
            Dim solver = root.Element("Solver")
            ' Both attributes are required: Enum.Parse throws on a missing or unknown name, and
            ' Load then fails.
            c.CurrentSolver.CalculationMode = CType([Enum].Parse(GetType(en_CalculationMode), solver.@CalculationMode), en_CalculationMode)
            c.CurrentSolver.SolverEngine = CType([Enum].Parse(GetType(en_SolverOption), solver.@SolverEngine), en_SolverOption)
            Dim dyn = c.CurrentSolver.Dynamic, ig = dyn.Integrator
            ' A missing attribute casts to a null Double?, so If keeps the new case's default.
            ig.StepSize.Value = If(CType(solver.Attribute("StepSize"), Double?), ig.StepSize.Value)
            ig.DisplayInterval.Value = If(CType(solver.Attribute("DisplayInterval"), Double?), ig.DisplayInterval.Value)
            ig.EndTime.Value = If(CType(solver.Attribute("EndTime"), Double?), ig.EndTime.Value)
            dyn.RealTimeFactor = If(CType(solver.Attribute("RealTimeFactor"), Double?), dyn.RealTimeFactor)
            ReadInto(c.Preferences, root.Element("Preferences"))
            FillList(c.Components, root.Element("Components"))
            FillList(c.PipeSizes, root.Element("PipeSizes"))
            FillList(c.DataLoggers, root.Element("DataLoggers"))
            BackgroundWorkerMessageTransmitter.Report(60, "Loading", "Unit operations")
            Dim ops As New Dictionary(Of String, UnitOperationBase)
            ' ToList lets both passes walk the same elements.
            Dim opElements = root.Element("UnitOperations").Elements().ToList()
            ' The first pass creates every operation, so the second can link them by UID whatever
            ' their order in the file.
            For Each e In opElements
                ' The type must exist in FlarenetFramework (GetType's True throws otherwise) and
                ' needs a parameterless constructor.
                Dim u = DirectCast(Activator.CreateInstance(GetType(UnitOperationBase).Assembly.GetType("FlarenetFramework." & e.Name.LocalName, True)), UnitOperationBase)
                u.UID = e.Element("UID").Value
                ReadInto(u, e)
                ops(u.UID) = u
                c.AddUnitOperation(u)
            Next
            For Each e In opElements
                Dim u = ops(e.Element("UID").Value)
                ' Each link is added both ways. An Inlet UID that no operation in the file carries
                ' throws KeyNotFoundException.
                For Each i In e.Elements("Inlet").Select(Function(x) ops(x.Value))
                    i.Outlets.Add(u)
                    u.Inlets.Add(i)
                Next
            Next
            BackgroundWorkerMessageTransmitter.Report(80, "Loading", "Scenarios")
            Dim scens = root.Element("Scenarios")
            ' Removes the new case's own scenarios, so only the loaded ones remain.
            c.ScenManager.Clear()
            For Each e In scens.Elements()
                Dim s As New Scenario(c, "")
                ReadInto(s, e)
                For Each d In e.Elements("SourceData")
                    ReadInto(s.GetSourceData(d.Element("UID").Value), d)
                Next
                c.ScenManager.Add(s)
            Next
            ' Current must be a valid index into the loaded scenarios, or the indexer throws.
            c.CurrentScenario = c.ScenManager(CInt(scens.@Current))
            ' Dirty status is set and tracking re-enabled before IsDirty is cleared, so the loaded
            ' case starts clean.
            c.ScenManager.SetDirtyStatus(True)
            c.ScenManager.EnableDirty()
            c.IsDirty = False
            Return c
        End Function

        Friend Shared Function IsText(t As Type) As Boolean
            ' String is always text and lists never are. Any other type counts as text when its
            ' TypeDescriptor converter accepts a string, as for numbers, booleans and enums.
            Return t Is GetType(String) OrElse (Not IsList(t) AndAlso TypeDescriptor.GetConverter(t).CanConvertFrom(GetType(String)))
        End Function

        Private Shared Function IsList(t As Type) As Boolean
            Return GetType(IList).IsAssignableFrom(t) OrElse GetType(IDictionary).IsAssignableFrom(t)
        End Function

        ''' <summary>The item type of a generic list, or the value type of a dictionary.</summary>
        Private Shared Function ItemType(t As Type) As Type
            ' Walks up to the first generic base: a class deriving from List(Of Pipe) gives Pipe,
            ' and Dictionary(Of String, Double) gives Double through Last.
            Do Until t.IsGenericType
                t = t.BaseType
            Loop
            Return t.GetGenericArguments().Last()
        End Function

        Friend Shared Function ToText(v As Object) As String
            ' Nothing becomes "". The invariant culture keeps files locale-independent: 1.5 is
            ' always written "1.5", never "1,5".
            Return If(v Is Nothing, "", TypeDescriptor.GetConverter(v).ConvertToInvariantString(v))
        End Function

        Private Shared Function FromText(t As Type, text As String) As Object
            Return TypeDescriptor.GetConverter(t).ConvertFromInvariantString(text)
        End Function

        ''' <summary>
        ''' An element for obj: text values as attributes, collections and other objects as child elements, then extra.
        ''' A model object gives its stored values; a plain object its public writable properties. Both give their list and
        ''' dictionary properties. Model objects met inside (connections, owners) are left out.
        ''' </summary>
        Friend Shared Function ObjXml(name As String, obj As Object, ParamArray extra As Object()) As XElement
            Dim mo = TryCast(obj, ModelObject)
            ' Starts from a copy of a model object's stored values; a plain object starts empty.
            Dim values = If(mo?.StoredValues(), New Dictionary(Of String, Object))
            For Each p In obj.GetType().GetProperties().Where(Function(x) x.GetIndexParameters().Length = 0)
                ' List properties are always added. A plain object also adds its public writable
                ' properties, while a model object contributes only the values it has stored.
                If IsList(p.PropertyType) OrElse (mo Is Nothing AndAlso p.GetSetMethod() IsNot Nothing) Then values(p.Name) = p.GetValue(obj)
            Next
            Dim e As New XElement(name)
            For Each kv In values
                Dim v = kv.Value, t = v?.GetType()
                ' Nothing, model objects and lists of model objects are skipped, so links between
                ' model objects never recurse into the tree.
                If v Is Nothing OrElse TypeOf v Is ModelObject OrElse (IsList(t) AndAlso GetType(ModelObject).IsAssignableFrom(ItemType(t))) Then Continue For
                ' Lists become list elements, text values become attributes, and any other object
                ' becomes a nested element built by the same rules.
                e.Add(If(IsList(t), ListXml(kv.Key, v), If(IsText(t), CObj(New XAttribute(kv.Key, ToText(v))), ObjXml(kv.Key, v))))
            Next
            e.Add(extra)
            Return e
        End Function

        Private Shared Function ListXml(name As String, list As Object) As XElement
            Dim d = TryCast(list, IDictionary)
            ' Each dictionary entry becomes an Item with a Key attribute and the value as text.
            If d IsNot Nothing Then Return New XElement(name, d.Keys.Cast(Of Object)().Select(Function(k) New XElement("Item", New XAttribute("Key", k), ToText(d(k)))))
            ' Each list item becomes an element named after its runtime type, holding its text or
            ' a nested ObjXml element.
            Return New XElement(name, DirectCast(list, IEnumerable).Cast(Of Object)().Select(Function(i) If(IsText(i.GetType()),
                 New XElement(i.GetType().Name, ToText(i)), ObjXml(i.GetType().Name, i))))
        End Function

        ''' <summary>Reads ObjXml's element back into obj; names that obj lacks are skipped.</summary>
        Friend Shared Sub ReadInto(obj As Object, e As XElement)
            Dim t = obj.GetType()
            For Each a In e.Attributes()
                Dim p = t.GetProperty(a.Name.LocalName)
                ' Attribute text is converted to the property's type; names the type lacks are
                ' skipped.
                If p IsNot Nothing Then Assign(obj, p, FromText(p.PropertyType, a.Value))
            Next
            For Each x In e.Elements()
                Dim p = t.GetProperty(x.Name.LocalName)
                ' Text-valued properties are read only from attributes, so a child element of the
                ' same name is ignored.
                If p Is Nothing OrElse IsText(p.PropertyType) Then Continue For
                ' An existing list is reused and refilled, which keeps the owner's collection
                ' instance. Other objects are always replaced by a new instance.
                Dim v = If(IsList(p.PropertyType), p.GetValue(obj), Nothing)
                If v Is Nothing Then
                    v = NewObject(p.PropertyType)
                    Assign(obj, p, v)
                End If
                If IsList(p.PropertyType) Then FillList(v, x) Else ReadInto(v, x)
            Next
        End Sub

        Private Shared Sub Assign(obj As Object, p As Reflection.PropertyInfo, v As Object)
            ' A model object gets the value stored directly, with no events. A plain object is set
            ' only when it has a public setter; otherwise the value is dropped.
            If TypeOf obj Is ModelObject Then
                DirectCast(obj, ModelObject).Store(p.Name, v)
            ElseIf p.GetSetMethod() IsNot Nothing Then
                p.SetValue(obj, v)
            End If
        End Sub

        Private Shared Function NewObject(t As Type) As Object
            ' A type with no parameterless constructor is created uninitialized: its constructors
            ' and field initializers do not run, and fields stay zero or Nothing until ReadInto
            ' fills them.
            Return If(t.GetConstructor(Type.EmptyTypes) Is Nothing, FormatterServices.GetUninitializedObject(t), Activator.CreateInstance(t))
        End Function

        Private Shared Sub FillList(list As Object, e As XElement)
            Dim it = ItemType(list.GetType()), d = TryCast(list, IDictionary)
            If d IsNot Nothing Then
                ' Clearing first makes the file's entries replace the collection rather than merge
                ' with it.
                d.Clear()
                For Each x In e.Elements()
                    ' Keys are the Key attribute's text and values are converted to the item type;
                    ' with a duplicate key, the later entry wins.
                    d(x.@Key) = FromText(it, x.Value)
                Next
                Return
            End If
            Dim l = DirectCast(list, IList)
            l.Clear()
            For Each x In e.Elements()
                If IsText(it) Then
                    l.Add(FromText(it, x.Value))
                Else
                    Dim v = NewObject(it)
                    ReadInto(v, x)
                    l.Add(v)
                End If
            Next
        End Sub

        ''' <summary>Binary form of an element: name, attributes, then children or text.</summary>
        Private Shared Sub WriteNode(w As BinaryWriter, e As XElement)
            ' ToList fixes each collection once, so the written counts match the items written.
            Dim attrs = e.Attributes().ToList(), kids = e.Elements().ToList()
            ' Strings are written length-prefixed and counts as four-byte Int32, which ReadNode
            ' reads back in the same order.
            w.Write(e.Name.LocalName)
            w.Write(attrs.Count)
            For Each a In attrs
                w.Write(a.Name.LocalName)
                w.Write(a.Value)
            Next
            w.Write(kids.Count)
            For Each k In kids
                WriteNode(w, k)
            Next
            ' Only a leaf keeps its text: <UID>abc</UID> writes "UID", 0, 0, "abc". An element
            ' with children keeps no text of its own.
            If kids.Count = 0 Then w.Write(e.Value)
        End Sub

        Private Shared Function ReadNode(r As BinaryReader) As XElement
            Dim e As New XElement(r.ReadString())
            ' The loop bound is read once; a count of 0 skips the loop.
            For i = 1 To r.ReadInt32()
                e.SetAttributeValue(r.ReadString(), r.ReadString())
            Next
            Dim n = r.ReadInt32()
            For i = 1 To n
                e.Add(ReadNode(r))
            Next
            ' A leaf's text always follows its zero child count, matching WriteNode.
            If n = 0 Then e.Value = r.ReadString()
            Return e
        End Function
#End Region
    End Class

End Namespace
