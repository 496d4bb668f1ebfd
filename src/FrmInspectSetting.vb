' Runs an ASP.NET page for marking account records as inspected and for exporting a grouped Excel
' report of them. Page_Load checks the session and menu rights. It reads FunFlag from the menu
' mode to choose between a list mode and a print mode, and on first load it fills the date range
' and the department, plan and outlay drop-downs. In list mode, LoadDataSet builds a base query
' through InspectClass from the filter controls, joins it to account, payment and code tables, and
' binds the result to DataGrid1. The grid's checkboxes keep their stored state in ToolTip, so
' BtnSave_Click writes only the rows that changed, all in one transaction. In print mode,
' GetInspectRptDT calls GetReport08DT on one shared connection and hands the resulting tables to
' ExcelHelper; GetLastOulCodeSQL and GetLastPlanCodeSQL build code-list queries for earlier-year
' outlays and plans.
Imports System.Web.UI.WebControls
Imports DB.BasicData.DAT.BasicDataDT
Imports DB.LSBAct.DAT.BaseCodeDT
Imports DB.LSBAct.DAT.BizDataDT
Imports DB.LSBAct.DAT.BasicData
Imports DB.SystemData.DAT.SysDataDT
Imports ToolsFun.RocDataFun
Imports ToolsFun.WebMsgFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.WebDDListFun
Imports DB.Base.BIZ.BaseBiz
Imports ToolsFun.StrFun
Imports ToolsFun.MsDbFun

''' <summary>
''' Each request creates a new instance, so intDefYear and strFunFlag are set again in Page_Load
''' before any event handler reads them.
''' </summary>
Public Class FrmInspectSetting
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Working year from the session in the Minguo count: the code compares it with the Gregorian
    ''' year minus 1911, and adds 1911 to get a Gregorian year.
    ''' </summary>
    Private intDefYear As Integer
    ''' <summary>
    ''' Mode taken from the menu's FunFlag. "1", which is also the default when the flag is absent,
    ''' is list mode; any other value is print mode.
    ''' </summary>
    Private strFunFlag As String
    ''' <summary>
    ''' Inline style strings for two page sections. Page_Load sets only indexes 0 and 1, swapping
    ''' which one is hidden according to the mode.
    ''' </summary>
    Public strShowFlag(3) As String

#Region " Web 表單設計器產生的程式碼 "

    '  注意:  下列預留位置宣告為 Web 表單設計器所需要的項目。
    '  請不要刪除或移動它。
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    ''' <summary>
    ''' Start and end of the date range as text, initialised in Page_Load as year/month/day in the
    ''' working-year count; the queries receive them through StrToDate.
    ''' </summary>
    Protected WithEvents TBBDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBEDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Budget and work department filters. An empty selected value means no filter in both the grid
    ''' query and the report query.
    ''' </summary>
    Protected WithEvents DDLBgtDepName As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLWorkDepName As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Plan values may carry a "version:code" prefix; the queries use only the part after the
    ''' colon.
    ''' </summary>
    Protected WithEvents DDLPlanName As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Outlay filter with "version:code" values from LoadOulData plus the extra "zz" item. The
    ''' print path uses the code part to decide which report tables to build.
    ''' </summary>
    Protected WithEvents DDLOul As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Exact-amount filter. Commas are stripped before Val is applied, so "1,200" filters on 1200,
    ''' and zero or non-numeric text turns the filter off.
    ''' </summary>
    Protected WithEvents TBMoney As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBPayName As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBAcmWordNum As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBMemo As System.Web.UI.WebControls.TextBox
    Protected WithEvents DDLPayNameFlag As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLInspectStatus As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' "1" sums visa amounts into the report's Budget and HelpMoney; any other value sums only rows
    ''' that carry a payment number.
    ''' </summary>
    Protected WithEvents DDLMoneyKind As System.Web.UI.WebControls.DropDownList
    Protected WithEvents BtnList As System.Web.UI.WebControls.Button
    Protected WithEvents BtnPrint As System.Web.UI.WebControls.Button
    Protected WithEvents BtnSave As System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Result grid. The CBdgSelect checkbox in each row mirrors the stored inspect flag read from
    ''' cell 16.
    ''' </summary>
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents UCEDate As ComponentArt.Web.UI.Calendar
    Protected WithEvents UCBDate As ComponentArt.Web.UI.Calendar
    Protected WithEvents GridView1 As System.Web.UI.WebControls.GridView

