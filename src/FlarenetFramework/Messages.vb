Namespace FlarenetFramework

    ''' <summary>
    ''' An immutable record of one message: its severity, text, an optional exception and the name
    ''' of the object it concerns. The case's warnings pass the operation's name as source and
    ''' Nothing as the exception.
    ''' </summary>
    Public Class ErrorMessage
        Private ReadOnly _exception As Exception

        Public Sub New(type As en_ErrorType, message As String, ex As Exception, source As String)
            ErrorType = type
            Me.Message = message
            _exception = ex
            Me.Source = source
        End Sub

        Public ReadOnly Property ErrorType As en_ErrorType
        Public ReadOnly Property Source As String
        Public ReadOnly Property Message As String

        Public Function GetException() As Exception
            Return _exception
        End Function
    End Class

    ''' <summary>The case's error list and trace; safe to fill from the solver thread.</summary>
    Public Class ErrorMessageManager
        ''' <summary>
        ''' Shared, so a listener hears the adds and clears of every manager instance, not only one
        ''' case's, and must re-read the lists it shows.
        ''' </summary>
        Public Shared Event MessageUpdated()

        Private ReadOnly _errors As New List(Of ErrorMessage)
        Private ReadOnly _compatibility As New List(Of ErrorMessage)
        Private ReadOnly _trace As New List(Of String)

        Public ReadOnly Property ErrorMessages As List(Of ErrorMessage)
            Get
                ' One lock object, _errors, guards all three lists, so a reader never sees a list
                ' mid-change. Each getter returns a copy, which the caller may enumerate while the
                ' solver thread keeps adding.
                SyncLock _errors
                    Return _errors.ToList()
                End SyncLock
            End Get
        End Property

        ''' <summary>Messages about data converted from an older case.</summary>
        Public ReadOnly Property CompatibilityErrorMessages As List(Of ErrorMessage)
            Get
                SyncLock _errors
                    Return _compatibility.ToList()
                End SyncLock
            End Get
        End Property

        Public Function TraceMessages() As List(Of String)
            SyncLock _errors
                Return _trace.ToList()
            End SyncLock
        End Function

        Public Sub AddErrorMessage(message As ErrorMessage)
            Add(_errors, message)
        End Sub

        Public Sub AddCompatibilityMessage(message As ErrorMessage)
            Add(_compatibility, message)
        End Sub

        Public Sub AddTraceMessage(text As String)
            Add(_trace, text)
        End Sub

        ''' <summary>
        ''' The item is added under the common lock, and MessageUpdated is raised only after the
        ''' lock is released. A handler that hands work to the window's thread, which then reads the
        ''' lists, therefore does not wait on a lock this thread still holds.
        ''' </summary>
        Private Sub Add(Of T)(list As List(Of T), item As T)
            SyncLock _errors
                list.Add(item)
            End SyncLock
            RaiseEvent MessageUpdated()
        End Sub

        Public Sub Clear()
            SyncLock _errors
                _errors.Clear()
                _compatibility.Clear()
                _trace.Clear()
            End SyncLock
            RaiseEvent MessageUpdated()
        End Sub

        ''' <summary>True when there is an error or a warning to show.</summary>
        Public Function ShouldOpenAutomatically() As Boolean
            SyncLock _errors
                ' Notes alone never open the list. Any compatibility message opens it, whatever
                ' its type.
                Return _compatibility.Count > 0 OrElse _errors.Any(Function(m) m.ErrorType <> en_ErrorType.MsgNote)
            End SyncLock
        End Function
    End Class

    Public Class Message
        Public Property Category As Messages.MessageCategory
        Public Property Source As String
        Public Property Text As String
        ''' <summary>
        ''' Stamped with the local time when the message object is created.
        ''' </summary>
        Public Property Time As Date = Date.Now
    End Class

    ''' <summary>The solver's messages of the last run.</summary>
    Public Class Messages
        Inherits List(Of Message)

        Public Enum MessageCategory As Short
            Status
            Warning
            Information
            [Error]
        End Enum

        Public Sub AddMessage(category As MessageCategory, source As String, text As String)
            ' List(Of T) is not thread-safe, so adds and clears lock the list itself. A reader
            ' that enumerates it while the solver runs must take the same lock.
            SyncLock Me
                Add(New Message With {.Category = category, .Source = source, .Text = text})
            End SyncLock
        End Sub

        Public Sub ClearMessages()
            SyncLock Me
                Clear()
            End SyncLock
        End Sub
    End Class

    ''' <summary>Status bar changes announced by the solver; the solver raises them on the window's thread.</summary>
    Public Class ChangeStatusBar
        Public Shared Event GoEditStatus(values As List(Of String))
        Public Shared Event GoInitialStatus()
        Public Shared Event GoDoneStatus()

        ''' <summary>
        ''' VB allows RaiseEvent only inside the declaring class, so these shared helpers let the
        ''' solver raise the events from outside.
        ''' </summary>
        Public Shared Sub RaiseGoEditStatus(values As List(Of String))
            RaiseEvent GoEditStatus(values)
        End Sub

        Public Shared Sub RaiseGoInitialStatus()
            RaiseEvent GoInitialStatus()
        End Sub

        Public Shared Sub RaiseGoDoneStatus()
            RaiseEvent GoDoneStatus()
        End Sub
    End Class

    ''' <summary>Hands a long job's progress texts to the BackgroundWorker that runs it, if any.</summary>
    Public Class BackgroundWorkerMessageTransmitter
        Public Shared Property Worker As BackgroundWorker

        Public Shared Sub Report(percent As Integer, ParamArray texts As String())
            ' The worker is copied to a local first, so a concurrent reset of Worker to Nothing
            ' between the check and the call cannot fail. ReportProgress throws when
            ' WorkerReportsProgress is False, hence that check. The texts reach the worker as its
            ' UserState array.
            Dim w = Worker
            If w IsNot Nothing AndAlso w.WorkerReportsProgress Then w.ReportProgress(percent, texts)
        End Sub
    End Class

End Namespace
