Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel

''' <summary>
''' Vouchers of unit U2 dated 2 January, away from the other tests' vouchers of today, marked once
''' through the pages: R30xx through FrmInspect for report 8, E30xx through FrmInspectSetting's
''' save for the exempt-items report, with a note on E3012 through FrmEditInspectMemo.
''' </summary>
Public Class ReportData
    ''' <summary>
    ''' Day is 2 January of the current calendar year. The UPDATE below moves every fixture voucher
    ''' onto it, so a one-day range of Day picks out only these rows.
    ''' </summary>
    Public Shared ReadOnly Day As New Date(Date.Today.Year, 1, 2)
    ''' <summary>
    ''' Day in the form the pages take: the year of TestData.Year, then month and day padded to two
    ''' digits, so 2 January ends in "/01/02".
    ''' </summary>
    Public Shared ReadOnly DayText As String = TestData.Year & "/" & Day.Month.ToString("00") & "/" & Day.Day.ToString("00")

    ''' <summary>
    ''' The test class takes this as its class fixture, so it is built once before the ReportTests
    ''' run. Each array holds voucher number, amount, branch plan, outlay code and memo. The marks
    ''' and the note set here are what every report test expects to find.
    ''' </summary>
    Public Sub New()
        For Each v In {New Object() {3001, 1000, TestData.BranchPlan, "04", "補助A"}, New Object() {3002, 2000, TestData.BranchPlan2, "04", "補助B"},
                       New Object() {3003, 4000, TestData.BranchPlan2, "04", "補助C"}, New Object() {3004, 8000, TestData.BranchPlan, "04", "補助D"},
                       New Object() {3005, 300, TestData.BranchPlan, "02", Nothing}, New Object() {3006, 500, TestData.BranchPlan2, "03", Nothing}}
            ' The R voucher keeps its memo only on the four outlay-04 rows. R3005 (outlay 02) and
            ' R3006 (outlay 03) have none.
            TestData.Voucher(v(0), "R" & v(0), v(1), "受款" & v(0), v(2), v(3), v(4), "U2")
            ' The E twin is numbered ten higher (3011 to 3016) and has the same amount and payee.
            ' Only E3011 ("付款甲") and E3012 ("原摘要") get a memo. The exempt report shows E3011's
            ' memo, and E3012's is replaced by the note saved below.
            TestData.Voucher(v(0) + 10, "E" & (v(0) + 10), v(1), "受款" & v(0), v(2), v(3), If(v(0) = 3001, "付款甲", If(v(0) = 3002, "原摘要", Nothing)), "U2")
        Next
        ' E3011 is paid in full; E3012 is not paid.
        TestData.PayLine(3011, 1, 1000, "受款3001", TestData.BranchPlan, "04")
        ' Voucher and PayLine stamp rows with today. This moves both the vouchers and E3011's
        ' payment to Day, so they fall inside the posted date range. @p1 and @p2 serve both
        ' statements.
        TestData.Exec("UPDATE actMain SET acmMarkDate=@p0, acmMonth=@p1, acmDay=@p2 WHERE acmYear=@p3 AND acmNo BETWEEN 3000 AND 3999;" &
                      " UPDATE actPay SET acpPayMonth=@p1, acpPayDay=@p2 WHERE acmYear=@p3 AND acmNo BETWEEN 3000 AND 3999", Day, Day.Month, Day.Day, TestData.Year)

        Dim s As WebSession = WebSession.SignedIn()
        s.GetPage("/src/FrmInspect.aspx")
        ' The list has to be loaded first, because BtnSave reads the CBdgSelect boxes of the rows
        ' it shows.
        s.Post("BtnListData", New Dictionary(Of String, String) From {{"TBBDate", DayText}, {"TBEDate", DayText}, {"DDLWorkDep", "U2"}, {"DDLOul", ""}, {"DDLStatus", "0"}})
        ' R3004 is left unmarked, so report 8 leaves out its 8000. Outlay 04 sums to 1000 + 2000 +
        ' 4000 = 7000, and outlays 02 and 03 sum to 300 + 500 = 800.
        s.Post("BtnSave", Ticks(s, "R3001", "R3002", "R3003", "R3005", "R3006"))

        s.GetPage("/src/FrmInspectSetting.aspx?MenuID=INSP01")
        s.Post("BtnList", New Dictionary(Of String, String) From {{"TBEDate", DayText}, {"DDLWorkDepName", "U2"}})
        ' The memo link is read from the listing before BtnSave, because that post replaces
        ' s.Html.
        Dim memoLink As String = WebUtility.HtmlDecode(Regex.Match(GridRow(s, "E3012"), "href=""([^""]*FrmEditInspectMemo[^""]*)""").Groups(1).Value)
        ' E3013 and E3014 stay unmarked, so the exempt report lists only E3011, E3012, E3015 and
        ' E3016.
        s.Post("BtnSave", Ticks(s, "E3011", "E3012", "E3015", "E3016"))
        Assert.NotEqual("", memoLink)
        ' The link is resolved against the current page address. Only path and query are passed,
        ' because GetPage prefixes BaseUrl.
        s.GetPage(New Uri(New Uri(s.Url), memoLink).PathAndQuery)
        ' This note replaces E3012's memo ("原摘要") in the exempt report's memo column.
        s.Post("BtnSave", New Dictionary(Of String, String) From {{"TBMemo", "查核備註"}})
        Assert.Contains("存檔成功。", s.Html)
    End Sub

    ''' <summary>The grid row (from its &lt;tr to the next) that shows this voucher number.</summary>
    Private Shared Function GridRow(ByVal s As WebSession, ByVal wordNum As String) As String
        ' Splitting on "<tr" leaves one chunk per row. The ">" and "<" around the number make it
        ' match whole cell text only, so R300 cannot match R3001.
        Dim row As String = Regex.Split(s.Html, "<tr\b").FirstOrDefault(Function(r) r.Contains(">" & wordNum & "<"))
        Assert.True(row IsNot Nothing, wordNum & " is not listed")
        Return row
    End Function

    ''' <summary>The changes that tick the rows' CBdgSelect boxes.</summary>
    Private Shared Function Ticks(ByVal s As WebSession, ByVal ParamArray wordNums() As String) As Dictionary(Of String, String)
        ' A browser posts a ticked box that has no value as "on". Post maps these full names
        ' through FieldName. A repeated voucher number makes ToDictionary throw.
        Return wordNums.ToDictionary(Function(w) Regex.Match(GridRow(s, w), "name=""([^""]*CBdgSelect)""").Groups(1).Value, Function(w) "on")
    End Function
