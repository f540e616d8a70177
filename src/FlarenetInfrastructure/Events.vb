Imports FlarenetFramework
Imports FlarenetFramework.Common
Imports Microsoft.Practices.Composite.Presentation.Events

' The events that the screens, the main window and the navigator exchange through the event aggregator.

Public Class PreferencesEditedEventArgs
End Class
''' <summary>
''' The payload class has no members, so publishing it only signals that the preferences were
''' edited; any values a subscriber needs must come from elsewhere.
''' </summary>
Public Class PreferencesEditedEvent
    Inherits CompositePresentationEvent(Of PreferencesEditedEventArgs)
End Class

''' <summary>
''' Uses plain EventArgs as its payload rather than a class of its own, so the event carries nothing
''' beyond the signal.
''' </summary>
Public Class CalcOptionsEditedEvent
    Inherits CompositePresentationEvent(Of EventArgs)
End Class

''' <summary>
''' Inherits EventArgs, unlike most payload classes here, and has no members.
''' </summary>
Public Class CurrentScenarioChangedEventArgs
    Inherits EventArgs
End Class
Public Class CurrentScenarioChangedEvent
    Inherits CompositePresentationEvent(Of CurrentScenarioChangedEventArgs)
End Class

''' <summary>
''' Updated and Added are aliases. Updated has the value of Modified (0) and Added that of Created
''' (1), so a subscriber testing for Modified also matches Updated. Only Deleted (2) stands apart.
''' </summary>
Public Enum NodeEditOperation
    Modified
    Created
    Deleted
    Updated = Modified
    Added = Created
End Enum

''' <summary>
''' Editor holds the object that raised the change; the main window passes the sender of its editor,
''' add or delete callback here.
''' </summary>
Public Class NodeUpdatedFromEditorEventArgs
    Public Property Editor As Object
    ''' <summary>
    ''' Starts as an empty list so that a single node can be appended at once, as the node-added and
    ''' node-deleted handlers do. The editor path instead assigns the editor's own list to this
    ''' property.
    ''' </summary>
    Public Property Nodes As List(Of UnitOperationBase) = New List(Of UnitOperationBase)
    Public Property Operation As NodeEditOperation
End Class
''' <summary>
''' Published for an editor save (Modified), a new node (Created) and a removed node (Deleted);
''' subscribers read Operation to tell these apart.
''' </summary>
Public Class NodeUpdatedFromEditorEvent
    Inherits CompositePresentationEvent(Of NodeUpdatedFromEditorEventArgs)
End Class

Public Class NodeUpdatedFromGridOrManagerEventArgs
End Class
''' <summary>
''' Published when a Sources, Pipes or Nodes dialog reports a change; the payload has no members.
''' </summary>
Public Class NodeUpdatedFromGridOrManagerEvent
    Inherits CompositePresentationEvent(Of NodeUpdatedFromGridOrManagerEventArgs)
End Class

Public Class ShowUnitOperationsEditorEventArgs
    Public Property Operations As List(Of UnitOperationBase)
    Public Property IsDynamicSource As String
End Class
Public Class ShowUnitOperationsEditorEvent
    Inherits CompositePresentationEvent(Of ShowUnitOperationsEditorEventArgs)
End Class

Public Class UpdateDynamicDataEventArgs
End Class
Public Class UpdateDynamicDataEvent
    Inherits CompositePresentationEvent(Of UpdateDynamicDataEventArgs)
End Class

Public Class UpdateDynamicStatusEventArgs
End Class
Public Class UpdateDynamicStatusEvent
    Inherits CompositePresentationEvent(Of UpdateDynamicStatusEventArgs)
End Class

Public Class UpdateMessagesEventArgs
End Class
''' <summary>
''' The main window publishes this straight away and queues its check for opening the error list at
''' application-idle priority, so the check runs after this event.
''' </summary>
Public Class UpdateMessagesEvent
    Inherits CompositePresentationEvent(Of UpdateMessagesEventArgs)
End Class

Public Class SourceUOIgnoredChangedEventArgs
End Class
''' <summary>
''' Raised only when the sender is the Scenarios dialog, after the scenario tool has been refreshed.
''' </summary>
Public Class SourceUOIgnoredChangedEvent
    Inherits CompositePresentationEvent(Of SourceUOIgnoredChangedEventArgs)
