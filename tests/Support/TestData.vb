Imports System.Data.SqlClient
Imports ToolsFun

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Rows the tests insert into the test database through the SQL Server stand-in: the codes once,
''' then vouchers of this Republic of China year dated today, each test with its own voucher numbers.
''' </summary>
Public Class TestData
    Public Shared ReadOnly Year As Integer = Date.Today.Year - 1911
    Public Const WorkPlan As String = "5101"
    Public Const BranchPlan As String = "510101"
    Public Const BranchPlan2 As String = "510102"
    Private Shared codesMade As Boolean

    ''' <summary>Runs SQL with @p0, @p1, ... taken from the values; returns the first column of the first row.</summary>
    Public Shared Function Exec(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using cmd As New SqlCommand(sql, MsDbFun.NewConn())
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            Return MsDbFun.GetDbVal(cmd)
        End Using
    End Function

    ''' <summary>Units, a work plan with two branch plans, and the outlays 02, 03 and 04 of this year.</summary>
    Public Shared Sub EnsureCodes()
        If codesMade OrElse CInt(Exec("SELECT COUNT(*) FROM codDepartName WHERE dptCode='U1'")) > 0 Then codesMade = True : Return
        Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('U1', @p0)", "測試單位")
        Exec("INSERT INTO codDepartName (dptCode, dptName) VALUES ('U2', @p0)", "第二單位")
        For Each p In {New Object() {WorkPlan, "工作計畫甲", 3}, New Object() {BranchPlan, "分支計畫一", 4}, New Object() {BranchPlan2, "分支計畫二", 4}}
            Exec("INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel, plnCreateDate) VALUES (@p0, @p1, @p2, @p3, @p4)",
                 Year, p(0), p(1), p(2), New Date(Date.Today.Year, 1, 1))
        Next
        For Each o In {New String() {"02", "人事費"}, New String() {"03", "業務費"}, New String() {"04", "獎補助費"}}
            Exec("INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel, oulCreateDate) VALUES (@p0, @p1, @p2, 1, @p3)",
                 Year, o(0), o(1), New Date(Date.Today.Year, 1, 1))
        Next
        codesMade = True
    End Sub

    ''' <summary>A voucher (actMain) dated today with one line (actVisa) of the plan and outlay.</summary>
    Public Shared Sub Voucher(ByVal acmNo As Integer, ByVal wordNum As String, ByVal money As Decimal, ByVal payName As String,
                              ByVal planCode As String, ByVal outlayCode As String, Optional ByVal memo As String = Nothing, Optional ByVal unit As String = "U1")
        EnsureCodes()
        Exec("INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmMarkDate, acmMonth, acmDay, acmMoney, acmPayName, acmMemo, acmWorkUnitNo, acmBgtUnitNo)" &
             " VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p9)",
             Year, acmNo, wordNum, Date.Today, Date.Today.Month, Date.Today.Day, money, payName, memo, unit)
        Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvOutlayYear, acvPlanCode, acvOutlayCode, acvAccKind, acvMoney, acvMemo)" &
             " VALUES (@p0, @p1, 1, @p0, @p2, @p3, '1', @p4, @p5)", Year, acmNo, planCode, outlayCode, money, memo)
    End Sub

    ''' <summary>One more actVisa line of a voucher that Voucher made.</summary>
    Public Shared Sub VisaLine(ByVal acmNo As Integer, ByVal acvNo As Integer, ByVal money As Decimal, ByVal planCode As String, ByVal outlayCode As String)
        Exec("INSERT INTO actVisa (acmYear, acmNo, acvNo, acvOutlayYear, acvPlanCode, acvOutlayCode, acvAccKind, acvMoney)" &
             " VALUES (@p0, @p1, @p2, @p0, @p3, @p4, '1', @p5)", Year, acmNo, acvNo, planCode, outlayCode, money)
    End Sub

    ''' <summary>A payment (actPay, paid today) of a voucher's first line with one actPayVisa line.</summary>
    Public Shared Sub PayLine(ByVal acmNo As Integer, ByVal payNo As Integer, ByVal money As Decimal, ByVal payName As String, ByVal planCode As String, ByVal outlayCode As String)
        Exec("INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acmNo1, acpPayMonth, acpPayDay, acpPayName) VALUES (@p0, @p1, @p0, @p2, 0, @p3, @p4, @p5)",
             Year, acmNo, payNo, Date.Today.Month, Date.Today.Day, payName)
        Exec("INSERT INTO actPayVisa (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acmNoPrv, acvOutlayYear, acvPlanCode, acvOutlayCode, acvAccKind, acvMoney)" &
             " VALUES (@p0, @p1, 1, 0, 0, 0, 0, @p0, @p2, 1, @p1, @p0, @p3, @p4, '1', @p5)", Year, acmNo, payNo, planCode, outlayCode, money)
    End Sub
End Class
