Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Windows.Threading
Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>Application or case preferences. The view port and label lists are never empty.</summary>
    Public Class Preference
        Inherits ModelObject

        ''' <summary>
        ''' OnPropertyChanged raises this event, and only when ResultsDecimals changes.
        ''' </summary>
        Public Event ResultsFormatChanged()
        ''' <summary>
        ''' This event is raised only through RaisePreferenceDatabaseUpdated.
        ''' </summary>
        Public Event PreferenceDatabaseUpdated()

        Public Sub New()
            ' The default view port is added before anything else, so the list holds an entry from
            ' construction on.
            ViewPortsList.Add(New ViewPort("Default", 1, 0, 0, ""))
            For Each label In FlarenetApplication.ReadLabelConfig()
                CustomerLabelList.Add(label)
            Next
            ' When the label config yields nothing, a "Default" label is added so the label list
            ' is not left empty.
            If CustomerLabelList.Count = 0 Then CustomerLabelList.Add(New CustomerLabel With {.LabelName = "Default"})
            ' This call comes last, so ApplyFormatConfig sees a Preference whose view port and
            ' label lists are already filled.
            FlarenetApplication.ApplyFormatConfig(Me)
        End Sub

        ''' <summary>
        ''' Both collections are read-only references: their contents can change, but the collection
        ''' objects are never replaced, so bindings to them stay valid.
        ''' </summary>
        Public ReadOnly Property ViewPortsList As New ObservableCollection(Of ViewPort)
        Public ReadOnly Property CustomerLabelList As New ObservableCollection(Of CustomerLabel)

        Public Property Units As en_Units
            Get
                Return GetV(Of en_Units)()
            End Get
            Set(value As en_Units)
                SetV(value)
            End Set
        End Property

        Public Property ViewPhaseProperties As en_ViewPhaseProperties
            Get
                Return GetV(Of en_ViewPhaseProperties)()
            End Get
            Set(value As en_ViewPhaseProperties)
                SetV(value)
            End Set
        End Property

        Public Property FileCompression As en_FileCompression
            Get
                Return GetV(Of en_FileCompression)()
            End Get
            Set(value As en_FileCompression)
                SetV(value)
            End Set
        End Property

        Public Property WorkDir As String
            Get
                ' An unset WorkDir reads as "" rather than Nothing, so callers can use it without
                ' a null check.
                Return If(GetV(Of String)(), "")
            End Get
            Set(value As String)
                SetV(value)
            End Set
        End Property

        ''' <summary>The flowsheet's label type (a Common.en_DisplayLabelType value).</summary>
        Public Property DisplayLabel As Byte
            Get
                ' The value is stored as a Byte, so callers cast to and from en_DisplayLabelType.
                Return GetV(Of Byte)()
            End Get
            Set(value As Byte)
                SetV(value)
            End Set
        End Property

        Public Property SavedLabel As CustomerLabel
            Get
                Return GetV(Of CustomerLabel)()
            End Get
            Set(value As CustomerLabel)
                SetV(value)
            End Set
        End Property

        ''' <summary>
        ''' Font name, size and colour are stored separately, and nothing here checks that they
        ''' describe a valid font.
        ''' </summary>
        Public Property PfdFontName As String
            Get
                Return GetV(Of String)()
            End Get
            Set(value As String)
                SetV(value)
            End Set
        End Property

        Public Property PfdFontSize As Single
            Get
                Return GetV(Of Single)()
            End Get
            Set(value As Single)
                SetV(value)
            End Set
        End Property

        Public Property PfdFontColor As Color
            Get
                Return GetV(Of Color)()
            End Get
            Set(value As Color)
                SetV(value)
            End Set
        End Property

        ''' <summary>The priority at which dynamic screens refresh.</summary>
        Public Property Priority As DispatcherPriority
            Get
                Return GetV(Of DispatcherPriority)()
            End Get
            Set(value As DispatcherPriority)
                SetV(value)
            End Set
        End Property

        ''' <summary>Decimal places of results; a change raises ResultsFormatChanged.</summary>
        Public Property ResultsDecimals As Integer
            Get
                Return GetV(Of Integer)()
            End Get
            Set(value As Integer)
                SetV(value)
            End Set
        End Property

        Protected Overrides Sub OnPropertyChanged(name As String)
            MyBase.OnPropertyChanged(name)
            ' The base notification runs first. The name is compared case-sensitively, so only the
            ' exact NameOf text raises ResultsFormatChanged.
            If name = NameOf(ResultsDecimals) Then RaiseEvent ResultsFormatChanged()
        End Sub

        ''' <summary>Called by the database editors after a shipped database was changed.</summary>
        Public Sub RaisePreferenceDatabaseUpdated()
            ' This public wrapper exists because a VB event can only be raised from inside the
            ' class that declares it.
            RaiseEvent PreferenceDatabaseUpdated()
        End Sub
    End Class

    ''' <summary>A saved flowsheet view: zoom, scroll position and labels.</summary>
    Public Class ViewPort
        ''' <summary>
        ''' The label type is not taken as a parameter; every new view port starts at
        ''' NameAndResults, whatever the other arguments are.
        ''' </summary>
        Public Sub New(name As String, zoom As Double, scrollX As Integer, scrollY As Integer, customLabel As String)
            Me.Name = name
            ZoomFactor = zoom
            ' ScrollPosition is a System.Drawing.Point, so scroll offsets are whole numbers.
            ScrollPosition = New Point(scrollX, scrollY)
            DisplayCustomLabel = customLabel
            DisplayLabel = en_DisplayLabelType.NameAndResults
        End Sub

        Public Property Name As String
        Public Property ZoomFactor As Double
        Public Property ScrollPosition As Point
        Public Property DisplayLabel As Byte
        Public Property DisplayCustomLabel As String
    End Class

    ''' <summary>A named set of result labels the flowsheet writes on its nodes.</summary>
    Public Class CustomerLabel
        Public Property LabelName As String
        ''' <summary>
        ''' The property is initialised with New, so each label gets its own empty collection.
        ''' </summary>
        Public Property LabelUnitList As New ObservableCollection(Of String)
    End Class

End Namespace
