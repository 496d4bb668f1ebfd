Imports System.Data
Imports System.Data.SqlClient
Imports UI.Inspect.Web.InspectClass
Imports ToolsFun
Imports ToolsFun.WebMsgFun
Imports ToolsFun.WebDateFun
Imports ToolsFun.StrFun
Imports ToolsFun.MsDbFun
Imports ToolsFun.WebDDListFun

Imports DB.LSBAct.DAT
Imports DB.Base.BIZ.BaseBiz
Public Class FrmInspect
    Inherits System.Web.UI.Page

    Private strModFlag As String        '(修改項目符號-11一般傳票 30預算沖轉回 31預算轉入 33預算沖銷 40預算結轉 41原數調整 42追加減 50其他預算異動)
    Private strRptFlag As String

    Private intDefYear As Integer
    Private intDefMonth As Integer
    Private strDefDepNo As String
    Private strDefUserNo As String
    Private strDefUserName As String
    Private strDefDepName As String
    Private strDefRankNo As String
    Private strDefTeamNo, strDefTeamName As String

    Private BindFlag As Boolean = False

    Private strAddYear As String
    Private strAddNo As String
    Private strLoginDepName As String     '單位名稱
    Private strLoginUserName As String    '主辦人
    Private strLoginDepNo As String    '單位代號
    Private strLoginUserNo As String    '主辦人(帳號)
    Public strShowPath As String        '提示視窗顯示路徑


    Private strRptKind As String

    ''' <summary>
    ''' Runs on every request, postbacks included, because the page fields are not kept between
    ''' requests. The session check comes first, and only then are the default and login values
    ''' copied from Session into those fields.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("Default_UserName"), 1)


        '取出預設傳值===================================================
        intDefYear = Session("Default_Year")
        intDefMonth = Session("Default_Month")
        strDefDepNo = Session("Default_UnitNo")   '<---預設單位
        strDefUserNo = Session("Default_UserNo") '<---預設人(帳號)
        strDefUserName = Session("Default_UserName")   '<---預設人
        strDefDepName = Session("Default_UnitName")   '<---預設單位
        strDefRankNo = Session("Default_RankNo")   '<---預設角色代碼
        strDefTeamNo = Session("default_TeamNo")   '<---預設小組代碼
        strDefTeamName = Session("default_TeamName")  '<---預設小組

        strLoginDepName = Session("Login_UnitName")
        strLoginUserName = Session("Login_UserName")
        strLoginDepNo = Session("Login_UnitNo")
        strLoginUserNo = Session("Login_UserNo")   '登入帳號

        ' These controls are filled only on the first load; on postbacks their items and
        ' selections come back from view state.
        If IsPostBack = False Then
            WebDDListFun.SetItems(Me.DDLWorkDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(, , , , , , , ), "......", , , True)
            LoadPlanData()
            ' intDefYear is offset by 1911 before it is used as a calendar year, but the month
            ' always comes from today's date. Example: intDefYear 112 in February gives the range
            ' "2023/2/1" to "2023/2/28", and both dates are passed through WDateToCDate for
            ' display.
            Me.TBBDate.Text = WDateToCDate(CStr(intDefYear + 1911) + "/" + CStr(Date.Today.Month()) + "/" + "1")
            Me.TBEDate.Text = WDateToCDate(CStr(intDefYear + 1911) + "/" + CStr(Date.Today.Month()) + "/" + CStr(Date.DaysInMonth(intDefYear + 1911, Date.Today.Month())))
            Me.DDLStatus.SelectedIndex = 2
            ' Must run after LoadPlanData, because the outlay list depends on the year part of the
            ' selected plan value.
            LoadOulData("04")

        End If
    End Sub


    ''' <summary>
    ''' Rebuilds DDLOul from the plan chosen in DDLPlan, whose value has the form "year:plan". If no
    ''' plan is selected, intYear stays 0 for the query. If the value does not split into exactly
    ''' two parts, intDefYear is used instead.
    ''' </summary>
    Private Sub LoadOulData(Optional ByVal parOulCode As String = Nothing)
        Dim intYear As Integer = 0
        Dim strPlanCode As String = ""
        If Me.DDLPlan.SelectedValue <> "" Then
            Dim arrData() As String = Me.DDLPlan.SelectedValue.Split(":")
            If UBound(arrData) = 1 Then
                intYear = Val(arrData(0))
                strPlanCode = arrData(1)
            Else
                intYear = intDefYear
                strPlanCode = ""
            End If
        End If
        ' Each outlay item value is "version:outlayCode", so later lookups must build the same
        ' "year:code" key.
        WebDDListFun.SetItems(Me.DDLOul, BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", intYear, , , , Date.Today.Date, "=1", ":", True), "......")
        ' In VB a string compared with Nothing is treated as "", so an empty parOulCode also skips
        ' the preselection.
        If parOulCode <> Nothing Then
            ' Builds the lookup key from intDefYear when no plan year was parsed. Example:
            ' intDefYear 112 with parOulCode "04" looks up "112:04".
            Me.DDLOul.SelectedIndex = WebDDListFun.FindIdx(Me.DDLOul.Items, CStr(IIf(intYear = 0, CStr(intDefYear) + ":" + parOulCode, CStr(intYear) + ":" + parOulCode)))
        End If
    End Sub


    Private Sub LoadPlanData() '計畫下拉
        ' The ":" argument makes each plan value take the same "year:plan" form that LoadOulData
        ' splits.
        WebDDListFun.SetItems(Me.DDLPlan, BaseCodeDT.GetDepPlanDT(, , , , Date.Today.Date, 1, ":", , 2), "......", , , True)
    End Sub

    ''' <summary>
    ''' Appends to DDLPlan the plans reached by earlier-year visas, using GetFlag 2 so parent plans
    ''' are listed as well. When strRptFlag is "1" or "2", it also inserts two catch-all entries.
    ''' </summary>
    Private Sub GetPreviousPlan()
        Dim sqlstr As String
        Dim dtbtemp As DataTable
        Dim Idx As Integer
        sqlstr = GetLastPlanCodeSQL(, , , , , , , , , , 2, , ":")
        dtbtemp = MsDbFun.GetDbTable(sqlstr)
        For Idx = 0 To dtbtemp.Rows.Count - 1
            WebDDListFun.AddItem(Me.DDLPlan.Items, CStr(dtbtemp.Rows(Idx).Item(0)), CStr(dtbtemp.Rows(Idx).Item(1)))
        Next

        If Me.strRptFlag = "1" Or Me.strRptFlag = "2" Then
            Dim NewLSTitem As New ListItem
            NewLSTitem.Value = "A"
            NewLSTitem.Text = "全部(本年度)"
            ' Inserting at 1 and then at 2 puts "A" right after the first item and "B" right after
            ' "A".
            Me.DDLPlan.Items.Insert(1, NewLSTitem)

            NewLSTitem = New ListItem
            NewLSTitem.Value = "B"
            NewLSTitem.Text = "全部(以前年度)"
            Me.DDLPlan.Items.Insert(2, NewLSTitem)
        End If
    End Sub

    ''' <summary>
    ''' Builds, but does not run, a query listing plan codes used by visas whose outlay year is
    ''' earlier than their voucher year. Caller parameters narrow it by year, date window, code,
    ''' level, department and outlay. GetFlag picks leaf plans (1), all plans (0), or plans that
    ''' match directly or through a child (2).
    ''' </summary>
    Public Shared Function GetLastPlanCodeSQL(Optional ByVal WorkYear As Integer = 0, Optional ByVal DepCode As String = Nothing, Optional ByVal TeamKind As String = Nothing, Optional ByVal OutlayCode As String = Nothing, Optional ByVal LevelStr As String = Nothing, Optional ByVal DateStr As String = Nothing, Optional ByVal oulYear As Integer = 0, Optional ByVal Code As String = Nothing, Optional ByVal SelectField As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal GetFlag As Integer = 1, Optional ByVal FullNameFlag As Boolean = False, Optional ByVal JoinCodeFlag As String = ":") As String
        Dim strSQL As String
        ' A SelectField that starts with "," is appended after the default Code/Name columns. Any
        ' other non-empty value replaces those columns entirely and drops DISTINCT.
        If SelectField <> Nothing AndAlso Not SelectField.StartsWith(",") Then
            strSQL = "SELECT " + SelectField
        Else
            If JoinCodeFlag <> "" Then
                ' Prefixes Code with the plan version. Example: version 112, flag ":" and plan
                ' "A01" give "112:A01".
                strSQL = "SELECT DISTINCT LTRIM(STR(A.codCodeVer))+'" + JoinCodeFlag + "'+"
            Else
                strSQL = "SELECT DISTINCT "
            End If
            If FullNameFlag Then
                ' With FullNameFlag, Name gets the parent plan's name in front when the C join
                ' finds a parent one level up.
                strSQL += "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+ Convert(varchar(3) ,A.codCodeVer)+'年度)'+CASE WHEN C.plnPlanCode IS NULL THEN A.plnPlanName WHEN C.plnPlanCode IS NOT NULL THEN C.plnPlanName + '－' + A.plnPlanName END As Name "
            Else
                strSQL += "A.plnPlanCode as Code,A.plnPlanCode +' '+'('+Convert(varchar(3) ,A.codCodeVer)+'年度)'+A.plnPlanName as Name"
            End If
            If SelectField <> Nothing Then strSQL += SelectField
        End If
        ' Only visas with acmYear greater than acvOutlayYear are joined. An outlay year of 0 or a
        ' blank visa plan code matches any plan, and otherwise the visa's code must start with A's
        ' code.
        strSQL += " FROM actVisa W JOIN actMain M ON M.acmYear=W.acmYear and M.acmNo=W.acmNo And W.acmYear>W.acvOutlayYear JOIN codPlanCode A ON (W.acvOutlayYear=0 or W.acvOutlayYear=A.codCodeVer) AND (W.acvPlanCode='' or  W.acvPlanCode Like A.plnPlanCode+'%')"
        If GetFlag > 0 Then
            ' B matches strict descendants of A, meaning codes that extend A's code by at least
            ' one character. GetFlag 1 and 2 depend on this join.
            strSQL += " LEFT OUTER JOIN codPlanCode B ON A.codCodeVer=B.codCodeVer AND B.plnPlanCode LIKE A.plnPlanCode + '_%'"
            If LevelStr <> Nothing Then
                ' These level conditions become part of B's ON clause, so they limit only which
                ' children match. A number n yields ">= n"; any text that atoi reads as 0 is
                ' appended raw after A.plnLevel and must form a full comparison.
                If StrFun.atoi(LevelStr) <> 0 Then
                    strSQL = strSQL + " AND A.plnLevel >=" + CStr(StrFun.atoi(LevelStr)) + " "
                Else
                    strSQL = strSQL + " AND A.plnLevel " + LevelStr + " "
                End If
            End If
        End If
        If FullNameFlag Then strSQL += " LEFT OUTER JOIN codPlanCode C ON A.codCodeVer=C.codCodeVer AND A.plnPlanCode LIKE C.plnPlanCode + '_%' AND A.plnLevel = C.plnLevel + 1"
        Dim strWhere As String = ""
        If JoinCodeFlag <> "" Then
            Dim intYear As Integer = 0
            ' A "year:code" value in Code (or in OutlayCode if Code has none) supplies the year
            ' through atoi.
            If Code <> Nothing AndAlso Not (Code.IndexOf(JoinCodeFlag) < 0) Then
                intYear = StrFun.atoi(Code)
            ElseIf OutlayCode <> Nothing AndAlso Not (OutlayCode.IndexOf(JoinCodeFlag) < 0) Then
                intYear = StrFun.atoi(OutlayCode)
            End If
            If intYear <> 0 Then oulYear = intYear
        End If
        ' When no year is given, it is derived from DateStr.
        If WorkYear = 0 Then WorkYear = WebDateFun.GetWorkCYear(DateStr, 0)
        strWhere = " W.acmYear=" + CStr(WorkYear)
        If DateStr <> Nothing Then
            Dim strBDate, strEDate As String
            ' DateStr is either "begin,end" or a single date. The 1 and 31 arguments are passed to
            ' StrToDate to produce the window's start and end strings.
            If Not (DateStr.IndexOf(",") < 0) Then
                Dim arrDate() As String = DateStr.Split(","c)
                strBDate = WebDateFun.StrToDate(arrDate(0), 1)
                strEDate = WebDateFun.StrToDate(arrDate(1), 31)
            Else
                strBDate = WebDateFun.StrToDate(DateStr, 1)
                strEDate = WebDateFun.StrToDate(DateStr, 31)
            End If
            ' A plan qualifies if it was created by the end date and is either not stopped or
            ' stopped after the start date.
            strWhere = strWhere + "  AND (ISNULL( A.plnCreateDate,'')<='" + strEDate + "' AND ( ISNULL(A.plnStopFlag,'')<>'Y' OR A.plnStopDate>'" + strBDate + "')) "
        End If
        If Code <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso Code <> Nothing AndAlso Not (Code.IndexOf(JoinCodeFlag) < 0) Then
                ' Only the part after the join flag is matched. Single quotes are doubled, and
                ' because the match uses LIKE, callers may pass wildcards.
                strWhere = strWhere + " AND A.plnPlanCode Like '" + Code.Split(CChar(JoinCodeFlag))(1).Replace("'", "''") + "' "
            Else
                strWhere = strWhere + " AND A.plnPlanCode Like '" + Code.Replace("'", "''") + "' "
            End If
        End If
        If LevelStr <> Nothing Then
            If StrFun.atoi(LevelStr) <> 0 Then
                strWhere = strWhere + " AND A.plnLevel >=" + CStr(StrFun.atoi(LevelStr)) + " "
            Else
                strWhere = strWhere + " AND A.plnLevel " + LevelStr + " "
            End If
        End If
        ' The budget unit is used when it is present; a NULL or blank budget unit falls back to
        ' the work unit.
        If DepCode <> Nothing Then strWhere = strWhere + " AND (IsNull(NullIF(M.acmBgtUnitNo,''),acmWorkUnitNo)='" + DepCode.Replace("'", "''") + "')"
        If OutlayCode <> Nothing Then
            If JoinCodeFlag <> Nothing AndAlso OutlayCode <> Nothing AndAlso Not (OutlayCode.IndexOf(JoinCodeFlag) < 0) Then
                ' Visas with a blank outlay code always pass this filter.
                strWhere = strWhere + " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" + OutlayCode.Split(CChar(JoinCodeFlag))(1).Replace("'", "''") + "')"
            Else
                strWhere = strWhere + " AND (W.acvOutlayCode='' OR W.acvOutlayCode Like '" + OutlayCode.Replace("'", "''") + "')"
            End If
        End If
        ' Filter is inserted verbatim as SQL.
        If Filter <> Nothing Then strWhere = strWhere + " AND " + Filter
        If strWhere <> Nothing Then
            strSQL = strSQL + " WHERE (" + strWhere + ")"
        Else
            strSQL += " WHERE 1=1 "
        End If
        If GetFlag = 2 Then
            ' Repeats the whole condition with " A." changed to " B.", so a plan is also returned
            ' when one of its children meets the filters. W. and M. references are left unchanged.
            strSQL = strSQL + " OR (" + strWhere.Replace(" A.", " B.") + ")"
        ElseIf GetFlag = 1 Then
            If FullNameFlag Then
                ' With FullNameFlag, plans that have a parent are kept even when they have
                ' children.
                strSQL += " AND (C.plnPlanCode IS NOT NULL OR B.plnPlanCode IS NULL)"
            Else
                strSQL += " AND B.plnPlanCode IS NULL"
            End If
        End If
        Return strSQL
    End Function

    Private Sub BtnListData_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnListData.Click
        ShowListData()
    End Sub

    ''' <summary>
    ''' Binds DataGrid1 from GetInspectDT using the search controls. Each value is HTML-encoded
    ''' before it is passed on.
    ''' </summary>
    Private Sub ShowListData()
        Dim dtb As DataTable
        Dim stroul As String
        Dim strOulCode As String

        Dim arrData() As String

        If Server.HtmlEncode(DDLOul.SelectedValue) <> "" Then
            ' If the value has no colon after its first character, strOulCode stays Nothing and
            ' the pattern below becomes '%'.
            If Server.HtmlEncode(DDLOul.SelectedValue).IndexOf(":") > 0 Then
                arrData = Server.HtmlEncode(DDLOul.SelectedValue).Split(":")
                strOulCode = arrData(1).Replace("'", "''")
            End If

            stroul = " And  IsNull(V1.acvOutlayCode, V.acvOutlayCode) Like '" + strOulCode + "%' "
        End If


        ' Commas are removed from the amount before Val, so "1,200" becomes 1200 and an empty box
        ' becomes 0.
        dtb = GetInspectDT(intDefYear, Server.HtmlEncode(TBBDate.Text), Server.HtmlEncode(Me.TBEDate.Text), 0, Server.HtmlEncode(Me.DDLPlan.SelectedValue), Server.HtmlEncode(DDLWorkDep.SelectedValue), Server.HtmlEncode(TBPayName.Text), Val(Replace(Server.HtmlEncode(TBMoney.Text), ",", "")), Server.HtmlEncode(TBMemo.Text), Server.HtmlEncode(DDLStatus.SelectedValue), Server.HtmlEncode(TBAcmWordNum.Text), stroul)
        DataGrid1.DataSource = dtb
        DataGrid1.DataBind()


    End Sub

    Private Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged

    End Sub
    ''' <summary>
    ''' Only data rows are reformatted; header, footer and pager rows are skipped.
    ''' </summary>
    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.SelectedItem Or _
            e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.EditItem Then

            e.Item.Cells(2).Text = WDateToCDate(Server.HtmlEncode(e.Item.Cells(2).Text))
            If CType(e.Item.FindControl("CBdgSelect"), CheckBox) IsNot Nothing Then
                ' Cell 13 holds the stored flag, and the checkbox is ticked only when it equals 1.
                CType(e.Item.FindControl("CBdgSelect"), CheckBox).Checked = IIf(Val(e.Item.Cells(13).Text) = 1, True, False)
                ' The original flag is kept in ToolTip so that BtnSave_Click can tell which rows
                ' the user changed.
                CType(e.Item.FindControl("CBdgSelect"), CheckBox).ToolTip = Val(e.Item.Cells(13).Text)

            End If
        End If

    End Sub

    ''' <summary>
    ''' Writes every changed checkbox inside one transaction, so either all the changes are saved or
    ''' none are.
    ''' </summary>
    Private Sub BtnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSave.Click
        Dim X As Integer
        Dim CBtemp As CheckBox
        Dim conn As SqlConnection = MsDbFun.NewConn()
        conn.Open()
        Dim cmd As SqlCommand = conn.CreateCommand
        cmd.CommandType = CommandType.Text
        Dim Tran As SqlTransaction = conn.BeginTransaction
        cmd.Connection = conn
        cmd.Transaction = Tran

        Try
            For X = 0 To Me.DataGrid1.Items.Count - 1
                CBtemp = Me.DataGrid1.Items(X).FindControl("CBdgSelect")
                ' Only rows whose checked state differs from the flag stored at bind time are
                ' written. Example: ticked with ToolTip "0" saves a check, and unticked with
                ' ToolTip "1" saves an uncheck.
                If (CBtemp.Checked AndAlso Val(CBtemp.ToolTip) = 0) Or (Not CBtemp.Checked AndAlso Val(CBtemp.ToolTip) <> 0) Then
                    ' Cells 1, 11 and 12 must hold integers. Any other text throws, and the
                    ' exception rolls back every row written so far.
                    UpdateInspectData(cmd, CBtemp.Checked, CType(DataGrid1.Items(X).Cells(1).Text, Integer), CType(DataGrid1.Items(X).Cells(11).Text, Integer), 0, CType(DataGrid1.Items(X).Cells(12).Text, Integer), 0, 0, 0, 0, 0, 0, 0, 0)
                End If
            Next
            Tran.Commit()
            ' Rebinding after the commit refreshes the ToolTips, so the same changes are not sent
            ' a second time.
            ShowListData()
        Catch ex As Exception
            Show(ex.Message)
            Tran.Rollback()
        Finally
            cmd.Dispose()
            conn.Close()
            conn.Dispose()
        End Try


    End Sub

    ''' <summary>
    ''' Shows a checkbox only on the first row of each run of consecutive rows sharing the same cell
    ''' 11 and cell 12 key. Example: keys 112:5, 112:5, 112:6 give visible, hidden, visible.
    ''' Non-adjacent duplicates each keep their own checkbox.
    ''' </summary>
    Private Sub HideCBdgSelect()
        Dim i As Integer
        Dim tmp As String = ""

        With DataGrid1
            For i = 0 To .Items.Count - 1
                If tmp = .Items(i).Cells(11).Text + ":" + .Items(i).Cells(12).Text Then
                    CType(.Items(i).FindControl("CBdgSelect"), CheckBox).Visible = False
                Else
                    CType(.Items(i).FindControl("CBdgSelect"), CheckBox).Visible = True
                    tmp = .Items(i).Cells(11).Text + ":" + .Items(i).Cells(12).Text
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' PreRender runs after the click handlers, so hiding applies to the grid as it was last bound
    ''' during this request.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        Me.HideCBdgSelect()
    End Sub
End Class
