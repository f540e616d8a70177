Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace FlarenetFramework

    ''' <summary>Enums and helpers shared by the engine and the screens. Names spelled several ways by callers are equal-valued members.</summary>
    Public Class Common

        Public Enum en_CalculationMode
            <Description("Rating")> Rating = 0
            RatingMode = 0
            <Description("Design")> Design = 1
            DesignMode = 1
            DESIGN_SS = 1
            <Description("Debottleneck")> Debottleneck = 2
            DebottleneckMode = 2
        End Enum

        ''' <summary>Display unit sets; the engine works in FNET_UNITS_FLARE_NET (SI base units).</summary>
        Public Enum en_Units
            FNET_UNITS_UNDEFINED = -1
            <Description("SI base")> FNET_UNITS_FLARE_NET = 0
            <Description("SI")> SI = 1
            <Description("Metric")> Metric = 2
            <Description("British")> British = 3
            <Description("TcA Scms")> TcA_Scms = 4
        End Enum

        ''' <summary>Quantities that have display units.</summary>
        Public Enum en_UnitType
            None
            Pressure
            PressureDrop
            Temperature
            Length
            Diameter
            MassFlow
            VolumeFlow
            Velocity
            Density
            Viscosity
            Area
            RhoV2
            Time
        End Enum

        ''' <summary>Standard keeps detailed segment results; the other steady engine (Basic) does not.</summary>
        Public Enum en_SolverOption
            <Description("Standard")> Standard = 0
            <Description("Basic")> Basic = 1
            Flarenet = 1
            Bravilio = 1
            SO_OFFLINE = 1
            HorizonFlare = 1
            <Description("Dynamic")> Dynamic = 2
        End Enum

        ''' <summary>The result screen a pipe detail screen was opened from.</summary>
        Public Enum en_ScreenParent
            PressureFlowSummary = 0
            pipes_screen = 0
            PhysicalProperty = 1
            properties_screen = 1
            Composition = 2
            inputoutput_screen = 2
        End Enum

        Public Enum en_NodeOperator
            Add
            Delete
            Rename
        End Enum

        Public Enum en_ViewPhaseProperties
            <Description("No")> No_View = 0
            [False] = 0
            <Description("Yes")> View = 1
        End Enum

        Public Enum en_FileCompression
            [False] = 0
            [True] = 1
        End Enum

        Public Enum en_Material
            <Description("Carbon steel")> CarbonSteel
            <Description("Stainless steel")> StainlessSteel
        End Enum

        Public Enum en_EngineStatus
            NotSolved
            Solved
            NumberOfIterationNotAsk
            Failed
        End Enum

        ''' <summary>What the flowsheet writes on each node.</summary>
        Public Enum en_DisplayLabelType As Byte
            <Description("Name")> NameOnly
            <Description("Name and results")> NameAndResults
            <Description("Results")> ResultsOnly
        End Enum

        Public Class EnumItem
            Public Property Description As String
            Public Property Value As Object
            Public Overrides Function ToString() As String
                Return Description
            End Function
        End Class

        ''' <summary>One item per distinct value, described by the first member's Description attribute or name; a negative (undefined) value is no choice.</summary>
        Public Shared Function GetEnumItems(t As Type) As List(Of EnumItem)
            Dim items As New List(Of EnumItem)
            For Each f In t.GetFields(BindingFlags.Public Or BindingFlags.Static)
                Dim v = f.GetValue(Nothing)
                If Convert.ToInt64(v) < 0 OrElse items.Any(Function(i) i.Value.Equals(v)) Then Continue For
                Dim d = f.GetCustomAttribute(Of DescriptionAttribute)()
                items.Add(New EnumItem With {.Description = If(d Is Nothing, f.Name, d.Description), .Value = v})
            Next
            Return items
        End Function

        ''' <summary>The installed Excel's release year (2003..2016), or 0 when none is registered.</summary>
        Public Shared Function VersionOfExcel() As Integer
            Dim curVer As String = Nothing
            Try
                Using key = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("Excel.Application\CurVer")
                    If key IsNot Nothing Then curVer = CStr(key.GetValue(""))
                End Using
            Catch ex As Exception
            End Try
            If String.IsNullOrEmpty(curVer) Then Return 0
            Select Case curVer.Substring(curVer.LastIndexOf("."c) + 1)
                Case "11" : Return 2003
                Case "12" : Return 2007
                Case "14" : Return 2010
                Case "15" : Return 2013
                Case "16" : Return 2016
            End Select
            Return 0
        End Function

        ''' <summary>Path of a new, empty temp file with the given extension.</summary>
        Public Shared Function GetTempFileName(extension As String) As String
            Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & "." & extension.TrimStart("."c))
            File.WriteAllBytes(path, New Byte() {})
            Return path
        End Function

    End Class

    ''' <summary>Kinds of error-list entries; Normal is the flowsheet's name for an error.</summary>
    Public Enum en_ErrorType
        Normal = 0
        [ERROR] = 0
        MsgError = 0
        Warning = 1
        MsgWarning = 1
        MsgNote = 2
    End Enum

    ''' <summary>How a relief valve's rated flow is computed: the source's own gas, or air.</summary>
    Public Enum en_PSVRatingCode
        PSV_RATING_API520
        PSV_RATING_API520_AIR
    End Enum

    Public Enum FlarenetDataBase
        ComponentDataBase
        ScheduleDataBase
        FittingsDataBase
        PipeClassDataBase
    End Enum

    Public Module CommonExtension
        ''' <summary>The text as a number (current culture, then invariant); 0 when it is none.</summary>
        <Extension()>
        Public Function ToDouble(text As String) As Double
            Dim v As Double
            If Double.TryParse(text, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, v) OrElse
               Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, v) Then Return v
            Return 0
        End Function
    End Module

    ''' <summary>The shipped default values of model properties (Data\defaults.csv, keyed "Type.Property").</summary>
    Public Class DefaultValue
        Private Shared _table As Dictionary(Of String, String)

        Public Shared Function GetDefaultValueDictionary() As Dictionary(Of String, String)
            If _table Is Nothing Then _table = DataFile.Rows("defaults.csv").ToDictionary(Function(r) r(0), Function(r) r(1))
            Return _table
        End Function

        ''' <summary>The default of a property of type t (or of a base type), converted to valueType.</summary>
        Public Shared Function GetDefault(t As Type, name As String, valueType As Type) As Object
            Dim text As String = Nothing
            While t IsNot Nothing AndAlso Not GetDefaultValueDictionary().TryGetValue(t.Name & "." & name, text)
                t = t.BaseType
            End While
            If text IsNot Nothing Then Return TypeDescriptor.GetConverter(valueType).ConvertFromInvariantString(text)
            Return If(valueType.IsValueType, Activator.CreateInstance(valueType), Nothing)
        End Function
    End Class

    ''' <summary>Shipped data files: a user's edited copy in the settings folder wins over the embedded one.</summary>
    Public Class DataFile
        Public Shared Function Rows(name As String) As List(Of String())
            Dim userCopy = Path.Combine(FlarenetApplication.SettingsFolder, name)
            Dim text As String
            If File.Exists(userCopy) Then
                text = File.ReadAllText(userCopy)
            Else
                Using reader As New StreamReader(GetType(DataFile).Assembly.GetManifestResourceStream(name))
                    text = reader.ReadToEnd()
                End Using
            End If
            Return text.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Skip(1).
                Select(Function(l) l.TrimEnd(vbCr(0)).Split(","c)).Where(Function(r) r.Length > 1).ToList()
        End Function

        Public Shared Sub Write(name As String, header As String, rows As IEnumerable(Of String))
            Directory.CreateDirectory(FlarenetApplication.SettingsFolder)
            File.WriteAllLines(Path.Combine(FlarenetApplication.SettingsFolder, name), {header}.Concat(rows))
        End Sub

        Public Shared Function Num(text As String) As Double
            Return Double.Parse(text, CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace

Namespace FlarenetFramework.Exceptions
    Public Class DataInvalidException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace
