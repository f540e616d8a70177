' Writes timestamped lines to one log file per run under the local application data folder,
' keeping only messages whose category is enabled. The constructor creates the folder, picks the
' enabled categories and fixes the file name, and Log then appends to that file.
' LogExceptionStackTrace is shared and writes through the shared Logger property, which the shared
' constructor sets to an EmptyLogger until something else is assigned.
Imports System.IO
Imports FlarenetInfrastructure
Imports System.Windows.Threading
Imports Microsoft.Practices.Composite.Logging

Public Class AFSALogger
	Implements ILoggerFacade

	Private Const _lowPrecisionLogFormat As String = "HH:mm:ss"
	Private Const _highPrecisionLogFormat As String = "HH:mm:ss:ffffff"
	''' <summary>
	''' The second argument is formatted as year, month and day, then hours, minutes, seconds and
	''' milliseconds, so two runs get the same file only if they start in the same millisecond.
	''' </summary>
	Private Const _logFileNameFormat As String = "{0} {1:yyyyMMdd.HHmmss.fff}.log"

	Private _filePath As String
	''' <summary>
	''' Because this is a set, enabling a category twice has no further effect.
	''' </summary>
	Private _categories As New HashSet(Of Category)

	Shared Sub New()
		Logger = New EmptyLogger()
	End Sub

	''' <summary>
	''' If the constructor cannot create the folder, it sets this to False and returns early,
	''' leaving _filePath Nothing and no categories enabled.
	''' </summary>
	Public Property CanLog As Boolean = True

	Public Property HighPrecisionLog As Boolean

	Private ReadOnly Property TimestampFormat As String
		Get
			If Not _HighPrecisionLog Then
				Return _lowPrecisionLogFormat
			End If
			Return _highPrecisionLogFormat
		End Get
	End Property

	''' <summary>
	''' Default indexer, so logger(Category.Exception) = True enables a category; setting False on a
	''' category that is not enabled does nothing.
	''' </summary>
	Default Public Property LogCategory(category As Category) As Boolean
		Get
			Return _categories.Contains(category)
		End Get
		Set(value As Boolean)
			If value Then
				_categories.Add(category)
			Else
				_categories.Remove(category)
			End If
		End Set
	End Property

	Public Sub EnableAllCategories()
		For Each cat As Category In [Enum].GetValues(GetType(Category))
			_categories.Add(cat)
		Next
	End Sub

	Public Sub New(Optional isFullLog As Boolean = False, Optional isHighPrecisionLog As Boolean = False)

		Dim folderPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
										   "BelneLia", "NorneRex V12.0")
		If Not Directory.Exists(folderPath) Then
			Try
				Directory.CreateDirectory(folderPath)
				Me.CanLog = True
			Catch ex As Exception
				Me.CanLog = False
				Return
			End Try
		Else
			Me.CanLog = True
		End If

		' Without a full log, only Exception messages pass the filter in Log.
		If isFullLog Then
			Me.EnableAllCategories()
		Else
			Me._categories.Add(Category.Exception)
		End If
		Me.HighPrecisionLog = isHighPrecisionLog

		' The file itself is not created here; the first successful append creates it.
		Me._filePath = Path.Combine(folderPath, String.Format(_logFileNameFormat, "NorneRex V12.0", DateTime.Now))
	End Sub

	Public Sub Log(message As String, category As Category, priority As Priority) Implements ILoggerFacade.Log
		' Whitespace-only messages are dropped along with disabled categories.
		If Me.CanLog AndAlso _categories.Contains(category) AndAlso Not String.IsNullOrWhiteSpace(message) Then
			Try
				Dim text As String = String.Format("[{0}]:{1}{2}", DateTime.Now.ToString(TimestampFormat), message, Environment.NewLine)
				' Any write failure is swallowed, so logging never throws to the caller.
				File.AppendAllText(_filePath, text)
			Catch ex As Exception
			End Try
		End If
	End Sub

	Public Shared Sub LogExceptionStackTrace(preStackMessage As String, e As Exception)
		If e Is Nothing Then
			Return
		End If
		If String.IsNullOrEmpty(preStackMessage) Then
			preStackMessage = "Exception"
		End If
		' Placeholder {3} comes first, giving "prefix: message", a newline, then the stack trace.
		Dim log As String = String.Format("{3}: {0}{1}{2}", e.Message, Environment.NewLine, e.StackTrace, preStackMessage)
		While e.InnerException IsNot Nothing
			e = e.InnerException
			' Each level of the inner chain adds a block that starts with a newline, two spaces
			' and "Inner exception"; an exception with two nested inners adds two blocks.
			log &= String.Format("{1}  Inner exception {0}{1}{2}", e.Message, Environment.NewLine, e.StackTrace)
		End While
		' This goes through the shared Logger rather than any instance, so the category filter of
		' whatever logger is assigned decides whether it is written.
		Logger.Log(log, Category.Exception, Priority.High)
	End Sub

	Public Shared Property Logger As ILoggerFacade
End Class
