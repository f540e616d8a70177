' Stand-in for the Infragistics WPF control suite: export of a data grid to an Excel workbook (written with NPOI).
Imports System.IO
Imports Infragistics.Documents.Excel
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

Namespace Infragistics.Documents.Excel

    ''' <summary>
    ''' This stub has only these two formats. The Infragistics enum also has macro-enabled and
    ''' template formats.
    ''' </summary>
    Public Enum WorkbookFormat
        Excel97To2003
        Excel2007
    End Enum

End Namespace

Namespace Infragistics.Windows.DataPresenter.ExcelExporter

    Public Class ExportOptions
    End Class

    Public Class DataPresenterExcelExporter
        ''' Writes the grid's shown records to one sheet: a header row of field labels, then a row per record.
        Public Sub Export(dataPresenter As DataPresenterBase, fileName As String, format As WorkbookFormat, options As ExportOptions)
            Dim book As IWorkbook = If(format = WorkbookFormat.Excel97To2003, CType(New HSSFWorkbook(), IWorkbook), New XSSFWorkbook())
            Dim sheet = book.CreateSheet("Sheet1")
            Dim fields = dataPresenter.DefaultFieldLayout.Fields
            Dim header = sheet.CreateRow(0)
            For c = 0 To fields.Count - 1
                header.CreateCell(c).SetCellValue(If(fields(c).Label, fields(c).Name))
            Next
            Dim r = 1
            For Each record In dataPresenter.Items
                Dim row = sheet.CreateRow(r)
                For c = 0 To fields.Count - 1
                    Dim value = PropValue(record, fields(c).Name)
                    Dim cell = row.CreateCell(c)
                    If TypeOf value Is Boolean Then
                        cell.SetCellValue(CBool(value))
                    ElseIf value IsNot Nothing AndAlso Type.GetTypeCode(value.GetType()) >= TypeCode.SByte AndAlso
                            Type.GetTypeCode(value.GetType()) <= TypeCode.Decimal AndAlso Not value.GetType().IsEnum Then
                        cell.SetCellValue(Convert.ToDouble(value))
                    ElseIf value IsNot Nothing Then
                        cell.SetCellValue(value.ToString())
                    End If
                Next
                r += 1
            Next
            Using stream = File.Create(fileName)
                book.Write(stream)
            End Using
        End Sub
    End Class

End Namespace
