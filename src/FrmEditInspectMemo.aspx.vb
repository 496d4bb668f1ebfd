' Edits the memo kept in Report8 for one record, keyed by year and number values from the query
' string, and can flag related visa rows as inspected. Page_Load parses the keys into fields on
' every request so that the save handler and helpers later in the same request can use them. Only
' the first load fills the text box, through GetAcmMemo. BtnSave_Click rewrites the Report8 row
' and, when CBAll is checked, calls SetAllInspectFlag, whose errors end up in the save handler's
' label.
Imports System.Data
Imports System.Data.SqlClient
Imports ToolsFun.MsDbFun

Partial Public Class FrmEditInspectMemo
    Inherits System.Web.UI.Page

#Region "Page.Load"
    ''' <summary>
    ''' Page fields don't survive between requests, so these keys are read again in each Page_Load.
    ''' </summary>
    Dim intAcmYear, intAcmNo, intAcmNoPrv, intAcmNo1, intAcmNo2 As Integer
    Dim intAcpPayYear, intAcpPayNo, intAcpPayNo1 As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        intAcmYear = CType(Request.QueryString("acmyear"), Integer)
        intAcmNo = CType(Request.QueryString("acmno"), Integer)
        ' Appending an empty string turns a missing parameter into "", so Val yields 0; for
        ' example, with no acmno1, intAcmNo1 is 0, which later enables the actVisa update.
        intAcmNo1 = CInt(Val(Request.QueryString("acmno1") & ""))
        intAcmNo2 = CInt(Val(Request.QueryString("acmno2") & ""))
        intAcpPayYear = CInt(Val(Request.QueryString("acppayyear") & ""))
        intAcpPayNo = CInt(Val(Request.QueryString("acppayno") & ""))
        intAcpPayNo1 = CInt(Val(Request.QueryString("acppayno1") & ""))

        intAcmNoPrv = CType(Request.QueryString("acmnoprv"), Integer)

        ' Only on first load, so a postback keeps the user's edited text.
        If Not IsPostBack Then
            TBMemo.Text = GetAcmMemo()
        End If
    End Sub
#End Region

#Region "存檔"
    Protected Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click
        Dim strSql As String
        ' Deleting and then inserting in one batch leaves a single Report8 row per acmYear, acmNo
        ' and acmNo1; the columns this page doesn't track are written as 0.
        strSql = " Delete From Report8 " _
                & " Where acmYear=" & intAcmYear & " And acmNo= " & intAcmNo & " And acmNo1=" & intAcmNo1 & ";" & vbNewLine _
                & " Insert Into Report8 (" & vbNewLine _
                & "               acmYear, acmNo, acvNo " & vbNewLine _
                & "               , acmNo1, acvNo1, acmNo2, acvNo2 " & vbNewLine _
                & "               , acpPayYear, acpPayNo, acvSubNo " & vbNewLine _
                & "               , acpPayNo1, acvSubNo1, acmNoPrv , acmMemo " & vbNewLine _
                & "               ) Values ( " & vbNewLine _
                & "               " & intAcmYear & "," & intAcmNo & ", 0 " & vbNewLine _
                & "               ," & intAcmNo1 & ", 0,0,0 " & vbNewLine _
                & "               , 0,0,0,0,0," & intAcmNoPrv & ",@parAcmMemo" & vbNewLine _
                & "               ) "

        Dim cmd As New SqlCommand
        With cmd
            .CommandText = strSql
            .CommandType = CommandType.Text
            .Connection = NewConn()

            Dim pa As SqlParameterCollection = .Parameters
            ' The memo is trimmed and passed as a parameter; a blank or whitespace-only memo is
            ' stored as NULL.
            pa.Add(New SqlParameter("@parAcmMemo", IIf(Trim(TBMemo.Text) = "", DBNull.Value, Trim(TBMemo.Text))))
        End With

        Try
            GetDbVal(cmd)

            ' Runs only after the Report8 write has not thrown; an exception from either step
            ' reaches the catch below, and its message replaces the success text.
            If CBAll.Checked Then
                SetAllInspectFlag()
            End If

            Label2.Text = "存檔成功。"

        Catch ex As Exception
            Label2.Text = ex.Message
        End Try
    End Sub
#End Region

#Region "其他"

    Private Function GetAcmMemo() As String
        Dim strSql = "Select acmMemo From Report8 Where acmYear=" & intAcmYear & " And acmNo= " & intAcmNo & " And acmNo1=" & intAcmNo1

        Try
            Dim strMemo As String = ""
            If strSql <> "" Then
                strMemo = CType(GetDbVal(strSql), String)
            End If

            ' An empty stored memo falls back to the acmmemo query value; any exception gives an
            ' empty box instead.
            If strMemo = "" Then
                strMemo = Request.QueryString("acmmemo")
            End If

            Return strMemo

        Catch ex As Exception
            Return ""
        End Try
    End Function

    '建檔異動
    Private Sub SetAllInspectFlag()
        Dim strSql As String = ""

        ' actVisa is updated only when acmNo1 is 0, matching acmNo against intAcmNoPrv.
        If intAcmNo1 = 0 Then
            strSql = " Update actVisa Set inspect='1' Where acmYear=" & intAcmYear & " And acmNo = " & intAcmNoPrv
            strSql &= ";"
        End If

        ' IsNull(acmNoPrv, acmNo) lets a row without acmNoPrv match by its own acmNo; for example,
        ' a row with acmNoPrv NULL and acmNo 5 is flagged when intAcmNoPrv is 5.
        strSql &= " Update actVisa1 Set inspect='1' Where acmYear=" & intAcmYear & " And IsNull(acmNoPrv, acmNo) = " & intAcmNoPrv & " And acmNo1 = " & intAcmNo1
        strSql &= ";"
        strSql &= " Update actVisa2 Set inspect='1' Where acmYear=" & intAcmYear & " And IsNull(acmNoPrv, acmNo) = " & intAcmNoPrv & " And acmNo1 = " & intAcmNo1
        strSql &= ";"

        strSql &= " Update actPayVisa Set inspect='1' Where acmYear=" & intAcmYear & " And IsNull(acmNoPrv, acmNo) = " & intAcmNoPrv & " And acmNo1 = " & intAcmNo1
        strSql &= ";"
        strSql &= " Update actPayVisa1 Set inspect='1' Where acmYear=" & intAcmYear & " And IsNull(acmNoPrv, acmNo) = " & intAcmNoPrv & " And acmNo1 = " & intAcmNo1

        Dim cmd As New SqlCommand
        With cmd
            .CommandText = strSql
            .CommandType = CommandType.Text
            .Connection = NewConn()
        End With

        Try
            GetDbVal(cmd)
            Label2.Text = "存檔成功。"

        Catch ex As Exception
            Label2.Text = ex.Message
            ' The caller must not go on to report success.
            Throw
        End Try
    End Sub

#End Region

End Class
