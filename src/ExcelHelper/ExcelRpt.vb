Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel

Namespace Global.ExcelHelper

    ''' <summary>
    ''' Fills an .xls template (NPOI HSSF) from DataTables. A template sheet names the table's
    ''' columns in one row, one per cell; the table's rows are written from that row down and
    ''' the other rows of the sheet stay as they are. The result is saved under OutputFilePath
    ''' and then sent as a download or written as HTML tables into the response.
    ''' </summary>
    Public Class ExcelRpt
        Public Property OutputFilePath As String
        Public Property IsDownloadFile As Boolean
        ''' <summary>Set by the callers for reports other than 8; not used here.</summary>
        Public Property DataGroupField As String

        Private objBook As HSSFWorkbook
        Private strTemplateName As String

        Public Sub OpenExcel(ByVal parPath As String)
            Using objFS As New FileStream(parPath, FileMode.Open, FileAccess.Read)
                objBook = New HSSFWorkbook(objFS)
            End Using
            strTemplateName = Path.GetFileNameWithoutExtension(parPath.Replace("\", "/"))
        End Sub

        ''' <summary>Writes the table into sheet parSheetNo (counted from 1), sorted by parSortField when given.</summary>
        Public Sub DataTableToExcel(ByVal parDT As DataTable, ByVal parSheetNo As Integer, Optional ByVal parSortField As String = Nothing)
            Dim objSheet As ISheet = objBook.GetSheetAt(parSheetNo - 1)
            Dim objFields As New Dictionary(Of Integer, String)
            Dim objNameRow As IRow = Nothing
            ' The first row holding a column name of the table is where the data goes.
            For r As Integer = objSheet.FirstRowNum To objSheet.LastRowNum
                objNameRow = objSheet.GetRow(r)
                If objNameRow Is Nothing Then Continue For
                For Each objCell As ICell In objNameRow.Cells
                    If objCell.CellType = CellType.String AndAlso parDT.Columns.Contains(objCell.StringCellValue) Then
                        objFields(objCell.ColumnIndex) = objCell.StringCellValue
                    End If
                Next
                If objFields.Count > 0 Then Exit For
            Next
            If objFields.Count = 0 Then Exit Sub

            Dim intFirst As Integer = objNameRow.RowNum
            Dim objRows As DataRow() = If(parSortField & "" = "", parDT.Select(), parDT.Select("", parSortField))
            For Each intCol As Integer In objFields.Keys
                objNameRow.GetCell(intCol).SetCellType(CellType.Blank)
            Next
            For i As Integer = 0 To objRows.Length - 1
                Dim objRow As IRow = If(objSheet.GetRow(intFirst + i), objSheet.CreateRow(intFirst + i))
                For Each objField As KeyValuePair(Of Integer, String) In objFields
                    Dim objCell As ICell = If(objRow.GetCell(objField.Key), objRow.CreateCell(objField.Key))
                    objCell.CellStyle = objNameRow.GetCell(objField.Key).CellStyle
                    SetValue(objCell, objRows(i)(objField.Value))
                Next
            Next
        End Sub

        ' Numbers, and strings that read as plain numbers (no leading zero), become numeric cells.
        Private Shared Sub SetValue(ByVal parCell As ICell, ByVal parValue As Object)
            If IsDBNull(parValue) Then
                parCell.SetCellType(CellType.Blank)
            ElseIf TypeOf parValue Is String Then
                If Regex.IsMatch(parValue, "^-?(0|[1-9][0-9]*)(\.[0-9]+)?$") Then
                    parCell.SetCellValue(Double.Parse(parValue, CultureInfo.InvariantCulture))
                Else
                    parCell.SetCellValue(CStr(parValue))
                End If
            ElseIf IsNumeric(parValue) Then
                parCell.SetCellValue(CDbl(parValue))
            Else
                parCell.SetCellValue(CStr(parValue))
            End If
        End Sub

        ''' <summary>Removes a sheet; parIndex counts from 0.</summary>
        Public Sub DeleteWorkSheet(ByVal parIndex As Integer)
            objBook.RemoveSheetAt(parIndex)
        End Sub

        ''' <summary>
        ''' Saves the workbook under OutputFilePath with a name of its own. With "HTML" the sheets
        ''' are written as HTML tables into the response; otherwise, when IsDownloadFile is set,
        ''' the file is sent as an attachment. Either way the response then ends.
        ''' </summary>
        Public Sub OutputExcelFile(Optional ByVal parFormat As String = Nothing)
            Dim strName As String = strTemplateName & "_" & Guid.NewGuid().ToString("N") & ".xls"
            Dim strFile As String = OutputFilePath & strName
            Using objFS As New FileStream(strFile, FileMode.Create)
                objBook.Write(objFS)
            End Using

            If parFormat = "HTML" Then
                Dim objHtml As New Text.StringBuilder("<html><head><meta charset=""utf-8""></head><body>")
                Dim objFormatter As New DataFormatter()
                For s As Integer = 0 To objBook.NumberOfSheets - 1
                    Dim objSheet As ISheet = objBook.GetSheetAt(s)
                    objHtml.Append("<table border=""1"">")
                    For r As Integer = objSheet.FirstRowNum To objSheet.LastRowNum
                        Dim objRow As IRow = objSheet.GetRow(r)
                        objHtml.Append("<tr>")
                        If objRow IsNot Nothing Then
                            For c As Integer = 0 To objRow.LastCellNum - 1
                                objHtml.Append("<td>" & HttpUtility.HtmlEncode(objFormatter.FormatCellValue(objRow.GetCell(c))) & "</td>")
                            Next
                        End If
                        objHtml.Append("</tr>")
                    Next
                    objHtml.Append("</table><br>")
                Next
                objHtml.Append("</body></html>")
                With HttpContext.Current.Response
                    .Clear()
                    .ContentType = "text/html"
                    .Write(objHtml.ToString())
                    .End()
                End With
            ElseIf IsDownloadFile Then
                With HttpContext.Current.Response
                    .Clear()
                    .ContentType = "application/vnd.ms-excel"
                    .AddHeader("Content-Disposition", "attachment; filename=" & strName)
                    .BinaryWrite(File.ReadAllBytes(strFile))
                    .End()
                End With
            End If
        End Sub
    End Class

End Namespace
