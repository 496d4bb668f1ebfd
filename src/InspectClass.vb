Imports System.Web.UI
Imports ToolsFun
Imports DB.Base
Imports DB.Base.BIZ
Imports DB.Base.BIZ.BaseBiz
Imports DB.SystemData.DAT

''' <summary>
''' Holds only Shared members and no fields, so calls share no state; data moves between methods
''' only through arguments, return values and the database.
''' </summary>
Public Class InspectClass

    ''' <summary>
    ''' Returns sysOrgName from basBaseData through GetDbVal; the report builders put it before 申請
    ''' in every DataTitle.
    ''' </summary>
    Public Shared Function GetSysOrgName() As String
        Dim tmpSQL As String
        ' Top 1 without Order By takes whichever row the server returns first, so with several
        ' rows in basBaseData the chosen name is not fixed.
        tmpSQL = " SELECT  Top 1  sysOrgName From basBaseData "

        Return ToolsFun.MsDbFun.GetDbVal(tmpSQL)
    End Function

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a '...' SQL literal; O'Neil becomes
    ''' O''Neil. The quoted filter values in GetInspectSql, GetInspectSqlV1 and ShowRpt08V1 pass
    ''' through it, while numbers are concatenated directly.
    ''' </summary>
    Private Shared Function SqlQuote(ByVal parValue As String) As String
        Return Replace(parValue, "'", "''")
    End Function

    ''' <summary>
    ''' Returns the query text without running it. The inner text (tmpTable) lists visa lines of
    ''' parAcmYear whose mark date lies between parBDate and parEDate. The outer Select folds them
    ''' into net amounts per word number, acmNo1, 分支計畫代碼 and 用途別代碼. An optional filter is appended
    ''' only when it differs from Nothing; VB treats a Nothing string as equal to "" and a Nothing
    ''' number as equal to 0, so empty text and zero both mean no filter.
    ''' </summary>
    Public Shared Function GetInspectSql(ByVal parAcmYear As Integer, ByVal parBDate As String, ByVal parEDate As String, _
                            Optional ByVal parOulYear As Integer = 0, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parWorkDep As String = Nothing, Optional ByVal parPayName As String = Nothing, _
            Optional ByVal parMoney As Double = 0, Optional ByVal parMemo As String = Nothing, Optional ByVal parStatusFlag As String = "0", Optional ByVal parAcmWordNum As String = Nothing, _
            Optional ByVal parWhereTxt As String = Nothing, _
                            Optional ByVal parOrderTxt As String = Nothing) As String

        ' Both bounds go through StrToDate with 1 and are then compared as quoted text against
        ' acmMarkDate, so the returned string has to be one SQL Server can convert to a date.
        parBDate = ToolsFun.WebDateFun.StrToDate(parBDate, 1)
        parEDate = ToolsFun.WebDateFun.StrToDate(parEDate, 1)

        ' tmpTable collects the inner query in three parts: the Select list in two chunks, then
        ' FROM and WHERE, then optional And filters. At the end it is wrapped as the derived table
        ' DS.
        Dim tmpTable As String
        tmpTable = Nothing
        ' Each inner row takes the actMain1 (M1) value and falls back to actMain (M) when the visa
        ' has no actVisa1 split. The word number is the first non-empty value of acmTopWordNum,
        ' acmSourWordNum and acmWordNum, because NULLIF turns '' into Null before ISNULL chooses.
        ' The three correlated Sum subqueries gather acvAdjustMoney from actVisa2, actPayVisa and
        ' actPayVisa1 under the same visa key, using 0 for acmNo1 and acvNo1 when no actVisa1 row
        ' joined. The outer query subtracts these sums.
        tmpTable &= " SELECT  Distinct Top 100 percent " & vbCrLf & _
                    "           IsNull(M1.acmYear, M.acmYear) As acmYear, IsNull(M1.acmNo, M.acmNo) As acmNo , IsNull(IsNull(V1.acmNoPrv, V1.acmNo), X.acmNo) As acmNoPrv" & vbCrLf & _
                    "         , IsNull(M1.acmNo1, 0) As acmNo1, IsNull(M1.acmMarkDate, M.acmMarkDate) As acmMarkDate  " & vbCrLf & _
                    "         , ISNULL(ISNULL(NULLIF (M.acmTopWordNum, ''), NULLIF (M.acmSourWordNum, '')), M.acmWordNum) As acmWordNum  " & vbCrLf & _
                    "         , IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) As acmWorkUserNo  " & vbCrLf & _
                    "         , PN.plnPlanName, O.oulOutlayName, IsNull(M1.acmMoney, X.acmMoney) As acmMoney " & vbCrLf & _
                    "         , IsNull(V1.acvMoney, V.acvMoney) As acvMoney " & vbCrLf & _
                    "         , IsNull(M1.acmPayName, M.acmPayName) As acmPayName, IsNull(M1.acmMemo, M.acmMemo) As acmMemo  " & vbCrLf & _
                    "         , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo " & vbCrLf & _
                    "         , IsNull(RD.Inspect,0) As Inspect, DN.dptName As WorkDepName   " & vbCrLf & _
                    "         , BD.dptName As BgtDepName " & vbCrLf & _
                    "         , (Select Sum(acvAdjustMoney) From actVisa2 V2  " & vbCrLf & _
                    "                   Where V2.acmYear=IsNull(V1.acmYear, V.acmYear)  " & vbCrLf & _
                    "                       And V2.acmNo=IsNull(V1.acmNo, V.acmNo)   " & vbCrLf & _
                    "                       And V2.acvNo=IsNull(V1.acvNo, V.acvNo)  " & vbCrLf & _
                    "                       And V2.acmNo1=IsNull(V1.acmNo1,0)  " & vbCrLf & _
                    "                       And V2.acvNo1=IsNull(V1.acvNo1,0 )   " & vbCrLf & _
                    "           )  As V2AdjustMoney   " & vbCrLf & _
                    "         , (Select Sum(acvAdjustMoney) From  actPayVisa PV  " & vbCrLf & _
                    "                   Where PV.acmYear=IsNull(V1.acmYear, V.acmYear)  " & vbCrLf & _
                    "                       And PV.acmNo=IsNull(V1.acmNo, V.acmNo)   " & vbCrLf & _
                    "                       And PV.acvNo=IsNull(V1.acvNo, V.acvNo)  " & vbCrLf & _
                    "                       And PV.acmNo1=IsNull(V1.acmNo1,0)  " & vbCrLf & _
                    "                       And PV.acvNo1=IsNull(V1.acvNo1,0 )   " & vbCrLf & _
                    "           )  As PVAdjustMoney  " & vbCrLf & _
                    "         , (Select Sum(acvAdjustMoney) From  actPayVisa1 PV1  " & vbCrLf & _
                    "                   Where PV1.acmYear=IsNull(V1.acmYear, V.acmYear)  " & vbCrLf & _
                    "                       And PV1.acmNo=IsNull(V1.acmNo, V.acmNo)   " & vbCrLf & _
                    "                       And PV1.acvNo=IsNull(V1.acvNo, V.acvNo)  " & vbCrLf & _
                    "                       And PV1.acmNo1=IsNull(V1.acmNo1,0)  " & vbCrLf & _
                    "                       And PV1.acvNo1=IsNull(V1.acvNo1,0 )   " & vbCrLf & _
                    "           )  As PV1AdjustMoney  " & vbCrLf & _
                    "         ,  (Select top 1  PP.plnPlanName From codPlanCode PP   " & vbCrLf & _
                    "                    Where PP.codCodeVer=IsNull(V1.acvOutlayYear, V.acvOutlayYear)  " & vbCrLf & _
                    "                       And IsNull(V1.acvPlanCode, V.acvPlanCode) Like  PP.plnPlanCode + '%'  and PP.plnLevel= 4  " & vbCrLf & _
                    "             ) As 分支計畫名稱  " & vbCrLf & _
                    "         ,  (Select top 1  PP.plnPlanCode From codPlanCode PP   " & vbCrLf & _
                    "                    Where PP.codCodeVer=IsNull(V1.acvOutlayYear, V.acvOutlayYear)  " & vbCrLf & _
                    "                       And IsNull(V1.acvPlanCode, V.acvPlanCode) Like  PP.plnPlanCode + '%'  and PP.plnLevel= 4  " & vbCrLf & _
                    "             ) As 分支計畫代碼  " & vbCrLf & _
                    "         ,  (Select top 1  PP.plnPlanName From codPlanCode PP   " & vbCrLf & _
                    "                    Where PP.codCodeVer=IsNull(V1.acvOutlayYear, V.acvOutlayYear)  " & vbCrLf & _
                    "                       And IsNull(V1.acvPlanCode, V.acvPlanCode) Like  PP.plnPlanCode + '%'  and PP.plnLevel= 3  " & vbCrLf & _
                    "             ) As 工作計畫名稱  " & vbCrLf & _
                    "         ,  (Select top 1  PP.plnPlanCode From codPlanCode PP   " & vbCrLf & _
                    "                    Where PP.codCodeVer=IsNull(V1.acvOutlayYear, V.acvOutlayYear)  " & vbCrLf & _
                    "                       And IsNull(V1.acvPlanCode, V.acvPlanCode) Like  PP.plnPlanCode + '%'  and PP.plnLevel= 3  " & vbCrLf & _
                    "             ) As 工作計畫代碼  " & vbCrLf
        ' The plan lookups above and these outlay lookups search within the same code version (the
        ' outlay year). They pick the level-4 or level-3 codPlanCode row, and the level-1
        ' codOutlayCode row, whose code is a prefix of the visa's code through Like code + '%'.
        ' For example, plan code A1203 matches a level-3 row A12 and a level-4 row A1203 when such
        ' rows exist. Top 1 keeps a single match if several qualify.
        tmpTable &= "          ,  (Select top 1  OO.oulOutlayCode From codOutlayCode OO  " & vbCrLf & _
                    "                       Where (OO.codCodeVer = IsNull(V1.acvOutlayYear, V.acvOutlayYear))  " & vbCrLf & _
                    "                               And IsNull(V1.acvOutlayCode, V.acvOutlayCode) Like  OO.oulOutlayCode  + '%'  and OO.oulLevel= 1  " & vbCrLf & _
                    "             ) As 用途別代碼  " & vbCrLf & _
                    "           ,  (Select top 1  OO.oulOutlayName From codOutlayCode OO " & vbCrLf & _
                    "                       Where (OO.codCodeVer = IsNull(V1.acvOutlayYear, V.acvOutlayYear))  " & vbCrLf & _
                    "                             And IsNull(V1.acvOutlayCode, V.acvOutlayCode) Like  OO.oulOutlayCode  + '%'  and OO.oulLevel= 1   " & vbCrLf & _
                    "               ) As 用途別名稱   "
        ' V1 and M1 form a nested join, so an actVisa1 row attaches to V only when its actMain1
        ' header exists; M1 is matched on acmNoPrv when that is set. RD supplies Inspect from the
        ' RptDtl08 row matched on year, number and acmNo1 (0 when there is no split) whose nine
        ' other keys are all 0 or Null. X totals acmMoney and takes the lowest acmNo per word
        ' number within parAcmYear. Joining on X also limits M to that year.
        tmpTable &= "  FROM ( actVisa V Join actMain M ON V.acmYear = M.acmYear AND V.acmNo = M.acmNo )  " & vbCrLf & _
                    "   Left Join ( actVisa1 V1 Join actMain1 M1 ON V1.acmYear = M1.acmYear AND IsNull(V1.acmNoPrv, V1.acmNo) = M1.acmNo AND V1.acmNo1 = M1.acmNo1)  " & vbCrLf & _
                    "       On V1.acmYear =V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo  " & vbCrLf & _
                    "   Left join codPlanCode PN On PN.codCodeVer=IsNull(V1.acvOutlayYear, V.acvOutlayYear)  " & vbCrLf & _
                    "                          And  PN.plnPlanCode=IsNull(V1.acvPlanCode, V.acvPlanCode)  " & vbCrLf & _
                    "   Left Join codOutlayCode O On O.codCodeVer=IsNull(V1.acvOutlayYear, V.acvOutlayYear)  " & vbCrLf & _
                    "                           And  O.oulOutlayCode=IsNull(V1.acvOutlayCode, V.acvOutlayCode)  " & vbCrLf & _
                    "   Left Join RptDtl08 RD On RD.acmYear=IsNull(M1.acmYear, M.acmYear) And RD.acmNo=IsNull(M1.acmNo, M.acmNo) And RD.acmNo1=IsNull(M1.acmNo1,0)   " & vbCrLf & _
                    "                         And IsNull(RD.acvNo,0)=0 And IsNull(RD.acvNo1, 0) =0  " & vbCrLf & _
                    "                         And IsNull(RD.acvNo2,0)=0 And IsNull(acmNo2,0)=0 " & vbCrLf & _
                    "                         And IsNull(RD.acpPayYear,0) =0 And IsNull(RD.acpPayNo,0)=0 And IsNull(RD.acvSubNo,0)=0 " & vbCrLf & _
                    "                         And IsNull(RD.acpPayNo1,0)=0 And IsNull(RD.acvSubNo1,0)=0   " & vbCrLf & _
                    "   Left Join codDepartName DN On DN.dptCode= IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) " & vbCrLf & _
                    "   Left Join codDepartName BD On BD.dptCode= IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) " & vbCrLf & _
                    " Join ( " & vbCrLf & _
                    "           SELECT ISNULL(ISNULL(NULLIF (acmTopWordNum, ''), NULLIF (acmSourWordNum, '')), acmWordNum) AS acmWordNum  " & vbCrLf & _
                    "                       , Z.acmYear, Sum(Z.acmMoney) as acmMoney  " & vbCrLf & _
                    "                       , Min(Z.acmNo) As acmNo " & vbCrLf & _
                    "           FROM actMain Z   Where Z.acmYear=" & CStr(parAcmYear) & vbCrLf & _
                    "           GROUP BY   ISNULL(ISNULL(NULLIF (acmTopWordNum, ''), NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear  " & vbCrLf & _
                    "       ) X ON   ISNULL(ISNULL(NULLIF (M.acmTopWordNum, ''), NULLIF (M.acmSourWordNum, '')), M.acmWordNum) = X.acmWordNum And X.acmyear = M.acmYear " & vbCrLf & _
                    " Where  (IsNull(M1.acmYear, M.acmYear) = " & CStr(parAcmYear) & ")  " & vbCrLf & _
                    "       And  IsNull(M1.acmMarkDate, M.acmMarkDate) >= '" & SqlQuote(parBDate) & "'  And  IsNull(M1.acmMarkDate, M.acmMarkDate)<= '" & SqlQuote(parEDate) & "' " & vbCrLf

        ' parPlanCode may carry its own outlay year as year:code. For example, 113:A12 filters
        ' acvOutlayYear = 113 and plan codes starting with A12. IndexOf > 0 leaves a leading colon
        ' unsplit, and Val turns a non-numeric year part into 0.
        If parPlanCode <> Nothing Then
            If parPlanCode.IndexOf(":") > 0 Then
                Dim tmpArr() As String = parPlanCode.Split(":")
                tmpTable &= " And IsNull(V1.acvOutlayYear, V.acvOutlayYear)= " & Val(tmpArr(0)) & " And IsNull(V1.acvPlanCode, V.acvPlanCode) Like '" & SqlQuote(tmpArr(1)) & "%'  " & vbCrLf
            Else
                ' With no year in the code, parOulYear is used; its default 0 equals Nothing and
                ' falls back to GetWorkCYear(Nothing, 0).
                If parOulYear = Nothing Then
                    tmpTable &= " And IsNull(V1.acvOutlayYear, V.acvOutlayYear)= " & ToolsFun.WebDateFun.GetWorkCYear(Nothing, 0) & " And IsNull(V1.acvPlanCode, V.acvPlanCode) Like '" & SqlQuote(parPlanCode) & "%'  " & vbCrLf
                Else
                    tmpTable &= " And IsNull(V1.acvOutlayYear, V.acvOutlayYear)= " & CStr(parOulYear) & " And IsNull(V1.acvPlanCode, V.acvPlanCode) Like '" & SqlQuote(parPlanCode) & "%'  " & vbCrLf
                End If
            End If
        End If

        ' The work unit must match exactly, while pay name and memo below match anywhere in the
        ' text through %…%.
        If parWorkDep <> Nothing Then
            tmpTable &= " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = '" & SqlQuote(parWorkDep) & "'  " & vbCrLf
        End If

        If parPayName <> Nothing Then
            tmpTable &= " And IsNull(M1.acmPayName, M.acmPayName) Like '%" & SqlQuote(parPayName) & "%' " & vbCrLf
        End If

        ' The money filter compares the header amount from M1 or M, not the net amount the outer
        ' query computes; 0 means no filter.
        If parMoney <> Nothing Then
            tmpTable &= " And IsNull(M1.acmMoney, M.acmMoney) =  " & parMoney & vbCrLf
        End If

        If parMemo <> Nothing Then
            tmpTable &= " And IsNull(M1.acmMemo, M.acmMemo) Like '%" & SqlQuote(parMemo) & "%' " & vbCrLf
        End If

        ' Status "1" keeps lines whose RptDtl08 Inspect is '1', and "2" keeps lines flagged '0' or
        ' not flagged at all, because RD is a left join and Null becomes '0'. Any other value,
        ' including the default "0", adds no condition.
        If parStatusFlag = "1" Then
            tmpTable &= " And IsNull(RD.Inspect,'0')='1'  " & vbCrLf
        ElseIf parStatusFlag = "2" Then
            tmpTable &= " And IsNull(RD.Inspect,'0')='0' " & vbCrLf
        End If

        ' Matches the grouped word number from X, which equals the coalesced word number of M.
        If parAcmWordNum <> Nothing Then
            tmpTable &= " And X.acmWordNum='" & SqlQuote(parAcmWordNum) & "'"
        End If

        ' parWhereTxt is added verbatim inside the inner query. It must start with And and may use
        ' the aliases V, V1, M, M1, PN, O, RD, DN, BD and X; ShowRpt08V1 and GetDT1 pass their
        ' outlay-code conditions this way.
        If parWhereTxt <> Nothing Then
            tmpTable &= parWhereTxt
        End If

        '--勾掉"已沖銷數"之金額為0資料
        Dim tmpSqlTxt As String
        ' The outer query groups DS rows. Its acmMoney is the net remainder: Sum(acvMoney) minus
        ' the three adjustment sums. Every other column takes Max, so within a group each value
        ' may come from a different row. The Chinese-named plan and outlay columns are renamed to
        ' PlanCode, PlanName, WorkPlanCode, WorkPlanName, OulCode and OulName, which are the names
        ' the report builders read.
        tmpSqlTxt = " Select Max(acmYear) As acmYear, Max(acmNo) As acmNo, Max(acmNoPrv) As acmNoPrv,  Max(acmNo1) As acmNo1 " & vbCrLf & _
                                    "        , Max(acmMarkDate) As acmMarkDate, acmWordNum, Max(acmWorkUserNo) As acmWorkUserNo " & vbCrLf & _
                                    "        , Sum(acvMoney) - IsNull(Sum(V2AdjustMoney),0) - IsNull(Sum(PVAdjustMoney),0)- IsNull(Sum(PV1AdjustMoney),0)   As acmMoney " & vbCrLf & _
                                    "        , Max(acmPayName) As acmPayName, acmWordNum, Max(acmMemo) As acmMemo " & vbCrLf & _
                                    "        , Max(acmWorkUnitNo) As acmWorkUnitNo, Max(WorkDepName) As WorkDepName  " & vbCrLf & _
                                    "        , Max(BgtDepName) As BgtDepName " & vbCrLf & _
                                    "        , Max(分支計畫代碼) As PlanCode, Max(分支計畫名稱) As PlanName  " & vbCrLf & _
                                    "        , Max(工作計畫代碼) As WorkPlanCode  " & vbCrLf & _
                                    "        , Max(工作計畫名稱) As WorkPlanName  " & vbCrLf & _
                                    "        , Max(用途別代碼) As OulCode  " & vbCrLf & _
                                    "        , Max(用途別名稱) As OulName  " & vbCrLf & _
                                    "        , Max(Inspect) As Inspect   " & vbCrLf & _
                                    "               From  ( " & vbCrLf
        ' The inner text becomes the derived table DS; its Distinct removes identical join rows
        ' before the outer sums run.
        tmpSqlTxt &= tmpTable
        ' The Having clause drops groups with nothing left. For example, acvMoney 1000 and 1500 in
        ' one group, with adjustments of 200 from actVisa2 and 300 from actPayVisa, gives 2500 −
        ' 200 − 300 = 2000 and the group stays. Adjustments totalling 2500 leave 0 and the group
        ' disappears.
        tmpSqlTxt &= " ) DS " & vbCrLf & _
                                    "  Group By  acmWordNum, acmNo1, 分支計畫代碼,用途別代碼 " & vbCrLf & _
                                    "   Having IsNull(Sum(acvMoney),0)  - IsNull(Sum(V2AdjustMoney), 0)  " & vbCrLf & _
                                    "                                   - IsNull(Sum(PVAdjustMoney), 0) " & vbCrLf & _
                                    "                                   - IsNull(Sum(PV1AdjustMoney), 0) > 0  " & vbCrLf

        tmpSqlTxt &= " Order By "
        ' parOrderTxt replaces the default order and follows Order By unchanged, so it must name
        ' outer columns, aliases or aggregates. The report builders pass Max(工作計畫代碼), Max(分支計畫代碼),
        ' acmMemo, and their break detection depends on rows arriving in that order.
        If parOrderTxt <> Nothing Then
            tmpSqlTxt &= parOrderTxt
        Else
            tmpSqlTxt &= "   acmWordNum, AcmNo, AcmNo1 , 分支計畫代碼 "
        End If
        ' The result is assigned to the function name; nothing is executed here.
        GetInspectSql = tmpSqlTxt
    End Function

    ''' <summary>
    ''' A variant with no outer grouping. It returns one row per distinct inner row, with gross
    ''' acmMoney from M1 or X and one level-4 plan name, 分支計畫. It has no adjustment sums, no
    ''' BgtDepName and no Having test. Its M1 join uses V1.acmNo instead of acmNoPrv. The filters
    ''' follow GetInspectSql's rules, including year:code plan codes and the status values "1" and
    ''' "2".
    ''' </summary>
    Public Shared Function GetInspectSqlV1(ByVal parAcmYear As Integer, ByVal parBDate As String, ByVal parEDate As String, _
            Optional ByVal parOulYear As Integer = 0, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parWorkDep As String = Nothing, Optional ByVal parPayName As String = Nothing, _
            Optional ByVal parMoney As Double = 0, Optional ByVal parMemo As String = Nothing, Optional ByVal parStatusFlag As String = "0", Optional ByVal parAcmWordNum As String = Nothing, _
            Optional ByVal parWhereTxt As String = Nothing, _
            Optional ByVal parOrderTxt As String = Nothing) As String

        parBDate = ToolsFun.WebDateFun.StrToDate(parBDate, 1)
        parEDate = ToolsFun.WebDateFun.StrToDate(parEDate, 1)

        Dim tmpTable As String
        tmpTable = Nothing
        ' This Select is the whole statement, so the Order By added at the end applies to it
        ' directly.
        tmpTable &= " SELECT  Distinct " & vbCrLf & _
                    "           IsNull(M1.acmYear, M.acmYear) As acmYear, IsNull(M1.acmNo, M.acmNo) As acmNo  " & vbCrLf & _
                    "         , IsNull(M1.acmNo1, 0) As acmNo1, IsNull(M1.acmMarkDate, M.acmMarkDate) As acmMarkDate  " & vbCrLf & _
                    "         , ISNULL(ISNULL(NULLIF (M.acmTopWordNum, ''), NULLIF (M.acmSourWordNum, '')), M.acmWordNum) As acmWordNum, IsNull(M1.acmWorkUserNo, M.acmWorkUserNo) As acmWorkUserNo  " & vbCrLf & _
                    "         , PN.plnPlanName, O.oulOutlayName, IsNull(M1.acmMoney, X.acmMoney) As acmMoney " & vbCrLf & _
                    "         , IsNull(M1.acmPayName, M.acmPayName) As acmPayName, IsNull(M1.acmMemo, M.acmMemo) As acmMemo  " & vbCrLf & _
                    "         , IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) As acmWorkUnitNo " & vbCrLf & _
                    "         , IsNull(RD.Inspect,0) As Inspect, DN.dptName As WorkDepName   " & vbCrLf & _
                    "         ,  (Select top 1  PP.plnPlanName From codPlanCode PP   " & vbCrLf & _
                    "                    Where PP.codCodeVer=IsNull(V1.acvOutlayYear, V.acvOutlayYear)  " & vbCrLf & _
                    "                       And IsNull(V1.acvPlanCode, V.acvPlanCode) Like  PP.plnPlanCode + '%'  and PP.plnLevel= 4  " & vbCrLf & _
                    "             ) As 分支計畫  " & vbCrLf & _
                    "  FROM ( actVisa V Join actMain M ON V.acmYear = M.acmYear AND V.acmNo = M.acmNo )  " & vbCrLf & _
                    "   Left Join ( actVisa1 V1 Join actMain1 M1 ON V1.acmYear = M1.acmYear AND V1.acmNo = M1.acmNo AND V1.acmNo1 = M1.acmNo1)  " & vbCrLf & _
                    "       On V1.acmYear =V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo  " & vbCrLf & _
                    "   Left join codPlanCode PN On PN.codCodeVer=IsNull(V1.acvOutlayYear, V.acvOutlayYear)  " & vbCrLf & _
                    "                          And  PN.plnPlanCode=IsNull(V1.acvPlanCode, V.acvPlanCode)  " & vbCrLf & _
                    "   Left Join codOutlayCode O On O.codCodeVer=IsNull(V1.acvOutlayYear, V.acvOutlayYear)  " & vbCrLf & _
                    "                           And  O.oulOutlayCode=IsNull(V1.acvOutlayCode, V.acvOutlayCode)  " & vbCrLf & _
                    "   Left Join RptDtl08 RD On RD.acmYear=IsNull(M1.acmYear, M.acmYear) And RD.acmNo=IsNull(M1.acmNo, M.acmNo) And RD.acmNo1=IsNull(M1.acmNo1,0)   " & vbCrLf & _
                    "                         And IsNull(RD.acvNo,0)=0 And IsNull(RD.acvNo1, 0) =0  " & vbCrLf & _
                    "                         And IsNull(RD.acvNo2,0)=0 And IsNull(acmNo2,0)=0 " & vbCrLf & _
                    "                         And IsNull(RD.acpPayYear,0) =0 And IsNull(RD.acpPayNo,0)=0 And IsNull(RD.acvSubNo,0)=0 " & vbCrLf & _
                    "                         And IsNull(RD.acpPayNo1,0)=0 And IsNull(RD.acvSubNo1,0)=0   " & vbCrLf & _
                    "   Left Join codDepartName DN On DN.dptCode= IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) " & vbCrLf & _
                    " Join ( " & vbCrLf & _
                    "           SELECT ISNULL(ISNULL(NULLIF (acmTopWordNum, ''), NULLIF (acmSourWordNum, '')), acmWordNum) AS acmWordNum  " & vbCrLf & _
                    "                       , Z.acmYear, Sum(Z.acmMoney) as acmMoney  " & vbCrLf & _
                    "           FROM actMain Z   Where Z.acmYear=" & CStr(parAcmYear) & vbCrLf & _
                    "           GROUP BY   ISNULL(ISNULL(NULLIF (acmTopWordNum, ''), NULLIF (acmSourWordNum, '')), acmWordNum), Z.acmYear  " & vbCrLf & _
                    "       ) X ON   ISNULL(ISNULL(NULLIF (M.acmTopWordNum, ''), NULLIF (M.acmSourWordNum, '')), M.acmWordNum) = X.acmWordNum And X.acmyear = M.acmYear " & vbCrLf & _
                    " Where  (IsNull(M1.acmYear, M.acmYear) = " & CStr(parAcmYear) & ")  " & vbCrLf & _
                    "       And  IsNull(M1.acmMarkDate, M.acmMarkDate) >= '" & SqlQuote(parBDate) & "'  And  IsNull(M1.acmMarkDate, M.acmMarkDate)<= '" & SqlQuote(parEDate) & "' " & vbCrLf

        If parPlanCode <> Nothing Then
            If parPlanCode.IndexOf(":") > 0 Then
                Dim tmpArr() As String = parPlanCode.Split(":")
                tmpTable &= " And IsNull(V1.acvOutlayYear, V.acvOutlayYear)= " & Val(tmpArr(0)) & " And IsNull(V1.acvPlanCode, V.acvPlanCode) Like '" & SqlQuote(tmpArr(1)) & "%'  " & vbCrLf
            Else
                If parOulYear = Nothing Then
                    tmpTable &= " And IsNull(V1.acvOutlayYear, V.acvOutlayYear)= " & ToolsFun.WebDateFun.GetWorkCYear(Nothing, 0) & " And IsNull(V1.acvPlanCode, V.acvPlanCode) Like '" & SqlQuote(parPlanCode) & "%'  " & vbCrLf
                Else
                    tmpTable &= " And IsNull(V1.acvOutlayYear, V.acvOutlayYear)= " & CStr(parOulYear) & " And IsNull(V1.acvPlanCode, V.acvPlanCode) Like '" & SqlQuote(parPlanCode) & "%'  " & vbCrLf
                End If
            End If
        End If

        If parWorkDep <> Nothing Then
            tmpTable &= " And IsNull(M1.acmWorkUnitNo, M.acmWorkUnitNo) = '" & SqlQuote(parWorkDep) & "'  " & vbCrLf
        End If

        If parPayName <> Nothing Then
            tmpTable &= " And IsNull(M1.acmPayName, M.acmPayName) Like '%" & SqlQuote(parPayName) & "%' " & vbCrLf
        End If

        ' The displayed acmMoney falls back to X's word-number total, but this filter still
        ' compares M1 or M header money.
        If parMoney <> Nothing Then
            tmpTable &= " And IsNull(M1.acmMoney, M.acmMoney) =  " & parMoney & vbCrLf
        End If

        If parMemo <> Nothing Then
            tmpTable &= " And IsNull(M1.acmMemo, M.acmMemo) Like '%" & SqlQuote(parMemo) & "%' " & vbCrLf
        End If

        If parStatusFlag = "1" Then
            tmpTable &= " And IsNull(RD.Inspect,'0')='1'  " & vbCrLf
        ElseIf parStatusFlag = "2" Then
            tmpTable &= " And IsNull(RD.Inspect,'0')='0' " & vbCrLf
        End If

        If parAcmWordNum <> Nothing Then
            tmpTable &= " And X.acmWordNum='" & SqlQuote(parAcmWordNum) & "'"
        End If

        ' parWhereTxt lands before Order By, so it is still part of the Where clause and must
        ' start with And.
        If parWhereTxt <> Nothing Then
            tmpTable &= parWhereTxt
        End If

        tmpTable &= " Order By "
        If parOrderTxt <> Nothing Then
            tmpTable &= parOrderTxt
        Else
            ' The default order is the coalesced word number, the same expression that groups X.
            tmpTable &= "  ISNULL(ISNULL(NULLIF (M.acmTopWordNum, ''), NULLIF (M.acmSourWordNum, '')), M.acmWordNum) "
        End If
        GetInspectSqlV1 = tmpTable
    End Function

    ''' <summary>
    ''' Passes every argument to GetInspectSql in the same order and returns the DataTable from
    ''' GetDbTable. The columns are those of the outer grouped Select: PlanCode, WorkPlanCode,
    ''' acmMoney and so on.
    ''' </summary>
    Public Shared Function GetInspectDT(ByVal parAcmYear As Integer, ByVal parBDate As String, ByVal parEDate As String, _
            Optional ByVal parOulYear As Integer = 0, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parWorkDep As String = Nothing, Optional ByVal parPayName As String = Nothing, _
            Optional ByVal parMoney As Double = 0, Optional ByVal parMemo As String = Nothing, Optional ByVal parStatusFlag As String = "0", Optional ByVal parAcmWordNum As String = Nothing, _
            Optional ByVal parWhereTxt As String = Nothing, _
            Optional ByVal parOrderTxt As String = Nothing) As DataTable

        Dim tmpSqlTxt As String
        tmpSqlTxt = GetInspectSql(parAcmYear, parBDate, parEDate, parOulYear, parPlanCode, parWorkDep, parPayName, parMoney, parMemo, parStatusFlag, parAcmWordNum, parWhereTxt, parOrderTxt)
        GetInspectDT = ToolsFun.MsDbFun.GetDbTable(tmpSqlTxt)
    End Function

    #Region "referance DataModule.vb"

    ''' <summary>
    ''' Returns a SortedList holding two tables under the keys objDT and objDT1, both with GetDT1's
    ''' ten-column layout. parOulCode decides which side is queried: an empty code fills both, "04"
    ''' fills only objDT, and any other code fills only objDT1. The side that is not queried gets a
    ''' table with the same columns and one empty row.
    ''' </summary>
    Public Shared Function ShowRpt08(Optional ByVal parAcmYear As Integer = Nothing, Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parBDate As String = Nothing, _
                                    Optional ByVal parEDate As String = Nothing, Optional ByVal parWorkDepCode As String = Nothing, Optional ByVal parOulYear As Integer = Nothing, _
                                    Optional ByVal parOulCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing) As SortedList

        ' A year:code outlay code overrides parOulYear. parPlanCode is split afterwards, so its
        ' year wins when both carry one. The year text converts to Integer implicitly, so
        ' non-numeric text before the colon throws.
        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                parOulYear = parOulCode.Split(":")(0)
                parOulCode = parOulCode.Split(":")(1)

            End If
        End If
        If parPlanCode <> Nothing Then
            If parPlanCode.IndexOf(":") > 0 Then
                parOulYear = parPlanCode.Split(":")(0)
                parPlanCode = parPlanCode.Split(":")(1)
            End If
        End If

        Dim tmpDT As DataTable = Nothing
        Dim tmpDT1 As DataTable = Nothing
        Dim tmpDR As DataRow = Nothing
        ' GetDT1 receives Nothing as the outlay code and picks the outlay group by its title flag:
        ' "1" for 04 codes, "2" for 02 and 03 codes.
        If parOulCode = "" Then
            tmpDT = GetDT1(parAcmYear, parBgtDepCode, parBDate, parEDate, parWorkDepCode, parOulYear, Nothing, parPlanCode, parAcmWordNum, "1")
            tmpDT1 = GetDT1(parAcmYear, parBgtDepCode, parBDate, parEDate, parWorkDepCode, parOulYear, Nothing, parPlanCode, parAcmWordNum, "2")
        Else
            If parOulCode = "04" Then
                tmpDT = GetDT1(parAcmYear, parBgtDepCode, parBDate, parEDate, parWorkDepCode, parOulYear, Nothing, parPlanCode, parAcmWordNum, "1")
                ' A placeholder with GetDT1's ten columns and one empty row, standing in for the
                ' 02/03 table when only 04 was asked for.
                tmpDT1 = New DataTable
                tmpDT1.Columns.Add("DataTitle")
                tmpDT1.Columns.Add("PlanName")
                tmpDT1.Columns.Add("Budget")
                tmpDT1.Columns.Add("HelpMoney")
                tmpDT1.Columns.Add("HelpPlan")
                tmpDT1.Columns.Add("HelpName")
                tmpDT1.Columns.Add("Memo")

                tmpDT1.Columns.Add("acmWordNum")
                tmpDT1.Columns.Add("BgtDepName")
                tmpDT1.Columns.Add("WorkDepName")

                tmpDR = tmpDT1.NewRow
                tmpDT1.Rows.Add(tmpDR)
            Else
                ' The same placeholder on the 04 side when a code other than 04 was given.
                tmpDT = New DataTable
                tmpDT.Columns.Add("DataTitle")
                tmpDT.Columns.Add("PlanName")
                tmpDT.Columns.Add("Budget")
                tmpDT.Columns.Add("HelpMoney")
                tmpDT.Columns.Add("HelpPlan")
                tmpDT.Columns.Add("HelpName")
                tmpDT.Columns.Add("Memo")

                tmpDT.Columns.Add("acmWordNum")
                tmpDT.Columns.Add("BgtDepName")
                tmpDT.Columns.Add("WorkDepName")


                tmpDR = tmpDT.NewRow
                tmpDT.Rows.Add(tmpDR)
                tmpDT1 = GetDT1(parAcmYear, parBgtDepCode, parBDate, parEDate, parWorkDepCode, parOulYear, Nothing, parPlanCode, parAcmWordNum, "2")
            End If
        End If


        ' A SortedList keeps its keys in order, so objDT comes before objDT1 when enumerated.
        Dim tmpList As New SortedList

        tmpList.Add("objDT", tmpDT)
        tmpList.Add("objDT1", tmpDT1)

        Return tmpList
    End Function
    ''' <summary>
    ''' Returns the same two-key result as ShowRpt08 but builds both tables here. objDT lists outlay
    ''' codes starting 04, objDT1 lists codes starting 02 or 03, and both are narrowed further by
    ''' parOulCode when given. Titles read 憑證免送審 instead of 就地審計, and only lines whose inspect flag
    ''' is '1' are read.
    ''' </summary>
    Public Shared Function ShowRpt08V1(Optional ByVal parAcmYear As Integer = Nothing, Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parBDate As String = Nothing, _
                                        Optional ByVal parEDate As String = Nothing, Optional ByVal parWorkDepCode As String = Nothing, Optional ByVal parOulYear As Integer = Nothing, _
                                        Optional ByVal parOulCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing) As SortedList
        ' tmpOulWhereTxt is passed as parWhereTxt to GetInspectDT; it is set for the 04 query and
        ' rebuilt for the 02/03 query.
        Dim tmpOulWhereTxt As String = ""

        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                parOulYear = parOulCode.Split(":")(0)
                parOulCode = parOulCode.Split(":")(1)

            End If
        End If
        If parPlanCode <> Nothing Then
            If parPlanCode.IndexOf(":") > 0 Then
                parOulYear = parPlanCode.Split(":")(0)
                parPlanCode = parPlanCode.Split(":")(1)
            End If
        End If

        '計畫1.2.3
        tmpOulWhereTxt = "   And IsNull(V1.acvOutlayCode, V.acvOutlayCode) Like '04%'   "
        ' The caller's code is added on top of the 04 prefix, so a code that does not start with
        ' 04 leaves this table without data rows.
        If parOulCode <> Nothing Then
            tmpOulWhereTxt &= " And IsNull(V1.acvOutlayCode, V.acvOutlayCode) Like '" & SqlQuote(parOulCode) & "%' "
        End If

        Dim tmpDT As DataTable
        ' The status argument 1 is an Integer converted to "1", which selects Inspect '1'. The
        ' order text sorts by work-plan code, then branch-plan code, then memo, and the loop below
        ' finds group breaks by comparing neighbouring rows in that order.
        tmpDT = GetInspectDT(parAcmYear, parBDate, parEDate, parOulYear, parPlanCode, parWorkDepCode, Nothing, 0, Nothing, 1, parAcmWordNum, tmpOulWhereTxt, " Max(工作計畫代碼)  , Max(分支計畫代碼),  acmMemo ")
        ' tmpOldPlanCode holds the current WorkPlanCode and tmpPlanCode the current PlanCode; they
        ' mark work-plan headers and 小計 breaks.
        Dim tmpOldPlanCode As String = "", tmpPlanCode As String = ""
        ' Sums: tmpWorkAcmMoneySum for the current work plan (written to its header),
        ' tmpacmMoneySum for the current branch plan (written to 小計), and tmpTotalAcmMoneySum for
        ' the whole table (written to 合計).
        Dim tmpTotalAcmMoneySum As Double = 0, tmpWorkAcmMoneySum As Double = 0, tmpacmMoneySum As Double = 0
        ' tmpRecIdx is the output index of the current work-plan header; it stays 0, which points
        ' at 合計, until the first header is added.
        Dim tmpRecIdx As Integer = 0

        ' Output layout: DataTitle is repeated on each row, PlanName holds the indented label,
        ' Budget and HelpMoney hold the same amount, HelpPlan holds the memo and HelpName the pay
        ' name. Columns added without a type are String columns, so the Double sums are stored as
        ' text.
        Dim tmpDTv1 As New DataTable
        tmpDTv1.Columns.Add("DataTitle")
        tmpDTv1.Columns.Add("PlanName")
        tmpDTv1.Columns.Add("Budget")
        tmpDTv1.Columns.Add("HelpMoney")
        tmpDTv1.Columns.Add("HelpPlan")
        tmpDTv1.Columns.Add("HelpName")
        tmpDTv1.Columns.Add("Memo")

        tmpDTv1.Columns.Add("acmWordNum")
        tmpDTv1.Columns.Add("BgtDepName")
        tmpDTv1.Columns.Add("WorkDepName")
        Dim i As Integer
        Dim tmpDRv1 As DataRow
        ' Fetched once and reused for every DataTitle in both tables.
        Dim tmpSysOrgName As String = GetSysOrgName()
        ' Row 0 is the 合計 row. Its Budget starts at 0 and is replaced by the grand total after the
        ' loop.
        tmpDRv1 = tmpDTv1.NewRow
        tmpDRv1("DataTitle") = tmpSysOrgName & "申請" & WNumToCNum(parAcmYear) & "年度憑證免送審之補助計畫　　　　單位:元"
        tmpDRv1("PlanName") = "合計"
        tmpDRv1("Budget") = 0
        tmpDRv1("HelpMoney") = 0
        tmpDRv1("HelpPlan") = ""
        tmpDRv1("HelpName") = ""
        tmpDRv1("Memo") = ""
        tmpDTv1.Rows.Add(tmpDRv1)
        If tmpDT.Rows.Count > 0 Then
            ' Example with rows (work plan W1, branch P1, 100), (W1, P1, 50), (W1, P2, 30), (W2,
            ' P3, 20). The output is 合計, W1 header, 100, 50, 小計 150, 30, 小計 30, W2 header, 20, 小計
            ' 20. The W1 header receives 180 when W2 starts, the W2 header receives 20 at the last
            ' row, and 合計 receives 100 + 50 + 30 + 20 = 200.
            For i = 0 To tmpDT.Rows.Count - 1
                ' Same work plan as the previous row: the amount is added to the running work-plan
                ' sum, reading a DBNull amount as 0 through Val.
                If tmpOldPlanCode = tmpDT.Rows(i)("WorkPlanCode") Then
                    tmpWorkAcmMoneySum += Val(tmpDT.Rows(i)("acmMoney") & "")
                    ' On the last row no later break will settle the header, so its sum is written
                    ' now and added to the total.
                    If i = tmpDT.Rows.Count - 1 Then
                        If tmpRecIdx > 0 Then
                            tmpDTv1.Rows(tmpRecIdx)("Budget") = tmpWorkAcmMoneySum
                            tmpDTv1.Rows(tmpRecIdx)("HelpMoney") = tmpWorkAcmMoneySum
                        End If
                        tmpTotalAcmMoneySum += tmpWorkAcmMoneySum
                    End If
                Else
                    ' A new work plan starts. Its header is added with the previous plan's sum as
                    ' a placeholder, and the right figure is written when this plan ends.
                    tmpDRv1 = tmpDTv1.NewRow
                    tmpDRv1("DataTitle") = tmpSysOrgName & "申請" & WNumToCNum(tmpDT.Rows(i)("acmYear")) & "年度憑證免送審之補助計畫　　　　單位:元"
                    tmpDRv1("PlanName") = tmpDT.Rows(i)("WorkPlanName")
                    tmpDRv1("Budget") = tmpWorkAcmMoneySum
                    tmpDRv1("HelpMoney") = tmpWorkAcmMoneySum
                    tmpDRv1("HelpPlan") = ""
                    tmpDRv1("HelpName") = ""
                    tmpDRv1("Memo") = ""
                    tmpDTv1.Rows.Add(tmpDRv1)

                    ' The previous header at tmpRecIdx receives its finished sum. If tmpRecIdx is
                    ' still 0 and this is the last row, the write lands on 合計, which is
                    ' overwritten after the loop.
                    If tmpRecIdx > 0 OrElse i = tmpDT.Rows.Count - 1 Then
                        tmpDTv1.Rows(tmpRecIdx)("Budget") = tmpWorkAcmMoneySum
                        tmpDTv1.Rows(tmpRecIdx)("HelpMoney") = tmpWorkAcmMoneySum
                    End If
                    ' The order matters: the old header is settled and its sum added to the total
                    ' before tmpWorkAcmMoneySum restarts from this row's amount.
                    tmpRecIdx = tmpDTv1.Rows.Count - 1
                    tmpTotalAcmMoneySum += tmpWorkAcmMoneySum
                    ' This assignment converts the cell directly instead of through Val, so a
                    ' DBNull acmMoney throws here.
                    tmpWorkAcmMoneySum = tmpDT.Rows(i)("acmMoney")
                    tmpOldPlanCode = tmpDT.Rows(i)("WorkPlanCode")
                    ' A work plan that begins on the last row has a single detail line, so its
                    ' header and the total are settled at once.
                    If i = tmpDT.Rows.Count - 1 Then
                        tmpDTv1.Rows(tmpRecIdx)("Budget") = tmpWorkAcmMoneySum
                        tmpDTv1.Rows(tmpRecIdx)("HelpMoney") = tmpWorkAcmMoneySum
                        tmpTotalAcmMoneySum += tmpWorkAcmMoneySum
                    End If
                End If
                ' Every input row also yields a detail row. It is added after any header, so it
                ' appears beneath it.
                tmpDRv1 = tmpDTv1.NewRow
                tmpDRv1("DataTitle") = tmpSysOrgName & "申請" & WNumToCNum(tmpDT.Rows(i)("acmYear")) & "年度憑證免送審之補助計畫　　　　單位:元"
                ' The label is six spaces, then the last two characters of PlanCode, then
                ' PlanName. & "" turns a DBNull code into "", so Right returns "". For example,
                ' PlanCode A1203 puts "03" before the name.
                tmpDRv1("PlanName") = "      " & Right(tmpDT.Rows(i)("PlanCode") & "", 2) & tmpDT.Rows(i)("PlanName")
                tmpDRv1("Budget") = tmpDT.Rows(i)("acmMoney")
                tmpDRv1("HelpMoney") = tmpDT.Rows(i)("acmMoney")
                tmpDRv1("HelpPlan") = tmpDT.Rows(i)("acmMemo")
                tmpDRv1("HelpName") = tmpDT.Rows(i)("acmPayName")
                tmpDRv1("Memo") = ""
                tmpDRv1("acmWordNum") = tmpDT.Rows(i)("acmWordNum")
                tmpDRv1("WorkDepName") = tmpDT.Rows(i)("WorkDepName")
                tmpDRv1("BgtDepName") = tmpDT.Rows(i)("BgtDepName")

                tmpDTv1.Rows.Add(tmpDRv1)
                ' The branch-plan running sum reads a DBNull amount as 0 through Val.
                tmpacmMoneySum += Val(tmpDT.Rows(i)("acmMoney") & "")
                ' While another row follows, a 小計 row is written when that row's PlanCode differs
                ' from the current one. tmpPlanCode is seeded from row 0 on the first pass.
                If i + 1 <= tmpDT.Rows.Count - 1 Then
                    If i = 0 Then tmpPlanCode = tmpDT.Rows(i)("PlanCode")
                    ' Breaks compare PlanCode only. A change of work plan that keeps the same
                    ' branch code on both sides writes no 小計 between them.
                    If tmpPlanCode <> tmpDT.Rows(i + 1)("PlanCode") Then
                        tmpDRv1 = tmpDTv1.NewRow
                        tmpDRv1("DataTitle") = tmpSysOrgName & "申請" & WNumToCNum(tmpDT.Rows(i)("acmYear")) & "年度憑證免送審之補助計畫　　　　單位:元"
                        tmpDRv1("PlanName") = "          小計"
                        tmpDRv1("Budget") = tmpacmMoneySum
                        tmpDRv1("HelpMoney") = tmpacmMoneySum
                        tmpDRv1("HelpPlan") = ""
                        tmpDRv1("HelpName") = ""
                        tmpDRv1("Memo") = ""
                        tmpDTv1.Rows.Add(tmpDRv1)
                        tmpacmMoneySum = 0
                        tmpPlanCode = tmpDT.Rows(i + 1)("PlanCode")
                    End If
                Else
                    ' The last row closes the running branch sum with a 小計 row whose label has
                    ' less leading space than a mid-table 小計.
                    If i = tmpDT.Rows.Count - 1 Then
                        tmpDRv1 = tmpDTv1.NewRow
                        tmpDRv1("DataTitle") = tmpSysOrgName & "申請" & WNumToCNum(tmpDT.Rows(i)("acmYear")) & "年度憑證免送審之補助計畫　　　　單位:元"
                        tmpDRv1("PlanName") = "       小計"
                        tmpDRv1("Budget") = tmpacmMoneySum
                        tmpDRv1("HelpMoney") = tmpacmMoneySum
                        tmpDRv1("HelpPlan") = ""
                        tmpDRv1("HelpName") = ""
                        tmpDRv1("Memo") = ""
                        tmpDTv1.Rows.Add(tmpDRv1)
                        tmpacmMoneySum = 0
                    End If

                End If

            Next
            ' The grand total is the sum of the settled work-plan figures, which add up to the
            ' detail amounts.
            tmpDTv1.Rows(0)("Budget") = tmpTotalAcmMoneySum
            tmpDTv1.Rows(0)("HelpMoney") = tmpTotalAcmMoneySum
        Else
            ' With no data, the table holds 合計 with 0 plus one row that carries only DataTitle.
            tmpDRv1 = tmpDTv1.NewRow
            tmpDRv1("DataTitle") = tmpSysOrgName & "申請" & WNumToCNum(parAcmYear) & "年度憑證免送審之補助計畫　　　　單位:元"
            tmpDTv1.Rows.Add(tmpDRv1)
        End If


        '計畫4
        tmpOulWhereTxt = "   And ( IsNull(V1.acvOutlayCode, V.acvOutlayCode) Like '02%' Or IsNull(V1.acvOutlayCode, V.acvOutlayCode) Like '03%')   "
        ' The second query covers outlay codes starting 02 or 03. parOulCode narrows it in the
        ' same way, so a code starting 04 leaves this table without data rows.
        If parOulCode <> Nothing Then
            tmpOulWhereTxt &= " And IsNull(V1.acvOutlayCode, V.acvOutlayCode) Like '" & SqlQuote(parOulCode) & "%' "
        End If

        ' Same arguments and order text as the first query; only the outlay condition differs.
        tmpDT = GetInspectDT(parAcmYear, parBDate, parEDate, parOulYear, parPlanCode, parWorkDepCode, Nothing, 0, Nothing, 1, parAcmWordNum, tmpOulWhereTxt, " Max(工作計畫代碼)  , Max(分支計畫代碼),  acmMemo ")

        ' objDT1 gets the same ten columns, with the 委託辦理事項 title.
        Dim tmpDTv2 As New DataTable
        tmpDTv2.Columns.Add("DataTitle")
        tmpDTv2.Columns.Add("PlanName")
        tmpDTv2.Columns.Add("Budget")
        tmpDTv2.Columns.Add("HelpMoney")
        tmpDTv2.Columns.Add("HelpPlan")
        tmpDTv2.Columns.Add("HelpName")
        tmpDTv2.Columns.Add("Memo")

        tmpDTv2.Columns.Add("acmWordNum")
        tmpDTv2.Columns.Add("BgtDepName")
        tmpDTv2.Columns.Add("WorkDepName")
        tmpDRv1 = tmpDTv2.NewRow
        tmpDRv1("DataTitle") = tmpSysOrgName & "申請" & WNumToCNum(parAcmYear) & "年度憑證免送審之委託辦理事項　　　　單位:元"
        tmpDRv1("PlanName") = "合計"
        tmpDRv1("Budget") = 0
        tmpDRv1("HelpMoney") = 0
        tmpDRv1("HelpPlan") = ""
        tmpDRv1("HelpName") = ""
        tmpDRv1("Memo") = ""
        tmpDTv2.Rows.Add(tmpDRv1)
        ' All group state is reset so that keys and sums from the first table do not carry into
        ' the second.
        tmpPlanCode = ""
        tmpOldPlanCode = ""

        tmpTotalAcmMoneySum = 0
        tmpWorkAcmMoneySum = 0
        tmpacmMoneySum = 0
        tmpRecIdx = 0
        If tmpDT.Rows.Count > 0 Then
            For i = 0 To tmpDT.Rows.Count - 1
                If tmpOldPlanCode = tmpDT.Rows(i)("WorkPlanCode") Then
                    tmpWorkAcmMoneySum += Val(tmpDT.Rows(i)("acmMoney") & "")
                    If i = tmpDT.Rows.Count - 1 Then
                        If tmpRecIdx > 0 Then
                            tmpDTv2.Rows(tmpRecIdx)("Budget") = tmpWorkAcmMoneySum
                            tmpDTv2.Rows(tmpRecIdx)("HelpMoney") = tmpWorkAcmMoneySum
                        End If
                        tmpTotalAcmMoneySum += tmpWorkAcmMoneySum
                    End If
                Else
                    ' Here the new header starts at 0 instead of the previous plan's sum.
                    tmpDRv1 = tmpDTv2.NewRow
                    tmpDRv1("DataTitle") = tmpSysOrgName & "申請" & WNumToCNum(tmpDT.Rows(i)("acmYear")) & "年度憑證免送審之委託辦理事項　　　　單位:元"
                    tmpDRv1("PlanName") = tmpDT.Rows(i)("WorkPlanName")
                    tmpDRv1("Budget") = 0
                    tmpDRv1("HelpMoney") = 0
                    tmpDRv1("HelpPlan") = ""
                    tmpDRv1("HelpName") = ""
                    tmpDRv1("Memo") = ""
                    tmpDTv2.Rows.Add(tmpDRv1)
                    ' The previous header is settled only when tmpRecIdx > 0, so 合計 is never
                    ' written here.
                    If tmpRecIdx > 0 Then
                        tmpDTv2.Rows(tmpRecIdx)("Budget") = tmpWorkAcmMoneySum
                        tmpDTv2.Rows(tmpRecIdx)("HelpMoney") = tmpWorkAcmMoneySum
                    End If
                    tmpRecIdx = tmpDTv2.Rows.Count - 1
                    tmpTotalAcmMoneySum += tmpWorkAcmMoneySum
                    tmpWorkAcmMoneySum = tmpDT.Rows(i)("acmMoney")
                    tmpOldPlanCode = tmpDT.Rows(i)("WorkPlanCode")
                    If i = tmpDT.Rows.Count - 1 Then
                        tmpDTv2.Rows(tmpRecIdx)("Budget") = tmpWorkAcmMoneySum
                        tmpDTv2.Rows(tmpRecIdx)("HelpMoney") = tmpWorkAcmMoneySum
                        tmpTotalAcmMoneySum += tmpWorkAcmMoneySum
                    End If
                End If
                tmpDRv1 = tmpDTv2.NewRow
                tmpDRv1("DataTitle") = tmpSysOrgName & "申請" & WNumToCNum(tmpDT.Rows(i)("acmYear")) & "年度憑證免送審之委託辦理事項　　　　單位:元"
                tmpDRv1("PlanName") = "      " & Right(tmpDT.Rows(i)("PlanCode") & "", 2) & tmpDT.Rows(i)("PlanName")
                tmpDRv1("Budget") = tmpDT.Rows(i)("acmMoney")
                tmpDRv1("HelpMoney") = tmpDT.Rows(i)("acmMoney")
                tmpDRv1("HelpPlan") = tmpDT.Rows(i)("acmMemo")
                tmpDRv1("HelpName") = tmpDT.Rows(i)("acmPayName")
                tmpDRv1("Memo") = ""
                tmpDRv1("acmWordNum") = tmpDT.Rows(i)("acmWordNum")
                tmpDRv1("WorkDepName") = tmpDT.Rows(i)("WorkDepName")
                tmpDRv1("BgtDepName") = tmpDT.Rows(i)("BgtDepName")

                tmpDTv2.Rows.Add(tmpDRv1)
                tmpacmMoneySum += Val(tmpDT.Rows(i)("acmMoney") & "")
                If i + 1 <= tmpDT.Rows.Count - 1 Then
                    If i = 0 Then tmpPlanCode = tmpDT.Rows(i)("PlanCode")
                    If tmpPlanCode <> tmpDT.Rows(i + 1)("PlanCode") Then
                        tmpDRv1 = tmpDTv2.NewRow
                        tmpDRv1("DataTitle") = tmpSysOrgName & "申請" & WNumToCNum(tmpDT.Rows(i)("acmYear")) & "年度憑證免送審之委託辦理事項　　　　單位:元"
                        tmpDRv1("PlanName") = "          小計"
                        tmpDRv1("Budget") = tmpacmMoneySum
                        tmpDRv1("HelpMoney") = tmpacmMoneySum
                        tmpDRv1("HelpPlan") = ""
                        tmpDRv1("HelpName") = ""
                        tmpDRv1("Memo") = ""
                        tmpDTv2.Rows.Add(tmpDRv1)
                        tmpacmMoneySum = 0
                        tmpPlanCode = tmpDT.Rows(i + 1)("PlanCode")
                    End If
                Else
                    If i = tmpDT.Rows.Count - 1 Then
                        tmpDRv1 = tmpDTv2.NewRow
                        tmpDRv1("DataTitle") = tmpSysOrgName & "申請" & WNumToCNum(tmpDT.Rows(i)("acmYear")) & "年度憑證免送審之委託辦理事項　　　　單位:元"
                        tmpDRv1("PlanName") = "       小計"
                        tmpDRv1("Budget") = tmpacmMoneySum
                        tmpDRv1("HelpMoney") = tmpacmMoneySum
                        tmpDRv1("HelpPlan") = ""
                        tmpDRv1("HelpName") = ""
                        tmpDRv1("Memo") = ""
                        tmpDTv2.Rows.Add(tmpDRv1)
                        tmpacmMoneySum = 0
                    End If

                End If

            Next
            ' The grand total for the 02/03 table goes into its own 合計 row.
            tmpDTv2.Rows(0)("Budget") = tmpTotalAcmMoneySum
            tmpDTv2.Rows(0)("HelpMoney") = tmpTotalAcmMoneySum
        Else
            ' Without data, objDT1 keeps 合計 with 0 and one title-only row, as objDT does.
            tmpDRv1 = tmpDTv2.NewRow
            tmpDRv1("DataTitle") = tmpSysOrgName & "申請" & WNumToCNum(parAcmYear) & "年度憑證免送審之委託辦理事項　　　　單位:元"
            tmpDTv2.Rows.Add(tmpDRv1)
        End If

        ' Same keys as ShowRpt08, so callers can read either method's result the same way.
        Dim tmpList As New SortedList

        tmpList.Add("objDT", tmpDTv1)
        tmpList.Add("objDT1", tmpDTv2)

        Return tmpList
    End Function

    ''' <summary>
    ''' Builds one report table for ShowRpt08. parTitleFlag "1" selects outlay codes starting 04
    ''' with the 補助計畫 title; "2" selects 02 and 03 codes with the 委託或共同辦理事項 title. Rows, breaks and
    ''' sums follow the same walk as ShowRpt08V1's first table. Any other flag leaves both the title
    ''' and the outlay condition empty, so lines of every outlay code are listed.
    ''' </summary>
    Private Shared Function GetDT1(Optional ByVal parAcmYear As Integer = Nothing, Optional ByVal parBgtDepCode As String = Nothing, Optional ByVal parBDate As String = Nothing, _
                                     Optional ByVal parEDate As String = Nothing, Optional ByVal parWorkDepCode As String = Nothing, Optional ByVal parOulYear As Integer = Nothing, _
                                     Optional ByVal parOulCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parTitleFlag As String = "1") As DataTable
        Dim tmpOrgName As String = GetSysOrgName()
        Dim tmpNewTitle As String = ""
        ' The title is built once and stamped on every row of the table.
        Select Case parTitleFlag
            Case "1"
                tmpNewTitle = tmpOrgName & "申請" & WNumToCNum(parAcmYear) & "年度就地審計之補助計畫　　　　單位:元"
            Case "2"
                tmpNewTitle = tmpOrgName & "申請" & WNumToCNum(parAcmYear) & "年度就地審計之委託或共同辦理事項　　　　單位:元"
        End Select

        Dim tmpOulWhereTxt As String = ""

        ' A year:code value sets parOulYear and strips the year. ShowRpt08 has already split its
        ' own plan code and passes Nothing as the outlay code, so in that path no colon arrives
        ' here.
        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                parOulYear = parOulCode.Split(":")(0)
                parOulCode = parOulCode.Split(":")(1)

            End If
        End If
        If parPlanCode <> Nothing Then
            If parPlanCode.IndexOf(":") > 0 Then
                parOulYear = parPlanCode.Split(":")(0)
                parPlanCode = parPlanCode.Split(":")(1)
            End If
        End If

        '計畫1.2.3
        Select Case parTitleFlag
            ' The 04 condition goes in as parWhereTxt, so it joins GetInspectSql's inner Where
            ' with its leading And.
            Case "1"
                tmpOulWhereTxt = "   And IsNull(V1.acvOutlayCode, V.acvOutlayCode) Like '04%' "
            ' The 02/03 condition is enclosed in parentheses so the Or stays inside this one And
            ' term.
            Case "2"
                tmpOulWhereTxt = "   And ( IsNull(V1.acvOutlayCode, V.acvOutlayCode) Like '02%' Or IsNull(V1.acvOutlayCode, V.acvOutlayCode) Like '03%')   "
        End Select

        Dim tmpDT As DataTable
        ' Status 1 restricts the rows to Inspect '1'. The order text groups rows by work plan,
        ' then branch plan, and the break logic below depends on it.
        tmpDT = GetInspectDT(parAcmYear, parBDate, parEDate, parOulYear, parPlanCode, parWorkDepCode, Nothing, 0, Nothing, 1, parAcmWordNum, tmpOulWhereTxt, " Max(工作計畫代碼)  , Max(分支計畫代碼),  acmMemo ")
        Dim tmpOldPlanCode As String = "", tmpPlanCode As String = ""
        Dim tmpTotalAcmMoneySum As Double = 0, tmpWorkAcmMoneySum As Double = 0, tmpacmMoneySum As Double = 0
        Dim tmpRecIdx As Integer = 0

        Dim tmpDTv1 As New DataTable
        tmpDTv1.Columns.Add("DataTitle")
        tmpDTv1.Columns.Add("PlanName")
        tmpDTv1.Columns.Add("Budget")
        tmpDTv1.Columns.Add("HelpMoney")
        tmpDTv1.Columns.Add("HelpPlan")
        tmpDTv1.Columns.Add("HelpName")
        tmpDTv1.Columns.Add("Memo")

        tmpDTv1.Columns.Add("acmWordNum")
        tmpDTv1.Columns.Add("BgtDepName")
        tmpDTv1.Columns.Add("WorkDepName")
        Dim i As Integer
        Dim tmpDRv1 As DataRow

        ' 合計 is row 0 and keeps Budget 0 until the grand total is written after the loop.
        tmpDRv1 = tmpDTv1.NewRow
        tmpDRv1("DataTitle") = tmpNewTitle
        tmpDRv1("PlanName") = "合計"
        tmpDRv1("Budget") = 0
        tmpDRv1("HelpMoney") = 0
        tmpDRv1("HelpPlan") = ""
        tmpDRv1("HelpName") = ""
        tmpDRv1("Memo") = ""
        tmpDTv1.Rows.Add(tmpDRv1)
        ' With no data rows, the Else branch adds only a title row.
        If tmpDT.Rows.Count > 0 Then
            For i = 0 To tmpDT.Rows.Count - 1
                ' Equality with the previous WorkPlanCode means the row belongs to the open
                ' work-plan group.
                If tmpOldPlanCode = tmpDT.Rows(i)("WorkPlanCode") Then
                    tmpWorkAcmMoneySum += Val(tmpDT.Rows(i)("acmMoney") & "")
                    If i = tmpDT.Rows.Count - 1 Then
                        If tmpRecIdx > 0 Then
                            tmpDTv1.Rows(tmpRecIdx)("Budget") = tmpWorkAcmMoneySum
                            tmpDTv1.Rows(tmpRecIdx)("HelpMoney") = tmpWorkAcmMoneySum
                        End If
                        tmpTotalAcmMoneySum += tmpWorkAcmMoneySum
                    End If
                Else
                    ' The header takes WorkPlanName of the first row of the group. Its Budget is
                    ' provisional until the group closes.
                    tmpDRv1 = tmpDTv1.NewRow
                    tmpDRv1("DataTitle") = tmpNewTitle
                    tmpDRv1("PlanName") = tmpDT.Rows(i)("WorkPlanName")
                    tmpDRv1("Budget") = tmpWorkAcmMoneySum
                    tmpDRv1("HelpMoney") = tmpWorkAcmMoneySum
                    tmpDRv1("HelpPlan") = ""
                    tmpDRv1("HelpName") = ""
                    tmpDRv1("Memo") = ""
                    tmpDTv1.Rows.Add(tmpDRv1)

                    ' OrElse lets a table whose first work plan is also its last row write to
                    ' index 0; the grand total replaces that value afterwards.
                    If tmpRecIdx > 0 OrElse i = tmpDT.Rows.Count - 1 Then
                        tmpDTv1.Rows(tmpRecIdx)("Budget") = tmpWorkAcmMoneySum
                        tmpDTv1.Rows(tmpRecIdx)("HelpMoney") = tmpWorkAcmMoneySum
                    End If
                    tmpRecIdx = tmpDTv1.Rows.Count - 1
                    tmpTotalAcmMoneySum += tmpWorkAcmMoneySum
                    ' The first amount of a work plan is assigned rather than added, because the
                    ' earlier groups' sums are already in tmpTotalAcmMoneySum.
                    tmpWorkAcmMoneySum = tmpDT.Rows(i)("acmMoney")
                    tmpOldPlanCode = tmpDT.Rows(i)("WorkPlanCode")
                    If i = tmpDT.Rows.Count - 1 Then
                        tmpDTv1.Rows(tmpRecIdx)("Budget") = tmpWorkAcmMoneySum
                        tmpDTv1.Rows(tmpRecIdx)("HelpMoney") = tmpWorkAcmMoneySum
                        tmpTotalAcmMoneySum += tmpWorkAcmMoneySum
                    End If
                End If
                ' HelpPlan and HelpName copy the grouped Max(acmMemo) and Max(acmPayName), so a
                ' group with several payees shows only the highest value.
                tmpDRv1 = tmpDTv1.NewRow
                tmpDRv1("DataTitle") = tmpNewTitle
                tmpDRv1("PlanName") = "      " & Right(tmpDT.Rows(i)("PlanCode") & "", 2) & tmpDT.Rows(i)("PlanName")
                tmpDRv1("Budget") = tmpDT.Rows(i)("acmMoney")
                tmpDRv1("HelpMoney") = tmpDT.Rows(i)("acmMoney")
                tmpDRv1("HelpPlan") = tmpDT.Rows(i)("acmMemo")
                tmpDRv1("HelpName") = tmpDT.Rows(i)("acmPayName")
                tmpDRv1("Memo") = ""
                tmpDRv1("acmWordNum") = tmpDT.Rows(i)("acmWordNum")
                tmpDRv1("WorkDepName") = tmpDT.Rows(i)("WorkDepName")
                tmpDRv1("BgtDepName") = tmpDT.Rows(i)("BgtDepName")

                tmpDTv1.Rows.Add(tmpDRv1)
                tmpacmMoneySum += Val(tmpDT.Rows(i)("acmMoney") & "")
                ' Lookahead to row i + 1 decides whether this detail ends its branch plan; the
                ' index check keeps the lookahead inside the table.
                If i + 1 <= tmpDT.Rows.Count - 1 Then
                    If i = 0 Then tmpPlanCode = tmpDT.Rows(i)("PlanCode")
                    If tmpPlanCode <> tmpDT.Rows(i + 1)("PlanCode") Then
                        tmpDRv1 = tmpDTv1.NewRow
                        tmpDRv1("DataTitle") = tmpNewTitle
                        tmpDRv1("PlanName") = "          小計"
                        tmpDRv1("Budget") = tmpacmMoneySum
                        tmpDRv1("HelpMoney") = tmpacmMoneySum
                        tmpDRv1("HelpPlan") = ""
                        tmpDRv1("HelpName") = ""
                        tmpDRv1("Memo") = ""
                        tmpDTv1.Rows.Add(tmpDRv1)
                        tmpacmMoneySum = 0
                        tmpPlanCode = tmpDT.Rows(i + 1)("PlanCode")
                    End If
                Else
                    ' When no row follows, the open branch plan is closed with a 小計 row.
                    If i = tmpDT.Rows.Count - 1 Then
                        tmpDRv1 = tmpDTv1.NewRow
                        tmpDRv1("DataTitle") = tmpNewTitle
                        tmpDRv1("PlanName") = "       小計"
                        tmpDRv1("Budget") = tmpacmMoneySum
                        tmpDRv1("HelpMoney") = tmpacmMoneySum
                        tmpDRv1("HelpPlan") = ""
                        tmpDRv1("HelpName") = ""
                        tmpDRv1("Memo") = ""
                        tmpDTv1.Rows.Add(tmpDRv1)
                        tmpacmMoneySum = 0
                    End If

                End If

            Next
            ' Replaces the 0 on 合計 with the total of every work-plan group.
            tmpDTv1.Rows(0)("Budget") = tmpTotalAcmMoneySum
            tmpDTv1.Rows(0)("HelpMoney") = tmpTotalAcmMoneySum
        Else
            tmpDRv1 = tmpDTv1.NewRow
            tmpDRv1("DataTitle") = tmpNewTitle
            tmpDTv1.Rows.Add(tmpDRv1)
        End If

        ' The caller receives this table directly; ShowRpt08 stores it under objDT or objDT1.
        Return tmpDTv1

    End Function
    ''' <summary>
    ''' Writes one inspect choice as a single batch on the caller's command. It deletes the matching
    ''' RptDtl08 rows, inserts a row with inspect '1' when parInspect is True, and then sets inspect
    ''' to '1' or '0' on the most specific visa or pay-visa row the keys name. Keys left at -1 count
    ''' as not given in the Delete and are stored as -1 by the Insert. parAcvNo defaults to 0 and
    ''' filters only when above 0.
    ''' </summary>
    Public Shared Sub UpdateInspectData(ByVal parSqlCm As SqlClient.SqlCommand, ByVal parInspect As Boolean, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, _
                                    Optional ByVal parAcvNo As Integer = Nothing, Optional ByVal parAcmNo1 As Integer = -1, Optional ByVal parAcvNo1 As Integer = -1, _
                                    Optional ByVal parAcmNo2 As Integer = -1, Optional ByVal parAcvNo2 As Integer = -1, _
                                    Optional ByVal parAcpPayYear As Integer = -1, Optional ByVal parAcpPayNo As Integer = -1, Optional ByVal parAcvSubNo As Integer = -1, Optional ByVal parAcpPayNo1 As Integer = -1, Optional ByVal parAcvSubNo1 As Integer = -1)
        ' The Delete runs before the optional Insert, so checking twice leaves one row for these
        ' keys and unchecking leaves none.
        Dim tmpSqlTxt As String
        '有勾選時,點選後更新欄位資料
        tmpSqlTxt = " Delete From  RptDtl08 Where  " & _
                                     "      acmYear   =" & parAcmYear & _
                                     "     And  acmNo      = " & parAcmNo

        ' Each further key narrows the Delete only when supplied, and an omitted key matches any
        ' value. For example, year 112, number 5 and acmNo1 2 delete every RptDtl08 row of 112/5
        ' with acmNo1 = 2, whatever its acvNo.
        If parAcvNo > 0 Then
            tmpSqlTxt &= " And acvNo =  " & parAcvNo

        End If

        If parAcmNo1 > -1 Then
            tmpSqlTxt &= " And acmNo1 =  " & parAcmNo1

        End If
        If parAcvNo1 > -1 Then
            tmpSqlTxt &= " And acvNo1 =  " & parAcvNo1
        End If

        If parAcmNo2 > -1 Then
            tmpSqlTxt &= " And acmNo2 =  " & parAcmNo2
        End If
        If parAcvNo2 > -1 Then
            tmpSqlTxt &= " And acvNo2 =  " & parAcvNo2
        End If

        If parAcpPayYear > -1 Then
            tmpSqlTxt &= " And acpPayYear =  " & parAcpPayYear
        End If
        If parAcpPayNo > -1 Then
            tmpSqlTxt &= " And acpPayNo =  " & parAcpPayNo
        End If

        If parAcvSubNo > -1 Then
            tmpSqlTxt &= " And AcvSubNo =  " & parAcvSubNo
        End If

        If parAcpPayNo1 > -1 Then
            tmpSqlTxt &= " And acpPayNo1 =  " & parAcpPayNo1
        End If

        If parAcvSubNo1 > -1 Then
            tmpSqlTxt &= " And AcvSubNo1 =  " & parAcvSubNo1
        End If


        ' The Insert writes every key as given, including -1 for keys not supplied and 0 for the
        ' default acvNo.
        If parInspect Then
            tmpSqlTxt &= "  ; Insert Into RptDtl08 ( " & _
                                "   acmYear, acmNo,  acvNo  " & _
                                ", acmNo1, acvNo1  " & _
                                ", acmNo2, acvNo2  " & _
                                ", acpPayYear, acpPayNo, acvSubNo  " & _
                                ", acpPayNo1, acvSubNo1, inspect  " & _
                                ") Values (   " & _
                                " " & parAcmYear & ", " & parAcmNo & ", " & parAcvNo & _
                                " , " & parAcmNo1 & ", " & parAcvNo1 & _
                                " , " & parAcmNo2 & ", " & parAcvNo2 & _
                                " , " & parAcpPayYear & ", " & parAcpPayNo & ", " & parAcvSubNo & _
                                " , " & parAcpPayNo1 & ", " & parAcvSubNo1 & _
                                " , '1' " & " ) "
        End If
        ' The table to update is chosen from the most specific key present: acpPayNo1 > 0 selects
        ' actPayVisa1, then acpPayNo actPayVisa, acmNo2 actVisa2, acmNo1 actVisa1, otherwise
        ' actVisa. For example, giving only acmNo1 2 and acvNo1 1 updates actVisa1. Each Where
        ' lists every key up to its level, so those keys need their real values for a row to
        ' match.
        If parAcpPayNo1 > 0 Then
            tmpSqlTxt &= " ; Update  actPayVisa1 Set inspect='" & IIf(parInspect, "1", "0") & "'" & vbCrLf & _
                                     "           Where acmYear=" & parAcmYear & " And acmNo=" & parAcmNo & " And acvNo=" & parAcvNo & _
                                     "                   And acmNo1=" & parAcmNo1 & " And acvNo1=" & parAcvNo1 & _
                                     "                   And acmNo2=" & parAcmNo2 & " And acvNo2=" & parAcvNo2 & _
                                     "                   And acpPayYear=" & parAcpPayYear & " And acppayNo=" & parAcpPayNo & " And acvSubNo=" & parAcvSubNo & _
                                     "                   And acppayNo1=" & parAcpPayNo1 & " And acvSubNo1=" & parAcvSubNo1
        ElseIf parAcpPayNo > 0 Then
            ' The actPayVisa update matches up to acvSubNo, leaving out the actPayVisa1 keys.
            tmpSqlTxt &= "; Update  actPayVisa Set inspect='" & IIf(parInspect, "1", "0") & "'" & vbCrLf & _
                                    "           Where acmYear=" & parAcmYear & " And acmNo=" & parAcmNo & " And acvNo=" & parAcvNo & _
                                    "                   And acmNo1=" & parAcmNo1 & " And acvNo1=" & parAcvNo1 & _
                                    "                   And acmNo2=" & parAcmNo2 & " And acvNo2=" & parAcvNo2 & _
                                    "                   And acpPayYear=" & parAcpPayYear & " And acppayNo=" & parAcpPayNo & " And acvSubNo=" & parAcvSubNo

        ElseIf parAcmNo2 > 0 Then
            ' The actVisa2 update matches year, number, acvNo and both split levels.
            tmpSqlTxt &= "; Update  actVisa2 Set inspect='" & IIf(parInspect, "1", "0") & "'" & vbCrLf & _
                                    "           Where acmYear=" & parAcmYear & " And acmNo=" & parAcmNo & " And acvNo=" & parAcvNo & _
                                    "                   And acmNo1=" & parAcmNo1 & " And acvNo1=" & parAcvNo1 & _
                                    "                   And acmNo2=" & parAcmNo2 & " And acvNo2=" & parAcvNo2
        ElseIf parAcmNo1 > 0 Then
            tmpSqlTxt &= "; Update  actVisa1 Set inspect='" & IIf(parInspect, "1", "0") & "'" & vbCrLf & _
                                     "           Where acmYear=" & parAcmYear & " And acmNo=" & parAcmNo & " And acvNo=" & parAcvNo & _
                                     "                   And acmNo1=" & parAcmNo1 & " And acvNo1=" & parAcvNo1

        Else
            ' Fallback for a top-level line: only year, number and acvNo identify the actVisa row.
            tmpSqlTxt &= "; Update  actVisa Set inspect='" & IIf(parInspect, "1", "0") & "'" & vbCrLf & _
                                      "           Where acmYear=" & parAcmYear & " And acmNo=" & parAcmNo & " And acvNo=" & parAcvNo
        End If


        With parSqlCm
            ' Parameters are cleared because every value is written into the text. The caller's
            ' SqlCommand is then handed to GetDbVal with this batch as its CommandText.
            .Parameters.Clear()
            .CommandText = tmpSqlTxt
            Try
                ToolsFun.MsDbFun.GetDbVal(parSqlCm)
            Catch ex As Exception
                ' The exception is rethrown, so the caller sees any failure of the batch.
                Throw ex
            End Try
        End With

    End Sub

#End Region

#Region "基本暫存資料表"
    Public Shared Function CreateNewBaseSQLTmpDT(Optional ByVal EDateStr As String = Nothing, Optional ByVal SDateStr As String = Nothing, _
                             Optional ByVal acmYear As Integer = Nothing, Optional ByVal parOulCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing, _
                             Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parPassFlag As String = Nothing, Optional ByVal parAcmBgtDepCode As String = Nothing, _
                             Optional ByVal parAcmWorkDepCode As String = Nothing, Optional ByVal parAcmMemo As String = Nothing, Optional ByVal parInspectFlag As String = Nothing, _
                             Optional ByVal parAcvMoney As Double = Nothing, _
                             Optional ByVal TmpTableName As String = Nothing, Optional ByRef Conn As SqlClient.SqlConnection = Nothing) As String
        Dim tmpSqlTxt As String

        ' Each SqlParameter is added only for a filter that is present.
        Dim Params As System.Data.IDataParameterCollection
        Params = New ToolsFun.DbClass.ParameterCollection
        Dim tmpParameter As System.Data.IDataParameter

        ' The start date is normalised with StrToDate(…, 1) and the end date, below, with
        ' StrToDate(…, 31); both are bound as DateTime. A result equal to Nothing or "" adds no
        ' parameter, and NewBaseSQL then writes no date test.
        Dim tmpSDateStr As String = Nothing
        If SDateStr IsNot Nothing Then
            tmpSDateStr = ToolsFun.WebDateFun.StrToDate(SDateStr, 1)
        End If
        If tmpSDateStr <> Nothing Then
            tmpParameter = New SqlClient.SqlParameter("@SDate", SqlDbType.DateTime)
            tmpParameter.Value = tmpSDateStr
            Params.Add(tmpParameter)
        End If

        Dim tmpEDateStr As String = Nothing
        If EDateStr IsNot Nothing Then
            tmpEDateStr = ToolsFun.WebDateFun.StrToDate(EDateStr, 31)
        End If
        If tmpEDateStr <> Nothing Then
            tmpParameter = New SqlClient.SqlParameter("@EDate", SqlDbType.DateTime)
            tmpParameter.Value = tmpEDateStr
            Params.Add(tmpParameter)
        End If


        ' -1 asks for the year from GetWorkCYear on the end date. The default 0 binds no @acmYear,
        ' and NewBaseSQL then writes no year Where.
        If acmYear = -1 Then
            acmYear = ToolsFun.WebDateFun.GetWorkCYear(tmpEDateStr, 0)
        End If

        ' The year is bound as SmallInt, so it must fit a 16-bit integer.
        If acmYear > 0 Then
            tmpParameter = New SqlClient.SqlParameter("@acmYear", SqlDbType.SmallInt)
            tmpParameter.Value = acmYear
            Params.Add(tmpParameter)
        End If

        If parAcmWordNum <> Nothing Then
            tmpParameter = New SqlClient.SqlParameter("@parAcmWordNum", SqlDbType.VarChar)
            tmpParameter.Value = parAcmWordNum
            Params.Add(tmpParameter)
        End If

        ' @parInspect is compared with the coalesced inspect text; NewBaseSQL turns a missing flag
        ' into '0'.
        If parInspectFlag <> Nothing Then
            tmpParameter = New SqlClient.SqlParameter("@parInspect", SqlDbType.VarChar)
            tmpParameter.Value = parInspectFlag
            Params.Add(tmpParameter)
        End If
        ' Only a positive amount binds @parAcvMoney.
        If parAcvMoney > 0 Then
            tmpParameter = New SqlClient.SqlParameter("@parAcvMoney", SqlDbType.Money)
            tmpParameter.Value = parAcvMoney
            Params.Add(tmpParameter)
        End If

        ' An outlay code given as year:code keeps only the code. The value zz becomes two
        ' patterns, 02% and 03%, which NewBaseSQL joins with Or; any other code becomes a prefix
        ' pattern, so 04 becomes 04%.
        If parOulCode <> Nothing Then
            If parOulCode.IndexOf(":") > 0 Then
                parOulCode = parOulCode.Split(":")(1)
            End If
            If parOulCode = "zz" Then
                tmpParameter = New SqlClient.SqlParameter("@parOulCode", SqlDbType.VarChar)
                tmpParameter.Value = "02%"
                Params.Add(tmpParameter)
                tmpParameter = New SqlClient.SqlParameter("@parOulCode1", SqlDbType.VarChar)
                tmpParameter.Value = "03%"
                Params.Add(tmpParameter)
            Else
                tmpParameter = New SqlClient.SqlParameter("@parOulCode", SqlDbType.VarChar)
                tmpParameter.Value = parOulCode & "%"
                Params.Add(tmpParameter)
            End If
        End If

        ' The plan code also drops a year prefix and is matched as a prefix.
        If parPlanCode <> Nothing Then
            If parPlanCode.IndexOf(":") > 0 Then
                parPlanCode = parPlanCode.Split(":")(1)
            End If
            tmpParameter = New SqlClient.SqlParameter("@parPlanCode", SqlDbType.VarChar)
            tmpParameter.Value = parPlanCode & "%"
            Params.Add(tmpParameter)
        End If

        If parAcmBgtDepCode <> Nothing Then
            tmpParameter = New SqlClient.SqlParameter("@parAcmBgtDepCode", SqlDbType.VarChar)
            tmpParameter.Value = parAcmBgtDepCode
            Params.Add(tmpParameter)
        End If

        If parAcmWorkDepCode <> Nothing Then
            tmpParameter = New SqlClient.SqlParameter("@parAcmWorkDepCode", SqlDbType.VarChar)
            tmpParameter.Value = parAcmWorkDepCode
            Params.Add(tmpParameter)
        End If

        ' The memo is wrapped as %memo% for a contains match. NewBaseSQL receives the raw text
        ' only to decide whether to write the condition.
        If parAcmMemo <> Nothing Then
            tmpParameter = New SqlClient.SqlParameter("@parAcmMemo", SqlDbType.VarChar)
            tmpParameter.Value = "%" & parAcmMemo & "%"
            Params.Add(tmpParameter)
        End If

        ' The split codes and normalised dates are passed on, but NewBaseSQL uses them only to
        ' choose clauses; every value reaches the server through Params.
        tmpSqlTxt = NewBaseSQL(tmpEDateStr, tmpSDateStr, acmYear, parOulCode, parPlanCode, parAcmWordNum, parPassFlag, parAcmBgtDepCode, parAcmWorkDepCode, parAcmMemo, parInspectFlag, parAcvMoney)

        Dim PayDetail_TmpTableName As String
        ' The suffix is formatted from Date.Now down to fractions of a second, so repeated calls
        ' give different names.
        PayDetail_TmpTableName = TmpTableName & Format(Date.Now, "_fffffffssmmHHMMyyyy")
        ' SQL Server limits local temporary table names to 116 characters, so a # name is cut to
        ' that length, dropping the end of the timestamp first.
        If TmpTableName.StartsWith("#") Then
            If PayDetail_TmpTableName.Length > 116 Then
                PayDetail_TmpTableName = Left(PayDetail_TmpTableName, 116)
            End If
        End If

        ' Wrapping the UNION ALL as the derived table EV lets SELECT INTO create the table with
        ' the query's 36 columns.
        tmpSqlTxt = "SELECT * INTO " & PayDetail_TmpTableName & " FROM (" & tmpSqlTxt & ") EV "
        Try
            ' Statement, parameters and connection all go to GetDbVal, so the table is created on
            ' Conn.
            ToolsFun.MsDbFun.GetDbVal(tmpSqlTxt, Params, Conn)
            CreateNewBaseSQLTmpDT = PayDetail_TmpTableName
        Catch ex As Exception
            ' Any failure is absorbed and reported as Nothing; DelPayDetailTmpDT does nothing for
            ' a Nothing name.
            CreateNewBaseSQLTmpDT = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Drops the table named by CreateNewBaseSQLTmpDT and clears the ByRef name, so a second call
    ''' skips the Drop. It returns True after a Drop or when the name is empty or Nothing, and False
    ''' when the Drop fails. The return type is undeclared, so the value comes back as Object.
    ''' </summary>
    Public Shared Function DelPayDetailTmpDT(ByRef PayDetail_TmpTableName As String, _
                                     Optional ByRef Conn As SqlClient.SqlConnection = Nothing)
        Try
            If PayDetail_TmpTableName <> "" Then
                Dim tmpSqlTxt As String
                ' The name is inserted as it stands; for a # table the Drop has to run on the
                ' connection that created it.
                tmpSqlTxt = "DROP TABLE " & PayDetail_TmpTableName
                ToolsFun.MsDbFun.GetDbVal(tmpSqlTxt, , Conn)
                PayDetail_TmpTableName = Nothing
            End If
            DelPayDetailTmpDT = True
        Catch ex As Exception
            DelPayDetailTmpDT = False
        End Try
    End Function

    ''' <summary>
    ''' Returns, unexecuted, a UNION ALL of five parts for one year. The first part yields the
    ''' deepest record present along each chain actVisa → actVisa1 → actVisa2 and actPayVisa →
    ''' actPayVisa1. Each later part yields what a parent record keeps after its children have taken
    ''' their share. All five parts return the same 36 columns in the same order, because UNION ALL
    ''' pairs columns by position. Every value comes from @-parameters bound by
    ''' CreateNewBaseSQLTmpDT.
    ''' </summary>
    Public Shared Function NewBaseSQL(Optional ByVal EDate As String = Nothing, Optional ByVal SDate As String = Nothing, Optional ByVal acmYear As Integer = Nothing, _
                                     Optional ByVal parOulCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parAcmWordNum As String = Nothing, _
                                      Optional ByVal parPassFlag As String = Nothing, Optional ByVal parAcmBgtDepCode As String = Nothing, Optional ByVal parAcmWorkDepCode As String = Nothing, _
                                      Optional ByVal parAcmMemo As String = Nothing, Optional ByVal parInspectFlag As String = Nothing, Optional ByVal parAcvMoney As Double = Nothing) As String
        Dim tmpSqlTxt As String

        ' Keys fall back to PV's when no actVisa row matched the full outer join. Chain fields
        ' take the deepest non-null level, PV1 first and V last. acvMoney and acvAdjustMoney come
        ' from the deepest level that exists, and acvMoney_Kind records which: 12 for actPayVisa1,
        ' 11 actPayVisa, 3 actVisa2, 2 actVisa1, 1 actVisa. VMoney through PV1Money keep each
        ' level's raw amount, and acpPayYear1 is read from actPay1 only when a PV1 row joined.
        tmpSqlTxt = "                       SELECT     " & vbCrLf & _
                    "                                   ISNULL(V.acmYear,PV.acmYear) AS acmYear, ISNULL(V.acmNo,PV.acmNo) as acmNo " & vbCrLf & _
                    "                               , ISNULL(V.acvNo,PV.acvNo) as acvNo" & vbCrLf & _
                    "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acmNoPrv,PV.acmNoPrv),V2.acmNoPrv),V1.acmNoPrv),V.acmNo) AS acmNoPrv " & vbCrLf & _
                    "                               , ISNULL(V1.acmNo1, 0) as acmNo1, ISNULL(V1.acvNo1,0) as acvNo1 " & vbCrLf & _
                    "                               , ISNULL(V2.acmNo2, 0) as acmNo2, ISNULL(V2.acvNo2,0) as acvNo2 " & vbCrLf & _
                    "                               , PV.acpPayYear, PV.acpPayNo, PV.acvSubNo " & vbCrLf & _
                    "                               , (CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN (Select acpPayYear1 From actPay1 PD1  " & vbCrLf & _
                    "                                                                                   Where  PD1.acpPayYear=PV1.acpPayYear And PD1.acmYear=PV1.acmYear   " & vbCrLf & _
                    "                                                                                           And PD1.acmNo=PV1.acmNo And PD1.acpPayNo=PV1.acpPayNo " & vbCrLf & _
                    "                                                                                           And PD1.acpPayNo1=PV1.acpPayNo1 ) " & vbCrLf & _
                    "                                       End ) As acpPayYear1 " & vbCrLf & _
                    "                               , PV1.acpPayNo1, PV1.acvSubNo1 " & vbCrLf & _
                    "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvPlanCode,PV.acvPlanCode),V2.acvPlanCode),V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode " & vbCrLf & _
                    "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayYear,PV.acvOutlayYear),V2.acvOutlayYear),V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear " & vbCrLf & _
                    "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode),V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode " & vbCrLf & _
                    "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvBgtSourceCode,PV.acvBgtSourceCode),V2.acvBgtSourceCode),V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode  " & vbCrLf & _
                    "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvAccKind,PV.acvAccKind),V2.acvAccKind),V1.acvAccKind),V.acvAccKind) AS acvAccKind  " & vbCrLf & _
                    "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvBizCode,PV.acvBizCode),V2.acvBizCode),V1.acvBizCode),V.acvBizCode) AS acvBizCode " & vbCrLf & _
                    "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvPrePayFlag,PV.acvPrePayFlag),V2.acvPrePayFlag),V1.acvPrePayFlag),V.acvPrePayFlag) AS acvPrePayFlag  " & vbCrLf & _
                    "                               , ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN PV1.acvMoney " & vbCrLf & _
                    "                                               WHEN PV.acvSubNo IS NOT NULL THEN PV.acvMoney  " & vbCrLf & _
                    "                                               WHEN V2.acvNo2 IS NOT NULL THEN V2.acvMoney " & vbCrLf & _
                    "                                               WHEN V1.acvNo1 IS NOT NULL THEN V1.acvMoney " & vbCrLf & _
                    "                                               ELSE V.acvMoney END),0) AS acvMoney  " & vbCrLf & _
                    "                               , (CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN 12 " & vbCrLf & _
                    "                                       WHEN PV.acvSubNo IS NOT NULL THEN 11 " & vbCrLf & _
                    "                                       WHEN V2.acvNo2 IS NOT NULL THEN 3 " & vbCrLf & _
                    "                                       WHEN V1.acvNo1 IS NOT NULL THEN 2 " & vbCrLf & _
                    "                                       ELSE 1 END) AS acvMoney_Kind " & vbCrLf & _
                    "                               , 1 AS acvMoney_ResFlag   " & vbCrLf & _
                    "                               , ISNULL((CASE WHEN PV1.acvSubNo1 IS NOT NULL THEN PV1.acvAdjustMoney  " & vbCrLf & _
                    "                                               WHEN PV.acvSubNo IS NOT NULL THEN PV.acvAdjustMoney   " & vbCrLf & _
                    "                                               WHEN V2.acvNo2 IS NOT NULL THEN V2.acvAdjustMoney  " & vbCrLf & _
                    "                                               WHEN V1.acvNo1 IS NOT NULL THEN V1.acvAdjustMoney  " & vbCrLf & _
                    "                                               ELSE 0 END),0) AS acvAdjustMoney   " & vbCrLf & _
                    "                               , ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvMemo,PV.acvMemo),V2.acvMemo),V1.acvMemo),V.acvMemo) AS acvMemo   " & vbCrLf & _
                    "                               , V.acvMoney As VMoney,V1.acvMoney As V1Money, V2.acvMoney As V2Money  " & vbCrLf & _
                    "                               , PV.acvMoney As PVMoney,PV1.acvMoney As PV1Money  " & vbCrLf

        ' Without dates these columns are Null: the pay and main tables may then not be joined.
        If SDate <> Nothing OrElse EDate <> Nothing Then
            ' With dates, memo falls back from the deepest pay header through M2 and M1 to M; the
            ' pay-name chain starts at P, so P1's pay name is not used.
            tmpSqlTxt &= "                               , P1.acpMarkDate As acpMarkDateP1  " & vbCrLf & _
                        " , IsNull(IsNull(IsNull(IsNull(P1.acpMemo, P.acpMemo), M2.acmMemo), M1.acmMemo), M.acmMemo) As acmMemo " & vbCrLf & _
                        "   , IsNull(IsNull(IsNull(P.acpPayName, M2.acmPayName), M1.acmPayName), M.acmPayName) As acmPayName"
        Else
            tmpSqlTxt &= " , Null As acpMarkDateP1, Null As acmMemo, Null As acmPayName " & vbCrLf
        End If
        ' acvExchNo is read from the pay-visa levels only; inspect comes from the deepest level
        ' that has one.
        tmpSqlTxt &= " , IsNull(PV1.acvExchNo, PV.acvExchNo)  As acvExchNo " & vbCrLf & _
                    "                               , IsNull(IsNull(IsNull(IsNull(PV1.inspect,PV.inspect), V2.inspect), V1.inspect), V.inspect) As inspect " & vbCrLf

        tmpSqlTxt &= "                           FROM   " & vbCrLf & _
                    "                               ActVisa V  " & vbCrLf
        ' Main tables are joined only when a date or department filter needs their columns. Under
        ' V this is an inner join, so actVisa rows whose header falls outside the dates are
        ' removed, while pay-visa rows can still enter through the full outer join.
        If SDate <> Nothing OrElse EDate <> Nothing OrElse parAcmBgtDepCode <> Nothing OrElse parAcmWorkDepCode <> Nothing Then
            tmpSqlTxt &= " JOIN ActMain M ON M.acmYear=V.acmYear AND M.acmNo=V.acmNo" & vbCrLf
            If SDate <> Nothing Then
                ' Builds the header date as text from year + 1911, a two-digit month and a
                ' two-digit day (a missing day counts as 1), and compares it with @SDate. For
                ' example, year 112, month 3, day 5 gives '2023/03/05'.
                tmpSqlTxt &= "AND (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                tmpSqlTxt &= "AND  (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))<=@EDate " & vbCrLf
            End If
        End If

        ' Written as Left Join V1 JOIN M1 ON … ON …: the inner ON pairs V1 with M1 and the outer
        ' ON, added below, ties the pair to V. V1 rows whose M1 is missing or out of range
        ' therefore behave as unmatched.
        tmpSqlTxt &= "                                  Left Join ActVisa1 V1 "
        If SDate <> Nothing OrElse EDate <> Nothing OrElse parAcmBgtDepCode <> Nothing OrElse parAcmWorkDepCode <> Nothing Then
            ' M1 is found through acmNoPrv when set, otherwise through the visa's own acmNo.
            tmpSqlTxt &= "JOIN ActMain1 M1 ON M1.acmYear=V1.acmYear AND M1.acmNo=IsNull(V1.acmNoPrv , V1.acmNo)  AND M1.acmNo1=V1.acmNo1" & vbCrLf
            If SDate <> Nothing Then
                tmpSqlTxt &= "AND (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                tmpSqlTxt &= "AND  (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))<=@EDate " & vbCrLf
            End If
        End If

        tmpSqlTxt &= " ON  "
        If acmYear > 0 Then
            ' The year test sits in the ON clause, so it limits which V1 rows attach without
            ' removing V rows.
            tmpSqlTxt &= " V1.acmYear=@acmYear AND "
        End If
        tmpSqlTxt &= " V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo"

        ' actVisa2 follows the same nested pattern, joined to actMain2 on all four header keys.
        tmpSqlTxt &= "                                  Left Join  ActVisa2 V2 "
        If SDate <> Nothing OrElse EDate <> Nothing OrElse parAcmBgtDepCode <> Nothing OrElse parAcmWorkDepCode <> Nothing Then
            tmpSqlTxt &= "JOIN ActMain2 M2 ON M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) And M2.acmNo1=V2.acmNo1 AND M2.acmNo2=V2.acmNo2" & vbCrLf
            If SDate <> Nothing Then
                tmpSqlTxt &= "AND (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                tmpSqlTxt &= "AND  (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@EDate " & vbCrLf
            End If
        End If

        tmpSqlTxt &= " ON  "
        If acmYear > 0 Then
            tmpSqlTxt &= " V2.acmYear=@acmYear AND "
        End If
        tmpSqlTxt &= "     V2.acmYear=V.acmYear And V2.acmNo=V.acmNo And V2.acvNo=V.acvNo"
        ' V2 rows attach under the matched V1, or directly under V with acmNo1 and acvNo1 of 0
        ' when no V1 joined.
        tmpSqlTxt &= "                     And V2.acmNo1=ISNULL(V1.acmNo1,0) And V2.acvNo1=ISNULL(V1.acvNo1,0)"

        ' FULL OUTER JOIN keeps pay-visa rows that match no visa chain and visa rows that have no
        ' pay records; both kinds then feed the ISNULL fallbacks in the Select.
        tmpSqlTxt &= " FULL OUTER JOIN"
        tmpSqlTxt &= " (ActPayVisa PV "
        If SDate <> Nothing OrElse EDate <> Nothing OrElse parAcmBgtDepCode <> Nothing OrElse parAcmWorkDepCode <> Nothing Then
            ' The pay date uses acpPayDay with no default, so a Null day makes the whole date text
            ' Null and the row fails the date test.
            tmpSqlTxt &= " JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv, PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
            If SDate <> Nothing Then
                tmpSqlTxt &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                tmpSqlTxt &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf
            End If
        End If

        ' PV1 joins inside the bracketed group, so it hangs off PV before the group is matched to
        ' the visa chain.
        tmpSqlTxt &= " LEFT OUTER JOIN"
        tmpSqlTxt &= "  ActPayVisa1 PV1 " & vbCrLf
        If SDate <> Nothing OrElse EDate <> Nothing OrElse parAcmBgtDepCode <> Nothing OrElse parAcmWorkDepCode <> Nothing Then
            tmpSqlTxt &= " JOIN ActPay1 P1 ON P1.acmYear=PV1.acmYear AND P1.acmNo=IsNull(PV1.acmNoPrv, PV1.acmNo ) AND P1.acpPayYear=PV1.acpPayYear AND P1.acpPayNo=PV1.acpPayNo AND P1.acpPayNo1=PV1.acpPayNo1" & vbCrLf
            If SDate <> Nothing Then
                ' P1 dates use acpPayYear1 when present, otherwise acpPayYear.
                tmpSqlTxt &= "AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                tmpSqlTxt &= "AND (LTRIM(IsNull(P1.acpPayYear1, P1.acpPayYear)+1911)+'/'+RIGHT('0'+LTRIM(P1.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P1.acpPayDay),2))<=@EDate " & vbCrLf
            End If
        End If

        ' As with the visa joins, the year test goes into this ON clause and does not remove PV
        ' rows.
        tmpSqlTxt &= " ON  "
        If acmYear > 0 Then
            tmpSqlTxt &= " PV1.acmYear=@acmYear AND "
        End If
        tmpSqlTxt &= "   PV1.acmYear=PV.acmYear And PV1.acmNo=PV.acmNo And PV1.acvNo=PV.acvNo"
        tmpSqlTxt &= " And PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo"
        tmpSqlTxt &= "  And PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1"
        tmpSqlTxt &= "   And PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2"
        tmpSqlTxt &= " )"

        ' PV matches the visa chain at its own depth: acmNo1, acvNo1, acmNo2 and acvNo2 compare
        ' with 0 when V1 or V2 did not join, so a PV row directly under V carries zeros in those
        ' keys.
        tmpSqlTxt &= " ON PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo"
        tmpSqlTxt &= " AND PV.acmNo1=ISNULL(V1.acmNo1,0) AND PV.acvNo1=ISNULL(V1.acvNo1,0)"
        tmpSqlTxt &= " AND PV.acmNo2=ISNULL(V2.acmNo2,0) AND PV.acvNo2=ISNULL(V2.acvNo2,0)"

        ' The later filters in this part begin with And and depend on this Where, which is written
        ' only when acmYear > 0.
        If acmYear > 0 Then
            tmpSqlTxt &= " WHERE ISNULL(V.acmYear,PV.acmYear)=@acmYear "
        End If

        ' The word-number lookup falls back with IsNull instead of NULLIF, so an empty
        ' acmTopWordNum counts as a value here.
        If parAcmWordNum <> Nothing Then
            tmpSqlTxt &= " And  IsNull(V.acmNo, PV.acmNo) in (Select acmNo From actMain M Where M.acmYear = V.acmYear AND IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum ) "
        End If

        ' zz joins the two patterns bound by CreateNewBaseSQLTmpDT with Or; any other code uses
        ' the single prefix pattern.
        If parOulCode <> Nothing Then
            If parOulCode = "zz" Then
                tmpSqlTxt &= " And( ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode),V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) Like @parOulCode Or  ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode),V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) Like @parOulCode1 )  "
            Else
                tmpSqlTxt &= " And ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvOutlayCode,PV.acvOutlayCode),V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) Like @parOulCode  "
            End If

        End If

        If parPlanCode <> Nothing Then
            tmpSqlTxt &= " And ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvPlanCode,PV.acvPlanCode),V2.acvPlanCode),V1.acvPlanCode),V.acvPlanCode) Like @parPlanCode  "
        End If

        ' The budget unit falls back from P1's mark unit through P, M2 and M1 to M, and at M1 and
        ' M the budget unit falls back to the work unit. These columns exist because the
        ' department filters caused the main and pay tables to be joined.
        If parAcmBgtDepCode <> Nothing Then
            tmpSqlTxt &= "  And IsNull(IsNull(IsNull(IsNull(P1.acpMarkUnitNo, P.acpBgtUnitNo), M2.acmMarkUnitNo), IsNull(M1.acmBgtUnitNo, M1.acmWorkUnitNo)), IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo )) =@parAcmBgtDepCode  "

        End If

        If parAcmWorkDepCode <> Nothing Then
            tmpSqlTxt &= "  And IsNull( M1.acmWorkUnitNo, M.acmWorkUnitNo) = @parAcmWorkDepCode "

        End If


        ' With dates the memo test can fall back to main and pay memos; without them only the visa
        ' memos are searched, since those tables are not joined.
        If SDate <> Nothing OrElse EDate <> Nothing Then
            If parAcmMemo <> Nothing Then
                tmpSqlTxt &= " And IsNull(IsNull(V.acvMemo, M.acmMemo), IsNull(PV.acvMemo, P.acpMemo)) Like @parAcmMemo "
            End If
        Else
            If parAcmMemo <> Nothing Then
                tmpSqlTxt &= " And  IsNull(V.acvMemo, PV.acvMemo) Like @parAcmMemo "
            End If
        End If

        If parInspectFlag <> Nothing Then
            ' inspect defaults to '0' when no level has a value, so @parInspect '0' also matches
            ' unflagged records.
            tmpSqlTxt &= " And ISNULL(ISNULL(ISNULL(ISNULL(PV1.inspect,PV.inspect),V2.inspect),V1.inspect), IsNull(V.inspect,'0'))=@parInspect "
        End If

        ' Compares the deepest raw acvMoney with @parAcvMoney; 0 adds no filter.
        If parAcvMoney <> Nothing Then
            tmpSqlTxt &= " And ISNULL(ISNULL(ISNULL(ISNULL(PV1.acvMoney,PV.acvMoney),V2.acvMoney),V1.acvMoney), IsNull(V.acvMoney,'0'))=@parAcvMoney "
        End If

        ' The parts that follow return what a parent keeps after its children take their share.
        ' For example, an actVisa line of 1000 with one actVisa1 split of 600 yields 600 above
        ' (kind 2) and 400 from the next part (kind 1, ResFlag 2).
        tmpSqlTxt &= vbCrLf & "         UNION ALL  " & vbCrLf

        '--3.僅領款-----------------------------
        tmpSqlTxt &= " Select  "
        tmpSqlTxt &= "      E.acmYear, E.acmNo, E.acvNo"
        ' acmNoPrv is the acmNo of the actMain row in the same year whose acmWordNum equals this
        ' record's word number, found by looking up its own actMain row.
        tmpSqlTxt &= " , ( Select Distinct acmNo From  actMain MD where MD.acmYear=E.acmYear And acmWordNum = (Select IsNull(IsNull(acmtopwordnum, acmsourwordnum), acmwordnum) as acmwordnum   From  actmain where acmyear=E.acmYear and acmno =E.acmNo)) As acmNoPrv"
        tmpSqlTxt &= "       , Null As acmNo1, Null As acvNo1 "
        tmpSqlTxt &= "        , Null As acmNo2, NULL AS acvNo2  "
        tmpSqlTxt &= "         , NULL AS acpPayYear, Null As acpPayNo, Null As acvSubNo  "
        tmpSqlTxt &= "        , NULL AS acpPayYear1, Null As acpPayNo1, Null As acvSubNo1  "
        tmpSqlTxt &= "       , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag "
        ' The remainder is acvMoney minus the actVisa1, actVisa2 and actPayVisa totals computed
        ' inside E.
        tmpSqlTxt &= "        , IsNull(acvMoney,0)-(IsNull(E.acvMoney_Out_V1,0)+IsNull(E.acvMoney_Out_V2,0)+IsNull(E.acvMoney_Out_P,0)) AS acvMoney "
        tmpSqlTxt &= "       , 1 AS acvMoney_Kind "
        ' ResFlag names the first child level found with a total: 2 for actVisa1, 3 for actVisa2,
        ' otherwise 11 for actPayVisa.
        tmpSqlTxt &= "      , (CASE WHEN acvMoney_Out_V1 IS NOT NULL THEN 2 WHEN acvMoney_Out_V2 IS NOT NULL THEN 3 ELSE 11 END) AS acvMoney_ResFlag"
        tmpSqlTxt &= "      , 0 AS acvAdjustMoney , acvMemo "
        tmpSqlTxt &= "       ,acvMoney as VMoney,NULL as V1Money,NULL as V2Money,NULL as PVMoney,NULL as PV1Money " & vbCrLf & _
                     "                               , Null As acpMarkDateP1 , acmMemo, acmPayName " & vbCrLf & _
                     " , Null As acvExchNo, inspect  " & vbCrLf
        tmpSqlTxt &= " FROM ("
        tmpSqlTxt &= " SELECT V.acmYear, V.acmNo, acvNo,  acvPlanCode,acvOutlayYear,acvOutlayCode,acvBgtSourceCode,acvAccKind,acvBizCode,acvPrePayFlag, acvMoney , acvMemo , V.inspect "
        ' Child totals add acvMoney and acvAdjustMoney; with dates they count only children whose
        ' own header is in range.
        tmpSqlTxt &= " ,(SELECT SUM(IsNull(acvMoney,0)+ISNULL(acvAdjustMoney,0)) FROM ActVisa1 V1 "

        If SDate <> Nothing OrElse EDate <> Nothing Then
            tmpSqlTxt &= " JOIN ActMain1 M1 ON M1.acmYear=V1.acmYear AND M1.acmNo=IsNull(V1.acmNoPrv , V1.acmNo)  AND M1.acmNo1=V1.acmNo1" & vbCrLf
            If SDate <> Nothing Then
                tmpSqlTxt &= "AND (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                tmpSqlTxt &= "AND  (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))<=@EDate " & vbCrLf
            End If
        End If

        tmpSqlTxt &= "       WHERE(V1.acmYear = V.acmYear And V1.acmNo = V.acmNo And V1.acvNo = V.acvNo)"
        tmpSqlTxt &= "  ) AS acvMoney_Out_V1"
        tmpSqlTxt &= " ,(SELECT SUM(IsNull(acvMoney,0)+ISNULL(acvAdjustMoney,0)) FROM ActVisa2 V2 "
        If SDate <> Nothing OrElse EDate <> Nothing Then
            tmpSqlTxt &= " JOIN ActMain2 M2 ON M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) And M2.acmNo1=V2.acmNo1  AND M2.acmNo2=V2.acmNo2 " & vbCrLf
            If SDate <> Nothing Then
                tmpSqlTxt &= "AND (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                tmpSqlTxt &= "AND  (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@EDate " & vbCrLf
            End If
        End If

        tmpSqlTxt &= "        WHERE(V2.acmYear = V.acmYear And V2.acmNo = V.acmNo And V2.acvNo = V.acvNo)"
        ' Only actVisa2 rows directly under actVisa, with acmNo1 and acvNo1 of 0, count here;
        ' those under an actVisa1 are subtracted in the actVisa1 part.
        tmpSqlTxt &= "  And V2.acmNo1=0 And V2.acvNo1=0"
        tmpSqlTxt &= "  ) AS acvMoney_Out_V2"
        tmpSqlTxt &= "  ,(SELECT SUM(IsNull(acvMoney,0)+ISNULL(acvAdjustMoney,0)) FROM ActPayVisa PV "

        If SDate <> Nothing OrElse EDate <> Nothing Then
            tmpSqlTxt &= " JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
            If SDate <> Nothing Then
                tmpSqlTxt &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                tmpSqlTxt &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf
            End If
        End If

        ' Likewise only pay-visa rows attached directly to the actVisa row are subtracted here.
        tmpSqlTxt &= "        WHERE(PV.acmYear = V.acmYear And PV.acmNo = V.acmNo And PV.acvNo = V.acvNo)"
        tmpSqlTxt &= "   AND PV.acmNo1=0 And PV.acvNo1=0"
        tmpSqlTxt &= "   AND PV.acmNo2=0 And PV.acvNo2=0"
        tmpSqlTxt &= "   ) AS acvMoney_Out_P"
        ' With dates, acmMemo and acmPayName come from M; without them they are Null so that the
        ' column list still matches the other parts.
        If SDate <> Nothing OrElse EDate <> Nothing Then
            tmpSqlTxt &= " ,   M.acmMemo, M.acmPayName  "
        Else
            tmpSqlTxt &= " , Null  As acmMemo, Null as acmPayName "
        End If
        tmpSqlTxt &= " FROM actVisa V "
        ' M is joined for dates or departments, and the department filters below read its columns.
        If SDate <> Nothing OrElse EDate <> Nothing OrElse parAcmBgtDepCode <> Nothing OrElse parAcmWorkDepCode <> Nothing Then
            tmpSqlTxt &= " JOIN ActMain M ON M.acmYear=V.acmYear AND M.acmNo=V.acmNo" & vbCrLf
            If SDate <> Nothing Then
                tmpSqlTxt &= "AND (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                tmpSqlTxt &= "AND  (LTRIM(M.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M.acmDay,1)),2))<=@EDate " & vbCrLf
            End If
        End If

        ' As in the first part, the department filters after this begin with And and need the year
        ' Where.
        If acmYear > 0 Then
            tmpSqlTxt &= " WHERE V.acmYear=@acmYear "
        End If

        If parAcmBgtDepCode <> Nothing Then
            tmpSqlTxt &= "  And  IsNull(M.acmBgtUnitNo, M.acmWorkUnitNo) =@parAcmBgtDepCode  "

        End If

        If parAcmWorkDepCode <> Nothing Then
            ' A Null work unit becomes '', and since an empty code adds no filter, such a line
            ' cannot match a supplied code.
            tmpSqlTxt &= "  And IsNull(M.acmWorkUnitNo,'') = @parAcmWorkDepCode "
        End If
        tmpSqlTxt &= "  ) E "
        ' A row is kept when at least one child total exists and the children do not take the
        ' whole amount. A record with no children is left to the first part, and one fully passed
        ' down yields nothing here.
        tmpSqlTxt &= "    WHERE(IsNull(E.acvMoney,0) <> (ISNULL(E.acvMoney_Out_V1, 0) + ISNULL(E.acvMoney_Out_V2, 0) + ISNULL(E.acvMoney_Out_P, 0)) And (E.acvMoney_Out_V1 Is Not NULL Or E.acvMoney_Out_V2 Is Not NULL Or E.acvMoney_Out_P Is Not NULL))"

        If parAcmWordNum <> Nothing Then
            tmpSqlTxt &= " And  acmNo in ( Select acmNo From actMain M Where M.acmYear = E.acmYear AND IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )"
        End If

        If parOulCode <> Nothing Then
            If parOulCode = "zz" Then
                tmpSqlTxt &= " And( acvOutlayCode Like @parOulCode Or  acvOutlayCode Like @parOulCode1 )  "
            Else
                tmpSqlTxt &= " And acvOutlayCode Like @parOulCode  "
            End If
        End If

        If parPlanCode <> Nothing Then
            tmpSqlTxt &= " And acvPlanCode Like @parPlanCode  "
        End If


        If SDate <> Nothing OrElse EDate <> Nothing Then
            If parAcmMemo <> Nothing Then
                tmpSqlTxt &= " And  IsNull(acvMemo, acmMemo) Like @parAcmMemo "
            End If
        Else
            If parAcmMemo <> Nothing Then
                tmpSqlTxt &= " And  IsNull(acvMemo, acmMemo) Like @parAcmMemo "
            End If
        End If
        If parInspectFlag <> Nothing Then
            tmpSqlTxt &= " And IsNull(Inspect,'0')=@parInspect "
        End If
        If parAcvMoney <> Nothing Then
            tmpSqlTxt &= " And  IsNull(acvMoney,0) =@parAcvMoney "
        End If

        tmpSqlTxt &= vbCrLf & "         UNION ALL  " & vbCrLf
        '--4.僅亞收應付-----------------------------
        tmpSqlTxt &= " Select "
        ' The 4.僅亞收應付 part: actVisa1 records minus their actVisa2 and actPayVisa children,
        ' reported as kind 2.
        tmpSqlTxt &= " E.acmYear, E.acmNo, E.acvNo"
        tmpSqlTxt &= " ,  E.acmNoPrv "
        tmpSqlTxt &= " ,  E.acmNo1,  E.acvNo1  "
        tmpSqlTxt &= " , Null As acmNo2, Null AS acvNo2  "
        tmpSqlTxt &= " , Null AS acpPayYear, Null As acpPayNo, Null As acvSubNo "
        tmpSqlTxt &= " , Null As acpPayYear1, Null As acpPayNo1, Null As acvSubNo1  "
        tmpSqlTxt &= " , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag "
        ' For example, actVisa1 700 with an actVisa2 child of 300 and a pay-visa child of 100
        ' leaves 300, with ResFlag 3 because an actVisa2 total exists.
        tmpSqlTxt &= "  , IsNull(acvMoney,0)-(IsNull(E.acvMoney_Out_V2,0)+IsNull(E.acvMoney_Out_P,0)) AS acvMoney "
        tmpSqlTxt &= "  , 2 AS acvMoney_Kind"
        tmpSqlTxt &= "    , (CASE WHEN acvMoney_Out_V2 IS NOT NULL  THEN 3 ELSE 11 END) AS acvMoney_ResFlag "
        tmpSqlTxt &= "     , 0 AS acvAdjustMoney , acvMemo "
        tmpSqlTxt &= "   ,VMoney,acvMoney as V1Money,NULL as V2Money,NULL as PVMoney,NULL as PV1Money " & vbCrLf & _
                     "                               , Null As acpMarkDateP1, acmMemo, acmPayName  " & vbCrLf & _
                     " ,  Null As acvExchNo, inspect  " & vbCrLf
        tmpSqlTxt &= " FROM ("
        ' Fields fall back from actVisa1 to its actVisa parent through a left join, so a V1
        ' without a V row still appears.
        tmpSqlTxt &= " SELECT   ISNULL(V1.acvPlanCode,V.acvPlanCode) AS acvPlanCode,ISNULL(V1.acvOutlayYear,V.acvOutlayYear) AS acvOutlayYear"
        tmpSqlTxt &= "   ,ISNULL(V1.acvOutlayCode,V.acvOutlayCode) AS acvOutlayCode,ISNULL(V1.acvBgtSourceCode,V.acvBgtSourceCode) AS acvBgtSourceCode"
        tmpSqlTxt &= "  ,ISNULL(V1.acvAccKind,V.acvAccKind) AS acvAccKind,ISNULL(V1.acvBizCode,V.acvBizCode) AS acvBizCode"
        tmpSqlTxt &= "  ,ISNULL(V1.acvPrePayFlag,V.acvPrePayFlag) AS acvPrePayFlag "
        tmpSqlTxt &= "  ,ISNULL(V1.acmNoPrv,V.acmNo) AS acmNoPrv "
        tmpSqlTxt &= "  ,V1.acmYear,V1.acmNo, V1.acvNo, V1.acvMoney "
        tmpSqlTxt &= "  , v1.acmNo1, v1.acvNo1, V1.inspect "
        ' actVisa2 children match on the actVisa1 keys, including acmNo1 and acvNo1.
        tmpSqlTxt &= "  ,(SELECT SUM(IsNull(acvMoney,0)+ISNULL(acvAdjustMoney,0)) FROM ActVisa2 V2 "

        If SDate <> Nothing OrElse EDate <> Nothing Then
            tmpSqlTxt &= " JOIN ActMain2 M2 ON M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) And M2.acmNo1=V2.acmNo1  AND M2.acmNo2=V2.acmNo2 " & vbCrLf
            If SDate <> Nothing Then
                tmpSqlTxt &= "AND (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                tmpSqlTxt &= "AND  (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@EDate " & vbCrLf
            End If
        End If

        tmpSqlTxt &= "         WHERE(V2.acmYear = V1.acmYear And V2.acmNo = V1.acmNo And V2.acvNo = V1.acvNo)"
        tmpSqlTxt &= "    And V2.acmNo1=V1.acmNo1 And V2.acvNo1=V1.acvNo1"
        tmpSqlTxt &= "  ) AS acvMoney_Out_v2"
        tmpSqlTxt &= "  ,(SELECT SUM(IsNull(acvMoney,0)+ISNULL(acvAdjustMoney,0)) FROM ActPayVisa PV "

        If SDate <> Nothing OrElse EDate <> Nothing Then
            tmpSqlTxt &= " JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
            If SDate <> Nothing Then
                tmpSqlTxt &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                tmpSqlTxt &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf
            End If
        End If

        ' Pay-visa children count here only when attached at the actVisa1 level, with acmNo2 and
        ' acvNo2 of 0.
        tmpSqlTxt &= "         WHERE(PV.acmYear = V1.acmYear And PV.acmNo = V1.acmNo And PV.acvNo = V1.acvNo)"
        tmpSqlTxt &= "   AND PV.acmNo1=V1.acmNo1 And PV.acvNo1=V1.acvNo1"
        tmpSqlTxt &= "   AND PV.acmNo2=0 And PV.acvNo2=0"
        tmpSqlTxt &= "  ) AS acvMoney_Out_P "
        tmpSqlTxt &= "    , IsNull(V1.acvMemo, V.acvMemo) as acvMemo "
        tmpSqlTxt &= "       ,V.acvMoney as VMoney  "
        If SDate <> Nothing OrElse EDate <> Nothing Then
            tmpSqlTxt &= " ,   M1.acmMemo, M1.acmPayName  "
        Else
            tmpSqlTxt &= " , Null  As acmMemo , Null as acmPayName "
        End If
        tmpSqlTxt &= "  FROM actVisa1 V1 "
        If SDate <> Nothing OrElse EDate <> Nothing Then
            tmpSqlTxt &= " JOIN ActMain1 M1 ON M1.acmYear=V1.acmYear AND M1.acmNo=IsNull(V1.acmNoPrv , V1.acmNo) AND M1.acmNo1=V1.acmNo1" & vbCrLf
            If SDate <> Nothing Then
                tmpSqlTxt &= "AND (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                tmpSqlTxt &= "AND  (LTRIM(M1.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M1.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M1.acmDay,1)),2))<=@EDate " & vbCrLf
            End If
        End If

        tmpSqlTxt &= "       LEFT OUTER JOIN actVisa V ON V1.acmYear=V.acmYear And V1.acmNo=V.acmNo And V1.acvNo=V.acvNo"

        ' The year is filtered inside E. The outer Where below is written every time, so the
        ' filters after it do not depend on acmYear.
        If acmYear > 0 Then
            tmpSqlTxt &= " WHERE V1.acmYear=@acmYear "
        End If

        tmpSqlTxt &= "    ) E "
        ' A V1 record is kept only if an actVisa2 or pay-visa total exists and differs from its
        ' amount.
        tmpSqlTxt &= "        WHERE(IsNull(E.acvMoney,0) <> (ISNULL(E.acvMoney_Out_V2, 0) + ISNULL(E.acvMoney_Out_P, 0)) And (E.acvMoney_Out_V2 Is Not NULL Or E.acvMoney_Out_P Is Not NULL))"
        If parAcmWordNum <> Nothing Then
            tmpSqlTxt &= " And  acmNo in ( Select acmNo From actMain M Where M.acmYear = E.acmYear AND IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )"
        End If
        If parPlanCode <> Nothing Then
            tmpSqlTxt &= " And acvPlanCode Like @parPlanCode  "
        End If
        If parOulCode <> Nothing Then
            If parOulCode = "zz" Then
                tmpSqlTxt &= " And( acvOutlayCode Like @parOulCode Or  acvOutlayCode Like @parOulCode1 )  "
            Else
                tmpSqlTxt &= " And acvOutlayCode Like @parOulCode  "
            End If
        End If

        If parAcmMemo <> Nothing Then
            tmpSqlTxt &= " And IsNull(acvMemo, acmMemo) LIke @parAcmMemo "
        End If
        If parInspectFlag <> Nothing Then
            tmpSqlTxt &= " And IsNull(Inspect,'0')=@parInspect "
        End If
        If parAcvMoney <> Nothing Then
            tmpSqlTxt &= " And  IsNull(acvMoney,0) =@parAcvMoney "
        End If

        tmpSqlTxt &= vbCrLf & "         UNION ALL  " & vbCrLf
        ' The part for actVisa2 records: their amount minus their actPayVisa children, reported as
        ' kind 3 with ResFlag 11.
        tmpSqlTxt &= "  Select "
        tmpSqlTxt &= "  E.acmYear, E.acmNo, E.acvNo"
        tmpSqlTxt &= "         , E.acmNoPrv  "
        tmpSqlTxt &= "  , E.acmNo1, E.acvNo1,E.acmNo2, E.acvNo2 "
        tmpSqlTxt &= "         , NULL AS acpPayYear, Null As acpPayNo, Null AS acvSubNo "
        tmpSqlTxt &= "         , Null As acpPayYear1, Null As acpPayNo1, Null As acvSubNo1 "
        tmpSqlTxt &= "         , acvPlanCode,acvOutlayYear,acvOutlayCode,acvBgtSourceCode,acvAccKind,acvBizCode,acvPrePayFlag"
        tmpSqlTxt &= "         , IsNull(acvMoney,0)-IsNull(acvMoney_Out,0) AS acvMoney, 3 AS acvMoney_Kind,11 AS acvMoney_ResFlag"
        tmpSqlTxt &= "          , 0 AS acvAdjustMoney ,acvMemo "
        tmpSqlTxt &= "        ,VMoney,V1Money,acvMoney as V2Money,NULL as PVMoney,NULL as PV1Money " & vbCrLf & _
                     "                               , Null As acpMarkDateP1, acmMemo, acmPayName  " & vbCrLf & _
                     "  , Null As acvExchNo, inspect " & vbCrLf
        tmpSqlTxt &= "  FROM ("
        ' Chain fields fall back from V2 to V1 to V, while acvPrePayFlag is taken from V2 alone
        ' further down.
        tmpSqlTxt &= "   SELECT ISNULL(ISNULL(V2.acvPlanCode,V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode,ISNULL(ISNULL(V2.acvOutlayYear,V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear"
        tmpSqlTxt &= "  ,ISNULL(ISNULL(V2.acvOutlayCode,V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode,ISNULL(ISNULL(V2.acvBgtSourceCode,V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode"
        tmpSqlTxt &= "  ,ISNULL(ISNULL(V2.acvAccKind,V1.acvAccKind),V.acvAccKind) AS acvAccKind,ISNULL(ISNULL(V2.acvBizCode,V1.acvBizCode),V.acvBizCode) AS acvBizCode"
        tmpSqlTxt &= "        ,ISNULL(ISNULL(V2.acmNoPrv,V1.acmNoPrv),V.acmNo) AS acmNoPrv  "
        tmpSqlTxt &= "  ,V2.acmYear,V2.acmNo,V2.acvNo,V2.acvMoney"
        tmpSqlTxt &= "  ,V2.acmNo1,V2.acvNo1, V2.acmNo2,V2.acvNo2 , V2.inspect " & vbCrLf
        ' Pay-visa children match on all actVisa2 keys, including acmNo2 and acvNo2.
        tmpSqlTxt &= "   , V2.acvPrePayFlag  ,(SELECT SUM(IsNull(acvMoney,0)+ISNULL(acvAdjustMoney,0)) FROM ActPayVisa PV "

        If SDate <> Nothing OrElse EDate <> Nothing Then
            tmpSqlTxt &= " JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
            If SDate <> Nothing Then
                tmpSqlTxt &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                tmpSqlTxt &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf
            End If
        End If

        tmpSqlTxt &= "         WHERE(PV.acmYear = V2.acmYear And PV.acmNo = V2.acmNo And PV.acvNo = V2.acvNo)"
        tmpSqlTxt &= "  AND PV.acmNo1=V2.acmNo1 And PV.acvNo1=V2.acvNo1"
        tmpSqlTxt &= "  AND PV.acmNo2=V2.acmNo2 And PV.acvNo2=V2.acvNo2"
        tmpSqlTxt &= "   ) AS acvMoney_Out"
        tmpSqlTxt &= "  , IsNull(IsNull(V2.acvMemo, V1.acvMemo), V.acvMemo) as acvMemo "
        tmpSqlTxt &= "       ,V.acvMoney as VMoney,V1.acvMoney as V1Money "
        If SDate <> Nothing OrElse EDate <> Nothing Then
            tmpSqlTxt &= " ,   M2.acmMemo, M2.acmPayName  "
        Else
            tmpSqlTxt &= " , Null  As acmMemo, Null as acmPayName "
        End If
        tmpSqlTxt &= "  FROM actVisa2 V2 "
        If SDate <> Nothing OrElse EDate <> Nothing Then
            tmpSqlTxt &= " JOIN ActMain2 M2 ON M2.acmYear=V2.acmYear AND M2.acmNo=IsNull(V2.acmNoPrv,V2.acmNo) And M2.acmNo1=V2.acmNo1 AND M2.acmNo2=V2.acmNo2" & vbCrLf
            If SDate <> Nothing Then
                tmpSqlTxt &= "AND (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                tmpSqlTxt &= "AND  (LTRIM(M2.acmYear+1911)+'/'+RIGHT('0'+LTRIM(M2.acmMonth),2)+'/'+RIGHT('0'+LTRIM(IsNull(M2.acmDay,1)),2))<=@EDate " & vbCrLf
            End If
        End If

        ' V1 joins on the V2 row's acmNo1 and acvNo1, so a V2 directly under V (zeros) finds no V1
        ' and V1Money stays Null.
        tmpSqlTxt &= "       LEFT OUTER JOIN actVisa1 V1 ON V2.acmYear=V1.acmYear And V2.acmNo=V1.acmNo And V2.acvNo=V1.acvNo And V2.acmNo1=V1.acmNo1 And V2.acvNo1=V1.acvNo1"
        tmpSqlTxt &= "       LEFT OUTER JOIN actVisa V ON V2.acmYear=V.acmYear And V2.acmNo=V.acmNo And V2.acvNo=V.acvNo"

        If acmYear > 0 Then
            tmpSqlTxt &= " WHERE V2.acmYear=@acmYear "
        End If

        tmpSqlTxt &= ") E    "
        ' Kept when pay-visa children exist and do not use the full amount. For example, actVisa2
        ' 500 with pay-visa children of 200 and 300 gives 500 − 500 = 0, so the row is dropped.
        tmpSqlTxt &= "  WHERE IsNull(E.acvMoney,0)<>ISNULL(E.acvMoney_Out,0) AND (E.acvMoney_Out IS NOT NULL) " & vbCrLf
        If parAcmWordNum <> Nothing Then
            tmpSqlTxt &= " And  acmNo in ( Select acmNo From actMain M Where M.acmYear = E.acmYear AND IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )"
        End If
        If parPlanCode <> Nothing Then
            tmpSqlTxt &= " And acvPlanCode Like @parPlanCode  "
        End If
        If parOulCode <> Nothing Then
            If parOulCode = "zz" Then
                tmpSqlTxt &= " And( acvOutlayCode Like @parOulCode Or  acvOutlayCode Like @parOulCode1 )  "
            Else
                tmpSqlTxt &= " And acvOutlayCode Like @parOulCode  "
            End If
        End If

        If parAcmMemo <> Nothing Then
            tmpSqlTxt &= " And IsNull(acvMemo, acmMemo) LIke @parAcmMemo "
        End If
        If parInspectFlag <> Nothing Then
            tmpSqlTxt &= " And IsNull(Inspect,'0')=@parInspect "
        End If
        If parAcvMoney <> Nothing Then
            tmpSqlTxt &= " And  IsNull(acvMoney,0) =@parAcvMoney "
        End If

        tmpSqlTxt &= vbCrLf & "         UNION ALL  " & vbCrLf
        '--2.僅代收-----------------------------
        tmpSqlTxt &= "   Select "
        ' The 2.僅代收 part: actPayVisa records minus their actPayVisa1 children, with kind 11 and
        ' ResFlag 12. It is the one remainder part that fills acvExchNo.
        tmpSqlTxt &= "  acmYear, acmNo, acvNo"
        tmpSqlTxt &= "        , acmNoPrv "
        tmpSqlTxt &= "        , acmNo1, acvNo1  "
        tmpSqlTxt &= "        , acmNo2, acvNo2  "
        tmpSqlTxt &= "       , acpPayYear, acpPayNo, acvSubNo "
        tmpSqlTxt &= "      , Null As acpPayYear1, Null As acpPayNo1, Null As acvSubNo1 "
        tmpSqlTxt &= "       , acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag "
        tmpSqlTxt &= "       , IsNull(acvMoney,0)-IsNull(acvMoney_Out,0) AS acvMoney  "
        tmpSqlTxt &= "        , 11 AS acvMoney_Kind, 12 AS acvMoney_ResFlag "
        tmpSqlTxt &= "        , 0 AS acvAdjustMoney,acvMemo "
        tmpSqlTxt &= "      ,VMoney,V1Money,V2Money,acvMoney as PVMoney,NULL as PV1Money " & vbCrLf & _
                     "                               , Null As acpMarkDateP1, acmMemo, acmPayName  " & vbCrLf & _
                     "   , acvExchNo, inspect " & vbCrLf
        tmpSqlTxt &= "  FROM ("
        tmpSqlTxt &= "  SELECT ISNULL(ISNULL(ISNULL(PV.acvPlanCode,V2.acvPlanCode),V1.acvPlanCode),V.acvPlanCode) AS acvPlanCode"
        tmpSqlTxt &= "   ,ISNULL(ISNULL(ISNULL(PV.acvOutlayYear,V2.acvOutlayYear),V1.acvOutlayYear),V.acvOutlayYear) AS acvOutlayYear"
        tmpSqlTxt &= "  ,ISNULL(ISNULL(ISNULL(PV.acvOutlayCode,V2.acvOutlayCode),V1.acvOutlayCode),V.acvOutlayCode) AS acvOutlayCode"
        tmpSqlTxt &= "  ,ISNULL(ISNULL(ISNULL(PV.acvBgtSourceCode,V2.acvBgtSourceCode),V1.acvBgtSourceCode),V.acvBgtSourceCode) AS acvBgtSourceCode"
        tmpSqlTxt &= "  ,ISNULL(ISNULL(ISNULL(PV.acvAccKind,V2.acvAccKind),V1.acvAccKind),V.acvAccKind) AS acvAccKind"
        tmpSqlTxt &= "  ,ISNULL(ISNULL(ISNULL(PV.acvBizCode,V2.acvBizCode),V1.acvBizCode),V.acvBizCode) AS acvBizCode"
        tmpSqlTxt &= "  ,ISNULL(ISNULL(ISNULL(PV.acvPrePayFlag,V2.acvPrePayFlag),V1.acvPrePayFlag),V.acvPrePayFlag) AS acvPrePayFlag"
        tmpSqlTxt &= "  ,ISNULL(ISNULL(ISNULL(PV.acmNoPrv, V2.acmNoPrv),V1.acmNoPrv),V.acmNo) AS acmNoPrv "
        tmpSqlTxt &= "  ,PV.acmYear, PV.acmNo, PV.acvNo, PV.acpPayYear, PV.acvMoney "
        tmpSqlTxt &= "  ,PV.acmNo1,PV.acvNo1 ,PV.acmNo2,PV.acvNo2  "
        tmpSqlTxt &= "  ,PV.acpPayNo, PV.acvSubNo "
        ' actPayVisa1 children match on every key of the PV row, including pay year, number and
        ' sub number. No date join applies to them here.
        tmpSqlTxt &= "  ,(SELECT SUM(IsNull(acvMoney,0)+ ISNULL(acvAdjustMoney,0)) FROM ActPayVisa1 PV1 "
        tmpSqlTxt &= "  WHERE(PV1.acmYear = PV.acmYear And PV1.acmNo = PV.acmNo And PV1.acvNo = PV.acvNo)"
        tmpSqlTxt &= "  AND PV1.acmNo1=PV.acmNo1 And PV1.acvNo1=PV.acvNo1"
        tmpSqlTxt &= "  AND PV1.acmNo2=PV.acmNo2 And PV1.acvNo2=PV.acvNo2"
        tmpSqlTxt &= "  AND PV1.acpPayYear=PV.acpPayYear And PV1.acpPayNo=PV.acpPayNo And PV1.acvSubNo=PV.acvSubNo"
        tmpSqlTxt &= "  ) AS acvMoney_Out"
        tmpSqlTxt &= "  ,ISNULL(ISNULL(ISNULL(PV.acvMemo,V2.acvMemo),V1.acvMemo),V.acvMemo) AS acvMemo "
        tmpSqlTxt &= "  ,V.acvMoney as VMoney,V1.acvMoney as V1Money,V2.acvMoney as V2Money " & vbCrLf & _
                     "   , ISNULL(ISNULL(ISNULL(PV.inspect,V2.inspect),V1.inspect),V.inspect) As inspect  "
        If SDate <> Nothing OrElse EDate <> Nothing Then
            ' With dates, memo and pay name come from the ActPay header P.
            tmpSqlTxt &= " ,   P.acpMemo  As acmMemo, P.acpPayName As acmPayName "
        Else
            tmpSqlTxt &= " , Null  As acmMemo, Null as acmPayName  "
        End If
        tmpSqlTxt &= "    , PV.acvExchNo "
        tmpSqlTxt &= "      FROM "
        ' P is an inner join, so with dates only pay-visa rows whose pay date is in range remain.
        tmpSqlTxt &= "  ActPayVisa PV " & vbCrLf
        If SDate <> Nothing OrElse EDate <> Nothing Then
            tmpSqlTxt &= "  JOIN ActPay P ON P.acmYear=PV.acmYear AND P.acmNo=IsNull(PV.acmNoPrv,PV.acmNo) AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo" & vbCrLf
            If SDate <> Nothing Then
                tmpSqlTxt &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))>=@SDate " & vbCrLf
            End If
            If EDate <> Nothing Then
                tmpSqlTxt &= "AND (LTRIM(P.acpPayYear+1911)+'/'+RIGHT('0'+LTRIM(P.acpPayMonth),2)+'/'+RIGHT('0'+LTRIM(P.acpPayDay),2))<=@EDate " & vbCrLf
            End If
        End If

        ' The visa tables are left joined only to supply fallback fields; their year tests sit in
        ' the ON clauses and do not remove PV rows.
        tmpSqlTxt &= "  LEFT OUTER JOIN"

        tmpSqlTxt &= "  ActVisa2 V2 "
        tmpSqlTxt &= "  ON "
        tmpSqlTxt &= vbCrLf
        If acmYear > 0 Then
            tmpSqlTxt &= "   V2.acmYear=@acmYear And "
        End If
        tmpSqlTxt &= " PV.acmYear=V2.acmYear And PV.acmNo=V2.acmNo And PV.acvNo=V2.acvNo And PV.acmNo1=V2.acmNo1 And PV.acvNo1=V2.acvNo1 And PV.acmNo2=V2.acmNo2 And PV.acvNo2=V2.acvNo2"
        tmpSqlTxt &= "   LEFT OUTER JOIN "
        tmpSqlTxt &= "   ActVisa1 V1 "
        tmpSqlTxt &= "  ON "
        tmpSqlTxt &= vbCrLf
        If acmYear > 0 Then
            tmpSqlTxt &= "   V1.acmYear=@acmYear And "
        End If
        tmpSqlTxt &= "    PV.acmYear=V1.acmYear And PV.acmNo=V1.acmNo And PV.acvNo=V1.acvNo And PV.acmNo1=V1.acmNo1 And PV.acvNo1=V1.acvNo1"
        tmpSqlTxt &= "  LEFT OUTER JOIN "
        tmpSqlTxt &= "  ActVisa V "
        tmpSqlTxt &= "  ON  "
        tmpSqlTxt &= vbCrLf
        If acmYear > 0 Then
            tmpSqlTxt &= "   V.acmYear=@acmYear And "
        End If
        tmpSqlTxt &= " PV.acmYear=V.acmYear And PV.acmNo=V.acmNo And PV.acvNo=V.acvNo"

        If acmYear > 0 Then
            tmpSqlTxt &= " WHERE PV.acmYear=@acmYear   "
        End If

        tmpSqlTxt &= "  ) E"
        ' A Null acvMoney makes the <> test unknown, so such rows are not returned.
        tmpSqlTxt &= "     WHERE(E.acvMoney <> ISNULL(E.acvMoney_Out, 0) And (E.acvMoney_Out Is Not NULL))"
        If parAcmWordNum <> Nothing Then
            tmpSqlTxt &= " And  acmNo in ( Select acmNo From actMain M Where M.acmYear = E.acmYear AND IsNull(IsNull(M.acmTopWordNum, M.acmSourWordNum), M.acmWordNum) =@parAcmWordNum   )"
        End If
        If parPlanCode <> Nothing Then
            tmpSqlTxt &= " And acvPlanCode Like @parPlanCode  "
        End If
        If parOulCode <> Nothing Then
            If parOulCode = "zz" Then
                tmpSqlTxt &= " And( acvOutlayCode Like @parOulCode Or  acvOutlayCode Like @parOulCode1 )  "
            Else
                tmpSqlTxt &= " And acvOutlayCode Like @parOulCode  "
            End If
        End If

        If parAcmMemo <> Nothing Then
            tmpSqlTxt &= " And IsNull(acvMemo, acmMemo) LIke @parAcmMemo "
        End If
        If parInspectFlag <> Nothing Then
            tmpSqlTxt &= " And IsNull(Inspect,'0')=@parInspect "
        End If
        If parAcvMoney <> Nothing Then
            tmpSqlTxt &= " And  IsNull(acvMoney,0) =@parAcvMoney "
        End If

        ' The text is returned unexecuted; CreateNewBaseSQLTmpDT runs it together with the
        ' parameters it has bound.
        Return tmpSqlTxt
    End Function

#End Region
End Class
