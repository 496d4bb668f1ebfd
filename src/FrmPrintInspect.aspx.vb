' Serves a report page. Page_Load checks the session and a menu entry named by the MenuID query
' value, then reads report settings from the entry's key=value mode string. On first load it fills
' the year, team, work-department, plan and outlay lists. The plan list must be filled before the
' outlay list, because the outlay list takes its year from the selected plan. Every request splits
' the current plan and outlay selections into year and code fields. BtnPrint_Click passes those
' fields to the report query and writes the result through an Excel template, either as a download
' or as HTML.
Imports System.Configuration
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DB.Base.BIZ.BaseBiz
Imports DB.BasicData.DAT.BasicDataDT
Imports DB.LSBAct.DAT
Imports DB.LSBAct.DAT.BasicData
Imports DB.LSBAct.DAT.BaseCodeDT
Imports ToolsFun
Imports ToolsFun.WebDDListFun
Imports ToolsFun.MsDbFun
Imports System.Data.SqlClient
Imports DB.SystemData.DAT.SysDataDT

Public Class FrmPrintInspect
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Value of the "mod" key in the menu mode string. When it is "2", every team is listed instead
    ''' of only the default team.
    ''' </summary>
    Dim strModFlag As String
    ''' <summary>
    ''' Value of the "RptFlag" key. It decides whether the two "all" plan items are added and which
    ''' template BtnPrint_Click uses. It is read again on every request because page fields do not
    ''' survive a postback.
    ''' </summary>
    Dim strRptFlag As String
    Dim strRptKind As String
    Dim intDefYear As Integer
    Dim intDefMonth As Integer
    Dim strDefDepNo As String
    Dim strDefUserNo As String
    Dim strDefUserName As String
    Dim strDefDepName As String
    Dim strDefRankNo As String
    Dim strDefTeamNo As String
    Dim strDefTeamName As String
    Dim BindFlag As Boolean = False
    Dim strAddYear As String
    Dim strAddNo As String
    Dim strLoginDepName As String
    Dim strLoginUserName As String
    Dim strLoginDepNo As String
    Dim strLoginUserNo As String
    Public strShowPath As String
    ''' <summary>
    ''' strGroupValue is read from the "FieldStr" key only on postback. tmpGroupField is handed to
    ''' showExcel as its group field.
    ''' </summary>
    Dim strGroupValue, tmpGroupField As String
    Public ShowFlag(11) As String
    Dim strDataLevel As String
    ''' <summary>
    ''' tmpOulYear, tmpOulCode and tmpPlanCode are refilled from the drop-down selections on each
    ''' load, and again in BtnPrint_Click before they reach ShowRpt08.
    ''' </summary>
    Dim tmpOulYear As String            'Outlay Year
    Dim tmpOulCode As String            'Outlay Code
    Dim tmpPlanCode As String           'Plan Code
    Dim tmpBizCode As String            'Biz Code
    Dim strMyOulName As String
    Dim strMyPlanName As String
    Dim strMyPlanName1 As String
    Dim strMyPlanName2 As String
    Dim strMyPlanName3 As String
    Dim strMyBizName As String
    Dim strMyBgtDepName As String
    Dim strMyWorkDepName As String
    Dim strMyBgtSourceName As String
    Dim strMyAccKindName As String
    Dim strMyYear As String
    Dim strMyOulCode As String          'Outlay Code
    Dim strMyPlanCode As String         'Plan Code
    Dim strMyBizCode As String          'Biz Code
    Dim strMyBgtUnitNo As String
    Dim strMyWorkUnitNo As String
    Dim strMyAccKind As String
    Dim strMyBgtSource As String
    Dim strMyOulYear As String          'Outlay Year
    Dim strMyTeamNo As String
    Dim dblMyTotalPay As Double         'Total Pay
    Dim dblMyTotalKeep As Double        'Total Keep
    Dim dblMyTotalAll As Double         'Total Total
    Dim dblMyTotalReturn As Double      'Total Return
    Dim strPlanLevel, strOulLevel As String

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        CheckSession(Me, Session("Default_UserName"), 1)
        ' Session values are copied into fields on every request, since a page instance and its
        ' fields are created anew for each one.
        intDefYear = Session("Default_Year")
        intDefMonth = Session("Default_Month")
        strDefDepNo = Session("Default_UnitNo")
        strDefUserNo = Session("Default_UserNo")
        strDefUserName = Session("Default_UserName")
        strDefDepName = Session("Default_UnitName")
        strDefRankNo = Session("Default_RankNo")
        strDefTeamNo = Session("default_TeamNo")
        strDefTeamName = Session("default_TeamName")

        strLoginDepName = Session("Login_UnitName")
        strLoginUserName = Session("Login_UserName")
        strLoginDepNo = Session("Login_UnitNo")
        strLoginUserNo = Session("Login_UserNo")

        Dim MenuID, strOulCode, strBizCode As String

        '判斷所輸入的兩個參數,以及SESSION

        MenuID = Request.QueryString("MenuID")
        ' A missing MenuID, or a menu entry without a PK_MnuNo, shows the no-access message and
        ' ends the response, so nothing below runs.
        If MenuID <> Nothing Then
            Dim arrMenu As SortedList = GetMenuModeDT(MenuID)
            If (arrMenu("PK_MnuNo") & "") = "" Then
                WebMsgFun.Show("您沒有權限進入此單元。")
                Response.End()
            Else
                If Not IsPostBack Then
                    Dim i As Integer
                    ' mnuMode holds pairs joined by "&", each split on "=", with keys matched
                    ' case-insensitively through LCase. OulCode, BizCode, PlanKind and OulKind are
                    ' looked at only on first load, while the lists are filled. FieldStr is read
                    ' only on postback.
                    Dim strMode() As String = Split(arrMenu("mnuMode") & "", "&")
                    For i = 0 To UBound(strMode)
                        Select Case LCase(Split(strMode(i), "=")(0))
                            ' PlanKind and OulKind are recognised but set nothing.
                            Case LCase("PlanKind")
                            Case LCase("OulKind")
                            Case LCase("RptFlag")
                                strRptFlag = Split(strMode(i), "=")(1) & ""
                            Case LCase("RptKind")
                                strRptKind = Split(strMode(i), "=")(1) & ""
                            Case LCase("mod")
                                strModFlag = Split(strMode(i), "=")(1) & ""
                            Case LCase("OulCode")
                                strOulCode = Split(strMode(i), "=")(1) & ""
                            Case LCase("BizCode")
                                strBizCode = Split(strMode(i), "=")(1) & ""
                            Case LCase("DataLevel")
                                strDataLevel = Split(strMode(i), "=")(1) & ""
                        End Select
                    Next
                Else
                    Dim i As Integer
                    Dim strMode() As String = Split(arrMenu("mnuMode") & "", "&")
                    For i = 0 To UBound(strMode)
                        Select Case LCase(Split(strMode(i), "=")(0))
                            Case LCase("FieldStr")
                                strGroupValue = Split(strMode(i), "=")(1) & ""
                            Case LCase("RptFlag")
                                strRptFlag = Split(strMode(i), "=")(1) & ""
                            Case LCase("RptKind")
                                strRptKind = Split(strMode(i), "=")(1) & ""
                            Case LCase("mod")
                                strModFlag = Split(strMode(i), "=")(1) & ""
                            Case LCase("DataLevel")
                                strDataLevel = Split(strMode(i), "=")(1) & ""
                        End Select
                    Next
                End If
            End If
        Else
            WebMsgFun.Show("您沒有權限進入此單元。")
            Response.End()
        End If



        If Not Me.IsPostBack Then
            ' The default range is the whole current month within the default year, shifted by
            ' 1911 before it goes to the date functions. For April the end day comes from
            ' DaysInMonth as 30.
            TBBDate.Text = WDateToCDate((intDefYear + 1911) & "/" & Date.Today.Month & "/1")
            TBEDate.Text = WDateToCDate((intDefYear + 1911) & "/" & Date.Today.Month & "/" & Date.DaysInMonth(intDefYear + 1911, Date.Today.Month))
            Call LoadYearData()
            ' With mod=2, every team is listed behind a leading "......" item; otherwise only the
            ' default team is offered.
            If strModFlag = "2" Then
                SetItems(DDLTeamName, GetTeamDT, "......")
            Else
                SetItems(DDLTeamName, GetTeamDT(, strDefTeamNo))
            End If
            SetItems(DDLWorkDep, GetDepDT, "......", , , True)
            ' Plans must load before outlays, because LoadOulData reads DDLPlan's selected value
            ' for its year.
            Call LoadPlanData()
            Call LoadOulData(strOulCode)
        End If
        ' Runs on every request, so the fields reflect the selection posted back. IndexOf > 0
        ' requires at least one character before the colon.
        If DDLPlan.SelectedValue.IndexOf(":") > 0 Then
            ' Plan values have the form "year:code" from GetLastPlanCodeSQL. The two "all" items,
            ' "A" and "B", carry no code.
            tmpOulYear = DDLPlan.SelectedValue.Split(":"c)(0)
            tmpPlanCode = DDLPlan.SelectedValue.Split(":"c)(1)
        End If
        ' The outlay selection is parsed after the plan selection, so its year replaces the plan's
        ' year. A value without a colon is taken whole as the outlay code; for example, "3:X1"
        ' gives year "3" and code "X1".
        If DDLOul.SelectedValue <> "" Then
            If DDLOul.SelectedValue.IndexOf(":") > 0 Then
                tmpOulYear = DDLOul.SelectedValue.Split(":"c)(0)
                tmpOulCode = DDLOul.SelectedValue.Split(":"c)(1)
            Else
                tmpOulCode = DDLOul.SelectedValue
            End If
        End If
    End Sub

    ''' <summary>
    ''' Refills DDLPlan from GetDepPlanDT behind a "......" item, passing today's date and "&lt;=4".
    ''' GetPreviousPlan then appends earlier-year plans and the two "all" items.
    ''' </summary>
    Private Sub LoadPlanData()
        If strModFlag = "2" Then
            SetItems(DDLPlan, GetDepPlanDT(, , , , Date.Today.Date, "<=4", , , 2), "......", , , True)
        Else
            SetItems(DDLPlan, GetDepPlanDT(, , , , Date.Today.Date, "<=4", , , 2), "......", , , True)
        End If
        GetPreviousPlan()
    End Sub

    ''' <summary>
    ''' Fills DDLOul with values of the form "version:outlay code" and texts of the form "code
    ''' name". The year comes from the selected plan, or is 0 when the plan value has no colon. When
    ''' parOulCode is given, the item "year:parOulCode" is selected, with intDefYear used for a 0
    ''' year; for example, year 0, default year 7 and code "K1" look for "7:K1".
    ''' </summary>
    Private Sub LoadOulData(Optional ByVal parOulCode As String = Nothing)
        Dim intYear As Integer = 0
        If DDLPlan.SelectedValue.IndexOf(":") > 0 Then intYear = Val(DDLPlan.SelectedValue.Split(":")(0))
        SetItems(DDLOul, GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", intYear, , , , Date.Today.Date, "=1", ":", True), "......")
        If parOulCode <> Nothing Then DDLOul.SelectedIndex = FindIdx(DDLOul.Items, IIf(intYear = 0, intDefYear, intYear) & ":" & parOulCode)
    End Sub

    ''' <summary>
    ''' Appends earlier-year plans to DDLPlan using GetLastPlanCodeSQL with level 4 and GetFlag 2.
    ''' Column 0 of each row becomes the item value and column 1 its text.
    ''' </summary>
    Private Sub GetPreviousPlan()
        Dim strMySQL As String
        Dim i As Integer
        strMySQL = GetLastPlanCodeSQL(, , , , 4, , , , , , 2)
        Dim rsA As DataTable = GetDbTable(strMySQL)



        For i = 0 To rsA.Rows.Count - 1
            AddItem(DDLPlan.Items, rsA.Rows(i).Item(0), rsA.Rows(i).Item(1))
        Next

        ' Only report flags 1 and 2 get the two "all" items. They are inserted at positions 1 and
        ' 2, right after the first entry.
        If strRptFlag = "1" Or strRptFlag = "2" Then
            Dim Item As New ListItem
            Item.Value = "A"
            Item.Text = "全部(本年度)"
            DDLPlan.Items.Insert(1, Item)
            Item = New ListItem
            Item.Value = "B"
            Item.Text = "全部(以前年度)"
            DDLPlan.Items.Insert(2, Item)
        End If
    End Sub

    ''' <summary>
    ''' Returns SQL listing plan codes used by visas whose main-record year is later than their
    ''' outlay year. The default columns are Code, as version + JoinCodeFlag + plan code, and Name,
    ''' with the version in brackets. SelectField replaces these columns, or is appended to them
    ''' when it starts with a comma. GetFlag 1 keeps plans without a child, GetFlag 2 also accepts
    ''' rows where a child plan meets the conditions, and 0 skips the child join.
    ''' </summary>
    Public Shared Function GetLastPlanCodeSQL(Optional ByVal WorkYear As Integer = 0, _
                      Optional ByVal DepCode As String = Nothing, _
                      Optional ByVal TeamKind As String = Nothing, _
                      Optional ByVal OutlayCode As String = Nothing, _
                      Optional ByVal LevelStr As String = Nothing, _
                      Optional ByVal DateStr As String = Nothing, _
                      Optional ByVal oulYear As Integer = 0, _
                      Optional ByVal Code As String = Nothing, _
                      Optional ByVal SelectField As String = Nothing, _
                      Optional ByVal Filter As String = Nothing, _
                      Optional ByVal GetFlag As Integer = 1, _
                      Optional ByVal FullNameFlag As Boolean = False, _
                      Optional ByVal JoinCodeFlag As String = ":") As String
        Dim strSQL As String
        If SelectField <> Nothing AndAlso Not SelectField.StartsWith(",") Then
            strSQL = "SELECT " & SelectField
        Else
            If JoinCodeFlag <> "" Then
                strSQL = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & JoinCodeFlag & "'+"
            Else
                strSQL = "SELECT DISTINCT "
            End If
            If FullNameFlag Then
                strSQL &= "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+ Convert(varchar(3) ,A.codCodeVer)+'年度)'+CASE WHEN C.plnPlanCode IS NULL THEN A.plnPlanName WHEN C.plnPlanCode IS NOT NULL THEN C.plnPlanName + '－' + A.plnPlanName END As Name "
            Else
                strSQL &= "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+Convert(varchar(3) ,A.codCodeVer)+'年度)'+A.plnPlanName as Name"
            End If
            If SelectField <> Nothing Then strSQL &= SelectField
        End If
        ' A visa with outlay year 0 joins every plan version, and a blank visa plan code joins
        ' every plan code. Otherwise plan A matches when the visa's plan code starts with A's
        ' code, so one visa matches A and each of its ancestors.
        strSQL &= " FROM actVisa W JOIN actMain M ON M.acmYear=W.acmYear and M.acmNo=W.acmNo And W.acmYear>W.acvOutlayYear JOIN codPlanCode A ON (W.acvOutlayYear=0 or W.acvOutlayYear=A.codCodeVer) AND (W.acvPlanCode='' or  W.acvPlanCode Like A.plnPlanCode+'%')"
        If GetFlag > 0 Then
            ' B is any longer code under A in the same version, that is, a descendant. A numeric
            ' LevelStr becomes a minimum level, and any other text is appended as written; for
            ' example, "<=4" gives "A.plnLevel <=4". This clause sits in the B join and again in
            ' the WHERE.
            strSQL &= " LEFT OUTER JOIN codPlanCode B ON A.codCodeVer=B.codCodeVer AND B.plnPlanCode LIKE A.plnPlanCode + '_%'"
            If LevelStr <> Nothing Then
                If StrFun.atoi(LevelStr) <> 0 Then
                    strSQL = strSQL & " AND A.plnLevel >=" & StrFun.atoi(LevelStr) & " "
                Else
                    strSQL = strSQL & " AND A.plnLevel " & LevelStr & " "
                End If
            End If
        End If
        ' C is A's direct parent: a shorter prefix exactly one level above.
        If FullNameFlag Then strSQL &= " LEFT OUTER JOIN codPlanCode C ON A.codCodeVer=C.codCodeVer AND A.plnPlanCode LIKE C.plnPlanCode + '_%' AND A.plnLevel = C.plnLevel + 1"
        Dim strWhere As String = ""
        If JoinCodeFlag <> "" Then
            Dim intYear As Integer = 0
            If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                intYear = StrFun.atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                intYear = StrFun.atoi(OutlayCode)
            End If
            If intYear <> 0 Then oulYear = intYear
        End If
        ' A WorkYear of 0 is derived from DateStr by WebDateFun.GetWorkCYear.
        If WorkYear = 0 Then WorkYear = WebDateFun.GetWorkCYear(DateStr, 0)
        strWhere = " W.acmYear=" & WorkYear
        ' DateStr may be one date or "begin,end". The begin is read with day 1 and the end with
        ' day 31. A plan passes when it was created by the end date and is either not stopped or
        ' stopped after the begin date.
        If DateStr <> Nothing Then
            Dim strBDate, strEDate As String
            If DateStr.IndexOf(",") >= 0 Then
                Dim arrDate As String() = DateStr.Split(","c)
                strBDate = WebDateFun.StrToDate(arrDate(0), 1)
                strEDate = WebDateFun.StrToDate(arrDate(1), 31)
            Else
                strBDate = WebDateFun.StrToDate(DateStr, 1)
                strEDate = WebDateFun.StrToDate(DateStr, 31)
            End If
            strWhere = strWhere & "  AND (ISNULL( A.plnCreateDate,'')<='" & strEDate & "' AND ( ISNULL(A.plnStopFlag,'')<>'Y' OR A.plnStopDate>'" & strBDate & "')) "
        End If
        ' A Code holding the join flag has its year part dropped, and only the plan part is
        ' matched with LIKE. Single quotes are doubled in each quoted value.
        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                strWhere = strWhere & " AND A.plnPlanCode Like '" & Code.Split(CChar(JoinCodeFlag))(1).Replace("'", "''") & "' "
            Else
                strWhere = strWhere & " AND A.plnPlanCode Like '" & Code.Replace("'", "''") & "' "
            End If
        End If
        If LevelStr <> Nothing Then
            If StrFun.atoi(LevelStr) <> 0 Then
                strWhere = strWhere & " AND A.plnLevel >=" & StrFun.atoi(LevelStr) & " "
            Else
                strWhere = strWhere & " AND A.plnLevel " & LevelStr & " "
            End If
        End If
        ' The department is compared with the budget unit, or with the work unit when the budget
        ' unit is null or blank.
        If DepCode <> Nothing Then strWhere = strWhere & " AND (IsNull(NullIF(M.acmBgtUnitNo,''),acmWorkUnitNo)='" & DepCode.Replace("'", "''") & "')"
        If OutlayCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                strWhere = strWhere & " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode.Split(CChar(JoinCodeFlag))(1).Replace("'", "''") & "')"
            Else
                strWhere = strWhere & " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & OutlayCode.Replace("'", "''") & "')"
            End If
        End If
        ' Filter is inserted as written, joined with AND.
        If Filter <> Nothing Then strWhere = strWhere & " AND " & Filter
        If strWhere <> Nothing Then
            strSQL = strSQL & " WHERE (" & strWhere & ")"
        Else
            strSQL &= " WHERE 1=1 "
        End If
        ' GetFlag 2 ORs in a copy of the conditions with " A." replaced by " B.", so a plan is
        ' also listed when one of its descendants meets them. GetFlag 1 keeps leaf plans, or with
        ' FullNameFlag also plans that have a parent.
        If GetFlag = 2 Then
            strSQL = strSQL & " OR (" & strWhere.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then
            If FullNameFlag Then
                strSQL &= " AND (C.plnPlanCode IS NOT NULL OR B.plnPlanCode IS NULL)"
            Else
                strSQL &= " AND B.plnPlanCode IS NULL"
            End If
        End If
        Return strSQL
    End Function

    ''' <summary>
    ''' Writes parObjDT into a template and outputs it. The output folder is the ReportPath app
    ''' setting mapped on the server, or TempReport under this page's folder; it is created if
    ''' missing and given a trailing backslash. A download uses Templates\Excel\ with Excel output;
    ''' otherwise the file comes from Templates\Html\ with "Html" prefixed to the name, and the
    ''' output is HTML.
    ''' </summary>
    Private Sub showExcel(ByVal parObjDT As DataTable, _
                      ByVal parRptName As String, _
                      Optional ByVal parGroupField As String = Nothing, _
                      Optional ByVal parDownLoadFlag As Boolean = True, Optional ByVal parSortField As String = Nothing)
        Dim objRpt As New ExcelHelper.ExcelRpt
        Dim ReportPath As String
        ReportPath = ConfigurationSettings.AppSettings("ReportPath")
        If (ReportPath & "") = "" Then
            ReportPath = Server.MapPath("./") & "TempReport\"
        Else
            ReportPath = Server.MapPath(ReportPath)
        End If
        If Not System.IO.Directory.Exists(ReportPath) Then System.IO.Directory.CreateDirectory(ReportPath)
        If Right(Trim(ReportPath), 1) <> "\" Then ReportPath = Trim(ReportPath) & "\"
        With objRpt
            If parDownLoadFlag Then
                .OpenExcel(Server.MapPath("./") & "Templates\Excel\" & parRptName)
                .OutputFilePath = ReportPath
                If parGroupField <> Nothing Then
                    .DataGroupField = parGroupField
                End If
                .DataTableToExcel(parObjDT, 1, parSortField)
                .IsDownloadFile = parDownLoadFlag
                .OutputExcelFile()
            Else
                .OpenExcel(Server.MapPath("./") & "Templates\Html\Html" & parRptName)
                .OutputFilePath = ReportPath
                If parGroupField <> Nothing Then
                    .DataGroupField = parGroupField
                End If
                .DataTableToExcel(parObjDT, 1, parSortField)
                .IsDownloadFile = parDownLoadFlag
                .OutputExcelFile("HTML")
            End If
        End With

        objRpt = Nothing

    End Sub

    ''' <summary>
    ''' Writes a script into the response that opens OpenReport.aspx, with parPath as _src, in a
    ''' resizable window named parFrameName.
    ''' </summary>
    Public Function OpenRptInWindows(ByVal parPath As String, Optional ByVal parFrameName As String = Nothing)
        Dim strScript As String
        strScript = "<script>window.open('OpenReport.aspx?_src=" & parPath & "', '" & parFrameName & _
                    "','resizable=yes, scrollbars=yes, menubar=yes, toolbar=no, status=no, location=no');</script>"
        Response.Write(strScript)
    End Function

    ''' <summary>
    ''' Returns "OK" or an error message for the user. With the begin box hidden, the begin date
    ''' becomes 1 January of the end date's year; for example, end "2020/03/15" gives "2020/01/01".
    ''' Otherwise the begin text is read with day 1 and the end with day 31, and the range must not
    ''' run backwards.
    ''' </summary>
    Private Function CheckAllInputData() As String
        Dim BDate, EDate As Date
        If TBBDate.Visible = False Then
            Dim arrTime As String() = Server.HtmlEncode(TBEDate.Text).Split("/")
            TBBDate.Text = arrTime(0) & "/01/01"
        Else
            BDate = WebDateFun.StrToDate(TBBDate.Text, 1) ''YYYY/mm/dd
            EDate = WebDateFun.StrToDate(TBEDate.Text, 31) ''YYYY/mm/dd
            If EDate < BDate Then
                Return "起始日期不得大於結束日期。"
            End If
            BDate = Nothing
            EDate = Nothing
        End If
        Return "OK"
    End Function

    ''' <summary>
    ''' Validates the dates, turns the plan and outlay selections into year and code fields, then
    ''' builds the report chosen by strRptFlag and outputs it through an Excel template.
    ''' </summary>
    Private Sub BtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnPrint.Click

        Dim AuditFlag As Integer = -1
        Dim WhereStr, ErrStr As String
        Dim objDT As DataTable
        Dim strSortKey As String
        ErrStr = CheckAllInputData()

        If ErrStr <> "OK" Then
            WebMsgFun.Show(ErrStr)
            Exit Sub
        Else
            ' "A" and "B" are the two extra items added by GetPreviousPlan. They filter on the main
            ' record's budget kind, with a null kind counted as '0', so "A" selects kind 0 and "B"
            ' selects kind 1. Neither applies a plan or outlay code.
            If DDLPlan.SelectedValue = "A" Then
                WhereStr = " IsNull(M.acmBgtKind ,'0') ='0' "
                AuditFlag = 0
            ElseIf DDLPlan.SelectedValue = "B" Then
                WhereStr = " IsNull(M.acmBgtKind ,'0') ='1' "
                AuditFlag = 1
            Else
                ' Here the outlay is parsed before the plan, so the plan's year wins, which is the
                ' reverse of the order in Page_Load.
                If DDLOul.SelectedValue <> "" Then
                    If DDLOul.SelectedValue.IndexOf(":") > 0 Then
                        tmpOulYear = DDLOul.SelectedValue.Split(":"c)(0)
                        tmpOulCode = DDLOul.SelectedValue.Split(":"c)(1)
                    Else
                        tmpOulCode = DDLOul.SelectedValue
                    End If
                End If
                If DDLPlan.SelectedValue <> "" Then
                    tmpOulYear = DDLPlan.SelectedValue.Split(":"c)(0)
                    tmpPlanCode = DDLPlan.SelectedValue.Split(":"c)(1)
                End If
            End If
            ' Report 8 comes from InspectClass.ShowRpt08 as a SortedList holding the tables
            ' "objDT" and "objDT1", built from the date range, work department and parsed year and
            ' codes. Its templates and default output folder live under ../Reports instead of this
            ' page's folder.
            If strRptFlag = "8" Then
                Dim objSL As SortedList
                objSL = InspectClass.ShowRpt08(intDefYear, Nothing, TBBDate.Text, TBEDate.Text, DDLWorkDep.SelectedValue, tmpOulYear, tmpOulCode, tmpPlanCode, Nothing)
                Dim objRpt As New ExcelHelper.ExcelRpt
                With objRpt
                    If CBDownLoad.Checked = True Then
                        .OpenExcel(Server.MapPath("../") & "Reports\Templates\Excel\Report08.xls")
                    Else
                        .OpenExcel(Server.MapPath("../") & "Reports\Templates\Excel\HTMLReport08.xls")
                    End If
                    Dim ReportPath As String
                    ReportPath = ConfigurationSettings.AppSettings("ReportPath")
                    If (ReportPath & "") = "" Then
                        ReportPath = Server.MapPath("../") & "Reports\TempReport\"
                    Else
                        ReportPath = Server.MapPath(ReportPath)
                    End If
                    If Not System.IO.Directory.Exists(ReportPath) Then System.IO.Directory.CreateDirectory(ReportPath)
                    If Right(Trim(ReportPath), 1) <> "\" Then ReportPath = Trim(ReportPath) & "\"
                    .OutputFilePath = ReportPath
                    Dim objDTI As DataTable = objSL("objDT1")
                    ' An empty second table gets one blank row, so there is always a row to write.
                    If objDTI.Rows.Count = 0 Then
                        Dim objDR As DataRow = objDTI.NewRow
                        objDTI.Rows.Add(objDR)
                    End If
                    ' The main data goes to sheet 1 and the second table to sheet 2, which is then
                    ' deleted before output.
                    .DataTableToExcel(objSL("objDT"), 1, )
                    .DataTableToExcel(objDTI, 2, )
                    .DeleteWorkSheet(2)
                    .IsDownloadFile = CBDownLoad.Checked
                    If CBDownLoad.Checked = True Then
                        .OutputExcelFile()
                    Else
                        .OutputExcelFile("HTML")
                    End If
                End With

                objRpt = Nothing
                Exit Sub
            Else
                If objDT.Rows.Count = 0 Then
                    Dim objDR As DataRow = objDT.NewRow
                    objDT.Rows.Add(objDR)
                End If
                ' Flags 201 to 219 use Report02.xls and 101 to 109 use Report01.xls. Any other
                ' flag uses its own two-digit name; for example, "5" gives Report05.xls. The
                ' string flag is compared as a number.
                If CBDownLoad.Checked = True Then
                    If strRptFlag > 200 And strRptFlag < 220 Then
                        showExcel(objDT, "Report02.xls", tmpGroupField, True, strSortKey) '型態表
                    ElseIf strRptFlag > 100 And strRptFlag < 110 Then
                        showExcel(objDT, "Report01.xls", tmpGroupField, True, strSortKey) '月報表
                    Else
                        showExcel(objDT, "Report" & Format(Val(strRptFlag), "0#") & ".xls", tmpGroupField, True, strSortKey) '季報表
                    End If
                Else
                    If strRptFlag > 200 And strRptFlag < 220 Then
                        showExcel(objDT, "Report02.xls", tmpGroupField, False, strSortKey) '型態表
                    ElseIf strRptFlag > 100 And strRptFlag < 110 Then
                        showExcel(objDT, "Report01.xls", tmpGroupField, False, strSortKey) '月報表
                    Else
                        showExcel(objDT, "Report" & Format(Val(strRptFlag), "0#") & ".xls", tmpGroupField, False, strSortKey) '季報表
                    End If
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' The year list always holds the single item intDefYear.
    ''' </summary>
    Private Sub LoadYearData()
        Dim Item As ListItem
        Item = New ListItem
        Item.Value = intDefYear
        Item.Text = intDefYear
        DDLAcmYear.Items.Clear()
        DDLAcmYear.Items.Add(Item)
    End Sub

    ''' <summary>
    ''' Reloads plans before outlays, so the outlay year follows the new plan selection.
    ''' </summary>
    Private Sub DDLBgtDep_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Call LoadPlanData()
        Call LoadOulData()
    End Sub
End Class