End Class

''' <summary>Report 8 (FrmPrintInspect) and the exempt-items report (FrmInspectSetting) as served.</summary>
Public Class ReportTests
    Implements IClassFixture(Of ReportData)

    ''' <summary>
    ''' Expected lines from columns 1, 2, 3 and 7 below the heading. Branch 01 holds R3001 (1000),
    ''' and branch 02 holds R3002 and R3003 (2000 + 4000 = 6000), giving a total of 7000.
    ''' </summary>
    Private Shared ReadOnly Rpt08Sheet1 As String() = {"合計|7000|7000|", "工作計畫甲|7000|7000|", "01分支計畫一|1000|1000|R3001", "小計|1000|1000|",
        "02分支計畫二|2000|2000|R3002", "02分支計畫二|4000|4000|R3003", "小計|6000|6000|"}
    ''' <summary>
    ''' The second sheet holds the other outlays: R3005 (300) and R3006 (500), giving 800.
    ''' </summary>
    Private Shared ReadOnly Rpt08Sheet2 As String() = {"合計|800|800|", "工作計畫甲|800|800|", "01分支計畫一|300|300|R3005", "小計|300|300|",
        "02分支計畫二|500|500|R3006", "小計|500|500|"}

    ''' <summary>
    ''' This adds DDLWorkDep to the caller's dictionary and uses a fresh signed-in session for each
    ''' print.
    ''' </summary>
    Private Shared Function Print8(ByVal changes As Dictionary(Of String, String)) As WebSession
        Dim s As WebSession = WebSession.SignedIn()
        s.GetPage("/src/FrmPrintInspect.aspx?MenuID=RPT08")
        changes("DDLWorkDep") = "U2"
        s.Post("BtnPrint", changes)
        Return s
    End Function

    Private Shared Function PrintExempt(ByVal moneyKind As String, Optional ByVal payName As String = "") As HSSFWorkbook
        Dim s As WebSession = WebSession.SignedIn()
        s.GetPage("/src/FrmInspectSetting.aspx?MenuID=INSP02")
        s.Post("BtnPrint", New Dictionary(Of String, String) From {{"TBEDate", ReportData.DayText}, {"DDLWorkDepName", "U2"}, {"DDLMoneyKind", moneyKind}, {"TBPayName", payName}})
        Return Workbook(s)
    End Function

    Private Shared Function Workbook(ByVal s As WebSession) As HSSFWorkbook
        ' Checks that the response is an Excel attachment before its bytes are read as an .xls
        ' workbook.
        Assert.Equal("application/vnd.ms-excel", s.LastResponse.Content.Headers.ContentType.MediaType)
        Assert.Equal("attachment", s.LastResponse.Content.Headers.ContentDisposition.DispositionType)
        Return New HSSFWorkbook(New MemoryStream(s.Bytes))
    End Function

    ''' <summary>Each row's cell texts as Excel shows them.</summary>
    Private Shared Function SheetRows(ByVal book As HSSFWorkbook, ByVal index As Integer) As List(Of String())
        Dim sheet As ISheet = book.GetSheetAt(index)
        Dim f As New DataFormatter()
        ' A missing row becomes an empty array so that indexes still match row numbers.
        ' LastCellNum is -1 on a row without cells, and Math.Max turns that into no cells.
        Return (From r In Enumerable.Range(0, sheet.LastRowNum + 1) Let row = sheet.GetRow(r)
                Select If(row Is Nothing, New String() {}, (From c In Enumerable.Range(0, Math.Max(0, CInt(row.LastCellNum))) Select f.FormatCellValue(row.GetCell(c))).ToArray())).ToList()
    End Function

    Private Shared Function HtmlRows(ByVal table As String) As List(Of String())
        ' Only bare "<tr>" and "<td>" tags match, so rows or cells written with attributes are
        ' skipped.
        Return (From r As Match In Regex.Matches(table, "<tr>(.*?)</tr>", RegexOptions.Singleline)
                Select (From c As Match In Regex.Matches(r.Groups(1).Value, "<td>(.*?)</td>", RegexOptions.Singleline) Select WebUtility.HtmlDecode(c.Groups(1).Value)).ToArray()).ToList()
    End Function

    ''' <summary>The data rows (below the template's heading row) as the chosen cells joined by |.</summary>
    Private Shared Function Lines(ByVal rows As List(Of String()), ByVal ParamArray cols() As Integer) As String()
        ' A column past a short row's end reads as "", so a row with no column 7 joins as
        ' "合計|7000|7000|".
        Return (From r In rows.Skip(1) Select String.Join("|", From c In cols Select If(c < r.Length, r(c), "").Trim())).ToArray()
    End Function

    <Fact>
    Public Sub Report8_DownloadsTheMarkedSubsidyPlansAndCommissionedItems()
        Dim book As HSSFWorkbook = Workbook(Print8(New Dictionary(Of String, String) From {{"TBBDate", ReportData.DayText}, {"TBEDate", ReportData.DayText}}))
        Assert.Equal(2, book.NumberOfSheets)
        Assert.Equal(Rpt08Sheet1, Lines(SheetRows(book, 0), 1, 2, 3, 7))
        Assert.Equal(Rpt08Sheet2, Lines(SheetRows(book, 1), 1, 2, 3, 7))
        ' The amount cell has to be numeric, not text, so Excel can sum it.
        Assert.Equal(CellType.Numeric, book.GetSheetAt(0).GetRow(1).GetCell(2).CellType)
    End Sub

    <Fact>
    Public Sub Report8_WithTheSubsidyOutlayChosen_LeavesTheCommissionedSheetBlank()
        ' The value "year:04" limits the print to outlay 04. The second sheet keeps its rows, but
        ' every chosen cell is empty.
        Dim book As HSSFWorkbook = Workbook(Print8(New Dictionary(Of String, String) From {{"TBBDate", ReportData.DayText}, {"TBEDate", ReportData.DayText}, {"DDLOul", TestData.Year & ":04"}}))
        Assert.Equal(Rpt08Sheet1, Lines(SheetRows(book, 0), 1, 2, 3, 7))
        Assert.All(Lines(SheetRows(book, 1), 1, 2, 3, 7), Sub(l) Assert.Equal("|||", l))
    End Sub

    <Fact>
    Public Sub Report8_UncheckedDownload_ShowsTheSameAmountsAsHtmlTables()
        ' A Nothing value removes CBDownLoad from the post, as an unticked box is not sent. The
        ' page then answers with HTML tables instead of a file.
        Dim s As WebSession = Print8(New Dictionary(Of String, String) From {{"TBBDate", ReportData.DayText}, {"TBEDate", ReportData.DayText}, {"CBDownLoad", Nothing}})
        Assert.Equal("text/html", s.LastResponse.Content.Headers.ContentType.MediaType)
        Dim tables = (From m As Match In Regex.Matches(s.Html, "<table\b.*?</table>", RegexOptions.Singleline) Select m.Value).ToList()
        Assert.Equal(2, tables.Count)
        Assert.Equal(Rpt08Sheet1, Lines(HtmlRows(tables(0)), 1, 2, 3, 7))
        Assert.Equal(Rpt08Sheet2, Lines(HtmlRows(tables(1)), 1, 2, 3, 7))
    End Sub

    <Fact>
    Public Sub Report8_EndDateBeforeBeginDate_AnswersTheMessageAndNoFile()
        Dim s As WebSession = Print8(New Dictionary(Of String, String) From {{"TBBDate", TestData.Year & "/03/01"}, {"TBEDate", TestData.Year & "/02/01"}})
        Assert.Equal("text/html", s.LastResponse.Content.Headers.ContentType.MediaType)
        Assert.Null(s.LastResponse.Content.Headers.ContentDisposition)
        Assert.Contains("起始日期不得大於結束日期。", s.Html)
    End Sub

    <Fact>
    Public Sub ExemptItems_DownloadsTheMarkedLinesWithTotalsAndTheNote()
        ' Code "1" lists the marked E lines. E3012 shows the saved note, and E3011 shows its own
        ' memo.
        Dim book As HSSFWorkbook = PrintExempt("1")
        Assert.Equal({"合計||3000||3000", "公務預算合計||3000||3000", "工作計畫甲||3000||3000", "01 分支計畫一|E3011-0|1000|付款甲|1000",
                      "小計||1000||1000", "02 分支計畫二|E3012-0|2000|查核備註|2000", "小計||2000||2000"}, Lines(SheetRows(book, 0), 1, 2, 4, 5, 8))
        Assert.Equal({"合計||800||800", "公務預算合計||800||800", "工作計畫甲||800||800", "01 分支計畫一|E3015-0|300||300",
                      "小計||300||300", "02 分支計畫二|E3016-0|500||500", "小計||500||500"}, Lines(SheetRows(book, 1), 1, 2, 4, 5, 8))
    End Sub

    <Fact>
    Public Sub ExemptItems_PayeeFilter_KeepsOnlyThatPayeesLines()
        ' Only E3012 has payee 受款3002, so every total falls to its 2000.
        Assert.Equal({"合計||2000||2000", "公務預算合計||2000||2000", "工作計畫甲||2000||2000", "02 分支計畫二|E3012-0|2000|查核備註|2000",
                      "小計||2000||2000"}, Lines(SheetRows(PrintExempt("1", "受款3002"), 0), 1, 2, 4, 5, 8))
    End Sub

    <Fact>
    Public Sub ExemptItems_ADatabaseError_IsShownAndThePageStaysInPrintMode()
        ' Renaming Report8 makes the print fail in the database. The Finally puts the name back
        ' before the asserts, so a failed assert cannot leave the table renamed for later tests.
        TestData.Exec("ALTER TABLE Report8 RENAME TO Report8_off")
        Dim s As WebSession = WebSession.SignedIn()
        Try
            s.GetPage("/src/FrmInspectSetting.aspx?MenuID=INSP02")
            s.Post("BtnPrint", New Dictionary(Of String, String) From {{"TBEDate", ReportData.DayText}, {"DDLWorkDepName", "U2"}})
        Finally
            TestData.Exec("ALTER TABLE Report8_off RENAME TO Report8")
        End Try
        Assert.Equal(HttpStatusCode.OK, s.LastResponse.StatusCode)
        ' The message in the alert must name the table, compared in lower case.
        Assert.Contains("report8", Regex.Match(s.Html, "alert\(([^)]*)\)").Groups(1).Value.ToLower())
        Assert.Contains("name=""BtnPrint""", s.Html)
        Assert.DoesNotContain("name=""BtnList""", s.Html)
    End Sub

    <Fact>
    Public Sub ExemptItems_PaidMoneyKind_CountsOnlyPaidLines()
        ' Code "2" counts paid money. Only E3011 was paid (1000), so E3012's row stays but shows
        ' 0.
        Assert.Equal({"合計|1000|1000", "公務預算合計|1000|1000", "工作計畫甲|1000|1000", "01 分支計畫一|1000|1000",
                      "小計|1000|1000", "02 分支計畫二|0|0", "小計|0|0"}, Lines(SheetRows(PrintExempt("2"), 0), 1, 4, 8))
    End Sub
End Class