End Class

''' <summary>
''' Carries which database changed; when the pipe schedule changes, the payload is
''' FlarenetDataBase.ScheduleDataBase.
''' </summary>
Public Class DataBaseUpdatedEventArgs
    Public Sub New(dataBase As FlarenetDataBase)
        Me.DataBase = dataBase
    End Sub
    Public ReadOnly Property DataBase As FlarenetDataBase
End Class
Public Class DataBaseUpdatedEvent
    Inherits CompositePresentationEvent(Of DataBaseUpdatedEventArgs)
End Class

''' <summary>
''' Identifies the changed pipe class by its nominal size text and its material together.
''' </summary>
Public Class PipeClassUpdatedEventArgs
    Public Sub New(nominal As String, material As en_Material)
        Me.Nominal = nominal
        Me.Material = material
    End Sub
    Public ReadOnly Property Nominal As String
    Public ReadOnly Property Material As en_Material
End Class
Public Class PipeClassUpdatedEvent
    Inherits CompositePresentationEvent(Of PipeClassUpdatedEventArgs)
End Class

Public Class SavePhasePropertiesChangedEventArgs
    Public Sub New(status As Boolean)
        Me.Status = status
    End Sub
    Public ReadOnly Property Status As Boolean
End Class
Public Class SavePhasePropertiesChangedEvent
    Inherits CompositePresentationEvent(Of SavePhasePropertiesChangedEventArgs)
End Class

Public Class EnableDatabaseNavigatorViewEventArgs
    Public Sub New(status As Boolean)
        Me.Status = status
    End Sub
    Public ReadOnly Property Status As Boolean
End Class
Public Class EnableDatabaseNavigatorViewEvent
    Inherits CompositePresentationEvent(Of EnableDatabaseNavigatorViewEventArgs)
End Class

' The navigator.
Public Class DisablePipeNodesEventArgs
End Class
''' <summary>
''' Published after a load when the dynamic solver is active or the current scenario does not
''' collect detailed results; the payload is empty.
''' </summary>
Public Class DisablePipeNodesEvent
    Inherits CompositePresentationEvent(Of DisablePipeNodesEventArgs)
End Class

Public Class DeletePipeNodesEventArgs
End Class
''' <summary>
''' Published while screens and case information are cleared, before pipe result nodes are added
''' again for the next case.
''' </summary>
Public Class DeletePipeNodesEvent
    Inherits CompositePresentationEvent(Of DeletePipeNodesEventArgs)
End Class

Public Class UpdateNavigationPaneNodeEventArgs
    Public Property PipeName As String
    ''' <summary>
    ''' Set only when a pipe is renamed; when nodes are added for every pipe of a case, it stays
    ''' Nothing.
    ''' </summary>
    Public Property OldName As String
    Public Property NodeOperation As en_NodeOperator
End Class
Public Class UpdateNavigationPaneNodeEvent
    Inherits CompositePresentationEvent(Of UpdateNavigationPaneNodeEventArgs)
End Class

' Data loggers.
Public Class AddDataLoggerChildNodeEventArgs
    ''' <summary>
    ''' The logger object itself, not its name; during a load it is the instance taken from the
    ''' dynamic solver's logger list.
    ''' </summary>
    Public Property MyDataLogger As DataLoggerObject
End Class
Public Class AddDataLoggerChildNodeEvent
    Inherits CompositePresentationEvent(Of AddDataLoggerChildNodeEventArgs)
End Class
''' <summary>
''' Same payload as the event above but a separate type, so subscribers can handle loggers restored
''' by a case load apart from ones added later. The load publishes one of these for each stored
''' logger.
''' </summary>
Public Class AddDataLoggerChildNodeWhenLoadEvent
    Inherits CompositePresentationEvent(Of AddDataLoggerChildNodeEventArgs)
End Class

''' <summary>
''' The payload is the logger's Name. After a load, this is published right after the expand event
''' for a logger that matches the strip chart already open.
''' </summary>
Public Class SelectDataLoggerChildNodeEvent
    Inherits CompositePresentationEvent(Of String)
End Class
Public Class DeleteDataLoggerChildNodeEvent
    Inherits CompositePresentationEvent(Of String)
