' The program's folders in the user's documents, created when missing.
Public NotInheritable Class ResourceHelper
    Public Shared ReadOnly Property AspenWorkingFolder As String
        Get
            Return Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "NorneRex")).FullName
        End Get
    End Property

    Public Shared ReadOnly Property ExampleCasesFolder As String
        Get
            Return Directory.CreateDirectory(Path.Combine(AspenWorkingFolder, "Examples")).FullName
        End Get
    End Property
End Class
