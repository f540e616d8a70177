' The program's folders in the user's documents, created when missing.
Public NotInheritable Class ResourceHelper
    Public Shared ReadOnly Property AspenWorkingFolder As String
        Get
            Return Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "NorneRex")).FullName
        End Get
    End Property

    Public Shared ReadOnly Property ExampleCasesFolder As String
        Get
            ' Filled with the shipped example files (cases and import sources, Examples\* beside the program) that it lacks.
            Dim folder = Directory.CreateDirectory(Path.Combine(AspenWorkingFolder, "Examples")).FullName
            Dim shipped = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Examples")
            If Directory.Exists(shipped) Then
                For Each f In Directory.GetFiles(shipped).Where(Function(x) Not File.Exists(Path.Combine(folder, Path.GetFileName(x))))
                    File.Copy(f, Path.Combine(folder, Path.GetFileName(f)))
                Next
            End If
            Return folder
        End Get
    End Property
End Class
