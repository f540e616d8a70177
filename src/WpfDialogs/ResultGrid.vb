Imports System.Data
Imports Infragistics.Documents.Excel
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.ExcelExporter
Imports Microsoft.Win32

''' <summary>A read-only results table (the rows of ResultColumns, in display units) on the Infragistics grid, so it exports to Excel.</summary>
Public Class ResultGrid
    Inherits XamDataGrid

    Public Sub New()
        IsReadOnly = True
    End Sub

    Public Sub Show(cols As ResultColumns, items As IEnumerable)
        Dim prefs = FlarenetApplication.Instance.GetPreferences(), headers = cols.Headers(prefs), table As New DataTable
        DefaultFieldLayout.Fields.Clear()
        For i = 0 To headers.Count - 1
            table.Columns.Add("C" & i, GetType(Object))
            DefaultFieldLayout.Fields.Add(New Field With {.Name = "C" & i, .Label = headers(i)})
        Next
        For Each r In cols.Rows(If(items, New Object() {}), prefs)
            table.Rows.Add(r.Cells.Select(Function(v) If(TypeOf v Is Double AndAlso Double.IsNaN(CDbl(v)), DBNull.Value, If(v, DBNull.Value))).ToArray())
        Next
        DataSource = table.DefaultView
    End Sub

    ''' <summary>Writes the table to a temporary workbook and opens it with the program registered for it.</summary>
    Public Sub ExportToExcel()
        Dim old = FlarenetFramework.Common.VersionOfExcel() = 2003, file = FlarenetFramework.Common.GetTempFileName(If(old, ".xls", ".xlsx"))
        Try
            Export(file, old)
            Process.Start(file)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ComponentModel.Win32Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>Saves the table to a workbook the user names.</summary>
    Public Sub SaveAs()
        Dim dlg As New SaveFileDialog With {.Filter = "Excel workbook (*.xlsx)|*.xlsx|Excel 97-2003 workbook (*.xls)|*.xls", .FileName = "Profile"}
        If Not dlg.ShowDialog().GetValueOrDefault() Then Return
        Try
            Export(dlg.FileName, dlg.FilterIndex = 2)
        Catch ex As IOException
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub Export(file As String, old As Boolean)
        Call New DataPresenterExcelExporter().Export(Me, file, If(old, WorkbookFormat.Excel97To2003, WorkbookFormat.Excel2007), New ExportOptions())
    End Sub
End Class
