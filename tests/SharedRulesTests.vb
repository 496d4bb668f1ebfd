Imports System.Globalization
Imports System.Threading
Imports ToolsFun
Imports DB.Base.BIZ
Imports UI.Inspect.Web

''' <summary>Rules of the shared code that the jobs rest on (no database).</summary>
Public Class SharedRulesTests

    <Theory>
    <InlineData("113/05/01", 1, "2024/05/01")>
    <InlineData("2024/5/1", 1, "2024/05/01")>
    <InlineData("099/12/31", 1, "2010/12/31")>
    <InlineData("113/02", 31, "2024/02/29")>
    <InlineData("112/02", 31, "2023/02/28")>
    <InlineData("", 1, Nothing)>
    Public Sub StrToDate_ReadsRocAndWesternDates(text As String, defaultDay As Integer, expected As String)
        ' The ROC year becomes western by adding 1911 (113 → 2024, 099 → 2010). When the day is
        ' missing, a default day of 31 is cut back to the month's end: 29 in the leap year 2024,
        ' 28 in 2023. Empty text gives Nothing.
        Assert.Equal(expected, WebDateFun.StrToDate(text, defaultDay))
    End Sub

    <Fact>
    Public Sub WDateToCDate_GoesBackToRoc()
        Assert.Equal("113/05/01", BaseBiz.WDateToCDate("2024/5/1"))
        Assert.Equal("113/05/01", BaseBiz.WDateToCDate(WebDateFun.StrToDate("113/05/01", 1)))
        Assert.Equal("113/02/29", BaseBiz.WDateToCDate("2024/2/29"))
        ' With no date given, the work year is the current year minus 1911. A western date gives
        ' its own year minus 1911, so 2023 gives 112.
        Assert.Equal(Date.Today.Year - 1911, WebDateFun.GetWorkCYear(Nothing, 0))
        Assert.Equal(112, WebDateFun.GetWorkCYear("2023/12/31", 0))
    End Sub

    <Theory>
    <InlineData("zh-TW")>
    <InlineData("en-US")>
    <InlineData("")>
    Public Sub DateText_IsReadInTheCurrentCulture(culture As String)
        Dim saved As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' A date turned into text takes the current culture's format. Each culture, including the
        ' invariant one (""), must still parse. The saved culture is put back in Finally so later
        ' tests on this thread are unaffected.
        Thread.CurrentThread.CurrentCulture = New CultureInfo(culture)
        Try
            Dim text As String = New Date(2024, 5, 1)
            Assert.Equal("2024/05/01", WebDateFun.StrToDate(text, 1))
            Assert.Equal("113/05/01", BaseBiz.WDateToCDate(text))
            Assert.Equal(113, WebDateFun.GetWorkCYear(text, 0))
        Finally
            Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub

    <Theory>
    <InlineData(113, "一百一十三")>
    <InlineData(110, "一百一十")>
    <InlineData(100, "一百")>
    <InlineData(105, "一百零五")>
    <InlineData(12, "十二")>
    <InlineData(2004, "二千零四")>
    Public Sub WNumToCNum_WritesChineseNumerals(number As Integer, expected As String)
        ' A skipped tens place is written as 零 (105), trailing zeros are dropped (110, 100), and a
        ' lone ten has no leading 一 (12).
        Assert.Equal(expected, BaseBiz.WNumToCNum(number))
    End Sub

    <Theory>
    <InlineData("112:04", 112)>
    <InlineData("4", 4)>
    <InlineData("<=4", 0)>
    <InlineData(" = 1", 0)>
    <InlineData(Nothing, 0)>
    Public Sub Atoi_TakesTheLeadingNumber(text As String, expected As Integer)
        ' Digits are read from the start until the first non-digit, so "112:04" gives 112. A
        ' leading sign, space or Nothing gives 0.
        Assert.Equal(expected, StrFun.atoi(text))
    End Sub

    <Fact>
    Public Sub GetInspectSql_FiltersByInspectStatus()
        Const marked As String = "IsNull(RD.Inspect,'0')='1'"
        Const unmarked As String = "IsNull(RD.Inspect,'0')='0'"
        ' The tenth argument is the inspect status: "1" marked, "2" unmarked, "0" no filter. The
        ' ROC dates appear in the SQL as western ones.
        Dim sql As String = InspectClass.GetInspectSql(113, "113/05/01", "113/05/31", , , , , , , "1")
        Assert.Contains(marked, sql)
        Assert.DoesNotContain(unmarked, sql)
        sql = InspectClass.GetInspectSql(113, "113/05/01", "113/05/31", , , , , , , "2")
        Assert.Contains(unmarked, sql)
        Assert.DoesNotContain(marked, sql)
        sql = InspectClass.GetInspectSql(113, "113/05/01", "113/05/31", , , , , , , "0")
        Assert.DoesNotContain(marked, sql)
        Assert.DoesNotContain(unmarked, sql)
        Assert.Contains("'2024/05/01'", sql)
    End Sub

End Class
