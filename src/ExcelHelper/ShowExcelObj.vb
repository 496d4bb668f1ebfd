Imports System.IO
Imports System.Web

Namespace Global.ExcelHelper

    ''' <summary>
    ''' Fills tables("objDT") into sheet 1 and tables("objDT1") into sheet 2 of
    ''' Templates\Excel\&lt;template&gt; in the current page's folder, saves the result in TempReport
    ''' beside it and sends it as a download.
    ''' </summary>
    Public Class ShowExcelObj
        Public Shared Sub ShowExcel(ByVal parTables As SortedList, ByVal parTemplateName As String)
            Dim strPath As String = HttpContext.Current.Server.MapPath("./").TrimEnd("/"c, "\"c) & "/"
            Dim objRpt As New ExcelRpt
            objRpt.OpenExcel(strPath & "Templates/Excel/" & parTemplateName)
            objRpt.OutputFilePath = strPath & "TempReport/"
            Directory.CreateDirectory(objRpt.OutputFilePath)
            objRpt.DataTableToExcel(parTables("objDT"), 1)
            objRpt.DataTableToExcel(parTables("objDT1"), 2)
            objRpt.IsDownloadFile = True
            objRpt.OutputExcelFile()
        End Sub
    End Class

End Namespace
