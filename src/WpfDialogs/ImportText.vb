''' <summary>Sources from a delimited text file (ImportSourceReader.ReadText).</summary>
Public Class ImportText
    Inherits ImportSourcesBase

    Public Sub New()
        MyBase.New("Import Sources from a Text File", "Text files (*.txt;*.csv)|*.txt;*.csv", AddressOf ImportSourceReader.ReadText)
    End Sub
End Class