End Class
Public Class UpdateDataLoggerNameEvent
    Inherits CompositePresentationEvent(Of String)
End Class
Public Class ExpendDataLoggerNodesEvent
    Inherits CompositePresentationEvent(Of EventArgs)
End Class
''' <summary>
''' Published with plain EventArgs while case information is cleared, together with the pipe node
''' deletion.
''' </summary>
Public Class DeleteAllDataLoggerNodesEvent
    Inherits CompositePresentationEvent(Of EventArgs)
End Class
Public Class UpdateDataLoggerUIEvent
    Inherits CompositePresentationEvent(Of EventArgs)
End Class
Public Class UpdateDataLoggerSampleIntervalEvent
    Inherits CompositePresentationEvent(Of EventArgs)
End Class

' Dynamic runs.
Public Class DeleteDynamicDataEvent
    Inherits CompositePresentationEvent(Of EventArgs)
End Class
Public Class OnDynamicStopClicked
    Inherits CompositePresentationEvent(Of EventArgs)
End Class
Public Class OnIntegratorIntervalChanged
    Inherits CompositePresentationEvent(Of EventArgs)
End Class
Public Class OnSolveMethodEndEvent
    Inherits CompositePresentationEvent(Of EventArgs)
End Class

' Plots and the pipe detail screen.
Public Class UpdatePlotLegendEventArgs
    ''' <summary>
    ''' Carries the legend text before and after the change.
    ''' </summary>
    Public Property OldValue As String
    Public Property NewValue As String
End Class
Public Class UpdatePlotLegendEvent
    Inherits CompositePresentationEvent(Of UpdatePlotLegendEventArgs)
End Class

Public Class ChangeTheSeriesOfPlotEventArgs
    Public Property SelectedProperty As String
    Public Property ScrParent As en_ScreenParent
End Class
Public Class ChangeTheSeriesOfPlot
    Inherits CompositePresentationEvent(Of ChangeTheSeriesOfPlotEventArgs)
End Class

Public Class SwitchPhasesClicked
    Inherits CompositePresentationEvent(Of String)
End Class
Public Class DisableControlOfPipeDetailResultEvent
    Inherits CompositePresentationEvent(Of Boolean)
End Class

''' <summary>
''' Inherits EventArgs and pairs a pipe name with a screen factory key, the same kind of key that
''' FlarenetScreenFactoryKeys holds.
''' </summary>
Public Class DataGridRowDoubleClickEventArgs
    Inherits EventArgs
    Public Property PipeName As String
    Public Property FactoryKey As String
End Class

' The flowsheet.
Public Class DisablePFDButtonEvent
    Inherits CompositePresentationEvent(Of EventArgs)
End Class

Public Class PFDRefreshUnitOperationTextEventArgs
End Class
Public Class PFDRefreshUnitOperationTextEvent
    Inherits CompositePresentationEvent(Of PFDRefreshUnitOperationTextEventArgs)
End Class

Public Class PFDResetValuesOnXYAxisEventArgs
End Class
Public Class PFDResetValuesOnXYAxisEvent
    Inherits CompositePresentationEvent(Of PFDResetValuesOnXYAxisEventArgs)
End Class

Public Class PFDPaletteButtonMouseDownEventArgs
    Public Property DragItem As Object
End Class
Public Class PFDPaletteButtonMouseDownEvent
    Inherits CompositePresentationEvent(Of PFDPaletteButtonMouseDownEventArgs)
End Class

''' <summary>
''' DragDataType is ControlValve for import type 0 and ReliefValve for any other type. DragDataIcon
''' holds the matching palette image.
''' </summary>
Public Class PFDAddSourceFromImportEventArgs
    Public Property Name As String
    Public Property DragDataType As Type
    Public Property DragDataIcon As System.Drawing.Image
End Class
Public Class PFDAddSourceFromImportEvent
    Inherits CompositePresentationEvent(Of PFDAddSourceFromImportEventArgs)
End Class

Public Class PFDDeleteSouceFromImportEventArgs
    ''' <summary>
    ''' The unit operation that the PFD should remove.
    ''' </summary>
    Public Property UO As UnitOperationBase
End Class
Public Class PFDDeleteSouceFromImportEvent
    Inherits CompositePresentationEvent(Of PFDDeleteSouceFromImportEventArgs)
End Class