#End Region

    ''' <summary>
    ''' Runs on every request, postbacks included, so the rights check and the mode switch apply
    ''' each time. Only the default dates and the drop-down contents are limited to the first load,
    ''' which leaves user choices in view state.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' CheckSession receives the logged-in user name before anything else is read from the
        ' session.
        CheckSession(Me, Session("Default_UserName"), 1)
        intDefYear = Session("Default_Year")

        Dim strMenuID As String = Request.QueryString("MenuID")
        ' VB string comparison treats Nothing as an empty string, so a missing MenuID and an empty
        ' one both fall to the refusal branch.
        If strMenuID <> Nothing Then
            Dim objList As SortedList = GetMenuModeDT(strMenuID)

            ' Appending an empty string turns a missing or null menu number into empty text, which
            ' is read as no access; Response.End stops the page after the message.
            If objList("PK_MnuNo") & "" = "" Then
                Show("您沒有權限進入此單元。")
                Response.End()
            Else
                Dim arr(), arrfg As String
                Dim i, j As Integer

                ' mnuMode holds key=value pairs joined by "&". The key is matched
                ' case-insensitively and only FunFlag is read: "FunFlag=2&x=1" gives "2". It is
                ' read on every request, postbacks included, since the page object is new each time.
                arr = Split(objList("mnuMode") & "", "&")

                j = UBound(arr)

                For i = 0 To j
                    arrfg = Split(arr(i), "=")(0)
                    arrfg = LCase(arrfg)
                    If arrfg = LCase("FunFlag") Then
                        ' When the mode holds several FunFlag pairs, the last one read wins.
                        strFunFlag = Split(arr(i), "=")(1) & ""
                    End If
                Next i

            End If
        Else
            Show("您沒有權限進入此單元。")
            Response.End()
        End If


        ' With no FunFlag, or no mode text at all, the page falls back to list mode.
        If strFunFlag = "" Then
            strFunFlag = "1"
        End If

        ' List mode shows the list button and hides the print button; print mode does the reverse,
        ' and strShowFlag swaps the two sections to match.
        If strFunFlag = "1" Then
            strShowFlag(0) = "display:none"
            strShowFlag(1) = "display:black"

            BtnPrint.Visible = False
            BtnList.Visible = True
        Else
            strShowFlag(0) = "display:black"
            strShowFlag(1) = "display:none"

            BtnPrint.Visible = True
            BtnList.Visible = False
        End If


        If Page.IsPostBack = False Then
            ' The range starts on the first day of the working year.
            TBBDate.Text = CStr(intDefYear) & "/01/01"
            ' For a past working year the range ends on that year's last day. For the current or a
            ' later year it ends on the last day of the current month, built in Gregorian form and
            ' then passed through WDateToCDate; a 30-day month ends on day 30.
            If intDefYear < Date.Today.Year - 1911 Then
                TBEDate.Text = CStr(intDefYear) & "/12/31"
            Else
                TBEDate.Text = WDateToCDate(CStr(Date.Today.Year) & "/" & CStr(Date.Today.Month) & "/" & CStr(Date.DaysInMonth(Date.Today.Year, Date.Today.Month)))
            End If

            ' Both department lists are filled from the same GetDepDT table, each with "......" as
            ' its first entry.
            SetItems(DDLBgtDepName, GetDepDT(), "......", , , True)
            SetItems(DDLWorkDepName, GetDepDT(), "......", , , True)

            ' Plans and outlays are loaded only once; later requests keep their items and
            ' selection from view state.
            LoadPlanData()

            LoadOulData()
        End If
    End Sub

    ''' <summary>
    ''' Adding 1911 to the working year gives a Gregorian year. Combined with today's month and day,
    ''' this forms the date that is passed to GetDepPlanDT together with the working year and the
    ''' ":" separator.
    ''' </summary>
    Private Sub LoadPlanData()
        Dim strStartDate As String

        strStartDate = CStr(intDefYear + 1911) & "/" & CStr(Date.Today.Month) & "/" & CStr(Date.Today.Day)
        SetItems(DDLPlanName, GetDepPlanDT(, intDefYear, , , strStartDate, 1, ":", False, 2), "......", , , True)

    End Sub

    ''' <summary>
    ''' Resets the grid to its first page and clears the selection before rebinding, because a new
    ''' filter can return fewer pages than the page currently shown.
    ''' </summary>
    Protected Sub BtnList_Click(sender As Object, e As EventArgs) Handles BtnList.Click

        DataGrid1.CurrentPageIndex = 0
        DataGrid1.SelectedIndex = -1

        DataGrid1.DataSource = LoadDataSet()
        DataGrid1.DataBind()
    End Sub

    ''' <summary>
    ''' Fills the outlay list for the selected plan. A plan value such as "5:0101" gives year 5 and
    ''' plan 0101; any other shape, or no plan at all, leaves year 0 and no plan code. The fixed
    ''' filter keeps only outlay codes that start with 0251 or 04.
    ''' </summary>
    Private Sub LoadOulDataV1(Optional ByVal parOulCode As String = Nothing)
        Dim intYear As Integer = 0
        Dim strPlanCode As String = ""
        Dim strOulCodeFilter As String = " And (A.oulOutlayCode Like '0251%' Or A.oulOutlayCode Like '04%' ) "
        Dim arrPlanCode As String()

        If DDLPlanName.SelectedValue <> "" Then
            arrPlanCode = DDLPlanName.SelectedValue.Split(":")
            If UBound(arrPlanCode) = 1 Then
                intYear = Val(arrPlanCode(0))
                strPlanCode = arrPlanCode(1)
            Else
                intYear = 0
                strPlanCode = ""
            End If
        End If

        ' Items get "version:code" values and "code name" text, limited to codes valid as of
        ' today.
        SetItems(DDLOul, GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", intYear, , strPlanCode, , Date.Today.Date, , ":", True, , strOulCodeFilter), "......", , , False)

        ' A previous outlay is restored by finding its "year:code" item, using the working year
        ' when the plan supplied none.
        If parOulCode <> Nothing Then
            DDLOul.SelectedIndex = FindIdx(DDLOul.Items, IIf(intYear = 0, CStr(intDefYear) & ":" & parOulCode, intYear & ":" & parOulCode))
        End If

    End Sub

    ''' <summary>
    ''' Lists level-1 outlays 02, 03 and 04 across all versions, with year argument 0 and
    ''' "version:code" values. It then appends a "zz" item that stands for 02 and 03 together;
    ''' GetInspectRptDT handles "zz" the same way it handles 02 and 03.
    ''' </summary>
    Private Sub LoadOulData(Optional ByVal parOulCode As String = Nothing)

        Dim objItem As ListItem

        SetItems(DDLOul, GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", 0, , , , , , ":", True, , " And A.oulLevel=1 And A.oulOutlayCode In ('02','03','04')"), "......", , , False)

        objItem = New ListItem
        objItem.Text = "其他(02業務費、03設備費及投資)"
        objItem.Value = "zz"
        DDLOul.Items.Add(objItem)
    End Sub

    ''' <summary>
    ''' Appends to the outlay list the outlay codes used by visas of earlier outlay years, labelled
    ''' "(以前年度)". A "......" first item is added only when the list is empty, so an existing list
    ''' keeps its own first entry.
    ''' </summary>
    Private Sub LoadPreviousOul()
        Dim strOulName As String
        Dim strSQL As String
        Dim objDT As DataTable
        Dim i As Integer

        strOulName = " A.oulOutlayCode as Code,A.oulOutlayCode +' '+'(以前年度)'+  A.oulOutlayName  As Name "
        ' LevelStr " = 1" carries its own operator. GetFlag 2 also applies the same conditions to
        ' child codes.
        strSQL = GetLastOulCodeSQL(, , , , " = 1", , , , strOulName, , 2)
        objDT = GetDbTable(strSQL)

        If DDLOul.Items.Count = 0 Then
            AddItem(DDLOul.Items, "", "......")
        End If

        For i = 0 To objDT.Rows.Count - 1
            AddItem(DDLOul.Items, objDT.Rows(i).Item(0), objDT.Rows(i).Item(1))
        Next
    End Sub

    ''' <summary>
    ''' Returns the SQL text without running it. The query selects visa rows of one work year whose
    ''' outlay year is earlier than the record year, joined to outlay codes that match the visa's
    ''' outlay code by prefix. An empty visa code, or outlay year 0, matches every code or version.
    ''' GetFlag 0 adds no child join; 1 keeps only codes without children (or, with FullNameFlag,
    ''' those whose parent is found); 2 ORs in the same conditions applied to the child alias B.
    ''' </summary>
    Public Shared Function GetLastOulCodeSQL(Optional ByVal WorkYear As Integer = 0, _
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

        ' A SelectField that does not start with a comma replaces the whole column list. One that
        ' starts with a comma is appended after the default Code and Name columns.
        If SelectField <> Nothing AndAlso Not SelectField.StartsWith(",") Then
            strSQL = "SELECT " & SelectField
        Else
            ' With a separator, the Code column is prefixed with the code version, so version 5
            ' and code 04 give "5:04". Quotes in the separator are doubled because it sits inside
            ' a SQL literal.
            If JoinCodeFlag <> "" Then
                strSQL = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & Replace(JoinCodeFlag, "'", "''") & "'+"
            Else
                strSQL = "SELECT DISTINCT "
            End If
            ' FullNameFlag puts the parent code's name in front of the name when the C join finds
            ' a parent one level up.
            If FullNameFlag Then
                strSQL &= "A.oulOutlayCode as Code,A.oulOutlayCode +' '+'('+ Convert(varchar(3) ,A.codCodeVer)+'年度)'+CASE WHEN C.oulOutlayCode IS NULL THEN A.oulOutlayName WHEN C.oulOutlayCode IS NOT NULL THEN C.oulOutlayName + '－' + A.oulOutlayName END As Name "
            Else
                strSQL &= "A.oulOutlayCode as Code,A.oulOutlayCode +' '+'('+Convert(varchar(3) ,A.codCodeVer)+'年度)'+A.oulOutlayName as Name"
            End If
            If SelectField <> Nothing Then
                strSQL &= SelectField
            End If
        End If

        ' The W.acmYear>W.acvOutlayYear condition limits the rows to visas charged against an
        ' earlier year's outlay code.
        strSQL &= " FROM actVisa W JOIN actMain M ON M.acmYear=W.acmYear and M.acmNo=W.acmNo And W.acmYear>W.acvOutlayYear JOIN codOutlayCode A ON (W.acvOutlayYear=0 or W.acvOutlayYear=A.codCodeVer) AND (W.acvOutlayCode='' or  W.acvOutlayCode Like A.oulOutlayCode+'%')"

        ' Alias B is any longer code that starts with A's code. GetFlag 1 tests for its absence,
        ' and GetFlag 2 substitutes it for A.
        If GetFlag > 0 Then
            strSQL &= " LEFT OUTER JOIN codOutlayCode B ON A.codCodeVer=B.codCodeVer AND B.oulOutlayCode LIKE A.oulOutlayCode + '_%'"
            ' A numeric LevelStr becomes a ">=" bound. Any other text is appended as it stands and
            ' must carry its own operator, as " = 1" does.
            If LevelStr <> Nothing Then
                If atoi(LevelStr) <> 0 Then
                    strSQL = strSQL & " AND A.oulLevel >=" & atoi(LevelStr) & " "
                Else
                    strSQL = strSQL & " AND A.oulLevel " & LevelStr & " "
                End If
            End If
        End If

        If FullNameFlag Then
            strSQL &= " LEFT OUTER JOIN codOutlayCode C ON A.codCodeVer=C.codCodeVer AND A.oulOutlayCode LIKE C.oulOutlayCode + '_%' AND A.oulLevel = C.oulLevel + 1"
        End If

        Dim strWhere As String = ""

        ' A "year:code" value in Code or OutlayCode supplies its year part through atoi, which
        ' then replaces oulYear.
        If JoinCodeFlag <> "" Then
            Dim intYear As Integer = 0
            If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                intYear = atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                intYear = atoi(OutlayCode)
            End If
            If intYear <> 0 Then
                oulYear = intYear
            End If
        End If

        ' Without a work year, GetWorkCYear derives one from DateStr.
        If WorkYear = 0 Then
            WorkYear = GetWorkCYear(DateStr, 0)
        End If
        strWhere = " W.acmYear=" & WorkYear

        ' DateStr may be "start,end" or a single date used for both ends; StrToDate is called with
        ' 1 for the start and 31 for the end. A code qualifies if it was created by the end date
        ' and is either not stopped or stopped after the start date.
        If DateStr <> Nothing Then
            Dim strSDate, strEDate As String
            If DateStr.IndexOf(",") >= 0 Then
                Dim arrDate As String() = DateStr.Split(",")
                strSDate = StrToDate(arrDate(0), 1)
                strEDate = StrToDate(arrDate(1), 31)
            Else
                strSDate = StrToDate(DateStr, 1)
                strEDate = StrToDate(DateStr, 31)
            End If
            strWhere = strWhere & "  AND (ISNULL( A.oulCreateDate,'')<='" & strEDate & "' AND ( ISNULL(A.oulStopFlag,'')<>'Y' OR A.oulStopDate>'" & strSDate & "')) "
        End If

        ' Code is matched with LIKE, so callers can pass wildcards. When a separator is present,
        ' only the part after it is used, and quotes are doubled.
        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                strWhere = strWhere & " AND A.oulOutlayCode Like '" & Replace(Code.Split(CChar(JoinCodeFlag))(1), "'", "''") & "' "
            Else
                strWhere = strWhere & " AND A.oulOutlayCode Like '" & Replace(Code, "'", "''") & "' "
            End If
        End If

        If LevelStr <> Nothing Then
            If atoi(LevelStr) <> 0 Then
                strWhere = strWhere & " AND A.oulLevel >=" & atoi(LevelStr) & " "
            Else
                strWhere = strWhere & " AND A.oulLevel " & LevelStr & " "
            End If
        End If

        ' The department is compared with the budget unit, or with the work unit when the budget
        ' unit is empty or null.
        If DepCode <> Nothing Then
            strWhere = strWhere & " AND (IsNull(NullIF(M.acmBgtUnitNo,''),acmWorkUnitNo)='" & Replace(DepCode, "'", "''") & "')"
        End If

        ' Visas with an empty outlay code pass any outlay filter.
        If OutlayCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                strWhere = strWhere & " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & Replace(OutlayCode.Split(CChar(JoinCodeFlag))(1), "'", "''") & "')"
            Else
                strWhere = strWhere & " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & Replace(OutlayCode, "'", "''") & "')"
            End If
        End If

        ' Filter is appended as raw SQL after AND, so it must be a complete condition.
        If Filter <> Nothing Then
            strWhere = strWhere & " AND " & Filter
        End If

        If strWhere <> Nothing Then
            strSQL = strSQL & " WHERE (" & strWhere & ")"
        Else
            strSQL &= " WHERE 1=1 "
        End If

        ' GetFlag 2 ORs the whole WHERE with a copy in which each " A." becomes " B.", so a row
        ' also qualifies when a descendant code meets the conditions. The swap only catches A
        ' references that are preceded by a space.
        If GetFlag = 2 Then
            strSQL = strSQL & " OR (" & strWhere.Replace(" A.", " B.") & ")"
        ElseIf GetFlag = 1 Then
            If FullNameFlag Then
                strSQL &= " AND (C.oulOutlayCode IS NOT NULL OR B.oulOutlayCode IS NULL)"
            Else
                strSQL &= " AND B.oulOutlayCode IS NULL"
            End If
        End If

        ' Ordering by the first column sorts by the version-prefixed Code.
        strSQL &= " Order By 1 "

        Return strSQL
    End Function


    ''' <summary>
    ''' Appends level-4 plan codes used by visas of earlier outlay years. It then inserts "A" (all,
    ''' this year) and "B" (all, earlier years) at positions 1 and 2, so the list must already hold
    ''' an item at index 0.
    ''' </summary>
    Private Sub GetPreviousPlan()
        Dim objDT As DataTable
        Dim i As Integer
        Dim objItem As ListItem
        Dim strSQL As String

        ' Passes level 4 and GetFlag 2, so plans whose child codes meet the conditions are also
        ' listed.
        strSQL = GetLastPlanCodeSQL(, , , , 4, , , , , , 2)

        objDT = GetDbTable(strSQL)

        For i = 0 To objDT.Rows.Count - 1
            AddItem(DDLPlanName.Items, objDT.Rows(i).Item(0), objDT.Rows(i).Item(1))
        Next

        objItem = New ListItem
        objItem.Value = "A"
        objItem.Text = "全部(本年度)"
        DDLPlanName.Items.Insert(1, objItem)

        objItem = New ListItem
        objItem.Value = "B"
        objItem.Text = "全部(以前年度)"
        DDLPlanName.Items.Insert(2, objItem)
    End Sub

    ''' <summary>
    ''' Mirrors GetLastOulCodeSQL on codPlanCode, matching the visa's plan code by prefix instead of
    ''' its outlay code. The parameters, GetFlag and FullNameFlag behave the same way, and
    ''' OutlayCode still filters the visa's outlay code. The returned text ends without an ORDER BY.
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
                strSQL = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" & Replace(JoinCodeFlag, "'", "''") & "'+"
            Else
                strSQL = "SELECT DISTINCT "
            End If
            If FullNameFlag Then
                strSQL &= "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+ Convert(varchar(3) ,A.codCodeVer)+'年度)'+CASE WHEN C.plnPlanCode IS NULL THEN A.plnPlanName WHEN C.plnPlanCode IS NOT NULL THEN C.plnPlanName + '－' + A.plnPlanName END As Name "
            Else
                strSQL &= "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+Convert(varchar(3) ,A.codCodeVer)+'年度)'+A.plnPlanName as Name"
            End If
            If SelectField <> Nothing Then
                strSQL &= SelectField
            End If
        End If

        ' Visas with an empty plan code match every plan code of their version.
        strSQL &= " FROM actVisa W JOIN actMain M ON M.acmYear=W.acmYear and M.acmNo=W.acmNo And W.acmYear>W.acvOutlayYear JOIN codPlanCode A ON (W.acvOutlayYear=0 or W.acvOutlayYear=A.codCodeVer) AND (W.acvPlanCode='' or  W.acvPlanCode Like A.plnPlanCode+'%')"

        If GetFlag > 0 Then
            strSQL &= " LEFT OUTER JOIN codPlanCode B ON A.codCodeVer=B.codCodeVer AND B.plnPlanCode LIKE A.plnPlanCode + '_%'"
            If LevelStr <> Nothing Then
                If atoi(LevelStr) <> 0 Then
                    strSQL = strSQL & " AND A.plnLevel >=" & atoi(LevelStr) & " "
                Else
                    strSQL = strSQL & " AND A.plnLevel " & LevelStr & " "
                End If
            End If
        End If

        If FullNameFlag Then
            strSQL &= " LEFT OUTER JOIN codPlanCode C ON A.codCodeVer=C.codCodeVer AND A.plnPlanCode LIKE C.plnPlanCode + '_%' AND A.plnLevel = C.plnLevel + 1"
        End If

        Dim strWhere As String = ""

        If JoinCodeFlag <> "" Then
            Dim intYear As Integer = 0
            If Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                intYear = atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                intYear = atoi(OutlayCode)
            End If
            If intYear <> 0 Then
                oulYear = intYear
            End If
        End If

        If WorkYear = 0 Then
            WorkYear = GetWorkCYear(DateStr, 0)
        End If
        strWhere = " W.acmYear=" & WorkYear

        If DateStr <> Nothing Then
            Dim strSDate, strEDate As String
            If DateStr.IndexOf(",") >= 0 Then
                Dim arrDate As String() = DateStr.Split(",")
                strSDate = StrToDate(arrDate(0), 1)
                strEDate = StrToDate(arrDate(1), 31)
            Else
                strSDate = StrToDate(DateStr, 1)
                strEDate = StrToDate(DateStr, 31)
            End If
            strWhere = strWhere & "  AND (ISNULL( A.plnCreateDate,'')<='" & strEDate & "' AND ( ISNULL(A.plnStopFlag,'')<>'Y' OR A.plnStopDate>'" & strSDate & "')) "
        End If

        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Code.IndexOf(JoinCodeFlag) >= 0 Then
                strWhere = strWhere & " AND A.plnPlanCode Like '" & Replace(Code.Split(CChar(JoinCodeFlag))(1), "'", "''") & "' "
            Else
                strWhere = strWhere & " AND A.plnPlanCode Like '" & Replace(Code, "'", "''") & "' "
            End If
        End If

        If LevelStr <> Nothing Then
            If atoi(LevelStr) <> 0 Then
                strWhere = strWhere & " AND A.plnLevel >=" & atoi(LevelStr) & " "
            Else
                strWhere = strWhere & " AND A.plnLevel " & LevelStr & " "
            End If
        End If

        If DepCode <> Nothing Then
            strWhere = strWhere & " AND (IsNull(NullIF(M.acmBgtUnitNo,''),acmWorkUnitNo)='" & Replace(DepCode, "'", "''") & "')"
        End If

        If OutlayCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso OutlayCode <> Nothing AndAlso OutlayCode.IndexOf(JoinCodeFlag) >= 0 Then
                strWhere = strWhere & " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & Replace(OutlayCode.Split(CChar(JoinCodeFlag))(1), "'", "''") & "')"
            Else
                strWhere = strWhere & " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" & Replace(OutlayCode, "'", "''") & "')"
            End If
        End If

        If Filter <> Nothing Then
            strWhere = strWhere & " AND " & Filter
        End If

        If strWhere <> Nothing Then
            strSQL = strSQL & " WHERE (" & strWhere & ")"
        Else
            strSQL &= " WHERE 1=1 "
        End If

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
    ''' Builds and runs the grid query. CreateNewBaseSQLTmpDT receives the filter values and the
    ''' connection from NewConn, and returns text that is used as the derived source DS. The same
    ''' text and connection are later passed to DelPayDetailTmpDT, so both calls must share this
    ''' connection. DS rows are joined to the main record, its sub-record, the payment, the level-4
    ''' plan name and the level-1 outlay name.
    ''' </summary>
    Private Function LoadDataSet() As DataTable
        Dim strSQL, strSQL1 As String
        Dim objDT As DataTable
        Dim objCn As SqlClient.SqlConnection
        Dim objCmd As SqlClient.SqlCommand

        objCn = NewConn()

        strSQL1 = InspectClass.CreateNewBaseSQLTmpDT(TBEDate.Text, , intDefYear, DDLOul.SelectedValue, DDLPlanName.SelectedValue, _
                                       TBAcmWordNum.Text, , DDLBgtDepName.SelectedValue, DDLWorkDepName.SelectedValue, TBMemo.Text, _
                                       DDLInspectStatus.SelectedValue, Val(Replace(TBMoney.Text, ",", "")), "##_TD", objCn)

        ' Null key parts come back as 0, so the cells that BtnSave_Click reads through Val hold
        ' numbers.
        strSQL = " Select M.acmWordNum, DS.acmYear, DS.acmNo, DS.acmNoPrv, DS.acvNo " & vbCrLf & _
                 "           , IsNull(DS.acmNo1,0) As acmNo1, IsNull(DS.acvNo1,0) As acvNo1, IsNull(DS.acmNo2,0) As acmNo2, IsNull(DS.acvNo2,0) As acvNo2 " & vbCrLf & _
                 "           , IsNull(DS.acpPayYear,0) As acpPayYear, IsNull(DS.acpPayNo,0) As acpPayNo, IsNull(DS.acvSubNo,0) As acvSubNo" & vbCrLf & _
                 "           , IsNull(DS.acpPayNo1,0) As acpPayNo1, IsNull(DS.acvSubNo1,0) As acvSubNo1 " & vbCrLf & _
                 "           , DS.acvMoney " & vbCrLf & _
                                 "           , PN.plnPlanCode + ' ' + PN.plnPlanName As PlanName " & vbCrLf & _
                                 "           , O.oulOutlayCode + ' ' + O.oulOutlayName As OulName    " & vbCrLf & _
                                 "           , O.oulOutlayCode, M.acmKidNum, PP.acpPayName As acmPayName  " & vbCrLf & _
                                 "           , DS.acvExchNo, DS.acmMemo, IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) As acmWorkUserNo " & vbCrLf & _
                                 "           , DS.inspect " & vbCrLf
        ' actMain is matched on acmNoPrv. actPay is matched on acmNoPrv, or on acmNo when acmNoPrv
        ' is null, with null payment keys compared as 0 on both sides.
        strSQL &= "   From   " & vbCrLf & "              " & strSQL1 & "   DS " & vbCrLf & _
                  "  Left Join actMain M on M.acmYear=DS.acmYear and M.acmNo=ds.acmNoPrv " & vbCrLf & _
                  "  Left Join actMain1 M1 on M1.acmYear=DS.acmYear and M1.acmNo=DS.acmNoPrv And M1.acmNo1=DS.acmNo1 " & vbCrLf & _
                  "  Left Join actPay PP On PP.acmYear=DS.acmYear And PP.acmNo=IsNull(DS.acmNoPrv, DS.acmNo)  And IsNull(PP.acmNo1,0)=DS.acmNo1 And IsNull(PP.acpPayYear,0)=IsNull(DS.acpPayYear,0) And IsNull(PP.acpPayNo,0)=IsNull(DS.acpPayNo,0) " & vbCrLf & _
                  "  Left Join codPlanCode PN On PN.codCodeVer = DS.acvOutlayYear And DS.acvPlanCode Like PN.plnPlanCode +'%' And PN.plnLevel=4 " & vbCrLf & _
                  "  Left Join codOutlayCode O On O.codCodeVer = DS.acvOutlayYear  And DS.acvOutlayCode  Like  O.oulOutlayCode +'%' And O.oulLevel=1 " & vbCrLf
        ' Rows with neither a visa amount nor an adjustment are dropped.
        strSQL &= " Where 1=1 And (IsNull(acvMoney,0) <>0 Or IsNull(acvAdjustMoney,0) <>0) " & vbCrLf

        ' Both payee-state filters require a payment number above 0, so unpaid rows drop out
        ' whenever either value is chosen.
        If DDLPayNameFlag.SelectedValue = "0" Then
            strSQL += " And ( IsNull(PP.acpPayNo,0) >0 And IsNull(PP.acpPayName,'')='' ) "
        ElseIf DDLPayNameFlag.SelectedValue = "1" Then
            strSQL += " And ( IsNull(PP.acpPayNo,0) >0 And IsNull(PP.acpPayName,'')<>'' )  "
        End If

        ' The payee comes from the payment, or from DS when the payment has none, and is matched
        ' anywhere in the text through the "%text%" parameter set below.
        If Trim(TBPayName.Text) <> "" Then
            strSQL += " And  IsNull(PP.acpPayName, IsNull(DS.acmPayName, '')) Like @parAcmPayName " & vbCrLf
        End If

        ' The amount is inlined as the number produced by Val, so "12,500" becomes 12500.
        If Val(Replace(TBMoney.Text, ",", "")) <> 0 Then
            strSQL += " And  IsNull(DS.acvMoney,0) = " & Val(Replace(TBMoney.Text, ",", "")) & vbCrLf
        End If

        ' Department filters prefer the sub-record's units over the main record's, and the budget
        ' unit falls back to the work unit.
        If DDLBgtDepName.SelectedValue <> Nothing Then
            strSQL = strSQL & "  And  IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) =@parAcmBgtDepCode  "
        End If
        If DDLWorkDepName.SelectedValue <> Nothing Then
            strSQL = strSQL & "  And IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo),'') = @parAcmWorkDepCode "
        End If

        ' Sorting by year and word number and then by every key part keeps sub-records and
        ' payments directly under their main record.
        strSQL &= " Order By DS.acmYear, M.acmWordNum " & vbCrLf & _
                "                      , DS.acmNo, IsNull(DS.acmNo1,0), IsNull(DS.acmNo2,0) " & vbCrLf & _
                "                      , IsNull(DS.acpPayYear,0), IsNull(DS.acpPayNo,0), IsNull(DS.acpPayNo1,0) " & vbCrLf & _
                "                      , DS.acvNo, IsNull(DS.acvNo1,0), IsNull(DS.acvNo2,0), IsNull(DS.acvSubNo,0), IsNull(DS.acvSubNo1,0) " & vbCrLf

        objCmd = New SqlClient.SqlCommand()

        With objCmd
            .CommandText = strSQL
            .Connection = objCn
            .CommandType = CommandType.Text

            .Parameters.Add(New SqlClient.SqlParameter("@acmYear", intDefYear))

            If TBBDate.Text <> Nothing Then
                .Parameters.Add(New SqlClient.SqlParameter("@SDate", SqlDbType.DateTime, 0))
                objCmd.Parameters("@SDate").Value = StrToDate(TBBDate.Text, 1)
            End If
            If TBEDate.Text <> Nothing Then
                .Parameters.Add(New SqlClient.SqlParameter("@EDate", SqlDbType.DateTime, 0))
                objCmd.Parameters("@EDate").Value = StrToDate(TBEDate.Text, 1)
            End If

            ' Outlay and plan values get a trailing "%" for prefix matching, and a "version:code"
            ' value keeps only its code part.
            If DDLOul.SelectedValue <> Nothing Then
                If DDLOul.SelectedValue.IndexOf(":") > 0 Then
                    .Parameters.Add(New SqlClient.SqlParameter("@parOulCode", Server.HtmlEncode(DDLOul.SelectedValue).Split(":")(1) & "%"))
                Else
                    .Parameters.Add(New SqlClient.SqlParameter("@parOulCode", Server.HtmlEncode(DDLOul.SelectedValue) & "%"))
                End If
            End If
            If DDLPlanName.SelectedValue <> Nothing Then
                If DDLPlanName.SelectedValue.IndexOf(":") > 0 Then
                    .Parameters.Add(New SqlClient.SqlParameter("@parPlanCode", Server.HtmlEncode(DDLPlanName.SelectedValue).Split(":")(1) & "%"))
                Else
                    .Parameters.Add(New SqlClient.SqlParameter("@parPlanCode", Server.HtmlEncode(DDLPlanName.SelectedValue) & "%"))
                End If
            End If

            ' Values are bound as typed, so text containing characters such as & or < matches the
            ' stored text.
            If Server.HtmlEncode(DDLBgtDepName.SelectedValue) <> Nothing Then
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmBgtDepCode", DDLBgtDepName.SelectedValue))
            End If
            If Server.HtmlEncode(DDLWorkDepName.SelectedValue) <> Nothing Then
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmWorkDepCode", DDLWorkDepName.SelectedValue))
            End If
            If Server.HtmlEncode(TBAcmWordNum.Text) <> Nothing Then
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmWordNum", TBAcmWordNum.Text))
            End If

            ' Surrounding spaces only decide whether to filter; the parameter keeps the text
            ' exactly as typed.
            If Trim(TBPayName.Text) <> "" Then
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmPayName", "%" & TBPayName.Text & "%"))
            End If
        End With

        ' The temporary table is dropped and the connection released, as in the report path.
        Try
            objDT = GetDbTable(objCmd)
        Finally
            InspectClass.DelPayDetailTmpDT(strSQL1, objCn)
            CloseConn(objCn)
        End Try

        Return objDT
    End Function

    ''' <summary>
    ''' Handles data rows only, skipping the header, footer and pager. It stores the numeric value
    ''' of cell 16 in the checkbox's ToolTip and checks the box when that value is 1. ToolTip
    ''' survives the postback, so BtnSave_Click can compare the state at bind time with what the
    ''' user left checked.
    ''' </summary>
    Private Sub DataGrid1_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or _
            e.Item.ItemType = ListItemType.SelectedItem Or _
            e.Item.ItemType = ListItemType.AlternatingItem Or _
            e.Item.ItemType = ListItemType.EditItem Then

            If CType(e.Item.FindControl("CBdgSelect"), CheckBox) IsNot Nothing Then
                CType(e.Item.FindControl("CBdgSelect"), CheckBox).ToolTip = Val(e.Item.Cells(16).Text)

                CType(e.Item.FindControl("CBdgSelect"), CheckBox).Checked = IIf(Val(e.Item.Cells(16).Text) = 1, True, False)
            End If
        End If

    End Sub

    Private Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        Dim objDT As DataTable
        Dim intPageCount As Integer

        ' The data is queried again on each page change, because the grid keeps no data source
        ' between requests.
        DataGrid1.CurrentPageIndex = e.NewPageIndex

        objDT = LoadDataSet()

        ' Page count rounds up: 45 rows at PageSize 20 gives 45 \ 20 = 2 with remainder 5, so 3
        ' pages. If the filtered set has shrunk, the index is pulled back to the last page, or to
        ' the first when no row is left.
        intPageCount = objDT.Rows.Count \ DataGrid1.PageSize

        If objDT.Rows.Count Mod DataGrid1.PageSize > 0 Then
            intPageCount += 1
        End If

        If e.NewPageIndex > intPageCount - 1 Then
            DataGrid1.CurrentPageIndex = Math.Max(intPageCount - 1, 0)
        End If

        DataGrid1.DataSource = objDT
        DataGrid1.DataBind()
    End Sub

    Protected Sub DataGrid1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DataGrid1.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Builds a relative link to FrmActDataProxy.aspx from the record's key parts, concatenated as
    ''' given. For example, year 5, number 12 and zeros for the rest give
    ''' "...&amp;acmYear=5&amp;acmNo=12&amp;acmNo1=0&amp;acpPayYear=0&amp;acpPayNo=0&amp;acpPayNo1=0".
    ''' </summary>
    Public Function GetUrlTxt(ByVal parAcmWordNum As String, _
                              ByVal parAcmKidNum As String, _
                              ByVal parAcmYear As Integer, _
                              ByVal parAcmNo As Integer, _
                              Optional ByVal parAcmNo1 As Integer = 0, _
                              Optional ByVal parAcmNo2 As Integer = 0, _
                              Optional ByVal parAcpPayYear As Integer = 0, _
                              Optional ByVal parAcpPayNo As Integer = 0, _
                              Optional ByVal parAcpPayNo1 As Integer = 0) As String
        Dim strUrl As String

        strUrl = "../UI.Comm.Web/FrmActDataProxy.aspx" & _
                "?acmWordNum=" & parAcmWordNum & _
                "&acmYear=" & parAcmYear & _
                "&acmNo=" & parAcmNo & _
                "&acmNo1=" & parAcmNo1 & _
                "&acpPayYear=" & parAcpPayYear & _
                "&acpPayNo=" & parAcpPayNo & _
                "&acpPayNo1=" & parAcpPayNo1

        Return strUrl
    End Function

    ''' <summary>
    ''' Writes the inspect flag only for rows whose checkbox differs from the state stored at bind
    ''' time: stored 0 and now checked, or stored 1 and now unchecked. All updates share one command
    ''' and one transaction, so any failure rolls back every row and shows the error; the Finally
    ''' closes the connection either way.
    ''' </summary>
    Protected Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click
        Dim intIdx As Integer
        Dim objCB As CheckBox

        With DataGrid1
            Dim objCn As SqlClient.SqlConnection
            Dim objCmd As SqlClient.SqlCommand
            Dim objTran As SqlClient.SqlTransaction

            ' The command is given the transaction before use, because SqlClient requires commands
            ' on a connection with a pending transaction to carry it.
            objCn = NewConn()
            objCn.Open()
            objCmd = objCn.CreateCommand
            objCmd.CommandType = CommandType.Text
            objTran = objCn.BeginTransaction
            objCmd.Connection = objCn
            objCmd.Transaction = objTran
            Try
                For intIdx = 0 To .Items.Count - 1
                    objCB = CType(.Items(intIdx).FindControl("CBdgSelect"), CheckBox)

                    ' A stored value other than 0 or 1 matches neither test, so that row is not
                    ' written.
                    If (objCB.ToolTip = 0 AndAlso objCB.Checked = True) OrElse _
                        (objCB.ToolTip = "1" AndAlso objCB.Checked = False) Then

                        ' The key values come from grid cells 2 and 4 through 14 in the grid's
                        ' column order; Val turns an empty cell into 0.
                        InspectClass.UpdateInspectData(objCmd, objCB.Checked, _
                                          Val(.Items(intIdx).Cells(2).Text), Val(.Items(intIdx).Cells(4).Text), Val(.Items(intIdx).Cells(5).Text), _
                                           Val(.Items(intIdx).Cells(6).Text), Val(.Items(intIdx).Cells(7).Text), Val(.Items(intIdx).Cells(8).Text), _
                                           Val(.Items(intIdx).Cells(9).Text), Val(.Items(intIdx).Cells(10).Text), Val(.Items(intIdx).Cells(11).Text), _
                                           Val(.Items(intIdx).Cells(12).Text), Val(.Items(intIdx).Cells(13).Text), Val(.Items(intIdx).Cells(14).Text))
                    End If
                Next

                objTran.Commit()
            Catch ex As Exception
                Show(ex.Message)
                objTran.Rollback()
            Finally
                objCmd.Dispose()
                objCn.Close()
                objCn.Dispose()
            End Try

        End With
    End Sub

#Region "Print"

    ''' <summary>
    ''' Returns the organisation name from the first row of basBaseData; the report titles use it.
    ''' </summary>
    Public Shared Function GetSysOrgName() As String
        Dim strSQL As String

        strSQL = " SELECT  Top 1  sysOrgName From basBaseData "

        Return GetDbVal(strSQL)
    End Function

    ''' <summary>
    ''' Builds and runs the Report08 query on the caller's connection, which the caller creates and
    ''' closes. The base set comes from CreateNewBaseSQLTmpDT as in LoadDataSet, with "1" as the
    ''' inspect argument. The inner query labels each row, and the outer query groups with ROLLUP to
    ''' produce detail, subtotal and total rows. The Finally passes the base text to
    ''' DelPayDetailTmpDT even when the query fails.
    ''' </summary>
    Private Function GetReport08DT(Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing, Optional ByVal parAcmYear As Integer = 0, Optional ByVal parOulCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parPassFlag As String = Nothing, Optional ByVal parAcmBgtDepCode As String = Nothing, Optional ByVal parAcmWorkDepCode As String = Nothing, Optional ByVal parAcmMemo As String = Nothing, Optional ByVal parInspectFlag As String = Nothing, Optional ByVal parAcvMoney As Double = 0, Optional ByVal parTitleFlag As String = "1", Optional ByVal parMoneyKind As String = "1", Optional ByRef parCn As SqlClient.SqlConnection = Nothing) As DataTable
        Dim objCmd As SqlClient.SqlCommand
        Dim strSQL, strSQL1 As String

        strSQL1 = InspectClass.CreateNewBaseSQLTmpDT(EDateStr, , parAcmYear, parOulCode, parPlanCode, parAcmWordNum, parPassFlag, parAcmBgtDepCode, parAcmWorkDepCode, parAcmMemo, "1", Val(Replace(parAcvMoney, ",", "")), "##_TD", parCn)
        Dim strTitle1 As String = "''"
        Dim strOrgName As String = GetSysOrgName()

        ' Title flag "1" names subsidy plans and "2" names commissioned items. Quotes are doubled
        ' because the title is embedded as a SQL string literal; any other flag keeps the default.
        Select Case parTitleFlag
            Case "1"
                strTitle1 = Replace(strOrgName & "申請" & parAcmYear & "年度憑證免送審之補助計畫", "'", "''")
            Case "2"
                strTitle1 = Replace(strOrgName & "申請" & parAcmYear & "年度憑證免送審之委託辦理事項", "'", "''")
        End Select


        ' The five unnamed Grouping columns come first and show which rollup level a row belongs
        ' to. 項目 labels each level: "合計" for the grand total, the kind name plus "合計" for an
        ' account-kind total, and the work-plan name for a work-plan row. It shows "小計" where the
        ' word number is rolled up under a branch plan, and the branch-plan name for detail rows,
        ' each deeper level indented with more full-width spaces.
        strSQL &= " Select " & vbCrLf & _
                  "       Grouping(工作計畫代碼), Grouping(分支計畫代碼), Grouping(acmwordnum),grouping(acmno1),grouping(acmPayName) " & vbCrLf & _
                  "       , '" & strTitle1 & "' As ReportTitle " & vbCrLf & _
                  "       , convert(varchar, AcmWordNum) +'-'+ convert(varchar, acmno1) As acmWordNum  , acmNo1 " & vbCrLf & _
                  "       , (Case When Grouping(DS.acmPayName )=1 Then '' Else Max(BD.dptName) End) As 預算單位, 分支計畫代碼 " & vbCrLf & _
                  "       , (Case When Grouping(DS.acmPayName )=1 Then '' Else Max(DS.acmMemo) End) As HelpPlan " & vbCrLf & _
                  "       , (Case When Grouping(acvAccKind)=1 Then '合計'  " & vbCrLf & _
                  "               When Grouping(acvAccKind)=0 And Grouping(工作計畫代碼)=1 And Grouping(分支計畫代碼)=1 And  Grouping(acmwordnum)=1 And grouping(acmno1)=1 And grouping(acmPayName) =1  " & vbCrLf & _
                  "               Then '　'+ Max(accKindName) + '合計'  " & vbCrLf & _
                  "                When Grouping(分支計畫代碼)=1 Then '　　'+ Max(工作計畫名稱)  " & vbCrLf & _
                  "                When  Grouping(acmWordNum )=1 and grouping(acvacckind)=0 and  Grouping(工作計畫代碼)=0 and Grouping(分支計畫代碼)=0  " & vbCrLf & _
                  "                Then '　　　　小計' Else '　　　' + Max(分支計畫名稱) End ) As 項目  " & vbCrLf & _
                  "       , Max(分支計畫名稱) As 分支計畫名稱,工作計畫代碼, Max(工作計畫名稱) As 工作計畫名稱 " & vbCrLf & _
                  "       , (Case When Grouping(acmPayName)=1 Then Sum(簽證金額) Else Max(簽證金額) End) As 簽證金額, " & _
                          " Sum(Case When acpPayNo >0 Then DS.acvMoney Else 0 End ) as 實際金額 " & vbCrLf

        ' Money kind "1" sums visa amounts. Any other value sums only amounts on rows with a
        ' payment number, the same figure as 實際金額.
        If parMoneyKind = "1" Then
            strSQL &= "       , Sum(簽證金額) As Budget, Sum(簽證金額) As HelpMoney  " & vbCrLf
        Else
            strSQL &= "       , Sum(Case When acpPayNo >0 Then DS.acvMoney Else 0 End ) As Budget, " & _
                            " Sum(Case When acpPayNo >0 Then DS.acvMoney Else 0 End ) As HelpMoney  " & vbCrLf
        End If
        ' The inner query flattens each DS row with its names. 分支計畫名稱 joins the last two
        ' characters of the level-4 plan code, the outlay year in brackets when it is earlier than
        ' the record year, the plan name, and a "*" for account kind "2"; plan "..07" with outlay
        ' year 5 in a year-6 record gives "07 (5)name". The level-3 work-plan code and name come
        ' from correlated prefix lookups.
        strSQL &= "       , acmPayName, Sum(acvAdjustMoney) as acvAdjustMoney " & vbCrLf & _
                  "   From " & vbCrLf & _
                  "   ( " & vbCrLf & _
                  "       Select Top 100 Percent " & vbCrLf & _
                  "           M.acmWordNum, DS.acmYear, DS.acmNo, DS.acmNoPrv, DS.acvNo " & vbCrLf & _
                  "           , IsNull(DS.acmNo1,0) As acmNo1, IsNull(DS.acvNo1,0) As acvNo1 " & vbCrLf & _
                  "           , IsNull(DS.acmNo2,0) As acmNo2, IsNull(DS.acvNo2,0) As acvNo2 " & vbCrLf & _
                  "           , IsNull(DS.acpPayYear,0) As acpPayYear, IsNull(DS.acpPayNo,0) As acpPayNo, IsNull(DS.acvSubNo,0) As acvSubNo " & vbCrLf & _
                  "           , IsNull(DS.acpPayNo1,0) As acpPayNo1, IsNull(DS.acvSubNo1,0) As  acvSubNo1  " & vbCrLf & _
                  "           , DS.acvMoney, DS.acvAdjustMoney, VMoney, V1Money " & vbCrLf & _
                  "           , Right(PN.plnPlanCode ,2) + ' ' +" & _
                            " +  (Case When IsNull(DS.acvOutlayYear ,0) < DS.acmYear Then  '(' + Ltrim(IsNull(DS.acvOutlayYear, 0)) +')' Else '' End ) " & _
                            " +PN.plnPlanName + (Case When IsNull(DS.acvAccKind,'')='2' Then '*' Else '' End) As 分支計畫名稱 " & vbCrLf & _
                  "           , O.oulOutlayCode + ' ' + O.oulOutlayName As OulName     " & vbCrLf & _
                  "           , O.oulOutlayCode, M.acmKidNum, DS.acmPayName " & vbCrLf & _
                  "           , IsNull(R.acmMemo, DS.acmMemo) As acmMemo   " & vbCrLf & _
                  "           , IsNull(M1.acmBgtUnitNo, IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) ) As acmBgtUnitNo " & vbCrLf & _
                  "           , Pn.plnPlanCode As 分支計畫代碼 " & vbCrLf & _
                  "           , (Select Top 1 PP.plnPlanName From codPlanCode PP " & vbCrLf & _
                  "                           Where PP.codCodeVer = DS.acvOutlayYear  " & vbCrLf & _
                  "                                   And DS.acvPlanCode Like PP.plnPlanCode + '%' " & vbCrLf & _
                  "                                   And PP.plnLevel= 3 " & vbCrLf & _
                  "               ) As 工作計畫名稱   " & vbCrLf & _
                  "           , (Select Top 1 PP.plnPlanCode From codPlanCode PP " & vbCrLf & _
                  "                           Where  PP.codCodeVer = DS.acvOutlayYear " & vbCrLf & _
                  "                                   And DS.acvPlanCode Like PP.plnPlanCode + '%' " & vbCrLf & _
                  "                                   And PP.plnLevel= 3  " & vbCrLf & _
                  "               ) As 工作計畫代碼  " & vbCrLf & _
                  "               , acvMoney As 簽證金額 " & vbCrLf & _
                  "               , DS.acvAccKind " & vbCrLf
        strSQL &= "   From   " & vbCrLf & "              " & strSQL1 & "   DS " & vbCrLf & _
                  "  Left Join actMain M on M.acmYear=DS.acmYear and M.acmNo=ds.acmNoPrv " & vbCrLf & _
                  "  Left Join actMain1 M1 on M1.acmYear=DS.acmYear and M1.acmNo=DS.acmNoPrv And M1.acmNo1=DS.acmNo1 " & vbCrLf & _
                  "  Left Join codPlanCode PN On PN.codCodeVer = DS.acvOutlayYear And DS.acvPlanCode Like PN.plnPlanCode +'%' And PN.plnLevel=4 " & vbCrLf & _
                  "  Left Join codOutlayCode O On O.codCodeVer = DS.acvOutlayYear  And DS.acvOutlayCode  Like  O.oulOutlayCode +'%' And O.oulLevel=1 " & vbCrLf & _
                  "  Left Join Report8 R On DS.acmYear=R.acmYear And DS.acmNo=R.acmNo And DS.acmNo1=R.acmNo1 " & vbCrLf & _
                  "  Left Join actPay PP On PP.acmYear=DS.acmYear And PP.acmNo=IsNull(DS.acmNoPrv, DS.acmNo)  And IsNull(PP.acmNo1,0)=DS.acmNo1 And IsNull(PP.acpPayYear,0)=IsNull(DS.acpPayYear,0) And IsNull(PP.acpPayNo,0)=IsNull(DS.acpPayNo,0) " & vbCrLf
        ' Unlike the grid query, a row with a zero amount is excluded here even when it has an
        ' adjustment.
        strSQL &= " Where 1=1 And IsNull(acvMoney,0) <>0 " & vbCrLf

        If DDLPayNameFlag.SelectedValue = "0" Then
            strSQL += " And ( IsNull(PP.acpPayNo,0) >0 And IsNull(PP.acpPayName,'')='' ) "
        ElseIf DDLPayNameFlag.SelectedValue = "1" Then
            strSQL += " And ( IsNull(PP.acpPayNo,0) >0 And IsNull(PP.acpPayName,'')<>'' )  "
        End If

        ' Here the payee parameter gets only a trailing "%", so it matches names that start with
        ' the typed text.
        If Trim(TBPayName.Text) <> "" Then
            strSQL += " And  IsNull(PP.acpPayName, IsNull(DS.acmPayName, '')) Like @parPayName " & vbCrLf
        End If

        If Val(Replace(TBMoney.Text, ",", "")) <> 0 Then
            strSQL += " And  IsNull(DS.acvMoney,0) = " & Val(Replace(TBMoney.Text, ",", "")) & vbCrLf
        End If

        If DDLBgtDepName.SelectedValue <> Nothing Then
            strSQL = strSQL & "  And  IsNull(IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo)) =@parAcmBgtDepCode  "
        End If
        If DDLWorkDepName.SelectedValue <> Nothing Then
            strSQL = strSQL & "  And IsNull(IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo),'') = @parAcmWorkDepCode "
        End If

        ' ROLLUP over account kind, work plan, branch plan, word number, sub-number and payee
        ' yields subtotals at each level. HAVING keeps full-detail rows and every row where a plan
        ' level or the word number is rolled up, which drops the partial rows that collapse only
        ' the payee or the sub-number. ORDER BY sorts each key next to its Grouping value.
        strSQL &= " ) DS " & vbCrLf & _
                  "     --  Left Join codDepartName WD On WD.dptCode= DS.acmWorkUnitNo " & vbCrLf & _
                  "       Left Join codDepartName BD On BD.dptCode= DS.acmBgtUnitNo " & vbCrLf & _
                  "       Left Join codAccKindName K ON  k.accKind =DS.acvAccKind  " & vbCrLf & _
                  "   Group By  DS.acvAccKind, 工作計畫代碼, 分支計畫代碼, AcmWordNum, acmNo1, DS.acmPayName  " & vbCrLf & _
                  "   With Rollup " & vbCrLf & _
                  "   Having(Grouping(acmPayName) = 0 And Grouping(acmNo1) = 0) Or Grouping(工作計畫代碼) = 1 Or Grouping(分支計畫代碼) = 1 Or Grouping(AcmWordNum) = 1 Or Grouping(AcmWordNum) = 1 " & vbCrLf & _
                  "   Order By acvAccKind, Grouping(acvAccKind) Desc,工作計畫代碼, Grouping(工作計畫代碼) Desc, 分支計畫代碼, Grouping(AcmWordNum), acmWordNum, acmNo1, acmPayName  "

        ' The parameters mirror LoadDataSet, except that outlay and plan values are not passed
        ' through HtmlEncode and the payee is a prefix match.
        objCmd = New SqlClient.SqlCommand()

        With objCmd
            .CommandText = strSQL
            .Connection = parCn
            .CommandType = CommandType.Text

            .Parameters.Add(New SqlClient.SqlParameter("@acmYear", intDefYear))

            If TBBDate.Text <> Nothing Then
                .Parameters.Add(New SqlClient.SqlParameter("@SDate", SqlDbType.DateTime, 0))
                objCmd.Parameters("@SDate").Value = StrToDate(TBBDate.Text, 1)
            End If
            If TBEDate.Text <> Nothing Then
                .Parameters.Add(New SqlClient.SqlParameter("@EDate", SqlDbType.DateTime, 0))
                objCmd.Parameters("@EDate").Value = StrToDate(TBEDate.Text, 1)
            End If

            If DDLOul.SelectedValue <> Nothing Then
                If DDLOul.SelectedValue.IndexOf(":") > 0 Then
                    .Parameters.Add(New SqlClient.SqlParameter("@parOulCode", DDLOul.SelectedValue.Split(":")(1) & "%"))
                Else
                    .Parameters.Add(New SqlClient.SqlParameter("@parOulCode", DDLOul.SelectedValue & "%"))
                End If
            End If
            If DDLPlanName.SelectedValue <> Nothing Then
                If DDLPlanName.SelectedValue.IndexOf(":") > 0 Then
                    .Parameters.Add(New SqlClient.SqlParameter("@parPlanCode", DDLPlanName.SelectedValue.Split(":")(1) & "%"))
                Else
                    .Parameters.Add(New SqlClient.SqlParameter("@parPlanCode", DDLPlanName.SelectedValue & "%"))
                End If
            End If

            If DDLBgtDepName.SelectedValue <> Nothing Then
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmBgtDepCode", DDLBgtDepName.SelectedValue))
            End If
            If DDLWorkDepName.SelectedValue <> Nothing Then
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmWorkDepCode", DDLWorkDepName.SelectedValue))
            End If
            If TBAcmWordNum.Text <> Nothing Then
                .Parameters.Add(New SqlClient.SqlParameter("@parAcmWordNum", TBAcmWordNum.Text))
            End If

            If Trim(TBPayName.Text) <> "" Then
                .Parameters.Add(New SqlClient.SqlParameter("@parPayName", TBPayName.Text & "%"))
            End If

        End With

        Try
            Return GetDbTable(objCmd)
        Catch ex As Exception
            Throw ex
        Finally
            InspectClass.DelPayDetailTmpDT(strSQL1, parCn)
        End Try
    End Function

    Protected Sub BtnPrint_Click(sender As Object, e As EventArgs) Handles BtnPrint.Click
        Dim objDT As SortedList
        objDT = GetInspectRptDT()

        ' Nothing means the tables could not be built; GetInspectRptDT has shown why.
        If objDT IsNot Nothing Then Call ExcelHelper.ShowExcelObj.ShowExcel(objDT, "Report08.xls")
    End Sub

    ''' <summary>
    ''' Builds the two tables for the Excel export: objDT for subsidy plans (outlay 04) and objDT1
    ''' for commissioned items (02, 03 or zz). Both queries share one connection, closed in the
    ''' Finally. When an exception is caught, its message is shown and the function returns Nothing.
    ''' </summary>
    Private Function GetInspectRptDT() As SortedList
        Dim objCn As SqlClient.SqlConnection
        objCn = NewConn()

        Try
            Dim objDT, objDT1 As DataTable
            Dim objDR As DataRow

            ' With no outlay chosen, both tables are built: outlay "04" with title "1", then "zz"
            ' with title "2". Each gets an empty Memo column that the query does not return.
            If DDLOul.SelectedValue = "" Then
                objDT = GetReport08DT(TBEDate.Text, , intDefYear, "04", DDLPlanName.SelectedValue, TBAcmWordNum.Text, , DDLBgtDepName.SelectedValue, DDLWorkDepName.SelectedValue, TBMemo.Text, "1", Val(Replace(TBMoney.Text, ",", "")), "1", DDLMoneyKind.SelectedValue, objCn)
                objDT.Columns.Add("Memo")

                objDT1 = GetReport08DT(TBEDate.Text, , intDefYear, "zz", DDLPlanName.SelectedValue, TBAcmWordNum.Text, , DDLBgtDepName.SelectedValue, DDLWorkDepName.SelectedValue, TBMemo.Text, "1", Val(Replace(TBMoney.Text, ",", "")), "2", DDLMoneyKind.SelectedValue, objCn)
                objDT1.Columns.Add("Memo")
            Else
                Dim strOulCode As String

                ' A "version:code" value such as "5:04" yields "04", and "zz" has no colon so it
                ' is used as it stands. GetReport08DT still receives the full selected value.
                If DDLOul.SelectedValue.IndexOf(":") > 0 Then
                    strOulCode = DDLOul.SelectedValue.Split(":")(1)
                Else
                    strOulCode = DDLOul.SelectedValue
                End If

                Select Case strOulCode
                    Case "04"
                        objDT = GetReport08DT(TBEDate.Text, , intDefYear, DDLOul.SelectedValue, DDLPlanName.SelectedValue, TBAcmWordNum.Text, , DDLBgtDepName.SelectedValue, DDLWorkDepName.SelectedValue, TBMemo.Text, "1", Val(Replace(TBMoney.Text, ",", "")), "1", DDLMoneyKind.SelectedValue, objCn)
                        objDT.Columns.Add("Memo")

                        ' The side that is not queried gets an empty table with the columns listed
                        ' here, so the export receives both tables.
                        objDT1 = New DataTable
                        With objDT1
                            .Columns.Add("ReportTitle")
                            .Columns.Add("項目")
                            .Columns.Add("acmWordNum")
                            .Columns.Add("預算單位")
                            .Columns.Add("Budget")
                            .Columns.Add("HelpPlan")
                            .Columns.Add("acmPayName")
                            .Columns.Add("Memo")
                            .Columns.Add("HelpMoney")
                        End With
                    Case "03", "02", "zz"
                        objDT1 = GetReport08DT(TBEDate.Text, , intDefYear, DDLOul.SelectedValue, DDLPlanName.SelectedValue, TBAcmWordNum.Text, , DDLBgtDepName.SelectedValue, DDLWorkDepName.SelectedValue, TBMemo.Text, "1", Val(Replace(TBMoney.Text, ",", "")), "2", DDLMoneyKind.SelectedValue, objCn)

                        objDT = New DataTable
                        With objDT
                            .Columns.Add("ReportTitle")
                            .Columns.Add("項目")
                            .Columns.Add("acmWordNum")
                            .Columns.Add("預算單位")
                            .Columns.Add("Budget")
                            .Columns.Add("HelpPlan")
                            .Columns.Add("acmPayName")
                            .Columns.Add("Memo")
                            .Columns.Add("HelpMoney")
                        End With
                End Select

            End If

            Dim strOrgName As String = GetSysOrgName()

            ' An empty table gets a single zero 合計 row that carries the title, so each sheet still
            ' shows a heading and a total.
            If objDT.Rows.Count = 0 Then
                objDR = objDT.NewRow

                objDR("ReportTitle") = strOrgName & "申請" & intDefYear & "年度憑證免送審之補助計畫"
                objDR("項目") = "合計"
                objDR("Budget") = 0
                objDR("HelpMoney") = 0
                objDT.Rows.Add(objDR)
            End If

            If objDT1.Rows.Count = 0 Then
                objDR = objDT1.NewRow

                objDR("ReportTitle") = strOrgName & "申請" & intDefYear & "年度憑證免送審之委託辦理事項"
                objDR("項目") = "合計"
                objDR("Budget") = 0
                objDR("HelpMoney") = 0
                objDT1.Rows.Add(objDR)
            End If

            ' SortedList orders its keys, so objDT comes before objDT1.
            Dim objSL As New SortedList
            objSL.Add("objDT", objDT)
            objSL.Add("objDT1", objDT1)

            Return objSL

        Catch ex As Exception
            Show(ex.Message)
        Finally
            CloseConn(objCn)
        End Try

    End Function

#End Region

End Class
