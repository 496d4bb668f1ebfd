Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>The pages' jobs through the served site, signed in through the sign-in stand-in.</summary>
Public Class PageTests
    Private Shared Function Words(ByVal word As String) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{"TBAcmWordNum", word}}
    End Function

    Private Shared Function Flag(ByVal table As String, ByVal acmNo As Integer, Optional ByVal acvNo As Integer = 1) As Object
        Return TestData.Exec("SELECT inspect FROM " & table & " WHERE acmYear=@p0 AND acmNo=@p1 AND acvNo=@p2", TestData.Year, acmNo, acvNo)
    End Function

    Private Shared Function Marks(ByVal acmNo As Integer) As Integer
        Return CInt(TestData.Exec("SELECT COUNT(*) FROM RptDtl08 WHERE acmYear=@p0 AND acmNo=@p1 AND acvNo=0 AND acmNo1=0 AND inspect=1", TestData.Year, acmNo))
    End Function

    <Fact>
    Public Sub FrmInspect_ListsTheDateRangesVouchersAndSavesAndRemovesTheCheckMark()
        TestData.Voucher(2001, "P2001", 12345, "頁測戊商行", TestData.BranchPlan, "04")
        TestData.Voucher(2002, "P2002", 777, "頁測戊商行", TestData.BranchPlan, "04")
        TestData.Exec("UPDATE actMain SET acmMarkDate=@p0 WHERE acmYear=@p1 AND acmNo=2002", Date.Today.AddMonths(-1), TestData.Year)
        Dim s As WebSession = WebSession.SignedIn()
        s.GetPage("/src/FrmInspect.aspx")
        s.Post("BtnListData", New Dictionary(Of String, String) From {{"TBPayName", "頁測戊"}})
        Assert.Contains("P2001", s.Html)
        Assert.Contains("12,345", s.Html)
        Assert.DoesNotContain("P2002", s.Html)

        s.Post("BtnSave", New Dictionary(Of String, String) From {{s.CheckBoxes("CBdgSelect").Single(), "on"}})
        Assert.Equal(1, Marks(2001))
        Assert.DoesNotContain("P2001", s.Html)

        s.Post("BtnListData", New Dictionary(Of String, String) From {{"DDLStatus", "1"}})
        Dim box As String = s.CheckBoxes("CBdgSelect").Single()
        Assert.Contains("P2001", s.Html)
        s.Post("BtnSave", New Dictionary(Of String, String) From {{box, Nothing}})
        Assert.Equal(0, Marks(2001))
    End Sub

    <Fact>
    Public Sub FrmInspectSetting_ListsPagesAndMarksAVisaLineAndAPaymentLineEachInItsTable()
        TestData.Voucher(2101, "P2101", 100, "頁測乙", TestData.BranchPlan, "04")
        For i As Integer = 2 To 25
            TestData.VisaLine(2101, i, 100 * i, TestData.BranchPlan, "04")
        Next
        TestData.Voucher(2102, "P2102", 800, "頁測丙", TestData.BranchPlan, "03")
        TestData.PayLine(2102, 1, 800, "頁測丙", TestData.BranchPlan, "03")
        Dim s As WebSession = WebSession.SignedIn()
        s.GetPage("/src/FrmInspectSetting.aspx?MenuID=INSP01")
        s.Post("BtnList", Words("P2101"))
        Assert.Equal(20, s.CheckBoxes("CBdgSelect").Count)
        Assert.Contains("2,000", s.Html)

        Dim pager As String = Regex.Match(WebUtility.HtmlDecode(s.Html), "__doPostBack\('([^']*)',''\)"">2</a>").Groups(1).Value
        s.Post("", Nothing, pager)
        Assert.Equal(5, s.CheckBoxes("CBdgSelect").Count)
        Assert.Contains("2,100", s.Html)
        Assert.DoesNotContain("2,000", s.Html)
        s.Post("BtnSave", New Dictionary(Of String, String) From {{s.CheckBoxes("CBdgSelect")(0), "on"}})
        Assert.Equal(1, CInt(Flag("actVisa", 2101, 21)))
        Assert.Equal(1, CInt(TestData.Exec("SELECT COUNT(*) FROM actVisa WHERE acmYear=@p0 AND acmNo=2101 AND inspect=1", TestData.Year)))

        s.Post("BtnList", Words("P2102"))
        s.Post("BtnSave", New Dictionary(Of String, String) From {{s.CheckBoxes("CBdgSelect").Single(), "on"}})
        Assert.Equal(1, CInt(Flag("actPayVisa", 2102)))
        Assert.Null(Flag("actVisa", 2102))

        ' Each search drops the temporary table it made; a page change after the rows are gone shows none.
        Dim tempTables = Function() CInt(TestData.Exec("SELECT COUNT(*) FROM pg_tables WHERE tablename LIKE '##%'"))
        Dim before As Integer = tempTables()
        s.Post("BtnList", Words("P2101"))
        Assert.Equal(before, tempTables())
        s.Post("", Words("NOSUCH"), pager)
        Assert.Empty(s.CheckBoxes("CBdgSelect"))
        Assert.Contains("name=""BtnList""", s.Html)
    End Sub

    <Fact>
    Public Sub FrmInspectSetting_WithoutAnEndDate_FiltersByUnitAndByTheLinesMemo()
        TestData.Voucher(2301, "P2301", 5000, "頁測庚", TestData.BranchPlan, "04", "餘額摘要")
        TestData.PayLine(2301, 1, 3766, "頁測庚", TestData.BranchPlan, "04")
        Dim s As WebSession = WebSession.SignedIn()
        s.GetPage("/src/FrmInspectSetting.aspx?MenuID=INSP01")
        s.Post("BtnList", New Dictionary(Of String, String) From {{"TBAcmWordNum", "P2301"}, {"TBEDate", ""}, {"DDLWorkDepName", "U1"}})
        Assert.Contains("3,766", s.Html)
        Assert.Contains("1,234", s.Html)
        s.Post("BtnList", New Dictionary(Of String, String) From {{"DDLWorkDepName", ""}, {"TBMemo", "餘額摘要"}})
        Assert.Contains("3,766", s.Html)
        Assert.Contains("1,234", s.Html)
    End Sub

    <Fact>
    Public Sub FrmInspectSetting_ASecondLevelLineOfAnEarlierOutlayYearShowsThatYearsPlan()
        TestData.Voucher(2401, "P2401", 900, "頁測辛", TestData.BranchPlan, "04")
        TestData.Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel) VALUES (@p0, @p1, @p2, 4)", TestData.Year - 1, TestData.BranchPlan, "舊年度分支計畫")
        TestData.Exec("INSERT INTO actMain1 (acmYear, acmNo, acmNo1, acmMarkDate, acmMonth, acmDay, acmMoney, acmWorkUnitNo, acmBgtUnitNo) VALUES (@p0, 2401, 1, @p1, @p2, @p3, 900, 'U1', 'U1')",
                      TestData.Year, Date.Today, Date.Today.Month, Date.Today.Day)
        TestData.Exec("INSERT INTO actVisa1 (acmYear, acmNo, acvNo, acmNo1, acvNo1, acvOutlayYear, acvPlanCode, acvOutlayCode, acvAccKind, acvMoney) VALUES (@p0, 2401, 1, 1, 1, @p1, @p2, '04', '1', 900)",
                      TestData.Year, TestData.Year - 1, TestData.BranchPlan)
        Dim s As WebSession = WebSession.SignedIn()
        s.GetPage("/src/FrmInspectSetting.aspx?MenuID=INSP01")
        s.Post("BtnList", Words("P2401"))
        Assert.Contains("舊年度分支計畫", s.Html)
    End Sub

    <Fact>
    Public Sub FrmEditInspectMemo_StoresTheNoteABlankOneAsNullAndWithCBAllMarksTheVouchersLines()
        TestData.Voucher(2201, "P2201", 500, "頁測丁", TestData.BranchPlan, "04", "原摘要")
        TestData.VisaLine(2201, 2, 300, TestData.BranchPlan, "04")
        TestData.PayLine(2201, 1, 500, "頁測丁", TestData.BranchPlan, "04")
        Dim s As WebSession = WebSession.SignedIn()
        s.GetPage("/src/FrmInspectSetting.aspx?MenuID=INSP01")
        s.Post("BtnList", Words("P2201"))
        Dim link As String = WebUtility.HtmlDecode(Regex.Match(s.Html, "href=""(FrmEditInspectMemo\.aspx[^""]*)""").Groups(1).Value)
        Assert.Contains("acmno=2201", link)
        s.GetPage("/src/" & link)
        Assert.Contains("原摘要", s.Html)
        Dim memo = Function() TestData.Exec("SELECT acmMemo FROM Report8 WHERE acmYear=@p0 AND acmNo=2201 AND acmNo1=0", TestData.Year)

        s.Post("BtnSave", New Dictionary(Of String, String) From {{"TBMemo", "查核備註"}})
        Assert.Contains("存檔成功。", s.Html)
        Assert.Equal("查核備註", memo())
        Assert.Null(Flag("actVisa", 2201))

        s.Post("BtnSave", New Dictionary(Of String, String) From {{"TBMemo", "  "}})
        Assert.Null(memo())
        Assert.Equal(1, CInt(TestData.Exec("SELECT COUNT(*) FROM Report8 WHERE acmYear=@p0 AND acmNo=2201", TestData.Year)))

        s.Post("BtnSave", New Dictionary(Of String, String) From {{"TBMemo", "查核備註"}, {"CBAll", "on"}})
        Assert.Equal(1, CInt(Flag("actVisa", 2201)))
        Assert.Equal(1, CInt(Flag("actVisa", 2201, 2)))
        Assert.Equal(1, CInt(Flag("actPayVisa", 2201)))
    End Sub

    <Fact>
    Public Sub FrmEditInspectMemo_KeepsThePreviousVoucherNumberAndReportsMarksThatFail()
        TestData.Voucher(2202, "P2202", 400, "頁測己", TestData.BranchPlan, "04")
        Dim s As WebSession = WebSession.SignedIn()
        s.GetPage("/src/FrmEditInspectMemo.aspx?acmyear=" & TestData.Year & "&acmno=2203&acmno1=0&acmnoprv=2202")
        s.Post("BtnSave", New Dictionary(Of String, String) From {{"TBMemo", "前號備註"}})
        Assert.Equal(2202, CInt(TestData.Exec("SELECT acmNoPrv FROM Report8 WHERE acmYear=@p0 AND acmNo=2203", TestData.Year)))

        TestData.Exec("ALTER TABLE actPayVisa1 RENAME TO actPayVisa1_off")
        Try
            s.Post("BtnSave", New Dictionary(Of String, String) From {{"CBAll", "on"}})
        Finally
            TestData.Exec("ALTER TABLE actPayVisa1_off RENAME TO actPayVisa1")
        End Try
        Assert.DoesNotContain("存檔成功。", s.Html)
        Assert.Contains("actpayvisa1", s.Html.ToLower())
    End Sub

    <Fact>
    Public Sub FrmPrintInspect_AReportWithTheAllPlansItemsPostsBackWithOneChosen()
        TestData.Exec("INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES ('RPT01', @p0, 'FrmPrintInspect.aspx', 'RptFlag=1')", "月報")
        Dim s As WebSession = WebSession.SignedIn()
        s.GetPage("/src/FrmPrintInspect.aspx?MenuID=RPT01")
        s.Post("", New Dictionary(Of String, String) From {{"DDLPlan", "A"}})
        Assert.Equal(HttpStatusCode.OK, s.LastResponse.StatusCode)
        Assert.Contains("name=""BtnPrint""", s.Html)
    End Sub

    <Fact>
    Public Sub APageOpenedWithNoSessionGoesToTheSignInPage()
        Dim s As New WebSession()
        s.GetPage("/src/FrmInspect.aspx")
        Assert.Contains("/stubs/SignIn.aspx", s.Url)
        Assert.Contains("BtnSignIn", s.Html)
    End Sub

    <Fact>
    Public Sub AnUnknownMenuIdIsRefused()
        Dim s As WebSession = WebSession.SignedIn()
        s.GetPage("/src/FrmInspectSetting.aspx?MenuID=NOSUCH")
        Assert.Contains("您沒有權限進入此單元。", s.Html)
        Assert.DoesNotContain("BtnList", s.Html)
    End Sub
End Class
