Imports FnetApplication
Imports Microsoft.Practices.Composite.Logging

Public Class AFSALoggerTests

    ''' <summary>
    ''' Folder under the user's local application data where the logger writes its files. LogWith
    ''' finds the file a test produced by comparing this folder's contents before and after the
    ''' action.
    ''' </summary>
    Private Shared ReadOnly LogFolder As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "BelneLia", "NorneRex V12.0")

    ''' <summary>Runs the action with a new logger and returns the text of the file it created, or Nothing.</summary>
    Private Shared Function LogWith(action As Action(Of AFSALogger)) As String
        ' Files that already exist are set aside so the new one can be isolated by set difference.
        ' A folder that does not exist yet counts as empty.
        Dim before = If(Directory.Exists(LogFolder), Directory.GetFiles(LogFolder), New String() {})
        Threading.Thread.Sleep(5)
        Dim logger As New AFSALogger()
        action(logger)
        ' If no file appears, nothing was logged and the result is Nothing. If more than one file
        ' appears, Single() fails the test.
        Dim created = Directory.GetFiles(LogFolder).Except(before).ToList()
        Return If(created.Count = 0, Nothing, File.ReadAllText(created.Single()))
    End Function

    <Fact>
    Public Sub ExceptionEntryIsWrittenAsATimestampedLine()
        Dim text = LogWith(Sub(l) l.Log("disk full", Category.Exception, Priority.High))
        ' The whole file must be one line: "[hh:mm:ss]:" followed by the message and a line end,
        ' e.g. "[14:03:07]:disk full". Nothing else may appear before or after it.
        Assert.Matches("^\[\d\d:\d\d:\d\d\]:disk full\r?\n$", text)
    End Sub

    <Fact>
    Public Sub EntriesOfOtherCategoriesAndBlankMessagesAreDropped()
        Dim text = LogWith(Sub(l)
                               l.Log("just info", Category.Info, Priority.Low)
                               l.Log("   ", Category.Exception, Priority.High)
                           End Sub)
        ' Neither entry creates a file. The Info entry is dropped because that category is off by
        ' default. The Exception entry is dropped because its message is only whitespace.
        Assert.Null(text)
        text = LogWith(Sub(l)
                           ' Turning the Info category on for this logger lets the same kind of
                           ' entry through.
                           l.LogCategory(Category.Info) = True
                           l.Log("now info", Category.Info, Priority.Low)
                       End Sub)
        Assert.Contains("now info", text)
    End Sub

    <Fact>
    Public Sub StackTraceIncludesEveryInnerException()
        Dim text = LogWith(Sub(l)
                               Dim previous = AFSALogger.Logger
                               ' LogExceptionStackTrace is shared and writes through
                               ' AFSALogger.Logger. The test's logger is swapped in here and the
                               ' previous one is put back in Finally, so other tests keep theirs.
                               AFSALogger.Logger = l
                               Try
                                   Dim inner As New IOException("inner two", New FormatException("inner three"))
                                   AFSALogger.LogExceptionStackTrace("", New InvalidOperationException("outer one", inner))
                               Finally
                                   AFSALogger.Logger = previous
                               End Try
                           End Sub)
        Assert.Contains("Exception: outer one", text)
        ' The inner exceptions are written in nesting order, from outer to innermost.
        Assert.True(text.IndexOf("Inner exception inner two") < text.IndexOf("Inner exception inner three"))
    End Sub

End Class
